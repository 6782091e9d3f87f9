Imports Xunit

Public Class StartTests

    <Fact>
    Sub InitWithShippedConfigCreatesAllComponents()
        Dim api As New eClaimsAPI.Api()
        Assert.Equal(0L, api.setBaseFolder(NewBase()))
        Assert.Equal(0L, api.init("EHR", "CLAIMS"))
        Assert.Equal(15L, api.getStatus())
        Assert.Equal("OK", api.getStatusDesc())
        Assert.StartsWith("eClaimsAPI, Version=", api.getVersion())
        Assert.Equal(0L, api.loadConfigFile(Nothing))
    End Sub

    <Fact>
    Sub BadStartInputGivesItsCode()
        Dim api As New eClaimsAPI.Api()
        Assert.Equal(-61L, api.init("", "CLAIMS"))
        Assert.Equal("init: -61", api.getLastError())
        Assert.Equal("Argument cannot be empty.", api.getErrorDesc(-61))
        Assert.Equal(-13L, api.init("EHR", "CLAIMS", IO.Path.Combine(IO.Path.GetTempPath(), "missing.cfg")))
        Assert.Equal(-13L, api.createRequest("ClaimRequest"))
        Assert.Equal(0L, api.getStatus())
    End Sub

End Class
