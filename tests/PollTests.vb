Imports Xunit

Public Class PollTests

    ''' <summary>
    ''' The Polling instance comes back through the ByRef argument. alice gets the password "wonder"
    ''' to match the server's alice:wonder, and every other user gets "secret".
    ''' </summary>
    Private Function Connect(ByVal port As Integer, ByVal user As String, ByRef polling As eClaimsAPI.Polling) As eClaimsAPI.Api
        Dim api As eClaimsAPI.Api = NewApi(NewBase(port))
        api.setServer("EHR")
        api.setUserCredentials(user, If(user = "alice", "wonder", "secret"), "doctor")
        polling = New eClaimsAPI.Polling()
        ' Polling is initialized on the same Api, with Nothing as its second argument, and enabled
        ' for the user and role.
        Assert.Equal(0L, polling.init(api, Nothing, "EHR", "CLAIMS"))
        Assert.Equal(0L, polling.enablePolling(user, "doctor"))
        Return api
    End Function

    <Fact>
    Sub PollReturnsOwedMessagesThenStopsAndPollsAgain()
        Using server As New EhrServer()
            Dim polling As eClaimsAPI.Polling = Nothing
            Dim api As eClaimsAPI.Api = Connect(server.Port, "bob", polling)
            ' Two claims are sent before polling, so the server owes two replies.
            Assert.Equal(0L, api.send(BuildClaimRequest(api, "bob", "C-1")))
            Assert.Equal(0L, api.send(BuildClaimRequest(api, "bob", "C-2")))
            Dim tempFiles As Integer = TempFileCount()
            Assert.Equal(0L, polling.poll(BuildPollRequest(api, "bob")))
            ' Polling leaves no extra tmp*.tmp files in the temp folder.
            Assert.Equal(tempFiles, TempFileCount())
            ' hasPollResponse returns 1 while a reply is left, and each getPollResponse takes the
            ' next one, in send order: C-1, then C-2.
            Assert.Equal(1L, polling.hasPollResponse())
            Assert.Contains("extension=""C-1""", polling.getPollResponse())
            Assert.Equal(1L, polling.hasPollResponse())
            Assert.Contains("extension=""C-2""", polling.getPollResponse())
            Assert.Equal(0L, polling.hasPollResponse())
            ' A later poll on the same Polling rewrites the results list and hands back only the new reply.
            Assert.Equal(0L, api.send(BuildClaimRequest(api, "bob", "C-3")))
            Assert.Equal(0L, polling.poll(BuildPollRequest(api, "bob")))
            Assert.Equal(1L, polling.hasPollResponse())
            Assert.Contains("extension=""C-3""", polling.getPollResponse())
            Assert.Equal(0L, polling.hasPollResponse())
        End Using
    End Sub

    <Fact>
    Sub PollWithNothingOwedHasNoResponse()
        Using server As New EhrServer()
            Dim polling As eClaimsAPI.Polling = Nothing
            ' alice has sent nothing, so her poll succeeds with nothing owed.
            Dim api As eClaimsAPI.Api = Connect(server.Port, "alice", polling)
            Assert.Equal(0L, polling.poll(BuildPollRequest(api, "alice")))
            Assert.Equal(0L, polling.hasPollResponse())
            ' A request missing its creation time, or with an id that is not a number, is refused.
            Assert.Equal(-101L, polling.poll(BuildPollRequest(api, "alice", createTime:="")))
            Assert.Contains("Failed to save fields", api.getLastError())
            Assert.Equal(-13L, polling.poll(BuildPollRequest(api, "alice", msgId:="first")))
        End Using
    End Sub

    <Fact>
    Sub PollFromUnknownSenderIsNacked()
        Using server As New EhrServer()
            Dim polling As eClaimsAPI.Polling = Nothing
            Dim api As eClaimsAPI.Api = Connect(server.Port, "bob", polling)
            ' mallory is not a user on the server, so the poll is refused with -100 and the error
            ' carries the AR acknowledgement text.
            Assert.Equal(-100L, polling.poll(BuildPollRequest(api, "mallory")))
            Assert.Contains("AR: please check UserID, password etc.", api.getLastError())
        End Using
    End Sub

End Class
