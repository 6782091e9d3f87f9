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
        ' A numeric log level and a log left by an earlier run: reading them throws nothing.
        Dim base As String = NewBase(cfgEdit:=Function(cfg) cfg.Replace("<LEVEL>INFO", "<LEVEL>3"))
        IO.File.WriteAllText(IO.Path.Combine(base, "eClaimsApi.log"), "")
        Dim api As New eClaimsAPI.Api()
        api.setBaseFolder(base)
        Assert.Equal(-13L, api.init("EHR", "CLAIMS", IO.Path.Combine(IO.Path.GetTempPath(), "missing.cfg")))
        Assert.Equal(-13L, api.createRequest("ClaimRequest"))
        Assert.Equal(0L, api.getStatus())
        ' Uninitialized, it has no section or value to give, whatever error it holds.
        Assert.False(api.hasNextSection("CLAIM"))
        Assert.False(api.hasNextValue("CLAIM_ID"))
        Assert.Equal(-61L, api.init("", "CLAIMS"))
        Assert.Equal("init: -61", api.getLastError())
        Assert.Equal("Argument cannot be empty.", api.getErrorDesc(-61))
        Assert.Equal("Failed to load the given file ", api.getErrorDesc(-112))
        ' A retry with good input starts clean.
        Assert.Equal(0L, api.init("EHR", "CLAIMS"))
        Assert.Equal(0L, api.createRequest("ClaimRequest"))
        Assert.Equal(-3L, api.init("NoSuchTerritory", "CLAIMS"))
    End Sub

End Class
