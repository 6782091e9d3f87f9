Option Explicit On
Imports System
Imports System.Xml
Imports System.Collections
Imports System.Runtime.InteropServices

''' <summary>
''' The three GUIDs are the COM class, interface and events IDs. They must match the constants
''' below, and changing them breaks clients registered against the old IDs.
''' </summary>
<ComClass("ecc2577c-bf3c-45fc-8521-82c3d1bdf8d6", "64eef3a3-a26c-447c-9e49-aa5778aff36c", "8ec1ee24-7bfe-4f18-80e4-327283aeb2d3")>
Public Class Api
    Implements IApi

    ''' <summary>
    ''' These must stay identical to the values in the ComClass attribute above.
    ''' </summary>
    Public Const ClassId As String = "ecc2577c-bf3c-45fc-8521-82c3d1bdf8d6"
    Public Const InterfaceId As String = "64eef3a3-a26c-447c-9e49-aa5778aff36c"
    Public Const EventsId As String = "8ec1ee24-7bfe-4f18-80e4-327283aeb2d3"

    ''' <summary>
    ''' Each flag is a separate bit so that getStatus can Or them together; 15 = 1 Or 2 Or 4 Or 8
    ''' means all four components exist.
    ''' </summary>
    Public LOGGING_OK As Integer = 1
    Public MESSAGING_OK As Integer = 2
    Public TRANSMITTER_OK As Integer = 4
    Public QUEUING_OK As Integer = 8
    Public STATUS_OK As Integer = 15
    Private statusCodes As Hashtable

    ' the configuration path and file name
    Public Shared ReadOnly CONFIG_LOCATION As String =
            IO.Path.Combine("config", "eClaimsAPI.cfg")
    Dim m_initialized As Boolean = False

    Dim m_implMessaging As IMessaging = Nothing
    Dim m_implTransmitter As ITransmitter = Nothing
    Dim m_implLogger As ILogging = Nothing
    Dim m_implPolling As IPolling = Nothing
    Dim m_implQueuing As IQueuing = Nothing

    Dim API_DATA_PATH As String = "data"
    Dim API_CONFIG_FILE As String = "config/eClaimsApi.cfg"

    ' handles the retreival of error codes and messages
    Dim m_errHandler As New RxError

    Dim m_territory As String
    Dim m_domain As String
    Dim m_lang As String = "en"
    Dim m_messageId As String = "NOT SET"
    Dim m_fromEndpointID As String = "NOT SET"
    Dim m_toEndpointID As String = "NOT_SET"
    Dim m_receiverNetAddr As String = "NOT_SET"
    Dim m_senderNetAddr As String = "NOT_SET"
    Dim m_checkForPreviousError As Boolean = True
    Dim m_interactionID As String = "NOT_SET"

    Public Sub New()
        statusCodes = New Hashtable
        ' Keys are boxed Integer values. getStatusDesc converts with CInt before the lookup,
        ' because a boxed Long 15 does not equal a boxed Integer 15 as a Hashtable key.
        statusCodes.Add(STATUS_OK, "OK")
        statusCodes.Add(LOGGING_OK, "LOGGING_OK")
        statusCodes.Add(MESSAGING_OK, "MESSAGING_OK")
        statusCodes.Add(TRANSMITTER_OK, "TRANSMITTER_OK")
        statusCodes.Add(QUEUING_OK, "QUEUING_OK")
    End Sub

    ' return last error description as string
    Function getLastError() As String Implements IApi.getLastError
        ' The clear comes next, so the description has to be taken first.
        Dim errDesc As String
        errDesc = m_errHandler.getLastErrorDesc()
        m_errHandler.clearLastError()
        Return errDesc
    End Function

    ' sets a root folder for other folders/files
    Function setBaseFolder(strBasePath As String) As Long Implements IApi.setBaseFolder
        ' In VB, Nothing = "" is True, so the second test alone also covers Nothing. Or evaluates
        ' both sides, which does no harm here because neither throws.
        If (strBasePath Is Nothing) Or (strBasePath = "") Then _
             Return setLastError(RxError.ERR_ARG_EMPTY, "setBaseFolder: " & RxError.ERR_ARG_EMPTY)
        RxUtils.setApiBaseFolder(strBasePath)
        Return 0
    End Function

    '--------------------------------------------------------
    ' Name: init
    ' Description: initialize the territory/menu structure
    '   param territory : as string : MUST BE SUPPLIED
    '   param domain : as string : MUST BE SUPPLIED
    '   param configFile : as string : if supplied, overrides
    '     the default configuration file
    '
    Function init(territory As String, domain As String, Optional configFile As String = Nothing) _
        As Long Implements IApi.init

        Dim node As XmlNode
        Dim strCfgFile As String = Nothing

        ' An earlier failed call leaves its number in Err; the result below must not take it.
        Err.Clear()
        If (territory Is Nothing) Or (territory = "") Then _
            Return setLastError(RxError.ERR_ARG_EMPTY, "init: " & RxError.ERR_ARG_EMPTY)
        If (domain Is Nothing) Or (domain = "") Then _
            Return setLastError(RxError.ERR_ARG_EMPTY, "init: " & RxError.ERR_ARG_EMPTY)

        ' Stored before the config file is read, so they stay set even if init fails later.
        m_territory = territory
        m_domain = domain

        ' get the config file and path
        ' this file contains the name of the assemblies or COM for each component
        If (configFile Is Nothing) Or (configFile = "") Then
            ' The default path is the API folder followed by config/eClaimsApi.cfg, joined by
            ' plain concatenation.
            strCfgFile = RxUtils.getApiFolder() & API_CONFIG_FILE
        Else
            strCfgFile = configFile
        End If

        ' READ XML CONFIG INTO NODE
        Dim xmlConfig As New XmlDocument
        Try
            ' A missing file and malformed XML both end in -13.
            xmlConfig.Load(strCfgFile)
        Catch ex As Exception
            Return setLastError(RxError.ERR_LOAD_API_CONFIG,
                            "Initialize: Failed to open API config file " & strCfgFile)
        End Try

        ' Only the element's presence counts, anywhere in the document; its content is ignored.
        ' Once this sets False, only setCheckForPreviousError turns the check back on.
        If xmlConfig.SelectSingleNode("//IGNORE_PREVIOUS_ERRORS") IsNot Nothing Then
            m_checkForPreviousError = False
        End If

        ' initialize the logging object
        Try
            ' The logger is created first so that failures in the later steps are logged by
            ' setLastError. A missing config entry leaves node as Nothing, and reading node.Value
            ' then throws inside this Try, so an absent entry gets the same code as a failed
            ' creation.
            node = xmlConfig.SelectSingleNode("//CONFIG/COMMON/LOG/MODULE/@COM")
            m_implLogger = CType(CreateObject(node.Value, ""), ILogging)
            If Not (m_implLogger Is Nothing) Then
                ' Each component receives this facade and the same config path; messaging and
                ' transmitter also get territory and domain.
                m_implLogger.init(Me, strCfgFile)
            End If
        Catch ex As Exception
            ' Returning here skips every later component, so m_initialized stays False and all
            ' building methods return the stored code.
            Return setLastError(RxError.ERR_CREATE_LOGGER, "Failed to instantiate the logger COM object.")
        End Try

        ' initialize the messaging object
        Try
            node = xmlConfig.SelectSingleNode("//CONFIG/COMMON/MESSAGING/MODULE/@COM")
            m_implMessaging = CType(CreateObject(node.Value, ""), IMessaging)
            If Not (m_implMessaging Is Nothing) Then
                m_implMessaging.init(Me, strCfgFile, territory, domain)
            End If
        Catch ex As Exception
            Return setLastError(RxError.ERR_CREATE_MESSAGING, "Failed to instantiate the messaging COM object.")
        End Try

        ' The flag is set once logging and messaging exist, before transmitter and queuing are
        ' tried. A failure in either later step therefore still leaves message building usable,
        ' because the building methods need only the messaging component.
        m_initialized = True

        ' initialize the transmitter object
        Try
            node = xmlConfig.SelectSingleNode("//CONFIG/COMMON/TRANSMITTER/MODULE/@COM")
            m_implTransmitter =
                    CType(CreateObject(node.Value, ""), ITransmitter)
            If Not (m_implTransmitter Is Nothing) Then
                m_implTransmitter.init(Me, strCfgFile, territory, domain)
            End If
        Catch ex As Exception
            ' Returning here skips queuing, but building is already enabled, so getStatus will
            ' lack TRANSMITTER_OK and QUEUING_OK.
            Return setLastError(RxError.ERR_CREATE_TRANSMITTER, "Failed to instantiate the transmitter COM object.")
        End Try

        '' initialize the queuing object
        Try
            node = xmlConfig.SelectSingleNode("//CONFIG/COMMON/QUEUE/MODULE/@COM")
            m_implQueuing =
                    CType(CreateObject(node.Value, ""), IQueuing)
            If Not (m_implQueuing Is Nothing) Then
                m_implQueuing.init(Me, strCfgFile)
            End If
        Catch ex As Exception
            Return setLastError(RxError.ERR_CREATE_QUEUING, "Failed to instantiate the queuing COM object.")
        End Try

        ' Records the current VB Err number and text as the last error and returns that number.
        ' When Err holds 0 this stores 0, which lets the previous-error checks in the building
        ' methods pass.
        Return setLastError(Err.Number, Err.Description)

    End Function

    ' ------------------------------------------------------------------------
    '       Summary: constructs a request message for the supplied name
    '       strMsgName  - name of the message to be constructed
    ' ------------------------------------------------------------------------
    Function createRequest(strMsgName As String) As Long Implements IApi.createRequest

        ' Unlike the other building methods, this has no previous-error check, so a new request
        ' can be started after a failed one. If init failed, this returns the code init stored,
        ' for example -34 when messaging could not be created.
        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("exit createRequest because API failed to initialize")
            End If
            Return m_errHandler.getLastErrorNum
        End If

        ' The transmitter is reset before the messaging side starts the new request, and then takes
        ' the interaction ID that the messaging side found for the name.
        If Not (m_implTransmitter Is Nothing) Then
            m_implTransmitter.prepareForNewRequest("empty")
        End If
        ' This relies on m_implMessaging being set whenever m_initialized is True.
        createRequest = m_implMessaging.createRequest(strMsgName)
        If Not (m_implTransmitter Is Nothing) Then m_implTransmitter.setInteractionID(m_implMessaging.getCurrentType())

    End Function

    ' ------------------------------------------------------------------------
    '       Summary: adds a section to the XML request message
    '       strSectionName  - name of the section to be added
    ' ------------------------------------------------------------------------
    Function addSection(strSectionName As String) As Long Implements IApi.addSection

        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("API failed to initialize")
            End If
            Return m_errHandler.getLastErrorNum
        ElseIf (m_checkForPreviousError) Then
            ' With the check on, any stored nonzero error blocks every later building call until
            ' the stored number returns to 0.
            If m_errHandler.getLastErrorNum <> 0 Then
                Dim err As Long = m_errHandler.getLastErrorNum
                If Not m_implLogger Is Nothing Then
                    m_implLogger.logInfo("exit addSection because of previous error")
                End If
                Return err
            End If
        End If

        Return m_implMessaging.addSection(strSectionName)

    End Function

    '--------------------------------------------------------
    ' Name: endSection
    ' Description: to mark the end of current section. 
    '   param sectionName as string: the name of the section.
    '-------------------------------------------------------- 
    Function endSection(sectionName As String) As Long Implements IApi.endSection

        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("exit endSection because API failed to initialize")
            End If
            Return m_errHandler.getLastErrorNum
        ElseIf (m_checkForPreviousError) Then
            If m_errHandler.getLastErrorNum <> 0 Then
                If Not m_implLogger Is Nothing Then
                    m_implLogger.logInfo("exit endSection because of previous error")
                End If
                Return m_errHandler.getLastErrorNum
            End If
        End If

        Return m_implMessaging.endSection(sectionName)

    End Function

    ' ------------------------------------------------------------------------
    '       Summary: adds an XML chunk to a section in the XML request message
    '       strSectionName  - name of the section to be added to
    '       strXmlValue - XML value to be added
    ' ------------------------------------------------------------------------
    Function addSectionXml(strSectionName As String, strXmlValue As String) As Long Implements IApi.addSectionXml

        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("API failed to initialize")
            End If
            Return m_errHandler.getLastErrorNum
        ElseIf (m_checkForPreviousError) Then
            If m_errHandler.getLastErrorNum <> 0 Then
                If Not m_implLogger Is Nothing Then
                    m_implLogger.logInfo("exit addSectionXml because of previous error")
                End If
                Return m_errHandler.getLastErrorNum
            End If
        End If

        Return m_implMessaging.addSectionXml(strSectionName, strXmlValue)

    End Function

    ' ------------------------------------------------------------------------
    '       Summary: adds a node in the request message
    '       If in a loop, the node is added to the innermost open section (regardless of the
    '	 requested section name). So, it's not recommended to use this function to add nodes to a 
    '	 section unless you are add an iteration with count 1.
    '       strSectionName  - is used to determine in which section to append the node
    '       newNode - node to be appended
    ' ------------------------------------------------------------------------
    Function addSectionNode(strSectionName As String, newNode As XmlNode) As Long Implements IApi.addSectionNode

        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("API failed to initialize")
            End If
            Return m_errHandler.getLastErrorNum
        ElseIf (m_checkForPreviousError) Then
            If m_errHandler.getLastErrorNum <> 0 Then
                Dim err As Long = m_errHandler.getLastErrorNum
                If Not m_implLogger Is Nothing Then
                    m_implLogger.logInfo("exit addSectionNode because of previous error")
                End If
                Return err
            End If
        End If

        Return m_implMessaging.addSectionNode(strSectionName, newNode)

    End Function

    ' ------------------------------------------------------------------------
    '       Summary: sets the associated value for the supplied variable
    '       if the variable name is not valid, it will be 
    '               skipped (no new region will be created for it)
    '       otherwise if it already exists, the value is simply overwritten
    '       if it does not exist yet, the next available is assigned to it
    '       strVarName  - name of the variable
    '       strVarValue - the value to be assigned
    '       bAppend     - optional argument to indicate 2 things:
    '       1) if strVarValue was set to empty or was not supplied, then bAppend
    '          indicates that the node's value must be appended to (true) or be replaced (false)
    '          if replaced, the node is considered empty
    '       2) if strVarValue was not supplied, bAppend is used to indicate input (true) or
    '          output (false) as the node to be obtaind from the current section
    ' ------------------------------------------------------------------------
    Function setValue(strVarName As String, strVarValue As String, Optional bAppend As Boolean = False) As Long Implements IApi.setValue

        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("API failed to initialize")
            End If
            Return m_errHandler.getLastErrorNum
        ElseIf (m_checkForPreviousError) Then
            If m_errHandler.getLastErrorNum <> 0 Then
                Dim err As Long = m_errHandler.getLastErrorNum
                If Not m_implLogger Is Nothing Then
                    m_implLogger.logInfo("exit setValue because of previous error")
                End If
                Return err
            End If
        End If

        Return m_implMessaging.setValue(strVarName, strVarValue, bAppend)

    End Function

    Function setAllValues(strVarName As String, strVarValue As String, Optional bAppend As Boolean = False) As Long Implements IApi.setAllValues

        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("API failed to initialize")
            End If
            Return m_errHandler.getLastErrorNum
        ElseIf (m_checkForPreviousError) Then
            If m_errHandler.getLastErrorNum <> 0 Then
                Dim err As Long = m_errHandler.getLastErrorNum
                If Not m_implLogger Is Nothing Then
                    m_implLogger.logInfo("exit setAllValues because of previous error")
                End If
                Return err
            End If
        End If

        Return m_implMessaging.setAllValues(strVarName, strVarValue, bAppend)

    End Function

    ' ------------------------------------------------------------------------
    '       Summary: saves the current request message in memory, so additional
    '       information can be added to the text/data file versions
    ' ------------------------------------------------------------------------
    Function finalizeRequest() As Long Implements IApi.finalizeRequest

        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("API failed to initialize")
            End If
            Return m_errHandler.getLastErrorNum
        ElseIf (m_checkForPreviousError) Then
            If m_errHandler.getLastErrorNum <> 0 Then
                Dim err As Long = m_errHandler.getLastErrorNum
                If Not m_implLogger Is Nothing Then
                    m_implLogger.logInfo("exit finalizeRequest because of previous error")
                End If
                Return err
            End If
        End If

        Return m_implMessaging.finalizeRequest()

    End Function

    ' ------------------------------------------------------------------------
    '       Summary: returns the built message in the format it was originally
    '               loaded from
    ' ------------------------------------------------------------------------
    Function getRequest() As String Implements IApi.getRequest

        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("API failed to initialize")
            End If
            ' In this String function the Long error number is converted to text, so an
            ' uninitialized API returns a string such as "-34". The other String getters below do
            ' the same.
            Return m_errHandler.getLastErrorNum
        End If

        Return m_implMessaging.getRequest()
    End Function

    '------------------------------------------------------------
    'SUMMARY: Sets the server or domain name associated
    '       with the current menu. Based on that will be either
    '       the URL for a SOAP site or the server/DB for SQL
    '
    '   strServerName : as string : the domain or server address
    '               to be associated with the current menu
    '   NOTE: if set at the message level, it will override the
    '       server set here at the menu level
    '---------------------------------------------------------------
    Function setServer(strServerName As String) As Long Implements IApi.setServer
        ' Transmitter calls need only the transmitter to exist and do not check the initialized
        ' flag, so they work even after init stopped at queuing.
        If Not (m_implTransmitter Is Nothing) Then
            Return m_implTransmitter.setServer(strServerName)
        End If
        Return setLastError(RxError.ERR_CREATE_TRANSMITTER, "Failed to instantiate the transmitter COM object.")
    End Function

    '------------------------------------------------------------
    'SUMMARY: builds and adds a name/value node to the message's SOAP
    '       header section
    '
    '   prefix :       string : the NodeName's prefix
    '   ns :           string : the namespace URI
    '   name :         string : the NodeName's local part
    '   innerXml :     string : the node's XML content
    '---------------------------------------------------------------
    Function addXmlToHeader(ByVal strPrefix As String, ByVal strNamespace As String,
                                    ByVal strName As String, ByVal innerXml As String) As Long Implements IApi.addXmlToHeader
        If Not (m_implTransmitter Is Nothing) Then
            Return m_implTransmitter.addXmlToHeader(strPrefix, strNamespace, strName, innerXml)
        End If
        Return setLastError(RxError.ERR_CREATE_TRANSMITTER, "Failed to instantiate the transmitter COM object.")
    End Function

    '------------------------------------------------------------
    'SUMMARY: builds and adds a name/value node to the message's SOAP
    '   header username node at index 0
    '
    '   userName :     string : the SOAP username value
    '   password :     string : the SOAP password value
    '   role  :     string : the role of the user value
    '---------------------------------------------------------------
    Function setUserCredentials(ByVal userName As String, ByVal password As String, ByVal role As String) As Long Implements IApi.setUserCredentials
        If Not (m_implTransmitter Is Nothing) Then
            Return m_implTransmitter.setUserCredentials(userName, password, role)
        End If
        Return setLastError(RxError.ERR_CREATE_TRANSMITTER, "Failed to instantiate the transmitter COM object.")
    End Function

    '------------------------------------------------------------
    'SUMMARY: send a request to the Claim Receiver
    '   strMsg : as string : the request message
    '---------------------------------------------------------------
    Function send(strMsg As String) As Long Implements IApi.send
        If Not (m_implTransmitter Is Nothing) Then
            Return m_implTransmitter.send(strMsg)
        End If
        Return setLastError(RxError.ERR_CREATE_TRANSMITTER, "Failed to instantiate the transmitter COM object.")
    End Function

    '------------------------------------------------------------
    'SUMMARY: obtain the transmitter's response message
    '---------------------------------------------------------------
    Function getResponse() As String Implements IApi.getResponse
        If Not (m_implTransmitter Is Nothing) Then
            Return m_implTransmitter.getResponse()
        End If
        Return setLastError(RxError.ERR_CREATE_TRANSMITTER, "Failed to instantiate the transmitter COM object.")
    End Function


    '------------------------------------------------------------
    'SUMMARY: initialize a response; to be used when reading response from
    '       other sources instead of the TCP/IP or SOAP connection
    '   strResponse : as string : the response message
    '---------------------------------------------------------------
    Function loadResponse(strResponse As String) As Long Implements IApi.loadResponse


        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("API failed to initialize")
            End If
            Return m_errHandler.getLastErrorNum
        End If

        Return m_implMessaging.loadResponse(strResponse)
    End Function

    '------------------------------------------------------------
    'SUMMARY: obtain the type (test id) of the message being currently
    '       built or being read and current menu
    '---------------------------------------------------------------
    Function getCurrentType() As String Implements IApi.getCurrentType


        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("API failed to initialize")
            End If
            Return m_errHandler.getLastErrorNum
        End If

        Return m_implMessaging.getCurrentType()
    End Function

    '------------------------------------------------------------
    'SUMMARY: obtain the supplied value's variable name and current
    '   value
    '   strVarName : as string : the value's name
    '---------------------------------------------------------------
    Function getValueAsXml(strVarName As String) As String Implements IApi.getValueAsXml


        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("API failed to initialize")
            End If
            Return m_errHandler.getLastErrorNum
        End If

        Return m_implMessaging.getValueAsXml(strVarName)
    End Function

    '------------------------------------------------------------
    'SUMMARY: obtain the supplied value's node
    '   strVarName : as string : the value's name
    '---------------------------------------------------------------
    Function getValueAsNode(strVarName As String) As XmlNode Implements IApi.getValueAsNode


        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("API failed to initialize")
            End If
            ' Unlike the String getters, this returns Nothing when the API is not initialized.
            Return Nothing
        End If

        Return m_implMessaging.getValueAsNode(strVarName)
    End Function

    '------------------------------------------------------------
    'SUMMARY: obtain the supplied value's variable name and current
    '   value
    '   strVarName : as string : the value's name
    '---------------------------------------------------------------
    Function getValue(strVarName As String) As String Implements IApi.getValue


        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("API failed to initialize")
            End If
            Return m_errHandler.getLastErrorNum
        End If

        Return m_implMessaging.getValue(strVarName)
    End Function

    '------------------------------------------------------------
    'SUMMARY: retrieve the next occurence of a variable in the message
    '   as string : strVarName : the full variable's name as it
    '       was set earlier
    '   returns : as boolean : false if there are no more occurences
    '       or if the variable was not found; true if there are more occurences
    '       of the variable to be retrieved
    '   NOTE: call getNextValue() to retrieve the values of those loaded variables
    '---------------------------------------------------------------
    Function hasNextValue(strVarName As String) As Boolean Implements IApi.hasNextValue


        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("API failed to initialize")
            End If
            Return False
        End If

        Return m_implMessaging.hasNextValue(strVarName)
    End Function

    '------------------------------------------------------------
    'SUMMARY: loads the next value node. Load it only if this is the
    '       first time called or else returns from the list of variables
    '   as string : strVarName : the variable name to traverse
    '   NOTE: you can check if more variables are detected by calling hasNextValue(strVarName)
    '---------------------------------------------------------------
    Function getNextValue(strVarName As String) As String Implements IApi.getNextValue


        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("API failed to initialize")
            End If
            Return m_errHandler.getLastErrorNum
        End If

        Return m_implMessaging.getNextValue(strVarName)
    End Function

    '------------------------------------------------------------
    'SUMMARY: retrieve the next occurence of a section in the message
    '   as string : strSectionName : the full section's name as it
    '       was set earlier (INPUT, OUTPUT, common section name)
    '   returns : as boolean : false if there are no more occurences
    '       or if the section was not found; true if there are more occurences
    '       of the section to be retrieved
    '   NOTE: call createRequest() or loadResponse() to rewind the section counter
    '---------------------------------------------------------------
    Function hasNextSection(strSectionName As String) As Boolean Implements IApi.hasNextSection


        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("API failed to initialize")
            End If
            Return False
        End If

        Return m_implMessaging.hasNextSection(strSectionName)
    End Function

    '------------------------------------------------------------
    'SUMMARY: returns if the section has a recursive section
    'Only common sections can be recursive
    '   as string : strSectionName : the full common section's name
    '   returns : as Boolean : true if the recursive section was added
    '   else false
    '---------------------------------------------------------------
    Function hasRecursiveSection(strSectionName As String) As Boolean Implements IApi.hasRecursiveSection


        If Not m_initialized Then
            If Not m_implLogger Is Nothing Then
                m_implLogger.logInfo("API failed to initialize")
            End If
            Return False
        End If

        Return m_implMessaging.hasRecursiveSection(strSectionName)
    End Function

    '------------------------------------------------------------
    'PURPOSE: sets the latest error number and description
    '
    'PARAMETERS:
    '   INPUT:
    '       nErr    : integer   : the latest error number or zero if no error occured
    '       sErr    : string    : the latest error description or empty if no error occured
    '    RETURNS : the error number
    '------------------------------------------------------------
    Function setLastError(nErr As Long, Optional sErr As String = "") As Long
        ' The handler records the error first. nErr must fit in an Integer, because CInt throws
        ' OverflowException otherwise.
        m_errHandler.setLastError(nErr, sErr)
        ' default the base VB error
        Err.Number = CInt(nErr)
        ' An empty sErr leaves the earlier Err.Description in place, so Err can pair a new number
        ' with an old text.
        If "" <> sErr Then
            Err.Description = sErr
        End If
        ' Zero means no error; it is recorded without a log entry.
        If (0 <> nErr) AndAlso (Not m_implLogger Is Nothing) Then
            m_implLogger.logError("(Api:setLastError) " & sErr)
        End If

        Return nErr
    End Function

    '------------------------------------------------------------
    'SUMMARY: returns the logger object associated with the API
    'NOTES: returns type as object because we don't know the language at compile time
    '   if you expect a certain type, use CType() accordingly
    '----------------------------------------------------
    Function getLogger() As Object Implements IApi.getLogger
        Return m_implLogger
    End Function

    Function getErrorHandler() As Object
        Return m_errHandler
    End Function

    ''' <summary>
    ''' The result is assigned to the function name, so the debug log runs after the queue call and
    ''' writes the full message text.
    ''' </summary>
    Function put(msg As String, ttlType As String) As Long Implements IApi.put
        If Not (m_implQueuing Is Nothing) Then
            put = m_implQueuing.put(msg, ttlType)
            m_implLogger.logDebug("Put message in the Queue: " & msg)
        Else
            Return setLastError(RxError.ERR_CREATE_QUEUING, "Failed to instantiate the queuing COM object.")
        End If
    End Function

    '------------------------------------------------------------
    'SUMMARY: returns and removes a message from the queue
    '   returns - as string - the first enqueued message
    '----------------------------------------------------
    Function pull() As String Implements IApi.pull
        If Not (m_implQueuing Is Nothing) Then
            ' pull message from the queue
            pull = m_implQueuing.pull()
            m_implLogger.logDebug("Pulled message from the Queue ")
        Else
            setLastError(RxError.ERR_CREATE_QUEUING, "Failed to instantiate the queuing COM object.")
            ' Nothing is the not-available result; the error number stays in the handler.
            Return Nothing
        End If
    End Function
    '------------------------------------------------------------
    'SUMMARY: cancel all pending messages and reset the queue file
    '   which will perpetually grow unless it's cleaned periodically
    '----------------------------------------------------
    Function discardQueue() As Long Implements IApi.discardQueue
        If Not (m_implQueuing Is Nothing) Then
            Return m_implQueuing.discardQueue()
        End If
        Return setLastError(RxError.ERR_CREATE_QUEUING, "Failed to instantiate the queuing COM object.")
    End Function

    '------------------------------------------------------------
    'SUMMARY: get the API assembly version number
    '-------------------------------------------------------
    Function getVersion() As String Implements IApi.getVersion
        ' FullName is the whole assembly display name, with version, culture and public key token,
        ' not the version number alone.
        getVersion = Me.GetType().Assembly.FullName
    End Function

    ''------------------------------------------------------------
    ''SUMMARY: build and get the API status
    ''   returns 0 or STATUS_OK if all tasks were instantiated
    ''-------------------------------------------------------------
    Function getStatus() As Long Implements IApi.getStatus
        ' Example: with the logger and transmitter present and the others missing, the result is 1
        ' Or 4 = 5.
        Dim status As Long = 0

        If (Not (m_implLogger Is Nothing)) Then
            status = status Or LOGGING_OK
        End If
        If (Not (m_implMessaging Is Nothing)) Then
            status = status Or MESSAGING_OK
        End If
        If (Not (m_implTransmitter Is Nothing)) Then
            status = status Or TRANSMITTER_OK
        End If
        If (Not (m_implQueuing Is Nothing)) Then
            status = status Or QUEUING_OK
        End If
        Return status
    End Function

    ''------------------------------------------------------------
    ''SUMMARY: enable zlib compression
    '----------------------------------------------------
    Function enableCompression() As Long Implements IApi.enableCompression
        If Not (m_implTransmitter Is Nothing) Then
            Return m_implTransmitter.enableCompression()
        End If
        Return setLastError(RxError.ERR_CREATE_TRANSMITTER, "Failed to instantiate the transmitter COM object.")
    End Function

    ''------------------------------------------------------------
    ''SUMMARY: disable zlib compression
    '----------------------------------------------------
    Function disableCompression() As Long Implements IApi.disableCompression
        If Not (m_implTransmitter Is Nothing) Then
            Return m_implTransmitter.disableCompression()
        End If
        Return setLastError(RxError.ERR_CREATE_TRANSMITTER, "Failed to instantiate the transmitter COM object.")
    End Function

    ''------------------------------------------------------------
    ''SUMMARY: initialize and prepare the TCP/IP socket for queuing
    ''  parameters: 
    ''  <IN> userName = the client user name to connect to the server
    ''  <IN> pswd = the client password
    ''  <IN> role = the role of the user
    ''----------------------------------------------------
    Function enableQueuing(userName As String, pswd As String, role As String) As Long Implements IApi.enableQueuing
        If Not (m_implQueuing Is Nothing) Then
            Return m_implQueuing.enableQueuing(userName, pswd, role)
        End If
        Return setLastError(RxError.ERR_CREATE_QUEUING, "Failed to instantiate the queuing COM object.")
    End Function
    ''------------------------------------------------------------
    ''SUMMARY: disable the queueing
    '----------------------------------------------------
    Function disableQueuing() As Long Implements IApi.disableQueuing

        If Not (m_implQueuing Is Nothing) Then
            Return m_implQueuing.disableQueuing()
        End If
        Return setLastError(RxError.ERR_CREATE_QUEUING, "Failed to instantiate the queuing COM object.")
    End Function

    ''------------------------------------------------------------
    ''SUMMARY: set the language of the messages
    '----------------------------------------------------
    Function setLanguage(lang As String) As Long Implements IApi.setLanguage

        If (lang Is Nothing) Or (lang = "") Then
            If Not m_implLogger Is Nothing Then m_implLogger.logError("setLanguage: Argument cannot be empty.")
            ' Empty input keeps the current language, which starts as "en".
            lang = m_lang
        End If
        ' An invalid value is logged and leaves the current language unchanged. The result is 0
        ' either way, so callers can see a rejection only in the log.
        If (lang <> "en") And (lang <> "fr") Then
            If Not m_implLogger Is Nothing Then m_implLogger.logError("setLanguage:Language must be either [en] or [fr].")
        Else
            m_lang = lang
        End If
        Return 0
    End Function

    ''------------------------------------------------------------
    ''SUMMARY: return the language of the messages
    '----------------------------------------------------
    Function getLanguage() As String Implements IApi.getLanguage
        Return m_lang
    End Function

    ''------------------------------------------------------------
    ''SUMMARY: set ID of the messages
    '----------------------------------------------------
    Function setMessageId(strMessageId As String) As String Implements IApi.setMessageId
        ' There is no validation; Nothing or "" is stored as given and returned.
        m_messageId = strMessageId
        Return m_messageId
    End Function

    ''------------------------------------------------------------
    ''SUMMARY: return MessageID of the messages
    '----------------------------------------------------
    Function getMessageId() As String Implements IApi.getMessageId
        Return m_messageId
    End Function

    ''------------------------------------------------------------
    ''SUMMARY: Gets the error description based on error number
    '   returns - as string the last error description, if any
    '       nErr - as integer the error number as listed by RxErr() object
    '----------------------------------------------------
    Function getErrorDesc(ByRef nErr As Integer) As String Implements IApi.getErrorDesc
        Return m_errHandler.getErrorDesc(nErr)
    End Function

    ''------------------------------------------------------------
    ''SUMMARY: returns the description of the current API status
    '----------------------------------------------------
    Function getStatusDesc() As String Implements IApi.getStatusDesc
        ' Only 15 and the four single flags have entries. Any other mix, such as 3 for logging
        ' plus messaging, or 0, has no key, and the Hashtable then gives Nothing.
        Return statusCodes(CInt(getStatus()))
    End Function

    ''------------------------------------------------------------
    ''SUMMARY: Gets the transmitter object currently being used
    '  to send the messages
    '   returns : as --> the transmitter class object
    '----------------------------------------------------
    Function getTramsmitterImpl() As Transmitter
        ' CType raises InvalidCastException if the current transmitter is not of class
        ' Transmitter; Nothing is returned as Nothing.
        Return CType(m_implTransmitter, Transmitter)
    End Function

    ''------------------------------------------------------------
    ''SUMMARY: Gets the messaging object that builds and loads the messages
    '----------------------------------------------------
    Friend Function getMessagingImpl() As MessagingHL7
        Return CType(m_implMessaging, MessagingHL7)
    End Function

    ''------------------------------------------------------------
    ''SUMMARY: set the territory of the messages
    ''----------------------------------------------------
    Public Function setTerritory(ByVal territory As String) As Long

        If (territory Is Nothing) Or (territory = "") Then
            Return setLastError(RxError.ERR_ARG_EMPTY, "setTerritory:Argument cannot be empty.")
        End If

        ' Only this object's field changes. Messaging and transmitter received territory and
        ' domain during init and are not updated here.
        m_territory = territory
        Return 0

    End Function

    ''------------------------------------------------------------
    ''SUMMARY: set the domain of the messages
    ''----------------------------------------------------
    Public Function setDomain(ByVal domain As String) As Long

        If (domain Is Nothing) Or (domain = "") Then
            Return setLastError(RxError.ERR_ARG_EMPTY, "setDomain:Argument cannot be empty.")
        End If

        ' As with setTerritory, the components already initialized keep the domain they were
        ' given.
        m_domain = domain
        Return 0

    End Function

    ''------------------------------------------------------------
    ''SUMMARY: load configuration from config file
    ''----------------------------------------------------
    Public Function loadConfigFile(ByVal configFile As String) As Long

        Dim strCfgFile As String = Nothing

        ' get the config file and path
        ' this file contains the name of the assemblies or COM for each component
        If (configFile Is Nothing) Or (configFile = "") Then
            strCfgFile = RxUtils.getApiFolder() & API_CONFIG_FILE
        Else
            strCfgFile = configFile
        End If

        ' READ XML CONFIG INTO NODE
        Dim xmlConfig As New XmlDocument
        Try
            xmlConfig.Load(strCfgFile)
        Catch ex As Exception
            Return setLastError(RxError.ERR_LOAD_API_CONFIG,
                            "Initialize: Failed to open API config file " & strCfgFile)
        End Try

        ' The same rule applies as in init. This method never creates components or sets the
        ' initialized flag, and it cannot turn the check back on.
        If xmlConfig.SelectSingleNode("//IGNORE_PREVIOUS_ERRORS") IsNot Nothing Then
            m_checkForPreviousError = False
        End If

        Return 0
    End Function

    ''------------------------------------------------------------
    ''SUMMARY: set the logger object
    Public Function setLogger(ByRef logger As ILogging) As Long
        ' Injected components replace whatever init created. Together with setMessaging and
        ' setInitialized they allow the facade to be used without calling init.
        If logger Is Nothing Then
            Return setLastError(RxError.ERR_ARG_EMPTY, "setLogger:Argument cannot be empty.")
        End If
        m_implLogger = logger
        Return 0
    End Function

    ''------------------------------------------------------------
    ''SUMMARY: set the CheckForPreviousError default property
    Public Function setCheckForPreviousError(ByVal checkForPreviousError As Boolean) As Long
        m_checkForPreviousError = checkForPreviousError
        Return 0
    End Function
    ''------------------------------------------------------------
    ''SUMMARY: set the messaging object
    Public Function setMessaging(ByVal messaging As IMessaging) As Long
        If messaging Is Nothing Then
            Return setLastError(RxError.ERR_ARG_EMPTY, "setMessaging:Argument cannot be empty.")
        End If
        m_implMessaging = messaging
        Return 0
    End Function
    ''------------------------------------------------------------
    ''SUMMARY: set the transmitter object
    Public Function setTransmitter(ByVal transmitter As ITransmitter) As Long
        If transmitter Is Nothing Then
            Return setLastError(RxError.ERR_ARG_EMPTY, "setTransmitter:Argument cannot be empty.")
        End If
        m_implTransmitter = transmitter
        Return 0
    End Function
    ''------------------------------------------------------------
    ''SUMMARY: set the queueing object
    Public Function setQueuing(ByVal queuing As IQueuing) As Long
        If queuing Is Nothing Then
            Return setLastError(RxError.ERR_ARG_EMPTY, "setQueuing:Argument cannot be empty.")
        End If
        m_implQueuing = queuing
        Return 0
    End Function
    ''------------------------------------------------------------
    ''SUMMARY: set the Initialized flag
    Public Function setInitialized(ByVal initialized As Boolean) As Long
        ' The building methods check only this flag and then call the messaging component. Set it
        ' to True only after a messaging component exists, from init or setMessaging.
        m_initialized = initialized
        Return 0
    End Function

    Public Function addFileAttachment(ByVal fileName As String, ByVal fileDescription As String, ByVal filePath As String) As Long Implements IApi.addFileAttachment

        ' Nothing, blank and whitespace-only values all get the same -25 for all three arguments,
        ' so the code does not say which argument failed.
        If (fileName Is Nothing) Then
            Return setLastError(RxError.ERR_BAD_PARAM, "addFileAttachment: " & RxError.ERR_BAD_PARAM)
        End If

        If (fileName.Trim().Length = 0) Then
            Return setLastError(RxError.ERR_BAD_PARAM, "addFileAttachment: " & RxError.ERR_BAD_PARAM)
        End If

        If (fileDescription Is Nothing) Then
            Return setLastError(RxError.ERR_BAD_PARAM, "addFileAttachment: " & RxError.ERR_BAD_PARAM)
        End If

        If (fileDescription.Trim().Length = 0) Then
            Return setLastError(RxError.ERR_BAD_PARAM, "addFileAttachment: " & RxError.ERR_BAD_PARAM)
        End If

        If (filePath Is Nothing) Then
            Return setLastError(RxError.ERR_BAD_PARAM, "addFileAttachment: " & RxError.ERR_BAD_PARAM)
        End If

        If (filePath.Trim().Length = 0) Then
            Return setLastError(RxError.ERR_BAD_PARAM, "addFileAttachment: " & RxError.ERR_BAD_PARAM)
        End If

        Try

            ' A missing file, a read failure and any exception from the messaging call all return
            ' -112. The messaging call has no initialized check, so a Nothing component also ends
            ' up at -112.
            If Not (IO.File.Exists(filePath)) Then
                Return setLastError(RxError.ERR_FILE_NOTFOUND, "addFileAttachment: " & RxError.ERR_FILE_NOTFOUND)
            End If

            ' The whole file is read into memory, and Base64 grows it by 4/3: 3 bytes become 4
            ' characters, so a 300 KB file becomes a 400 KB string.
            Dim sBase64String As String = Convert.ToBase64String(IO.File.ReadAllBytes(filePath))

            Return m_implMessaging.addFileAttachment(fileName, fileDescription, sBase64String)

        Catch ex As Exception
            Return setLastError(RxError.ERR_FILE_NOTFOUND, "addFileAttachment: " & RxError.ERR_FILE_NOTFOUND)
        End Try

    End Function

End Class 'Api
