Imports System.Xml
Imports System.IO

''' <summary>
''' These GUIDs must stay equal to ClassId, InterfaceId and EventsId below, because COM clients bind
''' to the registered IDs and changing them breaks existing callers.
''' </summary>
<ComClass("89646992-e712-4609-9f47-b5ef7f37d441", "c349b418-6adc-421f-a27e-c898d084d0f1", "4401b321-9881-497c-b963-dcf2d6bb8bfe")>
Public Class Polling : Implements IPolling

    '
    ' Member variables
    '
    Private m_api As Api
    Private m_initialized As Boolean = False
    Private m_enabled As Boolean = False

    ''' <summary>
    ''' This is a relative path, so GetFullPath and MkDir resolve it against the process's current
    ''' directory.
    ''' </summary>
    Private API_DEF_POLL_FOLDER As String = "data/polling/"
    Private API_DEF_POLL_FILE As String = "polling.txt"
    Private m_folder As String = Nothing

    '
    ' Polling results are saved in a custom file, since using the Registry is not secure and not practical in
    ' multi-user application server configurations.
    '
    '   --- In-memory state variables - must be set in all Api instances ---
    Private m_PollResultsFileNum As Integer
    Private m_sPollResultsFile As String
    Private m_sCrtPollResultsFile As String
    Private m_bInGetResponses As Boolean

    '     -- the following variables are STATELESS can be recovered from  XML on the client --
    Private gsCreateTM As String
    Private gsProviderID As String
    Private gsPollMsgID As String

    '   --- properties of the polling connection that must be set before each PollNext request
    Private gnNextMsgID As Integer
    Private gsApplID As String
    Private glistAttn As XmlNodeList      '// the attentionLine nodes that must be sent with every PollNext message

    ' XML processed for any poll request: the HL7 document that the Api's messaging builds and loads
    Private m_xmldoc As HL7Document

    Public Const ClassId As String = "89646992-e712-4609-9f47-b5ef7f37d441"
    Public Const InterfaceId As String = "c349b418-6adc-421f-a27e-c898d084d0f1"
    Public Const EventsId As String = "4401b321-9881-497c-b963-dcf2d6bb8bfe"

    '*****************************************************************************************
    '* Generic init method.
    '* Returns 0L = success
    '*
    Public Function init(ByRef api As Api, _
                         ByVal strApiCfgFile As String, _
                         ByVal territory As String, _
                         ByVal domain As String) As Long Implements IPolling.init

        ' enablePolling refuses to run until this flag is set, so init must come first.
        m_api = api
        m_xmldoc = api.getMessagingImpl().getXmlDocument()
        m_initialized = True

        init = 0L

    End Function

    '*****************************************************************************************
    '*
    '* Configures this component for the calling application.  Must be called by every client
    '* immediately after creating the Polling instance.  Performs some initializations and also
    '* setup the polling results temporary file.
    '* Returns 0 = success;
    '*         <0 = error
    '*
    Public Function enablePolling(userName As String,
                                   role As String) As Long Implements IPolling.enablePolling

        m_api.getLogger.logInfo("enablePolling")

        If Not m_initialized Then
            enablePolling = m_api.setLastError(RxError.ERR_INIT_POLLING, "enablePolling: Failed to initialize the Polling component.")
            Exit Function
        End If

        ' The folder is built from a caller-supplied user name, so it is accepted only if it
        ' resolves inside the polling folder; a name such as "..\x" is rejected.
        Dim sFolder As String = API_DEF_POLL_FOLDER & userName & "/"
        If Not isInsidePollFolder(sFolder) Then
            enablePolling = m_api.setLastError(RxError.ERR_FOLDER, "enablePolling: Failed to create user data folder: invalid user name.")
            Exit Function
        End If

        ' m_folder is set only after the check passes, so a rejected name leaves any earlier
        ' folder in place.
        m_folder = sFolder

        m_sPollResultsFile = m_folder & API_DEF_POLL_FILE

        '// Get an available file number
        m_PollResultsFileNum = FreeFile()

        '// Try to create a data folder for this client if one does not exist
        Try
            ' GetAttr throws when the path does not exist; the Catch uses that to create the
            ' folder.
            GetAttr(m_folder)
        Catch ex As Exception
            Try
                MkDir(m_folder)
                m_api.getLogger.logInfo("Polling:enablePolling: data folder for user " & userName & " created.")
            Catch ex1 As Exception
                enablePolling = m_api.setLastError(RxError.ERR_FOLDER, "enablePolling: Failed to create user data folder: error=" & ex1.Message)
                Exit Function
            End Try
        End Try

        m_enabled = True

    End Function

    '/**
    ' * Client submits a request for execution by the server. Either a PollRequest or a PollNext should be sent the
    ' * first time this method is invoked from a particular session.
    ' *
    ' * @param sPollRequest XML message(PollRequest, Level 3 msgs) to execute
    ' * @return 0 if successful.
    ' ** OR negative integer representing the last error code
    ' */
    '
    Public Function poll(sPollRequest As String) As Long Implements IPolling.poll
        m_api.getLogger.logInfo("poll")

        If Not m_enabled Then
            Return m_api.setLastError(RxError.ERR_POLLING_DISABLED, "poll: Polling was no enabled.")
        End If

        Dim lResult As Long = -1
        Dim sMsg, sRequest As String
        Dim bFileOpened As Boolean
        Dim bMoreToSend As Boolean
        Dim sErr As String

        m_api.getErrorHandler().clearLastError()
        ' A new poll restarts reading of the results list, so the next hasPollResponse reopens it
        ' from the first line.
        m_bInGetResponses = False

        If savePollingValues() <> 0 Then
            Return m_api.setLastError(RxError.ERR_POLL_SET, "poll: Failed to save fields from the poll request message.")
        End If

        On Error GoTo errHandler

        ' A non-numeric MSG_ID throws here and goes to errHandler. buildPollNext increments this
        ' value before each request, so MSG_ID "1000" gives PollNext ids 1001, 1002, and so on.
        gnNextMsgID = CInt(gsPollMsgID)

        sRequest = sPollRequest
        bFileOpened = False
        bMoreToSend = True
        sErr = ""
        While (bMoreToSend)

            lResult = m_api.send(sRequest)
            If lResult = 0 Then lResult = m_api.loadResponse(m_api.getResponse())

            If lResult <> 0 Then
                poll = m_api.setLastError(RxError.ERR_COMM, "poll: Communication/SOAP failure. | " & m_api.getLastError())
                bMoreToSend = False

            ElseIf isNACK(sErr) Then
                poll = m_api.setLastError(RxError.ERR_POLL_SYS, "poll: Received NACK during polling. " & sErr)
                bMoreToSend = False

            Else
                '// we have data in the system, process/save it
                If Not bFileOpened Then  ' first time open file and empty it (ensuring the file is valid)
                    If cleanUpPollResultFile() <> 0 Then
                        poll = m_api.setLastError(RxError.ERR_POLL_FILE, "poll: Failed to open the polling results file.")
                        bMoreToSend = False
                    End If
                End If

                If bMoreToSend Then
                    If isNoMsgInQueue() Then
                        poll = 0  '// Polling successful
                        bMoreToSend = False  '// all msgs extracted from MSGQ at server side
                    Else
                        ' bFileOpened becomes True only after a response is written, and from then
                        ' on it stops the cleanup from running again in later passes.
                        bFileOpened = savePollResults()
                        If Not bFileOpened Then
                            poll = m_api.setLastError(RxError.ERR_POLL_SAVE, "poll: Failed to save poll results.")
                            bMoreToSend = False
                        End If

                        If bMoreToSend Then
                            ' An empty current type is treated as a failure, and the API's own
                            ' last error text is passed through.
                            If m_api.getCurrentType() <> "" Then
                                sMsg = m_api.getValue("MSG_ID")
                                '// Build a  PollNext msg using the MSG_ID from the response
                                sRequest = buildPollNext(sMsg)
                                If "" = sRequest Then
                                    poll = m_api.setLastError(RxError.ERR_POLL_NEXT, "poll: Failed to build PollNext request message.")
                                    bMoreToSend = False
                                End If
                            Else
                                poll = m_api.setLastError(RxError.ERR_MSG_TYPE_NOT_FOUND, "poll: " & m_api.getLastError())
                                bMoreToSend = False
                            End If
                        End If
                    End If
                End If
            End If '// code above executed when message was sent and no errors
        End While

        ' Once at least one response is saved, the loop's error code is negated to signal partial
        ' success. For example, -103 becomes 103, while 0 stays 0 and negative codes mean nothing
        ' was saved.
        If bFileOpened Then
            If 0 <> m_api.getErrorHandler.getLastErrorNum() Then
                m_api.getErrorHandler().setLastErrorDesc("poll: Some results were successfully saved. " & m_api.getErrorHandler.getLastErrorDesc)
            End If
            poll = -poll
        End If
        ' Closes the results file also when the first reply said the server queue is empty.
        FileClose(m_PollResultsFileNum)
        ' The errors set above also set Err, so it is cleared for the return value to be kept.
        Err.Clear()
' The normal path also falls through to this label; Err.Number is 0 there, so the return value is
' kept. A runtime error has a positive number, which is returned negated as an error.
errHandler:
        If Err.Number <> 0 Then
            poll = m_api.setLastError(-Math.Abs(Err.Number), Err.Description)
        End If
    End Function

    '//
    '// DESC: This method is called repeatedly by the client until it return 0, each time it returns 1 the method
    '//       getPollResponse() should be called immediately by the client to retrieve one of the successful messages
    '//       resulted from executing poll() or pollNext() for this session. After each successful call to getPollResponses()
    '//       the next should follow until it fails.
    '//       The client MUST call getPollRessponses() until it retuns 0 and before calling pollNext() again.
    '// OUTPUT: 1 - more responses are available during this polling session
    '// 0 - all responses received in this session
    '// negative value - error.
    '//
    Public Function hasPollResponse() As Long Implements IPolling.hasPollResponse
        m_api.getLogger.logInfo("hasPollResponse")

        If Not m_enabled Then
            Return m_api.setLastError(RxError.ERR_POLLING_DISABLED, "poll: Polling was no enabled.")
        End If

        On Error GoTo errHandler

        ' The first call after poll opens the list of saved response paths. Each later call reads
        ' one path for getPollResponse.
        If Not m_bInGetResponses Then
            m_bInGetResponses = True
            FileOpen(m_PollResultsFileNum, m_sPollResultsFile, OpenMode.Input)
        ElseIf m_sCrtPollResultsFile = "" Then
            GoTo errHandler  ' the list was read to its end and closed below; it stays there until the next poll
        End If

        If Not EOF(m_PollResultsFileNum) Then
            m_sCrtPollResultsFile = LineInput(m_PollResultsFileNum)
            hasPollResponse = 1
        Else
            m_sCrtPollResultsFile = ""
            hasPollResponse = 0
            ' The list is closed once read to its end, so a later poll, from this or another
            ' Polling, can rewrite it.
            FileClose(m_PollResultsFileNum)
        End If
' This also runs on the normal path, with Err.Number 0.
errHandler:
        m_api.setLastError(Err.Number, Err.Description)
        If Err.Number <> 0 Then
            hasPollResponse = Err.Number
        End If
    End Function

    '//
    '// IN: none
    '// OUT: message - a resonse messasge resulted from the poll() or pollNext() request.
    '//
    Public Function getPollResponse() As String Implements IPolling.getPollResponse
        Dim smsg As String = ""

        m_api.getLogger.logInfo("getPollResponse")

        If Not m_enabled Then
            Return m_api.setLastError(RxError.ERR_POLLING_DISABLED, "poll: Polling was no enabled.")
        End If

        Try
            ' The path comes from the last hasPollResponse. After that returns 0 the path is
            ' empty, Load fails, and an empty string is returned with error -7.
            m_xmldoc.Load(m_sCrtPollResultsFile)
            smsg = m_xmldoc.InnerXml
        Catch ex As Exception
            Err.Number = RxError.ERR_LOAD_RESPONSE
            Err.Description = "getPollResponse: " & CStr(RxError.ERR_LOAD_RESPONSE)
        End Try

        m_api.setLastError(Err.Number, Err.Description)

        getPollResponse = smsg
    End Function


    ' Builds the next polling message and also resets all state information for pollNext.
    ' Input: lastResponseID - the current MSG_ID to be sent in next poll request to extract
    '        context-aware responses in different API sessions.
    '
    ' The function must add the <attentionLine> nodes that were initially extracted by savePollingValues,
    ' re-add them to thes PollNext message built here after calling api.createRequest (which recreates it).
    Private Function buildPollNext(sLastResponseID As String) As String

        Dim node As XmlNode
        Dim docElement As XmlElement

        ' The last error is cleared because, with Resume Next below, success is judged only by the
        ' error number at the end.
        m_api.getErrorHandler.clearLastError()

        ' The counter is incremented before building, so every PollNext carries a new MSG_ID.
        gnNextMsgID += 1

        On Error Resume Next

        m_api.createRequest("PollNext")
        m_api.setValue("CREATE_TM", gsCreateTM, False)
        m_api.setValue("MSG_ID", CStr(gnNextMsgID), False)
        m_api.setValue("SEND_APPL_ID", gsApplID, False)
        m_api.setValue("TARGET_MSG", sLastResponseID, False)

        ' Add the attention tags
        docElement = m_xmldoc.DocumentElement
        ' AppendChild moves each node into the current document element. A Nothing result stops
        ' the loop and marks the build as failed.
        For Each node In glistAttn
            node = docElement.AppendChild(node)
            If node Is Nothing Then
                m_api.setLastError(RxError.ERR_POLL_NEXT, "BuildPollNext: failed to restore attentionLine nodes.")
                Exit For
            End If
        Next

        m_api.setAllValues("PRVSEND_APPL_ID", gsProviderID, False)

        If 0 = m_api.getErrorHandler.getLastErrorNum Then


            buildPollNext = m_xmldoc.InnerXml
            '//--------DEBUGGING---------------
            If m_api.getLogger.getLevel > m_api.getLogger.LEVEL_ERROR Then
                ' When the log level is above 1, each PollNext overwrites this single debug copy.
                m_xmldoc.Save(RxUtils.getApiFolder() & "data/LastMsg.xml")
            End If
        Else : buildPollNext = ""
        End If

    End Function

    ' Returns true if the given folder resolves to a location within the polling data folder.
    Private Function isInsidePollFolder(sFolder As String) As Boolean
        Try
            Dim sBase As String = Path.GetFullPath(API_DEF_POLL_FOLDER)
            ' The trailing separator stops a sibling such as "data\pollingX" from matching the
            ' "data\polling" prefix.
            If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                sBase &= Path.DirectorySeparatorChar
            End If
            Dim sFull As String = Path.GetFullPath(sFolder)
            ' The comparison ignores case. An empty user name resolves to the base folder itself
            ' and passes.
            Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function cleanUpPollResultFile() As Long
        On Error Resume Next

        cleanUpPollResultFile = 0
        '
        ' Empty the file only if not in debug - that way we can look at the contents upon error.
        '
        If m_api.getLogger.getLevel <> m_api.getLogger.LEVEL_DEBUG Then
            FileOpen(m_PollResultsFileNum, m_sPollResultsFile, OpenMode.Input)
            ' A missing list file, as on the first poll, just skips the deletion step.
            If Err.Number = 0 Then
                While (Not EOF(m_PollResultsFileNum))
                    Dim sFileName As String = LineInput(m_PollResultsFileNum)
                    Kill(sFileName)
                End While

                FileClose(m_PollResultsFileNum)
            End If
            ' Errors from reading or deleting old files are cleared so that only the
            ' open-for-write below decides success.
            Err.Clear()
        End If

        ' OPEN file for write, truncating
        FileOpen(m_PollResultsFileNum, m_sPollResultsFile, OpenMode.Output)
        If Err.Number <> 0 Then
            cleanUpPollResultFile = Err.Number
            m_api.setLastError(Err.Number, Err.Description)
        End If
    End Function

    '
    ' DESC: Parses the XML result in the m_xmldoc after sending the PollRequest or PollNext.
    '       Returns true if the response reports that no more messages are queued
    '       at the server side; false otherwise.
    '
    Private Function isNoMsgInQueue() As Boolean
        Dim attr As XmlAttribute

        isNoMsgInQueue = False
        ' Any error in the lookup leaves the result False, so the response is handled as a message
        ' and saved.
        On Error Resume Next

        attr = m_xmldoc.SelectSingleNode("//prefix0:MCCI_MT100300.Message/prefix0:interactionId/@extension")

        If Not attr Is Nothing Then
            ' This interaction id in the response means the server queue is empty.
            If "MCCI_IN100005" = attr.Value Then
                isNoMsgInQueue = True
            End If
        End If

    End Function

    ' Extract polling context values from the API state.
    '
    ' After calling send the initial polling request, there should be states attentionLine messages in
    '  the API instance XML. Save those to store for subsequent PollNext requests.
    '
    ' Errors: rerturns API error, or -101 for a value that is empty
    Private Function savePollingValues() As Long

        '// Get values that are required for subsequent PollNext request
        gsCreateTM = m_api.getValue("CREATE_TM")
        ' Each value is required in turn, and the first empty or failed one stops the extraction.
        If "" = gsCreateTM Or 0 <> m_api.getErrorHandler.getLastErrorNum Then
            savePollingValues = If(m_api.getErrorHandler.getLastErrorNum <> 0, CLng(m_api.getErrorHandler.getLastErrorNum), RxError.ERR_POLL_SET)
            Exit Function

        End If

        gsProviderID = m_api.getValue("PRVSEND_APPL_ID")
        If "" = gsProviderID Or 0 <> m_api.getErrorHandler.getLastErrorNum Then
            savePollingValues = If(m_api.getErrorHandler.getLastErrorNum <> 0, CLng(m_api.getErrorHandler.getLastErrorNum), RxError.ERR_POLL_SET)
            Exit Function

        End If

        gsPollMsgID = m_api.getValue("MSG_ID")
        If "" = gsPollMsgID Or 0 <> m_api.getErrorHandler.getLastErrorNum Then
            savePollingValues = If(m_api.getErrorHandler.getLastErrorNum <> 0, CLng(m_api.getErrorHandler.getLastErrorNum), RxError.ERR_POLL_SET)
            Exit Function

        End If

        gsApplID = m_api.getValue("SEND_APPL_ID")
        If "" = gsApplID Or 0 <> m_api.getErrorHandler.getLastErrorNum Then
            savePollingValues = If(m_api.getErrorHandler.getLastErrorNum <> 0, CLng(m_api.getErrorHandler.getLastErrorNum), RxError.ERR_POLL_SET)
            Exit Function
        End If

        glistAttn = m_xmldoc.SelectNodes("//MCCI_MT100100.Message/attentionLine")

        If glistAttn Is Nothing Then
            m_api.getLogger.logInfo("SavePollingValues: failed to save <attentionLine> nodes.")
            savePollingValues = RxError.ERR_POLL_SET
        Else
            m_api.getLogger.logInfo("SavePollingValues: saved " + CStr(glistAttn.Count) + " <attentionLine> nodes.")
            savePollingValues = 0
        End If
    End Function

    '
    ' DESC: Checks if the XML response has a NACK.
    ' OUTPUT: Function returns true if a NACK was found; false otherwise.  if function returns
    '           true, the pass-in String is also set - default text in case no <ackText> node found.
    '
    Private Function isNACK(ByRef sErr As String) As Boolean
        Dim xAck As XmlAttribute

        isNACK = False

        On Error Resume Next

        xAck = m_xmldoc.SelectSingleNode("//prefix0:MCCI_MT000300.Message/prefix0:acknowledgement/prefix0:typeCode/@code")
        If Not xAck Is Nothing Then
            ' Only AR and AE count as NACK. Any other code, or no code at all, lets the response
            ' be processed.
            If xAck.Value = "AR" Then
                isNACK = True
                sErr = "AR: please check UserID, password etc."
            ElseIf xAck.Value = "AE" Then
                isNACK = True
                xAck = m_xmldoc.SelectSingleNode("//prefix0:MCCI_MT000300.Message/prefix0:acknowledgement/prefix0:acknowledgementAnnotation/prefix0:text/prefix0:reference/@value")
                If Not xAck Is Nothing Then
                    sErr = xAck.Value
                Else
                    ' An AE response without reference text still counts as a NACK, with an empty
                    ' message.
                    sErr = ""
                End If
            End If
        End If

    End Function

    '// Save the polling results in a file that will be delivered to the client upon request
    Private Function savePollResults() As Boolean
        savePollResults = False
        '// Store the response as a XML file in the pre-defined folder.  Use a unique file
        '// name for it.
        Try
            Dim tempFile As String
            ' A new GUID gives a unique name; the response is saved under the user folder with
            ' that name.
            tempFile = m_folder & Guid.NewGuid().ToString("N") & ".tmp"

            m_xmldoc.Save(tempFile)
            ' The list holds one path per line, and hasPollResponse hands them back in this order.
            PrintLine(m_PollResultsFileNum, tempFile)
            savePollResults = True
        Catch ex As Exception
            m_api.setLastError(RxError.ERR_POLL_GEN_FILE, "put: Saving polling result data failed with error: " & Err.Number & ", " & Err.Description)
        End Try
    End Function

End Class
