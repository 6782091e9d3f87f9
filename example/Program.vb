' The client's part: start the library, build a request, queue it, send it, read the reply and poll.
' Usage: Example <file to attach> [port user password]
Imports eClaimsAPI

Module Program

    ''' <summary>
    ''' Runs each step in turn on one Api object. The arguments are the attachment path, a server
    ''' port, a user and a password. The send, read and poll steps run only when all four are given.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        Dim api As New Api()
        Dim baseFolder As String = AppDomain.CurrentDomain.BaseDirectory
        ' When a port is given, the config folder is copied to a temp folder and only the copy's
        ' territory.xml is edited, so the installed files are not changed. CopyDirectory
        ' overwrites the copy on each run.
        If args.Length > 1 Then
            ' Our own copy of the configuration, pointed at the server's port
            Dim copy As String = IO.Path.Combine(IO.Path.GetTempPath(), "eClaimsExample")
            My.Computer.FileSystem.CopyDirectory(IO.Path.Combine(baseFolder, "config"), IO.Path.Combine(copy, "config"), True)
            Dim territory As String = IO.Path.Combine(copy, "config", "territory.xml")
            ' The port is changed by plain text replacement: args(1) = "9000" turns every ":8088/"
            ' into ":9000/". A file that has no ":8088/" is written back unchanged.
            IO.File.WriteAllText(territory, IO.File.ReadAllText(territory).Replace(":8088/", ":" & args(1) & "/"))
            baseFolder = copy
        End If
        ' This must come after the copy above, so that init reads the edited configuration.
        api.setBaseFolder(baseFolder)
        api.init("EHR", "CLAIMS")
        Console.WriteLine("status " & api.getStatus() & " " & api.getStatusDesc())

        ' Build a request
        api.createRequest("FICR_IN600102")
        api.setValue("MESSAGE_ID", Guid.NewGuid().ToString())
        api.setValue("RECEIVER_ADDRESS", "http://127.0.0.1/ehr")
        api.setValue("RECEIVER_ID", "2.16.840.1.113883.19.1")
        api.setValue("SENDER_ADDRESS", "http://127.0.0.1/clinic")
        ' The sender id falls back to "clinic" when no user argument is given.
        api.setValue("SENDER_ID", If(args.Length > 2, args(2), "clinic"))
        ' Two claims are built, each with one ITEM section nested inside it. Sections are closed
        ' in the reverse order they were opened: ITEM first, then CLAIM.
        For Each claim As String() In {New String() {"C-1", "120.00", "A1"}, New String() {"C-2", "80.50", "B2"}}
            api.addSection("CLAIM")
            api.setValue("CLAIM_ID", claim(0))
            api.setValue("AMOUNT", claim(1))
            api.setValue("SERVICE_FROM", "20261201")
            api.addSection("ITEM")
            api.setValue("ITEM_CODE", claim(2))
            api.setValue("QUANTITY", "1")
            api.endSection("ITEM")
            api.endSection("CLAIM")
        Next
        api.setAllValues("CREATION_TIME", Now.ToString("yyyyMMddHHmmss"))
        api.addSectionXml("REASON", "<reasonOf><note value='routine'/></reasonOf>")
        Dim timing As New Timing()
        api.addSectionNode("EFFECTIVE_TIME", timing.createDateRange("20261201", "20261215"))
        ' Only the file name part goes in the first argument, and the full path goes in the last.
        ' For example, "C:\docs\a.pdf" gives "a.pdf" and "C:\docs\a.pdf".
        If args.Length > 0 Then api.addFileAttachment(IO.Path.GetFileName(args(0)), "attachment", args(0))
        api.finalizeRequest()
        ' This string is kept and sent unchanged at the send step.
        Dim request As String = api.getRequest()
        Console.WriteLine("request " & request)

        ' Queue
        api.enableQueuing("clinic", "secret", "")
        api.put("<first/>", "PUT")
        api.put("<second/>", "PUT")
        Console.WriteLine("pulled " & api.pull())
        Console.WriteLine("pulled " & api.pull())
        api.discardQueue()
        Console.WriteLine("last error " & api.getLastError())
        ' With fewer than four arguments the program stops here, because the send and poll steps
        ' index args(2) and args(3).
        If args.Length < 4 Then Return 0

        ' Send
        api.setServer("EHR")
        api.setUserCredentials(args(2), args(3), "doctor")
        api.addXmlToHeader("ehr", "http://dordelio.com/PNP-1.0.xsd", "facility", "clinic-1")
        api.setLanguage("fr")
        api.setMessageId("example-1")
        ' The request built and read earlier is sent as it is, so values set after getRequest are
        ' not part of it.
        Console.WriteLine("send " & api.send(request))
        Dim response As String = api.getResponse()
        Console.WriteLine("response " & response)

        ' Read the reply
        api.loadResponse(response)
        Console.WriteLine("type " & api.getCurrentType() & ", message " & api.getValue("MSG_ID"))
        Console.WriteLine("acknowledgement " & api.getValueAsXml("ACKNOWLEDGEMENT"))
        While api.hasNextSection("CLAIM")
            Console.WriteLine("claim " & api.getValue("CLAIM_ID") & " amount " & api.getValue("AMOUNT"))
            ' Only one ITEM per claim is opened and closed here, so each claim prints at most its
            ' first item.
            If api.hasNextSection("ITEM") Then
                Console.WriteLine("  first item " & api.getValue("ITEM_CODE"))
                api.endSection("ITEM")
            End If
        End While
        While api.hasRecursiveSection("ALL_ITEMS")
            Console.WriteLine("item " & api.getValue("ITEM_CODE"))
        End While
        While api.hasNextValue("CLAIM_ID")
            Console.WriteLine("claim id " & api.getNextValue("CLAIM_ID"))
        End While

        ' Poll
        Dim polling As New Polling()
        polling.init(api, Nothing, "EHR", "CLAIMS")
        polling.enablePolling(args(2), "doctor")
        ' A new request is started on the same Api object after the reply has been read.
        api.createRequest("PollRequest")
        api.setValue("CREATE_TM", Now.ToString("yyyyMMddHHmmss"))
        api.setValue("MSG_ID", "1")
        api.setValue("SEND_APPL_ID", args(2))
        api.setValue("PRVSEND_APPL_ID", "clinic-org")
        api.setValue("ATTENTION", "claims")
        Console.WriteLine("poll " & polling.poll(api.getRequest()))
        ' hasPollResponse returns a number, and the loop keeps reading responses while it is 1.
        While polling.hasPollResponse() = 1
            Console.WriteLine("poll response " & polling.getPollResponse())
        End While
        Return 0
    End Function

End Module
