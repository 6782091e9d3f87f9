Imports Xunit

Public Class QueueTests

    <Fact>
    Sub PutsArePulledOldestFirst()
        Dim api As eClaimsAPI.Api = NewApi(NewBase())
        ' A unique user name keeps this queue apart from those of other runs.
        Dim user As String = "q" & Guid.NewGuid().ToString("N")
        Assert.Equal(0L, api.enableQueuing(user, "secret", ""))
        Dim tempFiles As Integer = TempFileCount()
        Assert.Equal(0L, api.put("<first/>", "PUT"))
        ' The two puts happen more than a second apart before their pull order is checked.
        Threading.Thread.Sleep(1100)
        Assert.Equal(0L, api.put("<second/>", "GET"))
        ' put leaves no tmp*.tmp files behind.
        Assert.Equal(tempFiles, TempFileCount())
        ' Disabled, the queue takes nothing but keeps what it holds.
        Assert.Equal(0L, api.disableQueuing())
        ' While disabled, put returns -44. After re-enabling, both earlier messages are still
        ' there.
        Assert.Equal(-44L, api.put("<late/>", "PUT"))
        Assert.Equal(0L, api.enableQueuing(user, "secret", ""))
        Assert.Equal("<first/>", api.pull())
        Assert.Equal("<second/>", api.pull())
        ' An empty queue gives Nothing.
        Assert.Null(api.pull())
        Assert.Equal(0L, api.discardQueue())
        ' A discarded queue is empty and still in use.
        Assert.Equal(0L, api.put("<third/>", "PUT"))
        Assert.Equal("<third/>", api.pull())
    End Sub

    <Fact>
    Sub ExpiredMessageIsDropped()
        Dim api As eClaimsAPI.Api = NewApi(NewBase())
        api.enableQueuing("q" & Guid.NewGuid().ToString("N"), "secret", "")
        ' With "ZERO" as the second argument, the message has expired by the time of the pull 2.1
        ' seconds later, so nothing comes back.
        api.put("<old/>", "ZERO")
        Threading.Thread.Sleep(2100)
        Assert.Null(api.pull())
        Assert.Equal(0L, api.disableQueuing())
    End Sub

    <Fact>
    Sub QueueMustBeEnabledFirst()
        Dim api As eClaimsAPI.Api = NewApi(NewBase())
        Assert.Equal(-44L, api.put("<early/>", "PUT"))
        ' An empty user name is refused with -61.
        Assert.Equal(-61L, api.enableQueuing("", "secret", ""))
    End Sub

End Class
