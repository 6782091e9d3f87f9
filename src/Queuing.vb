Imports System.Xml
Imports System.IO

<ComClass(Queuing.ClassId, Queuing.InterfaceId, Queuing.EventsId)>
Public Class Queuing
	Implements IQueuing

	''' <summary>
	''' Relative path, resolved against the current directory; enableQueuing adds one subfolder per
	''' user.
	''' </summary>
	Private API_DEF_QUEUE_FOLDER As String = "data/queue/"

	Private m_api As Api
	Private m_initialized As Boolean = False
	Private m_enabled As Boolean = False
	Private sKey As String = Nothing
	Private m_folder As String = Nothing
	Private DEFAULT_TTL As String = "30000" ' =8.3 hours

	''' <summary>
	''' TTLs are kept as strings of seconds because put writes them into file names and pull parses
	''' them back. ZERO's 0 makes pull delete a message unread once its age in seconds exceeds 0.
	''' </summary>
	Private m_nTtlZero As String = 0
	Private m_nTtlGet As String = DEFAULT_TTL
	Private m_nTtlPut As String = DEFAULT_TTL
	Private m_nTtlList As String = DEFAULT_TTL

	Public Const ClassId As String = "07c59438-d396-4faa-9c9c-74a240c56bdb"
	Public Const InterfaceId As String = "2effc80c-e129-4937-bef1-e81888a56d49"
	Public Const EventsId As String = "2bdac6df-6479-4ec7-82a4-208b679a555f"

	Function init(ByRef api As Api, ByVal strApiCfgFile As String) As Long Implements IQueuing.init
		Dim xmlCfg As XmlDocument
		m_api = api
		xmlCfg = New XmlDocument()
		Try
			xmlCfg.Load(strApiCfgFile)
		Catch e As Exception
			init = m_api.setLastError(RxError.ERR_LOAD_API_CONFIG, "Initialize queuing: Failed to open API config file " & strApiCfgFile)
			Return init
		End Try
		Try
			' A missing attribute makes SelectSingleNode return Nothing and .Value throw.
			' Attributes read before it keep their config values: with GET present and PUT
			' missing, GET comes from the file while PUT and LIST keep DEFAULT_TTL. init still
			' returns 0.
			m_nTtlGet = xmlCfg.SelectSingleNode("//CONFIG/COMMON/QUEUE/TTL/@GET").Value
			m_nTtlPut = xmlCfg.SelectSingleNode("//CONFIG/COMMON/QUEUE/TTL/@PUT").Value
			m_nTtlList = xmlCfg.SelectSingleNode("//CONFIG/COMMON/QUEUE/TTL/@LIST").Value
		Catch e As Exception
			m_api.getLogger().logWarning("Queuing:init: failed to read TTL settings for GET, PUT, LIST types; using the default value of 10000 seconds.")
		End Try
		m_initialized = True
		init = 0
	End Function

	Function enableQueuing(ByVal userName As String, ByVal pswd As String, ByVal role As String) As Long Implements IQueuing.enableQueuing
		If (userName Is Nothing) OrElse (userName.Trim() = "") OrElse (pswd Is Nothing) OrElse (pswd.Trim() = "") Then
			enableQueuing = m_api.setLastError(RxError.ERR_ARG_EMPTY, "enableQueuing: Argument cannot be empty.")
			Return enableQueuing
		End If
		m_api.getLogger().logInfo("enableQueuing")
		If Not m_initialized Then
			enableQueuing = m_api.setLastError(RxError.ERR_INIT_QUEUING, "enableQueuing: Failed to initialize the Queuing component.")
			Return enableQueuing
		End If
		' The key depends on the password alone, so queued messages decrypt only after enabling
		' again with the same password.
		sKey = RxCrypto.GenerateKey(pswd)

		enableQueuing = 0
		m_api.getErrorHandler.clearLastError()

		m_folder = API_DEF_QUEUE_FOLDER & userName & "/"
		Try
			' GetAttr throws when the folder does not exist, which sends control to the branch
			' that creates it; m_enabled stays False if creation also fails.
			GetAttr(m_folder)
			m_enabled = True
		Catch e As Exception
			Try
				MkDir(m_folder)
				m_api.getLogger.logInfo("enableQueuing: created data folder for user " & userName)
				m_enabled = True
			Catch e2 As Exception
				enableQueuing = m_api.setLastError(RxError.ERR_FOLDER, "enableQueuing: Failed to create user data folder: error=" & e2.Message)
			End Try
		End Try
	End Function

	Function put(ByVal msg As String, ByVal ttlType As String) As Long Implements IQueuing.put
		m_api.getLogger().logInfo("put")
		If Not m_enabled Then
			put = m_api.setLastError(RxError.ERR_QUEUING_DISABLED, "put: Queuing was no enabled.")
			Return put
		End If
		put = 0
		Dim strTempFile As String
		Dim strEncMsg As String
		Dim strFullPath As String
		Try
			strEncMsg = RxCrypto.EncryptString(msg, Me.sKey)
			' The file name is the GUID as 32 hex digits, then @ and the TTL, then .tmp. The N
			' format has no dots, so Replace changes only the extension dot; a 30000-second TTL
			' gives a name ending in @30000.tmp.
			strTempFile = Guid.NewGuid().ToString("N") & ".tmp"
			strTempFile = strTempFile.Replace(".", "@" & Me.getTTL(ttlType) & ".")
			strFullPath = m_folder & strTempFile
			Dim iLogicFile As Integer = FreeFile()
			FileOpen(iLogicFile, strFullPath, OpenMode.Output)
			Print(iLogicFile, strEncMsg)
			FileClose(iLogicFile)
		Catch e As Exception
			put = m_api.setLastError(RxError.ERR_QUEUING, "put: Failed to save message to queue: error=" & Err.Number & ", " & Err.Description)
		End Try
	End Function

	Function pull() As String Implements IQueuing.pull
		m_api.getLogger().logInfo("pull")
		If Not m_enabled Then
			m_api.setLastError(RxError.ERR_QUEUING_DISABLED, "pull: Queuing was no enabled.")
			Return Nothing
		End If
		Dim oneMsg As String = Nothing

		Dim oDir As New DirectoryInfo(m_folder)
		' Files are taken in FileTimestampComparer order. Each pass either deletes an expired
		' file, or reads, decrypts and deletes it, and the loop stops at the first text starting
		' with <. Non-XML text is discarded after its file is gone, and Nothing is returned if no
		' file qualifies.
		Dim afiles As FileInfo() = oDir.GetFiles("*.tmp")
		System.Array.Sort(afiles, New FileTimestampComparer)
		m_api.getLogger.logDebug("pull: found " & afiles.Length & " messages in the queue")
		Dim oneFile As FileInfo
		Dim sFullPath As String
		For Each oneFile In afiles
			sFullPath = oneFile.FullName
			Try
				Dim iFrom = oneFile.Name.LastIndexOf("@")
				Dim iTo = oneFile.Name.LastIndexOf(".")

				' Takes the text between the last @ and the last dot, so a name ending in
				' @30000.tmp gives 30000. If that text is not an integer, the parse throws and the
				' outer catch leaves the file on disk.
				Dim timeToLive = Integer.Parse(oneFile.Name.Substring(iFrom + 1, iTo - iFrom - 1))

				' Age is counted in seconds from the file's creation time to now.
				If (DateDiff(DateInterval.Second, oneFile.CreationTime, Now) > timeToLive) Then
					m_api.getLogger.logDebug("pull: deleting file " & sFullPath)
					Kill(sFullPath)
					Continue For
				End If

				Dim iLogicFile As Integer = FreeFile()
				Try
					FileOpen(iLogicFile, sFullPath, OpenMode.Input)
					oneMsg = RxCrypto.DecryptString(InputString(iLogicFile, LOF(iLogicFile)), sKey)
					FileClose(iLogicFile)
					m_api.getLogger.logDebug("pull: deleting file " & sFullPath)
					Kill(sFullPath)
				Catch er As Exception
					FileClose(iLogicFile)
					m_api.setLastError(RxError.ERR_QUEUING_READ, "pull: Failed to read queued message: error=" & er.Message)
				End Try
				If oneMsg.StartsWith("<") Then
					Exit For
				Else
					m_api.getLogger.logDebug("pull: after decryption, the message is not XML: " & sFullPath)
					oneMsg = Nothing
				End If
			Catch e As Exception
				m_api.setLastError(RxError.ERR_QUEUING_READ, "pull: Failed to read queued message: error=" & e.Message)
			End Try
		Next

		pull = oneMsg
	End Function

	Function discardQueue() As Long Implements IQueuing.discardQueue
		m_api.getLogger().logInfo("discardQueue")
		If Not m_enabled Then
			discardQueue = m_api.setLastError(RxError.ERR_QUEUING_DISABLED, "discardQueue: Queuing was no enabled.")
			Return discardQueue
		End If
		' Deletes every queued message, unexpired ones included.
		Dim dir As New DirectoryInfo(m_folder)
		Err.Clear()
		dir.Delete(True)
		' The queue goes on, empty.
		dir.Create()
		discardQueue = 0
		If Err.Number <> 0 Then
			discardQueue = m_api.setLastError(Err.Number, Err.Description)
		End If
	End Function

	''' <summary>
	''' Key and folder are kept, but put, pull and discardQueue refuse to run until enableQueuing
	''' sets m_enabled again.
	''' </summary>
	Function disableQueuing() As Long Implements IQueuing.disableQueuing
		m_api.getLogger().logInfo("disableQueuing")
		' The queued messages stay for the next enableQueuing.
		m_enabled = False
		disableQueuing = 0
	End Function

	Private Function getTTL(ByVal strType As String) As String
		' Matching ignores case; any type other than GET, PUT, LIST or ZERO gets DEFAULT_TTL.
		strType = strType.ToUpper
		If (strType = "GET") Then
			Return m_nTtlGet
		ElseIf (strType = "PUT") Then
			Return m_nTtlPut
		ElseIf (strType = "LIST") Then
			Return m_nTtlList
		ElseIf (strType = "ZERO") Then
			Return m_nTtlZero
		End If
		Return DEFAULT_TTL
	End Function
End Class
