Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Per-test copies of the shipped configuration, and the EHR server stand-in.</summary>
Module TestSupport

    Public ReadOnly TokenCache As String = Path.Combine(Path.GetTempPath(), "ec0df8c2-ab6a-4794-8595-8aab8140d8ed.cache")

    ''' <summary>A new API folder holding a copy of the shipped config; edit changes the cfg or territory text.</summary>
    Function NewBase(Optional ByVal port As Integer = 0, Optional ByVal cfgEdit As Func(Of String, String) = Nothing, Optional ByVal territoryEdit As Func(Of String, String) = Nothing) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "eClaimsTest-" & Guid.NewGuid().ToString("N"))
        My.Computer.FileSystem.CopyDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config"), Path.Combine(folder, "config"))
        Edit(Path.Combine(folder, "config", "eClaimsApi.cfg"), cfgEdit)
        Edit(Path.Combine(folder, "config", "territory.xml"), Function(text) text.Replace(":8088/", ":" & port & "/"))
        Edit(Path.Combine(folder, "config", "territory.xml"), territoryEdit)
        Return folder
    End Function

    Private Sub Edit(ByVal file As String, ByVal change As Func(Of String, String))
        If change IsNot Nothing Then IO.File.WriteAllText(file, change(IO.File.ReadAllText(file)))
    End Sub

    ''' <summary>The text of a log file that the logger still holds open (read with cat).</summary>
    Function ReadLog(ByVal file As String) As String
        ' The logger opens its file with a lock, so another process reads it.
        Using reader As Process = Process.Start(New ProcessStartInfo("cat", """" & file & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return reader.StandardOutput.ReadToEnd()
        End Using
    End Function

    ''' <summary>How many temp files the runtime's GetTempFileName has left in the temp folder.</summary>
    Function TempFileCount() As Integer
        Return Directory.GetFiles(Path.GetTempPath(), "tmp*.tmp").Length
    End Function

    ''' <summary>An Api initialized in the given folder, with no auth token cached from an earlier test.</summary>
    Function NewApi(ByVal base As String) As eClaimsAPI.Api
        File.Delete(TokenCache)
        Dim api As New eClaimsAPI.Api()
        api.setBaseFolder(base)
        Assert.Equal(0L, api.init("EHR", "CLAIMS"))
        Return api
    End Function

    ''' <summary>Builds and finalizes a claim request with one item per claim.</summary>
    Function BuildClaimRequest(ByVal api As eClaimsAPI.Api, ByVal sender As String, ParamArray claimIds As String()) As String
        Assert.Equal(0L, api.createRequest("ClaimRequest"))
        api.setValue("MESSAGE_ID", Guid.NewGuid().ToString())
        api.setValue("RECEIVER_ADDRESS", "http://127.0.0.1/ehr")
        api.setValue("RECEIVER_ID", "2.16.840.1.113883.19.1")
        api.setValue("SENDER_ADDRESS", "http://127.0.0.1/clinic")
        api.setValue("SENDER_ID", sender)
        For Each claimId As String In claimIds
            api.addSection("CLAIM")
            api.setValue("CLAIM_ID", claimId)
            api.setValue("AMOUNT", "10.00")
            api.addSection("ITEM")
            api.setValue("ITEM_CODE", "I-" & claimId)
            api.endSection("ITEM")
            api.endSection("CLAIM")
        Next
        Assert.Equal(0L, api.finalizeRequest())
        Return api.getRequest()
    End Function

    Function BuildPollRequest(ByVal api As eClaimsAPI.Api, ByVal sender As String, Optional ByVal createTime As String = "20261201120000", Optional ByVal msgId As String = "1") As String
        Assert.Equal(0L, api.createRequest("PollRequest"))
        api.setValue("CREATE_TM", createTime)
        api.setValue("MSG_ID", msgId)
        api.setValue("SEND_APPL_ID", sender)
        api.setValue("PRVSEND_APPL_ID", "clinic-org")
        api.setValue("ATTENTION", "claims")
        Return api.getRequest()
    End Function

    ''' <summary>Starts the EHR server stand-in on a free port with the user bob/secret.</summary>
    Class EhrServer
        Implements IDisposable

        Public ReadOnly Port As Integer
        Private m_process As Process

        Sub New(Optional ByVal extraArgs As String = "", Optional ByVal fixedPort As Integer = 0)
            Dim probe As New TcpListener(IPAddress.Loopback, fixedPort)
            probe.Start()
            Port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EhrServer.exe")
            Dim args As String = Port & " bob:secret alice:wonder " & extraArgs
            Dim onMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing
            Dim info As New ProcessStartInfo(If(onMono, "mono", exe), If(onMono, """" & exe & """ ", "") & args) With {
                .UseShellExecute = False, .RedirectStandardOutput = True}
            m_process = Process.Start(info)
            Assert.StartsWith("listening", m_process.StandardOutput.ReadLine())
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_process.Kill()
            m_process.WaitForExit()
        End Sub
    End Class

End Module
