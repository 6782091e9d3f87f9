Imports System.IO
Imports Xunit

Public Class LogTests

    <Fact>
    Sub LinesGoIntoConfiguredFileByLevel()
        ' The log level is raised from INFO to WARNING, and the log file is renamed to client.log.
        Dim base As String = NewBase(cfgEdit:=Function(cfg) cfg.Replace("<LEVEL>INFO", "<LEVEL>WARNING").Replace("eClaimsApi.log", "client.log"))
        Dim api As eClaimsAPI.Api = NewApi(base)
        api.createRequest("ClaimRequest")
        ' An empty ClaimRequest still finalizes with 0, but it writes a warning for the CLAIM
        ' validation rule.
        Assert.Equal(0L, api.finalizeRequest())
        Dim log As String = ReadLog(Path.Combine(base, "client.log"))
        Assert.Contains("WARNING", log)
        Assert.Contains("Failed validation rule for section CLAIM", log)
        ' At WARNING level, INFO lines are not written.
        Assert.DoesNotContain("INFO", log)
    End Sub

    <Fact>
    Sub DebugSavesCopiesOfHl7AndSoapMessages()
        ' Three new uniquely named temp folders receive the saved HL7, outgoing SOAP and incoming
        ' SOAP copies.
        Dim folders As String() = {"hl7", "out", "in"}.Select(Function(name) Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), name & Guid.NewGuid().ToString("N"))).FullName).ToArray()
        Using server As New EhrServer()
            ' DEBUG level turns on saving, and each SAVE_* FOLDER attribute is pointed away from
            ' "log" to its own folder.
            Dim base As String = NewBase(server.Port, Function(cfg) cfg.Replace("<LEVEL>INFO", "<LEVEL>DEBUG").
                Replace("<SAVE_HL7_OUT FOLDER=""log""", "<SAVE_HL7_OUT FOLDER=""" & folders(0) & """").
                Replace("<SAVE_SOAP_OUT FOLDER=""log""", "<SAVE_SOAP_OUT FOLDER=""" & folders(1) & """").
                Replace("<SAVE_SOAP_IN FOLDER=""log""", "<SAVE_SOAP_IN FOLDER=""" & folders(2) & """"))
            Dim api As eClaimsAPI.Api = NewApi(base)
            Dim request As String = BuildClaimRequest(api, "bob", "C-1")
            api.setServer("EHR")
            api.setUserCredentials("bob", "secret", "doctor")
            Assert.Equal(0L, api.send(request))
        End Using
        ' Exactly one HL7 copy is saved, named after the interaction id.
        Assert.StartsWith("FICR_IN600102_", Path.GetFileName(Directory.GetFiles(folders(0)).Single()))
        ' The outgoing SOAP copy of the first send carries a UsernameToken, since no token was
        ' cached.
        Assert.Contains("<wsse:UsernameToken", File.ReadAllText(Directory.GetFiles(folders(1), "claims_FICR_IN600102_*").Single()))
        Assert.Contains("FICR_IN610102", File.ReadAllText(Directory.GetFiles(folders(2), "RESP_*").Single()))
    End Sub

End Class
