Imports System.IO
Imports Xunit

Public Class SendTests

    ''' <summary>
    ''' Sets the server and bob's credentials, so each test starts its send with a user name and
    ''' password.
    ''' </summary>
    Private Function Connect(ByVal api As eClaimsAPI.Api, Optional ByVal server As String = "EHR", Optional ByVal password As String = "secret") As eClaimsAPI.Api
        Assert.Equal(0L, api.setServer(server))
        Assert.Equal(0L, api.setUserCredentials("bob", password, "doctor"))
        Return api
    End Function

    ''' <summary>
    ''' Finds the last log line that reports the transmission security mode; ReadLog is used because
    ''' the logger holds the file open.
    ''' </summary>
    Private Function LastMode(ByVal base As String) As String
        Dim lines As String() = ReadLog(Path.Combine(base, "eClaimsApi.log")).Split(ControlChars.Lf)
        Return lines.Last(Function(line) line.Contains("Transmission Security Mode")).Trim()
    End Function

    <Fact>
    Sub SendWithCredentialsReadsReplyAndCachesToken()
        Using server As New EhrServer()
            Dim api As eClaimsAPI.Api = Connect(NewApi(NewBase(server.Port)))
            Dim request As String = BuildClaimRequest(api, "bob", "C-1")
            ' A custom header element, a language and a message id are added before the send, and
            ' the send must still succeed with them.
            Assert.Equal(0L, api.addXmlToHeader("ehr", "http://dordelio.com/PNP-1.0.xsd", "facility", "clinic-1"))
            Assert.Equal(0L, api.setLanguage("fr"))
            api.setMessageId("m-1")
            Assert.Equal(0L, api.send(request))
            Assert.Equal(0L, api.loadResponse(api.getResponse()))
            Assert.Equal("FICR_IN610102", api.getCurrentType())
            Dim sent As New Xml.XmlDocument()
            sent.LoadXml(request)
            ' The reply's TARGET_MSG equals the root of the request's id, which ties the reply to
            ' this request.
            Assert.Equal(sent.DocumentElement("id").GetAttribute("root"), api.getValue("TARGET_MSG"))
            ' A successful send with credentials writes the token cache file.
            Assert.True(File.Exists(TokenCache))
        End Using
    End Sub

    <Fact>
    Sub NextSendGoesWithToken()
        Using server As New EhrServer()
            Dim base As String = NewBase(server.Port)
            Dim api As eClaimsAPI.Api = Connect(NewApi(base))
            Assert.Equal(0L, api.send(BuildClaimRequest(api, "bob", "C-1")))
            ' The first send uses CREDENTIALS, and the second reuses the cached token as
            ' AUTH_TOKEN.
            Assert.EndsWith("CREDENTIALS", LastMode(base))
            Assert.Equal(0L, api.send(BuildClaimRequest(api, "bob", "C-2")))
            Assert.EndsWith("AUTH_TOKEN", LastMode(base))
            Assert.Contains("C-2", api.getResponse())
        End Using
    End Sub

    <Fact>
    Sub WrongPasswordFailsWithEmptyResponse()
        Using server As New EhrServer()
            Dim api As eClaimsAPI.Api = Connect(NewApi(NewBase(server.Port)), password:="wrong")
            ' A wrong password gives -17, leaves an empty response and caches no token.
            Assert.Equal(-17L, api.send(BuildClaimRequest(api, "bob", "C-1")))
            Assert.Equal("", api.getResponse())
            Assert.False(File.Exists(TokenCache))
        End Using
    End Sub

    <Fact>
    Sub RejectedTokenIsRetriedWithCredentials()
        Dim base As String
        Dim api As eClaimsAPI.Api
        Dim port As Integer
        Using server As New EhrServer()
            port = server.Port
            base = NewBase(port)
            api = Connect(NewApi(base))
            Assert.Equal(0L, api.send(BuildClaimRequest(api, "bob", "C-1")))
        End Using
        ' A restarted server on the same port does not know the cached token; the API logs the
        ' rejection and resends with credentials.
        Using restarted As New EhrServer(fixedPort:=port)
            Assert.Equal(0L, api.send(BuildClaimRequest(api, "bob", "C-2")))
            Assert.Contains("C-2", api.getResponse())
            Assert.Contains("Invalid token specified, retrying with credentials", ReadLog(Path.Combine(base, "eClaimsApi.log")))
        End Using
    End Sub

    <Fact>
    Sub RetryableFaultIsRetriedThenAnswered()
        ' If "--busy 5" makes the server answer five calls with a retryable fault, the first
        ' send's three tries use three and fail with -17, and the second send gets through on its
        ' third try, matching the "try #3" log check.
        Using server As New EhrServer("--busy 5")
            Dim base As String = NewBase(server.Port)
            Dim api As eClaimsAPI.Api = Connect(NewApi(base))
            Assert.Equal(-17L, api.send(BuildClaimRequest(api, "bob", "C-1")))
            Assert.Contains("3 tries", api.getLastError())
            Assert.Equal(0L, api.send(BuildClaimRequest(api, "bob", "C-2")))
            Assert.Contains("C-2", api.getResponse())
            Assert.Contains("try #3", ReadLog(Path.Combine(base, "eClaimsApi.log")))
        End Using
    End Sub

    <Fact>
    Sub McciFaultDetailIsTakenAsResponse()
        Using server As New EhrServer()
            Dim api As eClaimsAPI.Api = Connect(NewApi(NewBase(server.Port)))
            ' A message of no known type goes with no policy; its fault is the response too.
            Assert.Equal(0L, api.send("<ping/>"))
            Assert.Contains("Failed to find in the domain file", api.getLastError())
            ' With no claim ids, the request has no CLAIM section; the fault detail that comes
            ' back loads as an MCCI message with ack code AE.
            Assert.Equal(0L, api.send(BuildClaimRequest(api, "bob")))
            Assert.Equal(0L, api.loadResponse(api.getResponse()))
            Assert.Equal("MCCI_MT000300.Message", api.getCurrentType())
            Assert.Equal("AE", api.getValue("ACK_CODE"))
        End Using
    End Sub

    <Fact>
    Sub EmptyHeaderFormIsAnswered()
        Using server As New EhrServer()
            ' The first server's URL goes nowhere: the second one's own URL is used.
            Dim base As String = NewBase(server.Port, territoryEdit:=Function(text) text.Replace(":" & server.Port & "/ehr/", ":1/ehr/"))
            Dim api As eClaimsAPI.Api = Connect(NewApi(base), "EHR_USIP3")
            Assert.Equal(0L, api.send(BuildClaimRequest(api, "bob", "C-1")))
            Assert.Equal(0L, api.loadResponse(api.getResponse()))
            Assert.Equal("FICR_IN610102", api.getCurrentType())
            Assert.Equal("C-1", api.getValue("CLAIM_ID"))
        End Using
    End Sub

    <Fact>
    Sub CompressedSendOverThresholdIsAnswered()
        Using server As New EhrServer()
            ' Lowering THRESHOLD from 20000 to 100 makes the claim request big enough to be sent
            ' compressed.
            Dim api As eClaimsAPI.Api = Connect(NewApi(NewBase(server.Port, territoryEdit:=Function(text) text.Replace("THRESHOLD=""20000""", "THRESHOLD=""100"""))))
            Assert.Equal(0L, api.enableCompression())
            Assert.Equal(0L, api.send(BuildClaimRequest(api, "bob", "C-1")))
            Assert.Contains("C-1", api.getResponse())
        End Using
    End Sub

End Class
