''' <summary>
''' Points the setting LanteTra_TR2KDirectoWS_TR2KDirectoWS at the time-service stand-in of the
''' tests. Under xunit's app domain Mono's settings provider reads no App.config (there is no
''' entry assembly), so the tests put the URL into the setting themselves.
''' </summary>
Friend Module TimeServiceSetting

    Public Const Port As Integer = 18110

    Public Sub PointAtStandIn()
        Dim settings As System.Configuration.ApplicationSettingsBase = Type.GetType("LanteTra.TR2KDirectoWS.My.MySettings, LanteTraTR2KDirectoWS").GetProperty("Default").GetValue(Nothing)
        settings("LanteTra_TR2KDirectoWS_TR2KDirectoWS") = "http://127.0.0.1:" & Port & "/TR2KDirectoWS.asmx"
    End Sub

End Module
