Namespace Global.LanteTra

    ''' <summary>
    ''' Joins the terminals listed in LanteTra.xml to the time service: their clock-ins go to it as
    ''' TRX, and each terminal's log is erased once the time service has taken all of them.
    ''' </summary>
    Public Class LanteTra

        Private Class Terminal
            Public GUID As String
            Public XPontoID As Integer
            Public Address As DeviceAddress
        End Class

        Private WS As New TR2KDirectoWS.TR2KDirectoWS
        Private CODEMP As Integer
        Private NIFEMP As String
        Private Timer As Integer
        Private Terminals As New List(Of Terminal)
        ''' <summary>The terminals whose distant session syncAll opened, by GUID.</summary>
        Private Sessions As New Dictionary(Of String, SingleMorphoAccessCommunicator)

        ''' <summary>
        ''' Reads LanteTra.xml from the program's folder: the company (CODEMP, NIFEMP), the sync
        ''' interval in ms (Timer) and the terminals (GUID, XPontoID, IP, Port).
        ''' </summary>
        Public Sub LoadXML()
            Dim folder = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
            Dim xml = XDocument.Load(Path.Combine(folder, "LanteTra.xml")).Root
            CODEMP = CInt(xml.Element("CODEMP").Value)
            NIFEMP = xml.Element("NIFEMP").Value
            Timer = If(xml.Element("Timer") Is Nothing, 0, CInt(xml.Element("Timer").Value))
            Terminals.Clear()
            For Each t In xml.Elements("Terminal")
                Terminals.Add(New Terminal With {
                    .GUID = t.Attribute("GUID").Value,
                    .XPontoID = CInt(t.Attribute("XPontoID").Value),
                    .Address = New DeviceAddress(t.Attribute("IP").Value, CInt(t.Attribute("Port").Value))})
            Next
        End Sub

        Public Function LoadLicenses() As Boolean
            Return WS.CheckValidLicense(CODEMP.ToString, NIFEMP)
        End Function

        ''' <summary>
        ''' Syncs every terminal, or only the one whose GUID is given ("" for all). A terminal that
        ''' fails does not stop the others; the failures are thrown together at the end.
        ''' </summary>
        Public Sub syncAll(ByVal GUID As String)
            Dim erros As New List(Of String)
            For Each t In Terminals
                If GUID <> "" AndAlso t.GUID <> GUID Then Continue For
                Try
                    SyncTerminal(t)
                Catch ex As Exception
                    erros.Add("Terminal " & t.GUID & " (" & t.Address.ToString & "): " & ex.Message)
                End Try
            Next
            If erros.Count > 0 Then Throw New Exception(String.Join("; ", erros))
        End Sub

        Private Sub SyncTerminal(ByVal t As Terminal)
            If Not WS.CheckTerminalGUID(t.GUID, t.XPontoID, CODEMP) Then Return

            Dim terminal As SingleMorphoAccessCommunicator = Nothing
            If Not Sessions.TryGetValue(t.GUID, terminal) Then
                terminal = New SingleMorphoAccessCommunicator(t.Address)
                terminal.SetDistantSession(DistantSessionMode.Open)
                Sessions.Add(t.GUID, terminal)
            End If

            ' The log is read in parts, so each reply stays within its two-byte length.
            Dim entries As New List(Of LogEntry)
            Dim offset = terminal.GetLogStatus().CurrentLine
            While offset > 0
                Dim lines = Math.Min(offset, 500)
                entries.AddRange(terminal.GetLog(offset, lines))
                offset -= lines
            End While

            Dim todasAceites = True
            For Each entry In entries
                If entry.OperationResult = OperationResult.Success AndAlso Not String.IsNullOrEmpty(entry.UserId) Then
                    Dim trx = String.Join(";", CODEMP, t.XPontoID, entry.UserId, entry.DateTime.ToString("yyyy-MM-dd HH:mm:ss"), entry.FunctionKey.ToString.Substring(1))
                    If Not WS.GenerateTRX(trx) Then todasAceites = False
                End If
            Next
            If todasAceites AndAlso entries.Count > 0 Then terminal.EraseLog()

            WS.ImAlive(t.GUID)
        End Sub

        ''' <summary>The sync interval from the XML in ms, 0 when it has none.</summary>
        Public Function GetTimmerConfig() As Integer
            Return Timer
        End Function

        ''' <summary>Closes the distant sessions that syncAll opened.</summary>
        Public Sub DisconnectAll()
            For Each terminal In Sessions.Values
                Try
                    terminal.SetDistantSession(DistantSessionMode.Closed)
                Catch
                    ' A terminal that does not answer does not keep the others open.
                End Try
            Next
            Sessions.Clear()
        End Sub

    End Class

End Namespace
