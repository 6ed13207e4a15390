''' <summary>
''' The connector and the SOAP client against the stand-ins: the time service on the port of
''' TimeServiceSetting and terminals on free ports. One class, so the tests share LanteTra.xml in turn.
''' </summary>
Public Class ConnectorTests
    Implements IDisposable

    ''' <summary>
    ''' Listens on the port that PointAtStandIn writes into the client's URL.
    ''' </summary>
    Private ReadOnly Service As New TimeServiceStandIn.TimeServiceStandIn(TimeServiceSetting.Port)
    Private ReadOnly A As New TerminalStandIn(0)
    Private ReadOnly B As New TerminalStandIn(0)
    Private ReadOnly Connector As Global.LanteTra.LanteTra

    Public Sub New()
        ' Must run before the connector is built, since its field initializer creates the SOAP
        ' client.
        PointAtStandIn()
        Connector = New Global.LanteTra.LanteTra
        Service.Start()
        A.Start()
        B.Start()
        ' FunctionKey.ToString.Substring(1) turns F1, F2 and F4 into "1", "2" and "4" in each TRX.
        ClockIn(A, "1001", 0, FunctionKey.F1)
        ClockIn(A, "1002", 5, FunctionKey.F2)
        ClockIn(B, "2001", 7, FunctionKey.F4)
        WriteXml(60000, A, B)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Service.Stop()
        A.Stop()
        B.Stop()
    End Sub

    Private Shared Sub ClockIn(terminal As TerminalStandIn, user As String, minute As Integer, key As FunctionKey)
        terminal.Log.Add(New TerminalStandIn.LogLine With {.UserId = user, .Time = New DateTime(2026, 12, 15, 8, minute, 0), .FunctionKey = key})
    End Sub

    ''' <summary>Terminal n of the XML has GUID "Tn" and XPontoID n; the time service knows it as company 7.</summary>
    Private Sub WriteXml(timer As Integer?, ParamArray terminals() As TerminalStandIn)
        Dim xml = <LanteTra><CODEMP>7</CODEMP><NIFEMP>500100200</NIFEMP></LanteTra>
        If timer.HasValue Then xml.Add(<Timer><%= timer.Value %></Timer>)
        For i = 1 To terminals.Length
            ' LoadXML needs all four attributes. The key "Ti;i;7" follows CheckTerminalGUID's
            ' argument order of GUID, XPontoID, CODEMP.
            xml.Add(<Terminal GUID=<%= "T" & i %> XPontoID=<%= i %> IP="127.0.0.1" Port=<%= terminals(i - 1).Port %>/>)
            Service.Terminals.Add("T" & i & ";" & i & ";7")
        Next
        ' Saved beside the LanteTra assembly, the folder LoadXML reads from.
        xml.Save(Path.Combine(Path.GetDirectoryName(GetType(Global.LanteTra.LanteTra).Assembly.Location), "LanteTra.xml"))
    End Sub

    <Fact>
    Public Sub SyncSendsOneTrxPerClockInAndErasesTheLogs()
        ' A now holds 1001 (success), 1002 (failure) and a blank user. Only 1001 becomes a TRX,
        ' and the skipped entries do not clear todasAceites, so A's log is still erased.
        A.Log(1).Result = OperationResult.Failure
        ClockIn(A, "", 6, FunctionKey.F1)
        Connector.LoadXML()
        Connector.syncAll("")
        ' The TRX order follows the terminal order in the XML.
        Assert.Equal({"7;1;1001;2026-12-15 08:00:00;1", "7;2;2001;2026-12-15 08:07:00;4"}, Service.Trx)
        Assert.Empty(A.Log)
        Assert.Empty(B.Log)
        Assert.Equal({"T1", "T2"}, Service.AliveMessages)
    End Sub

    <Fact>
    Public Sub SyncOfOneGuidSyncsOnlyThatTerminal()
        Connector.LoadXML()
        Connector.syncAll("T2")
        ' T1 is skipped before any time-service call or session, so A gets no commands and keeps
        ' both lines.
        Assert.Equal({"7;2;2001;2026-12-15 08:07:00;4"}, Service.Trx)
        Assert.Equal(2, A.Log.Count)
        Assert.Empty(A.Commands)
    End Sub

    <Fact>
    Public Sub TerminalUnknownToTheTimeServiceIsSkipped()
        ' CheckTerminalGUID now answers false for T1, so SyncTerminal returns before opening a
        ' session and before ImAlive.
        Service.Terminals.Remove("T1;1;7")
        Connector.LoadXML()
        Connector.syncAll("")
        Assert.Equal({"7;2;2001;2026-12-15 08:07:00;4"}, Service.Trx)
        Assert.Empty(A.Commands)
        Assert.Equal({"T2"}, Service.AliveMessages)
    End Sub

    <Fact>
    Public Sub TerminalThatIsDownDoesNotStopTheOtherAndIsNamed()
        Dim port = A.Port
        A.Stop()
        Connector.LoadXML()
        ' A's failure is collected, B is still synced, and syncAll throws once at the end.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Connector.syncAll(""))
        Assert.StartsWith("Terminal T1 (127.0.0.1:" & port & "): ", ex.Message)
        Assert.Equal({"7;2;2001;2026-12-15 08:07:00;4"}, Service.Trx)
        Assert.Empty(B.Log)
    End Sub

    <Fact>
    Public Sub RefusedTrxLeavesTheLogInPlace()
        ' Each GenerateTRX returns false, so todasAceites stays false and EraseLog is never sent,
        ' but ImAlive still goes out.
        Service.AcceptTrx = False
        Connector.LoadXML()
        Connector.syncAll("")
        Assert.Equal(2, A.Log.Count)
        Assert.Single(B.Log)
        Assert.Equal({"T1", "T2"}, Service.AliveMessages)
    End Sub

    <Fact>
    Public Sub TimerComesFromTheXmlOrIsZero()
        Connector.LoadXML()
        Assert.Equal(60000, Connector.GetTimmerConfig())
        ' With no Timer element written, LoadXML sets Timer to 0.
        WriteXml(Nothing, A)
        Connector.LoadXML()
        Assert.Equal(0, Connector.GetTimmerConfig())
    End Sub

    <Fact>
    Public Sub DisconnectAllClosesTheSessionsThatSyncOpened()
        Connector.LoadXML()
        Connector.syncAll("")
        ' The sessions stay open after syncAll returns, held in Sessions for later calls.
        Assert.Equal(DistantSessionMode.Open, A.SessionMode)
        Assert.Equal(DistantSessionMode.Open, B.SessionMode)
        A.Stop()
        ' Closing A fails, and the error is swallowed so B still gets its close.
        Connector.DisconnectAll()
        Assert.Equal(DistantSessionMode.Closed, B.SessionMode)
        ' Forgotten: a second call sends nothing.
        Dim sent = B.Commands.Count
        ' Sessions was cleared by the first call.
        Connector.DisconnectAll()
        Assert.Equal(sent, B.Commands.Count)
    End Sub

    <Fact>
    Public Sub LicenceIsRefused()
        Connector.LoadXML()
        Assert.False(Connector.LoadLicenses())
    End Sub

    <Fact>
    Public Sub ClientOperationsBlockingAndThroughTheirEvents()
        Dim ws As New TR2KDirectoWS
        Assert.Equal("http://127.0.0.1:" & TimeServiceSetting.Port & "/TR2KDirectoWS.asmx", ws.Url)
        Assert.True(ws.GenerateTRX("7;1;1001;2026-12-15 08:00:00;1"))
        Assert.True(ws.CheckTerminalGUID("T1", 1, 7))
        ' T1 is registered with XPontoID 1, so the pair (T1, 2) is unknown.
        Assert.False(ws.CheckTerminalGUID("T1", 2, 7))
        Assert.True(ws.ImAlive("T1"))
        Assert.False(ws.CheckValidLicense("7", "500100200"))

        ' AutoResetEvent resets after each WaitOne, so every wait below covers only the next
        ' completion, and the calls go out one at a time.
        Dim done As New AutoResetEvent(False)
        Dim results As New List(Of Boolean)
        Dim record = Sub(result As Boolean)
                         results.Add(result)
                         done.Set()
                     End Sub
        AddHandler ws.GenerateTRXCompleted, Sub(s, e) record(e.Result)
        AddHandler ws.CheckTerminalGUIDCompleted, Sub(s, e) record(e.Result)
        AddHandler ws.ImAliveCompleted, Sub(s, e) record(e.Result)
        AddHandler ws.CheckValidLicenseCompleted, Sub(s, e) record(e.Result)
        ws.GenerateTRXAsync("7;2;2001;2026-12-15 08:07:00;4")
        Assert.True(done.WaitOne(10000))
        ws.CheckTerminalGUIDAsync("T2", 2, 7)
        Assert.True(done.WaitOne(10000))
        ws.ImAliveAsync("T2")
        Assert.True(done.WaitOne(10000))
        ws.CheckValidLicenseAsync("7", "500100200")
        Assert.True(done.WaitOne(10000))
        Assert.Equal({True, True, True, False}, results)
        ' One TRX comes from the blocking call and one from the async call.
        Assert.Equal(2, Service.Trx.Count)
        Assert.Equal({"T1", "T2"}, Service.AliveMessages)
    End Sub

End Class
