Imports System.Xml.Schema
Imports System.Xml
Imports System.Xml.XPath
Imports System.Text.RegularExpressions

Imports System.Net

Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols

Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3.Messaging

Imports System.Collections.ObjectModel

Imports System.Threading

<ComClass(Transmitter.ClassId, Transmitter.InterfaceId, Transmitter.EventsId)> _
Public Class Transmitter

    Implements ITransmitter


    ''' <summary>
    ''' send chooses between CREDENTIALS and AUTH_TOKEN. The chosen mode decides the authMethod
    ''' header value and what the security assertions receive.
    ''' </summary>
    Public Enum TransmissionSecurityMode
        PASSWORD_HASH
        CREDENTIALS
        AUTH_TOKEN
    End Enum

    ''' <summary>
    ''' Stored in the user temp folder. Holds the encrypted user name, password hash and token, one
    ''' per line.
    ''' </summary>
    Private Const AUTHTOKENDETAILS_FILENAME As String = "ec0df8c2-ab6a-4794-8595-8aab8140d8ed.cache"
    Private Const AUTHTOKENDETAILS_ENCRYPTION_PASSWORD As String = "<auth-token-cache-password>"

    ' Soap header authentication elements:
    Private Const HEADERS_AUTHMETHOD_PREFIX As String = "ehr"
    Private Const HEADERS_AUTHMETHOD_NAMESPACEURI = "http://dordelio.com/PNP-1.0.xsd"
    Private Const HEADERS_AUTHMETHOD_NAME = "authMethod"
    Private Const HEADERS_AUTHMETHOD_VALUE_AUTHTOKEN = "authToken"
    Private Const HEADERS_AUTHMETHOD_VALUE_PASSWORD = "password"

    Private m_testSoapHeader As Boolean = False
    Private m_emptySoapHeader As Boolean = False
    Private m_creationTimeFormatFlag As Integer = 2

    ''' <summary>
    ''' Accepted configured values lie strictly between 0 and these maximums.
    ''' </summary>
    Private DEFAULT_NUM_RETRIES As Integer = 3
    Private MAX_RETRIES As Integer = 10
    Private DEFAULT_TIMEOUT As Integer = 100000  ' Timeout in milliseconds (100 sec)
    Private MAX_TIMEOUT As Integer = 300000 ' (5 minutes)
    Private DEFAULT_RETRY_WAIT As Integer = 50000 ' (50 sec)
    Private MAX_RETRY_WAIT As Integer = 600000 ' (10 minutes)
    ' User-configurable communication timeout in milliseconds:
    Private m_nTimeout As Long = DEFAULT_TIMEOUT
    ' User-configurable communication retries if the communication timeouts:
    Private m_nRetries As Integer = DEFAULT_NUM_RETRIES
    ' User-configurable wait time between retries:
    Private m_nRetryWait As Integer = DEFAULT_RETRY_WAIT

    Private hl7Namespace As String = "urn:hl7-org:v3"

    ' Will be read from configuration file SERVER/COMPRESSION; defaults:
    Private DEFAULT_COMPRESSION As Boolean = False
    Private COMPRESSION_ON As String = "ON"
    Private COMPRESSION_OFF As String = "OFF"
    Private DEFAULT_COMPRESSION_THRESHOLD As Long = 20000 ' Compress messages longer than 20000 chars
    Private DEFAULT_COMPRESSION_ALG As String = "GZIP"
    Private COMPRESSION_ALG_GZIP As String = "GZIP"
    Private COMPRESSION_ALG_XCOMP As String = "XCOMP"
    Private COMPRESSION_ALG_DEFLATE As String = "DEFLATE"

    Private m_compressorRegistered As Boolean = False ' true when the required compression algorithm is registered
    Private m_compressionEnabled As Boolean = DEFAULT_COMPRESSION
    Private m_compressionAlg As String = DEFAULT_COMPRESSION_ALG
    Private m_compressionThreshold As Long = DEFAULT_COMPRESSION_THRESHOLD

    ' Native Api
    Private m_api As Api
    ''' <summary>
    ''' Set only at the end of a successful init. Every public member except setInteractionID and
    ''' getIsEmptySoapHeader checks it.
    ''' </summary>
    Private m_initialized As Boolean = False

    ' Territory Configuration file object
    Private m_territoryCfgDoc As New Xml.XmlDocument
    Private m_domainCfgDoc As New Xml.XmlDocument

    ' Internal object holding the last response received from carrier, returned as xml string.
    Private m_xmldoc As New Xml.XmlDocument

    Private m_serverName As String = Nothing
    Private m_serverUrl As String = Nothing

    Private m_strLocation As String = Nothing
    Private m_strAction As String = Nothing

    ' User credentials and role
    Private m_userName As String = Nothing
    Private m_password As String = Nothing
    Private m_passwordHash As String = Nothing
    Private m_ehrRole As String = ""

    ' Auth-Token related details:
    Private m_authToken As String = Nothing
    Private m_authTokenUsername As String = Nothing
    Private m_authTokenPasswordHash As String = Nothing

    ' Additional nodes in the Soap Header
    Private m_extraHeaderElements As New ArrayList()

    ' Where to search Message Id in:
    Private m_strMessageIdSource As String

    ''' <summary>
    ''' Case-insensitive key phrases, reloaded by each setServer call.
    ''' </summary>
    Private m_soapFaults4Retry As New ArrayList()

    Private m_interactionID As String = Nothing

    ''' <summary>
    ''' Set only through soapResponseReceived. send clears it before each attempt, so after a
    ''' fault it is Nothing unless that attempt's reply reached the trace filter.
    ''' </summary>
    Private m_soapResponse As SoapEnvelope

    ' eclaims SOAP API COM GUIDs                                             
    Public Const ClassId As String = "5bc64e5f-a949-4576-8824-b5a87b5a8ecc"
    ''' <summary>
    ''' COM clients bind to these three IDs. Changing any of them breaks existing registrations.
    ''' </summary>
    Public Const InterfaceId As String = "fdad8e30-2c25-478c-ba2b-e113ee8b5d8e"
    Public Const EventsId As String = "9e7c2610-26c7-43eb-9ec6-a2aedd595cf5"

    '-------------------------------------------------------------------------------
    ' Init
    '
    '   Purpose: Initialize the module-level Transmitter variable m_api so that the
    '            API can be used for logging purposes.
    '            Read the Territory-specific configuration.
    '-------------------------------------------------------------------------------
    Public Function init(ByRef api As Api, ByVal strApiCfgFile As String, ByVal territory As String, ByVal domain As String) As Long Implements ITransmitter.init
        init = 0

        ' Set the native Api.
        m_api = api

        'Usually, esp. when behind firewall, it safe to turn this off:
        Net.ServicePointManager.Expect100Continue = True
        ' ServicePointManager settings apply to the whole process, not only to this transmitter.
        ' This line limits outgoing connections to TLS 1.2.
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        ' The token cache is loaded before any configuration is read, so it is loaded even when
        ' init later fails.
        loadAuthTokenDetails()

        ' Read the API configuration file to find out where's the
        Dim apiConfigDoc As New XmlDocument

        Dim nodeTerritoryConfig As XmlNode
        Dim strTerritoryConfigFile As String
        Dim nodeDomainConfig As XmlNode
        Dim strDomainConfigFile As String
        Try
            apiConfigDoc.Load(strApiCfgFile)
        Catch ex As Exception
            Return m_api.setLastError(RxError.ERR_LOAD_API_CONFIG, "Initialize: Failed to open API config file " & strApiCfgFile)
        End Try

        ' Find the territory specific configuration file 
        ' Open the Territory specific configuration file for the selected territory
        nodeTerritoryConfig = apiConfigDoc.SelectSingleNode("//CONFIG/TERRITORY[@NAME='" & territory & "']")
        If nodeTerritoryConfig Is Nothing Then Return m_api.setLastError(RxError.ERR_LOAD_TERRITORY_CFG, "Initialize Transmitter: Failed to find territory " & territory & " in " & strApiCfgFile)
        ' Strip the API foler, then concatenate the territory config file folder
        strTerritoryConfigFile = RxUtils.getApiFolder & nodeTerritoryConfig.SelectSingleNode("@CONFIG").Value
        Try
            m_territoryCfgDoc.Load(strTerritoryConfigFile)
        Catch ex As Exception
            ' Each configuration file has its own error code, which tells the caller which load
            ' failed.
            Return m_api.setLastError(RxError.ERR_LOAD_TERRITORY_CFG, "Initialize Transmitter: Failed to load territory configuration file " & strTerritoryConfigFile)
        End Try

        ' Find the domain specific configuration file 
        ' Open the Domain specific configuration file for the selected domain
        nodeDomainConfig = nodeTerritoryConfig.SelectSingleNode("DOMAIN[@NAME='" & domain & "']")
        If nodeDomainConfig Is Nothing Then Return m_api.setLastError(RxError.ERR_LOAD_DOMAIN_CFG, "Initialize Transmitter: Failed to find domain " & domain & " in " & strApiCfgFile)
        ' Strip the API foler, then concatenate the territory config file folder
        strDomainConfigFile = RxUtils.getApiFolder & nodeDomainConfig.SelectSingleNode("@CONFIG").Value
        Try
            m_domainCfgDoc.Load(strDomainConfigFile)
        Catch ex As Exception
            Return m_api.setLastError(RxError.ERR_LOAD_DOMAIN_CFG, "Initialize Transmitter: Failed to load domain configuration file " & strDomainConfigFile)
        End Try

        ' Configurable format of the creation time
        Dim creationTimeFormatFlag As XmlAttribute = apiConfigDoc.SelectSingleNode("//CONFIG/COMMON/TRANSMITTER/MODULE/@CREATION_TIME_FORMAT")
        If creationTimeFormatFlag IsNot Nothing Then
            If ("1" = creationTimeFormatFlag.Value) Or ("2" = creationTimeFormatFlag.Value) Then
                ' Only "1" or "2" reach this line. The string is converted to Integer on
                ' assignment.
                m_creationTimeFormatFlag = creationTimeFormatFlag.Value
            Else
                m_api.getLogger().logWarning("(Transmitter::init) value of attribute TRANSMITTER/MODULE/@CREATION_TIME_FORMAT should be either '1' or '2', and not " & creationTimeFormatFlag.Value & "; using default value of '2'")
            End If
        End If

        ' Is Test Mode enabled to skip authentication ?
        Dim testSoapHeader As XmlAttribute = apiConfigDoc.SelectSingleNode("//CONFIG/COMMON/TRANSMITTER/MODULE/@TEST_SOAP_HEADER")
        If testSoapHeader IsNot Nothing Then
            If ("1" = testSoapHeader.Value) Then
                m_testSoapHeader = True
            End If
        End If

        ' We are done:
        m_initialized = True

        ' Initialization successful
    End Function

    '-------------------------------------------------------------------------------
    ' SetUserCredentials
    Public Function setUserCredentials(ByVal userName As String, ByVal password As String, ByVal role As String) As Long Implements ITransmitter.setUserCredentials
        m_api.getLogger().logInfo("(Transmitter::setUserCredentials) setUserCredentials(" & userName & ", ***, " & role & ")")

        If Not m_initialized Then
            Return m_api.setLastError(RxError.ERR_INIT_TRANSMITTER, "Failed to initialize the Transmitter component.")
        End If
        ' VB's = treats Nothing as equal to "", so this check does not throw for Nothing. The role
        ' may be empty, but not Nothing.
        If userName Is Nothing Or userName = "" Then
            Return m_api.setLastError(RxError.ERR_USER_NAME, "User name may not be empty.")
        End If
        If password Is Nothing Or password = "" Then
            Return m_api.setLastError(RxError.ERR_PASSWORD, "Password may not be empty.")
        End If
        If role Is Nothing Then
            Return m_api.setLastError(RxError.ERR_ROLE, "EHR role may not be null.")
        End If

        m_userName = userName
        m_password = password
        Try
            Dim tmpCryptoHashProvider As New System.Security.Cryptography.SHA512Managed
            ' The base64 SHA-512 of the UTF-8 password, 88 characters for 64 bytes. It is used
            ' only to tell whether the cached token belongs to these credentials. If hashing
            ' throws, m_passwordHash keeps its previous value.
            m_passwordHash = Convert.ToBase64String(tmpCryptoHashProvider.ComputeHash(System.Text.Encoding.UTF8.GetBytes(password)))
        Catch ex As Exception
            m_api.getLogger().logError("(Transmitter::setUserCredentials) Failed to hash the password used for verification: " & ex.Message)
        End Try
        m_ehrRole = role

        Return 0
    End Function

    '-------------------------------------------------------------------------------
    ' Add an element to the header
    Public Function addXmlToHeader(ByVal strPrefix As String, ByVal strNamespace As String, ByVal strName As String, ByVal innerXml As String) As Long Implements ITransmitter.addXmlToHeader
        m_api.getLogger().logInfo("(Transmitter::addXmlToHeader) addXmlToHeader:" & strName & "=" & innerXml)

        If Not m_initialized Then
            Return m_api.setLastError(RxError.ERR_INIT_TRANSMITTER, "Failed to initialize the Transmitter component.")
        End If

        ' A name made only of whitespace is rejected too.
        If strName = Nothing OrElse strName.Trim() = "" Then
            Return m_api.setLastError(RxError.ERR_XML_FRAGMENT, "addXmlToHeader: Failed to load the given XML fragment " & strName)
        End If

        Dim nodeExtraHeader As New CustomHeaderNode(strPrefix, strNamespace, strName, innerXml)
        m_extraHeaderElements.Add(nodeExtraHeader)
        ' Err.Number is 0 unless a legacy VB error is pending.
        Return Err.Number
    End Function

    '-------------------------------------------------------------------------------
    ' Remove an element from the header, if there is one
    Private Function removeXmlFromHeader(ByVal strPrefix As String, ByVal strNamespace As String, ByVal strName As String) As Long
        m_api.getLogger().logInfo("(Transmitter::removeXmlFromHeader) removeXmlFromHeader:" & strName)

        If Not m_initialized Then
            Return m_api.setLastError(RxError.ERR_INIT_TRANSMITTER, "Failed to initialize the Transmitter component.")
        End If

        If strName = Nothing Or strName.Trim() = "" Then
            Return m_api.setLastError(RxError.ERR_XML_FRAGMENT, "removeXmlFromHeader: Failed to load the given XML fragment " & strName)
        End If

        Dim nodeExtraHeader As CustomHeaderNode
        ' Walks backwards so that RemoveAt does not shift entries not yet visited. Every matching
        ' duplicate is removed.
        For i As Integer = m_extraHeaderElements.Count - 1 To 0 Step -1
            nodeExtraHeader = m_extraHeaderElements(i)
            If nodeExtraHeader.getName().Equals(strName) _
            And nodeExtraHeader.getNamespace().Equals(strNamespace) _
            And nodeExtraHeader.getPrefix().Equals(strPrefix) Then
                m_extraHeaderElements.RemoveAt(i)
            End If
        Next
        Return Err.Number
    End Function

    '-------------------------------------------------------------------------------
    ' Function getServer() As String
    ' Purpose: gets the currently selected server name
    ' Returns: null if error or no server selected
    Public Function getServer() As String Implements ITransmitter.getServer
        If Not m_initialized Then
            m_api.setLastError(RxError.ERR_INIT_TRANSMITTER, "Failed to initialize the Transmitter component.")
            Return Nothing
        End If

        Return m_serverName
    End Function

    '-------------------------------------------------------------------------------
    ' setServer()
    '
    '   Purpose:  Select the server and make internal settings.
    Public Function setServer(ByVal strServerName As String) As Long Implements ITransmitter.setServer
        m_api.getLogger().logInfo("(Transmitter::setServer) setServer(" & strServerName & ")")

        If Not m_initialized Then
            Return m_api.setLastError(RxError.ERR_INIT_TRANSMITTER, "Failed to initialize the Transmitter component.")
        End If

        If strServerName = Nothing Or "" = strServerName Then
            Return m_api.setLastError(RxError.ERR_SET_SERVER, "setServer: Server name (exp: 'DORDELIO') must be set before calling this function.")
        End If
        m_serverName = strServerName

        ' Read the VAN specific configuration
        Dim serverNode As XmlNode
        serverNode = m_territoryCfgDoc.SelectSingleNode("//TERRITORY/SERVER[@NAME='" & strServerName & "']")
        ' If no SERVER has this NAME, or it has no URL, the lookup below throws, which is reported
        ' as -18.
        Try
            m_serverUrl = serverNode.SelectSingleNode("URL").InnerText
        Catch ex As Exception
            Return m_api.setLastError(RxError.ERR_SERVER_NAME, "setServer: Failed to find in territory.cfg definition of the server named " & strServerName)
        End Try

        ' This order MUST be preserved:
        ReadTimeout(serverNode)
        ReadNumberOfRetries(serverNode)
        ReadWaitTimeBetweenRetries(serverNode)
        ReadCompressionSettings(serverNode)
        ReadSoapFaultsForRetry(serverNode)
        ReadHowToIdMessage(serverNode)
        ReadIsEmptySoapHeader(serverNode)

        ' Logs the values actually in effect after range checks and fallbacks.
        m_api.getLogger().logInfo("(Transmitter::setServer) retries=" & CStr(m_nRetries) & ", timeout=" & CStr(m_nTimeout) & "ms, retry wait=" & CStr(m_nRetryWait) & "ms")
        m_api.getLogger().logInfo("(Transmitter::setServer) perform compression = " & CStr(m_compressionEnabled))
        m_api.getLogger().logInfo("(Transmitter::setServer) compression algorithm = " & m_compressionAlg)
        m_api.getLogger().logInfo("(Transmitter::setServer) compression threshold = " & CStr(m_compressionThreshold) & " bytes")

        Return 0
    End Function

    '-------------------------------------------------------------------------------
    ' Send message and receive the response in the given parameter
    ' Returns error codes as negative numbers.
    Public Function send(ByVal strMsg As String) As Long Implements ITransmitter.send

        If Not m_initialized Then
            Return m_api.setLastError(RxError.ERR_INIT_TRANSMITTER, "Failed to initialize the Transmitter component.")
        End If

        ' m_serverUrl is set only by setServer.
        If m_serverUrl Is Nothing Then
            Return m_api.setLastError(RxError.ERR_SET_SERVER, "Server name (exp: 'DORDELIO') must be set before calling this function.")
        End If

        ' Both values are set only by a successful setUserCredentials.
        If m_userName Is Nothing Or m_password Is Nothing Then
            Return m_api.setLastError(RxError.ERR_CREDENTIALS, "Credentials must be set before calling this function.")
        End If

        ' REFACTORING on 20161021:
        ' if the actual call fails with a SOAP Exception that looks like INVALID_SECURITY,
        ' the "auth token" is wrong; try authenticating with user credentials.
        ' Retry the request with user credentials itself.
        m_api.getLogger().logDebug("(Transmitter:send)              Server URL: " & m_serverUrl)
        m_api.getLogger().logDebug("(Transmitter:send)                Username: " & m_userName)
        m_api.getLogger().logDebug("(Transmitter:send)      AuthToken Username: " & m_authTokenUsername)

        Dim lTranSecMode As TransmissionSecurityMode
        Dim bRetryWithCredentials As Boolean = False

        ' This flag indicates whether the service should try a second time with a different transmission security mode
        ' (e.g. if the first attempt was to send with AUTH_TOKEN, then try again with CREDENTIALS):

        ' Default to sending the request using Credentials. It should only send with the AC if we know for certain
        ' it is the currently authenticated user:
        lTranSecMode = TransmissionSecurityMode.CREDENTIALS

        ' At this point, the "m_authToken" should represent only the token previously used for the user: (m_authTokenUsername, m_authTokenPasswordHash)
        ' Note: If (m_authTokenUsername, m_authTokenPasswordHash) are NOTHING and m_authToken is something, there is a major coding error
        '       Either value won't be NOTHING outside of this condition.
        If m_authToken IsNot Nothing And m_authTokenUsername IsNot Nothing And m_authTokenPasswordHash IsNot Nothing Then
            ' If the saved username+passwordHash matches the user credentials, include the auth-token for this request:
            If m_authTokenUsername.Equals(m_userName) And m_authTokenPasswordHash.Equals(m_passwordHash) Then
                ' The cached token is used only when its stored user name and SHA-512 password
                ' hash both equal the current credentials. Otherwise the request goes with
                ' CREDENTIALS.
                lTranSecMode = TransmissionSecurityMode.AUTH_TOKEN
            Else ' If the saved username+passwordHash do not match the user credentials, purge auth-token:
                ' A token belonging to another user, or to an old password, is removed both in
                ' memory and on disk, so no later call can pick it up.
                m_api.getLogger().logInfo("(Transmitter:send) Saved auth-token is not for current user; purging saved auth-token.")
                m_authToken = Nothing
                m_authTokenUsername = Nothing
                m_authTokenPasswordHash = Nothing
                saveAuthTokenDetails()
            End If
        End If
        Do
            m_api.getLogger().logInfo("(Transmitter:send) Transmission Security Mode: " & lTranSecMode.ToString())
            ' Cleared on every pass so that only a token rejection in the pass just finished can
            ' repeat the outer loop.
            bRetryWithCredentials = False
            For iCnt = 1 To m_nRetries
                ' We wait some time after the 1st time if soapCall was unsucessfull as an integration tool can take some time to respond
                ' to a previous request.
                Try
                    m_api.getLogger().logInfo("(Transmitter:send) try #" & iCnt)
                    ' The first attempt that returns without throwing ends the method with
                    ' SendOnce's own result. That includes nonzero configuration errors such as an
                    ' unknown location, which are therefore never retried. Only a SoapException
                    ' that passes IsReasonToRetry, or an invalid auth-token, lets the loop
                    ' continue.
                    m_soapResponse = Nothing
                    Return SendOnce(strMsg, lTranSecMode) 'return what's returned by the api
                Catch ex As SoapException
                    ' A token rejected with InvalidSecurity is dropped from memory and from the
                    ' cache file. Exit For then ends this pass, and the outer Do runs again in
                    ' CREDENTIALS mode with a fresh count of m_nRetries attempts. Because the mode
                    ' is then CREDENTIALS, this branch cannot fire again, so the Do runs at most
                    ' twice.
                    If TransmissionSecurityMode.AUTH_TOKEN = lTranSecMode And ex.Code.Name.Equals("InvalidSecurity") Then
                        m_api.getLogger().logWarning("(Transmitter:send) Invalid token specified, retrying with credentials: " & ex.Message)
                        bRetryWithCredentials = True
                        ' First, prepare the overarching "send()" loop to iterate a 2nd time with Credentials:
                        lTranSecMode = TransmissionSecurityMode.CREDENTIALS
                        ' Also remove the auth-token we tried to use in the 1st attempt:
                        m_authToken = Nothing
                        m_authTokenUsername = Nothing
                        m_authTokenPasswordHash = Nothing
                        saveAuthTokenDetails()
                        Exit For
                    End If

                    ' m_soapResponse is the envelope this attempt handed to soapResponseReceived,
                    ' or Nothing if none came back. It is not the return value of SendOnce,
                    ' because SendOnce threw before returning.
                    If TransmissionSecurityMode.CREDENTIALS = lTranSecMode Then
                        ' If the error message does not indicate invalid security, we are in one of 2 situations at this point:
                        If ex.Code.Name.Equals("FailedAuthentication") Then
                            ' 1. EHR is still purging invalid tokens; reset state to know we are unauthenticated:
                            m_api.getLogger().logWarning("(Transmitter:send) Invalid credentials specified: " & ex.Message)
                            m_authToken = Nothing
                            m_authTokenUsername = Nothing
                            m_authTokenPasswordHash = Nothing
                            saveAuthTokenDetails()
                        Else
                            ' 2. Response contained an Auth-Token; save it so we don't have to log in again:
                            If m_soapResponse IsNot Nothing AndAlso m_soapResponse.Header IsNot Nothing Then
                                m_authToken = ExtractAuthToken(m_soapResponse.Header)
                                m_authTokenUsername = m_userName
                                m_authTokenPasswordHash = m_passwordHash
                                saveAuthTokenDetails()
                            End If
                        End If
                    End If

                    Dim strError As String = "send: " & ex.Message
                    If ex.InnerException IsNot Nothing Then
                        strError = strError & "; " & ex.InnerException.Message
                        m_api.getLogger().logInfo("(Transmitter:send) " & strError)
                    End If

                    Try
                        ' If the fault detail carries an element whose local name contains
                        ' "MCCI_", the whole detail becomes the response and send reports 0. In
                        ' that case no retry happens, even for a retryable fault.
                        Dim respXmlDoc As Xml.XmlDocument = getMCCI(ex)
                        If respXmlDoc IsNot Nothing Then
                            m_xmldoc = respXmlDoc
                            Return 0
                        End If
                    Catch ex2 As Exception
                        ' Do nothing
                    End Try
                    ' Only faults whose text contains one of the server's RETRY/REASON/@KEYPHRASE
                    ' values are retried. With no phrases configured, every SOAP fault ends the
                    ' call with -17.
                    If Not IsReasonToRetry(strError) Then
                        Return m_api.setLastError(RxError.ERR_SEND, strError)
                    End If
                Catch ex As Exception
                    Dim strError As String = "send: " & ex.Message
                    If ex.InnerException IsNot Nothing Then
                        strError = strError & "; " & ex.InnerException.Message
                    End If
                    Return m_api.setLastError(RxError.ERR_SEND, strError)
                End Try

                ' Wait
                Dim syncEvents(0) As EventWaitHandle
                ' This local event is never signalled, so if the named event cannot be opened,
                ' WaitAny below sleeps the full m_nRetryWait.
                syncEvents(0) = New EventWaitHandle(False, EventResetMode.AutoReset)
                Try
                    ' Open the event for synchronization with OWR. 
                    ' Open always succeeded but WaitAny return immediately if the event does not exist.
                    syncEvents(0) = EventWaitHandle.OpenExisting("eClaimsAPI")
                Catch ex As Exception
                    m_api.getLogger().logInfo("(Transmitter:send) wait between retries: external sync event RxDesktop does not exist")
                End Try

                ' The wait can be cut short when another process signals the named event
                ' "eClaimsAPI". With the defaults, one wait follows each retryable failure, so
                ' three failures add up to 3 x 50 s = 150 s of waiting.
                Dim indexEvent As Integer = WaitHandle.WaitAny(syncEvents, m_nRetryWait, False)
                If WaitHandle.WaitTimeout <> indexEvent Then
                    m_api.getLogger().logInfo("(Transmitter:send) wait between retries interrupted by external sync event")
                End If

                ' Retry again after the loops finishes
            Next
        Loop While bRetryWithCredentials

        ' Every attempt ended in a retryable fault.
        Return m_api.setLastError(RxError.ERR_SEND, "send: no reply after " & m_nRetries & " tries")
    End Function

    '-------------------------------------------------------------------------------
    ' Get a reply with automatic nack.
    Public Function getResponse() As String Implements ITransmitter.getResponse
        m_api.getLogger().logInfo("(Transmitter:getResponse) getResponse")
        If Not m_initialized Then
            ' Before init, the error code is returned as its decimal text.
            Return CStr(m_api.setLastError(RxError.ERR_INIT_TRANSMITTER, "Failed to initialize the Transmitter component."))
        End If

        ' After any recorded error the response is an empty string, even if an older response is
        ' still held.
        If 0 <> m_api.getErrorHandler().getLastErrorNum() Then
            ' If there was an error, return an empty response
            getResponse = ""
        Else
            getResponse = m_xmldoc.OuterXml
        End If
        Return getResponse
    End Function

    '-------------------------------------------------------------------------------
    ' Create a SOAP envelope whose body holds the given message.
    '
    Private Function CreateSoapEnvelope(ByVal message As String) As SoapEnvelope
        ' Import the eClaimsApi.Request message into a .NET XmlDocument 
        Dim xml As XmlDocument = New XmlDataDocument()
        ' Non-well-formed input throws XmlException here.
        xml.LoadXml(message)

        ' Create the SoapEnvelope and add the contents of the root element of xmlDoc to the SoapEnvelope body
        Dim soapEnvelope As SoapEnvelope = New SoapEnvelope()
        soapEnvelope.Encoding = System.Text.Encoding.GetEncoding("UTF-8")
        ' Only the root element is copied into the body. An XML declaration, or comments outside
        ' the root, are not carried over.
        soapEnvelope.CreateBody().InnerXml = xml.SelectSingleNode("/*").OuterXml

        Return soapEnvelope
    End Function
    '-------------------------------------------------------------------------------
    ' Inspects the message from validates the HL7_INTERACTION_ID field and
    ' searches for the message ID, LOCATION and ACTION in the provider specific config file.
    '-------------------------------------------------------------------------------
    Private Function ReadMessageLocationAndOperation(ByVal interactionId As String) As Long
        m_strLocation = Nothing
        m_strAction = Nothing

        Dim locAndOp As XmlNode
        locAndOp = m_domainCfgDoc.SelectSingleNode("/DOMAIN/MSG_TYPES/TYPE[INTERACTION_ID='" & interactionId & "']")
        If locAndOp Is Nothing Then
            Return m_api.setLastError(RxError.ERR_MSG_NAME_NOT_FOUND, "FindLocationAndOperation: Failed to find in the domain file a message named " & interactionId)
        End If

        Try
            m_strLocation = locAndOp.SelectSingleNode("LOCATION").InnerText.Trim
        Catch ex As Exception
            Return m_api.setLastError(RxError.ERR_LOCATION_NOT_FOUND, "FindLocationAndOperation: Failed to find LOCATION for  " & interactionId)
        End Try

        ' An element present but blank counts as missing.
        If m_strLocation = "" Then
            Return m_api.setLastError(RxError.ERR_LOCATION_NOT_FOUND, "FindLocationAndOperation: Failed to find LOCATION for  " & interactionId)
        End If

        Try
            m_strAction = locAndOp.SelectSingleNode("ACTION").InnerText.Trim
            ' The HL7 namespace is prefixed to the configured ACTION. For example, ACTION "X"
            ' becomes "urn:hl7-org:v3:X".
            m_strAction = hl7Namespace & ":" & m_strAction
        Catch ex As Exception
            Return m_api.setLastError(RxError.ERR_ACTION_NOT_FOUND, "FindLocationAndOperation: Failed to find ACTION for  " & interactionId)
        End Try

        If m_strAction = "" Then
            Return m_api.setLastError(RxError.ERR_ACTION_NOT_FOUND, "FindLocationAndOperation: Failed to find ACTION for  " & interactionId)
        End If

        m_api.getLogger().logInfo("location=" & m_strLocation & ", action=" & m_strAction)
        Return 0
    End Function

    '--------------------------------------------------------------------------------
    ' This must be invoked after a successful call to ReadMessageLocationAndOperation
    '
    Private Function ReadGlobalLocationAndOperation(ByVal serverName As String) As Long

        m_strLocation = Nothing
        m_strAction = Nothing

        Dim serviceLoc As XmlNode
        ' Read global path of the service located on server  
        serviceLoc = m_territoryCfgDoc.SelectSingleNode("//TERRITORY/SERVER[@NAME='" & serverName & "']")
        If serviceLoc Is Nothing Then
            Return m_api.setLastError(RxError.ERR_SERVER_NAME, "ReadGlobalLocationAndOperation: " & CStr(RxError.ERR_SERVER_NAME) & serverName)
        End If

        Try
            ' Looked up relative to this SERVER element, like the URL lookup in setServer.
            m_strLocation = serviceLoc.SelectSingleNode("LOCATION").InnerText.Trim
        Catch ex As Exception
            Return m_api.setLastError(RxError.ERR_LOCATION_NOT_FOUND, "ReadGlobalLocationAndOperation: Failed to find LOCATION for  " & serverName)
        End Try

        If m_strLocation = "" Then
            Return m_api.setLastError(RxError.ERR_LOCATION_NOT_FOUND, "ReadGlobalLocationAndOperation: Failed to find LOCATION for  " & serverName)
        End If

        m_api.getLogger().logInfo("location=" & m_strLocation)

        Try
            ' Unlike the domain-file action, the server-level ACTION is used without the HL7
            ' namespace prefix and may be empty.
            m_strAction = serviceLoc.SelectSingleNode("ACTION").InnerText.Trim
        Catch ex As Exception
            Return m_api.setLastError(RxError.ERR_OPERATION_NOT_FOUND, "ReadGlobalLocationAndOperation: Failed to find OPERATION for  " & serverName)
        End Try

        Return 0
    End Function

    '--------------------------------------------------------------------------------
    ' To use after receiving a response from carrier
    '
    Private Sub SaveResponse()
        m_api.getLogger().logInfo("SaveResponse")
        ' Save the response in a file
        If m_api.getLogger().getLevel() > m_api.getLogger().LEVEL_ERROR() Then
            Try
                Dim strFileName As String = System.IO.Path.GetTempFileName
                m_xmldoc.Save(strFileName)
                m_api.getLogger().logInfo("(Transmitter:SaveResponse) Response message saved in file " & strFileName)
            Catch ex As Exception
                m_api.getLogger().logWarning("(Transmitter:SaveResponse) send: " & ex.InnerException.ToString)
            End Try
        End If
    End Sub

    Public Function prepareForNewRequest(ByVal strTemp As String) As Long Implements ITransmitter.prepareForNewRequest
        m_api.getLogger().logInfo("prepareForNewRequest")
        ' prepareForNewRequest returns the Long default of 0. Clearing the list removes every
        ' header added with addXmlToHeader.
        m_extraHeaderElements.Clear()
    End Function

    '----------------------------------------------------------------------
    ' Compression related methods
    '----------------------------------------------------------------------
    ' enableCompression --  deflate message
    Public Function enableCompression() As Long Implements ITransmitter.enableCompression
        m_api.getLogger().logInfo("enableCompression")
        If Not m_initialized Then
            Return m_api.setLastError(RxError.ERR_INIT_TRANSMITTER, "Failed to initialize the Transmitter component.")
        End If
        m_compressionEnabled = True
        Return 0
    End Function

    ' disableCompression - inflate message
    Public Function disableCompression() As Long Implements ITransmitter.disableCompression
        m_api.getLogger().logInfo("disableCompression")
        If Not m_initialized Then
            Return m_api.setLastError(RxError.ERR_INIT_TRANSMITTER, "Failed to initialize the Transmitter component.")
        End If
        m_compressionEnabled = False
        Return 0
    End Function

    Private Function IsReasonToRetry(ByVal soapFault As String) As Boolean
        Dim result As Boolean = False

        For Each reason4Retry As String In m_soapFaults4Retry
            ' Case-insensitive substring test. For example, the phrase "timeout" matches "send:
            ' Request TIMEOUT".
            If soapFault.ToLower().IndexOf(reason4Retry.ToLower()) <> -1 Then
                result = True
                Exit For
            End If
        Next

        Return result
    End Function

    Private Function SendOnce(ByVal strMsg As String, ByVal transmissionSecurityMode As TransmissionSecurityMode) As Long
        Dim soapEnvelope As SoapEnvelope = CreateSoapEnvelope(strMsg)

        Dim isHl7Msg As Boolean = True

        ' Reading Message ID, LOCATION and ACTION from PTD
        If ReadMessageLocationAndOperation(m_interactionID) <> 0 Then
            ' In case of invalid message type, do not use PTD but local config
            isHl7Msg = False

            Dim lErr As Long = ReadGlobalLocationAndOperation(m_serverName)
            ' Any nonzero Long converts to True here.
            If lErr Then
                Return lErr
            End If
        End If

        ' Initiate the callback to the integration
        Dim webUri As Uri
        Try
            If m_serverUrl.EndsWith("/") And m_strLocation.StartsWith("/") Then ' e.g. running on Windows
                webUri = New Uri(m_serverUrl & m_strLocation.Substring(1))
            ElseIf Not m_serverUrl.EndsWith("/") And Not m_strLocation.StartsWith("/") Then  ' e.g. running on Android
                webUri = New Uri(m_serverUrl & "/" & m_strLocation)
            Else
                webUri = New Uri(m_serverUrl & m_strLocation)
            End If
        Catch ex As Exception
            Return m_api.setLastError(RxError.ERR_INCORRECT_URI, "send: Bad definition for server URL: " & m_serverUrl)
        End Try

        Dim rxClient As New RxSoapClient(m_api.getLogger(), webUri)
        rxClient.Timeout = m_nTimeout

        '------------------------------------------------------
        ' AUT-2367 g. Remove all headers, namespace not needed
        '------------------------------------------------------
        ' Add a testing assertion only if the corresponding flag is set in the configuration file:
        If m_testSoapHeader Then
            Dim testPolicy As New Policy
            testPolicy.Assertions.Add(New CustomTestAssertion(m_strAction, m_creationTimeFormatFlag))
            testPolicy.Assertions.Add(New CustomTraceAssertion(m_api.getLogger(), Me, m_strLocation, m_interactionID))

            rxClient.SetPolicy(testPolicy)

            ' Authentication using a empty SOAP header
        ElseIf m_emptySoapHeader Then
            m_api.getLogger().logDebug("(Transmitter:SendOnce) sending WSIB request...")

            ' Assign an empty SOAP header
            Dim noHeaderPolicy As New Policy
            noHeaderPolicy.Assertions.Add(New CustomNoHeaderAssertion(m_userName, m_password, m_ehrRole, m_api.getLogger))
            noHeaderPolicy.Assertions.Add(New CustomTraceAssertion(m_api.getLogger(), Me, m_strLocation, m_interactionID))

            rxClient.SetPolicy(noHeaderPolicy)

            ' Call-out to the EHR web service (TormeZo:   Hospital Authentication) with HA01 or query the P14 web service
            ' Add security information into the header based on the reply from the readMessageLocationAndOperation() call earlier which reads the PTD.
            ' The PnP PTD provides the means for the API to define the ebHP message service operation that SHOULD be
            ' invoked in the ebXML MessageHeader structure.
            ' Messages defined by the <partnerName>_MSG_EHR_LOG_ON.xml file and ServicesDefinition.wsdl
        Else
            If isHl7Msg Then
                ' Call into the web-service as authenticated user (we cannot use empty header for this specific case):
                ' Ensure a the correct authentication method is specified for this specific transmitter:
                removeXmlFromHeader(HEADERS_AUTHMETHOD_PREFIX, HEADERS_AUTHMETHOD_NAMESPACEURI, HEADERS_AUTHMETHOD_NAME)
                If TransmissionSecurityMode.AUTH_TOKEN = transmissionSecurityMode Then
                    addXmlToHeader(HEADERS_AUTHMETHOD_PREFIX, HEADERS_AUTHMETHOD_NAMESPACEURI, HEADERS_AUTHMETHOD_NAME, HEADERS_AUTHMETHOD_VALUE_AUTHTOKEN)
                ElseIf TransmissionSecurityMode.CREDENTIALS = transmissionSecurityMode Then
                    addXmlToHeader(HEADERS_AUTHMETHOD_PREFIX, HEADERS_AUTHMETHOD_NAMESPACEURI, HEADERS_AUTHMETHOD_NAME, HEADERS_AUTHMETHOD_VALUE_PASSWORD)
                End If

                ' The assertions run in the order they are added here, and the trace assertion is
                ' added last.
                Dim authenticatedPolicy As New Policy
                authenticatedPolicy.Assertions.Add(New CustomEncryptionAssertion(transmissionSecurityMode, m_userName, m_password, m_authToken, m_api.getLogger(), m_creationTimeFormatFlag))
                authenticatedPolicy.Assertions.Add(New CustomSecurityAssertion(transmissionSecurityMode, m_userName, m_password, m_authToken, m_api.getLogger()))
                authenticatedPolicy.Assertions.Add(New CustomFinishingAssertion(m_ehrRole, m_api.getLanguage(), m_strAction, m_api.getMessageId(), m_strMessageIdSource))
                authenticatedPolicy.Assertions.Add(New CustomExtraHeaderAssertion(m_extraHeaderElements))
                authenticatedPolicy.Assertions.Add(New CustomTraceAssertion(m_api.getLogger(), Me, m_strLocation, m_interactionID))

                rxClient.SetPolicy(authenticatedPolicy)
            End If
        End If

        ' Implement GZIP compression only if requested in the config file and if the outbound message is long enough
        If (m_compressionEnabled And strMsg.Length > m_compressionThreshold) Then
            If (Not m_compressorRegistered) Then
                Try
                    Dim creator As New HttpCompressorCreator(m_compressionAlg)
                    ' WebRequest.RegisterPrefix is process-wide and nothing here unregisters it.
                    ' It returns False when the prefix is already registered, and in that case
                    ' registration is attempted again on the next large message.
                    m_compressorRegistered = WebRequest.RegisterPrefix(m_serverUrl, creator) ' WebRequest is the base class for HttpWebRequest so that any sub-types of HttpWebRequest registered, will be used.
                Catch ex As Exception
                    m_api.getLogger().logError("(Transmitter:SendOnce) send: " & ex.Message)
                End Try
            End If
        End If

        ' register Message Processing
        m_api.getLogger().logInfo("(Transmitter:SendOnce) Sending SOAP request to " & rxClient.Destination.Address.Value.AbsoluteUri)

        Dim soapResponse As SoapEnvelope
        ' A SOAP fault surfaces as a SoapException and is handled by send.
        soapResponse = rxClient.SendRequest(m_strAction, soapEnvelope)

        ' retrieve soap body
        Dim innerXml As String = soapResponse.Body.InnerXml

        If m_emptySoapHeader Then
            innerXml = HttpUtility.HtmlDecode(innerXml)

            Dim startIndex As Integer = innerXml.IndexOf("?>")
            Dim endIndex As Integer = innerXml.LastIndexOf(".Message>")
            ' The body is HTML-encoded on these servers. After decoding, the text from just after
            ' the first "?>" through the end of the last ".Message>" (9 characters) is kept. Start
            ' is startIndex + 2 and the exclusive end is endIndex + 9, so the length is endIndex -
            ' startIndex + 7. If either marker is absent, IndexOf returns -1 and Substring throws.
            innerXml = innerXml.Substring(startIndex + 2, endIndex - startIndex + 7)
            innerXml = innerXml.Trim()
        End If

        ' load the response in the local attribute 
        m_xmldoc = New XmlDocument
        m_xmldoc.LoadXml(innerXml)

        ' Extract the new Auth-Token for user credentials (the only way to get new auth-token):
        If TransmissionSecurityMode.CREDENTIALS = transmissionSecurityMode Then
            Dim responseHeaderElement As System.Xml.XmlElement = Nothing
            Try
                responseHeaderElement = soapResponse.Header
            Catch ex As Exception
                m_api.getLogger().logError("(Transmitter:SendOnce) Failed to extract response header: " & ex.Message)
            End Try

            m_authToken = ExtractAuthToken(responseHeaderElement)
            m_authTokenUsername = m_userName
            m_authTokenPasswordHash = m_passwordHash
            saveAuthTokenDetails()
        End If

        Return 0
    End Function

    Private Function ReadTimeout(ByVal crtServer As XmlNode) As Long
        ' Read TIMEOUT
        Try
            Dim nTimeout As Long = crtServer.SelectSingleNode("TIMEOUT/@TIME").InnerText
            ' Only 1 to 299999 ms is accepted. Any other value keeps the current m_nTimeout, which
            ' is the default only if no earlier setServer changed it.
            If nTimeout > 0 And nTimeout < MAX_TIMEOUT Then
                m_nTimeout = nTimeout
            Else
                m_api.getLogger().logWarning("(Transmitter:ReadTimeout) setServer: timeout is out of bounds: " & nTimeout & "; using default value.")
            End If
        Catch ex As Exception
            m_api.getLogger().logWarning("(Transmitter:ReadTimeout) setServer: Failed to read TIMEOUT/@TIME setting; using default value.")
        End Try

        Return 0
    End Function

    Private Function ReadNumberOfRetries(ByVal crtServer As XmlNode) As Long
        ' Read RETRY TIMES
        Try
            ' Only 1 to 9 is accepted. Non-numeric text throws on conversion and keeps the current
            ' value.
            Dim nRetries As Integer = crtServer.SelectSingleNode("RETRY/@TIMES").InnerText
            If nRetries > 0 And nRetries < MAX_RETRIES Then
                m_nRetries = nRetries
            Else
                m_api.getLogger().logWarning("(Transmitter:ReadNumberOfRetries) setServer: num of retries is out of bounds: " & nRetries & "; using default value.")
            End If
        Catch ex As Exception
            m_api.getLogger().logWarning("(Transmitter:ReadNumberOfRetries) setServer: Failed to read RETRY/@TIMES setting; using default value.")
        End Try

        Return 0
    End Function

    Private Function ReadWaitTimeBetweenRetries(ByVal crtServer As XmlNode) As Long
        ' Time to wait between retries, in milliseconds:
        Try
            ' Only 1 to 599999 ms is accepted. Text that is not an Integer throws in CInt and
            ' keeps the current value.
            Dim nRetryWaitMillis As Long = CInt(crtServer.SelectSingleNode("RETRY/@WAIT").InnerText)
            If nRetryWaitMillis > 0 And nRetryWaitMillis < MAX_RETRY_WAIT Then
                m_nRetryWait = nRetryWaitMillis
            Else
                m_api.getLogger().logWarning("(Transmitter:ReadWaitTimeBetweenRetries) setServer: wait time between retries is out of bounds: " & nRetryWaitMillis & "; using default value.")
            End If
        Catch ex As Exception
            m_api.getLogger().logWarning("(Transmitter:ReadWaitTimeBetweenRetries) setServer: Failed to read RETRY/@WAIT setting; using default value.")
        End Try

        Return 0
    End Function

    Private Function ReadSoapFaultsForRetry(ByVal crtServer As XmlNode) As Long
        ' Soap faults eligible for retry
        m_soapFaults4Retry.Clear()
        Dim soapFaults As XmlNodeList = crtServer.SelectNodes("RETRY/REASON/@KEYPHRASE")
        If soapFaults.Count = 0 Then
            m_api.getLogger().logWarning("(Transmitter:ReadSoapFaultsForRetry) setServer: definitions of soap faults eligible for retry not found")
        End If

        For Each soapFault As XmlNode In soapFaults
            m_soapFaults4Retry.Add(soapFault.Value)
        Next

        Return 0
    End Function

    Private Function ReadIsEmptySoapHeader(ByVal crtServer As XmlNode) As Long
        Try
            Dim isEmptySoapHeader = crtServer.SelectSingleNode("EMPTY_HEADER")
            If isEmptySoapHeader Is Nothing Then
                m_api.getLogger().logWarning("(Transmitter:ReadIsEmptySoapHeader) setServer: definition of empty soap header not found")
            Else
                ' Boolean.Parse accepts "true" or "false" in any case. Any other text gives False.
                ' A missing element leaves the previous setting in place.
                m_emptySoapHeader = Boolean.Parse(isEmptySoapHeader.InnerText)
            End If
        Catch ex As Exception
            m_emptySoapHeader = False
        End Try
        Return 0
    End Function


    Private Function ReadHowToIdMessage(ByVal crtServer As XmlNode) As Long
        Try
            m_strMessageIdSource = crtServer.SelectSingleNode("MESSAGEID/@SOURCE").InnerText
            ' Only the prefix is tested, case-insensitively. "External" becomes "external", and
            ' anything else becomes "internal".
            If m_strMessageIdSource.StartsWith("int", StringComparison.OrdinalIgnoreCase) Then
                m_strMessageIdSource = "internal"
            ElseIf m_strMessageIdSource.StartsWith("ext", StringComparison.OrdinalIgnoreCase) Then
                m_strMessageIdSource = "external"
            Else
                m_strMessageIdSource = "internal" ' Default
            End If
        Catch ex As Exception
            m_strMessageIdSource = "internal" ' Default
        End Try
        Return 0
    End Function

    Private Function ReadCompressionSettings(ByVal crtServer As XmlNode) As Long

        Dim activeStatusInTheConfigFile As String

        ' Read Compression
        Try
            ' read the (in)active status of the compression
            activeStatusInTheConfigFile = crtServer.SelectSingleNode("COMPRESSION/@ACTIVE").Value
            activeStatusInTheConfigFile = activeStatusInTheConfigFile.ToUpper()
            ' ON and OFF are compared after ToUpper, so "on" is accepted. Any other value keeps
            ' the current setting.
            If (activeStatusInTheConfigFile <> COMPRESSION_ON And activeStatusInTheConfigFile <> COMPRESSION_OFF) Then
                m_api.getLogger().logWarning("(Transmitter:ReadCompressionSettings) setServer: COMPRESSION/@ACTIVE setting is neither ON nor OFF: " & activeStatusInTheConfigFile & "; using the default state of " & m_compressionEnabled)
            Else
                If activeStatusInTheConfigFile = COMPRESSION_ON Then
                    m_compressionEnabled = True
                Else ' activeStatusInTheConfigFile = COMPRESSION_OFF
                    ' don't compress
                    m_compressionEnabled = False
                End If
            End If
        Catch ex As Exception
            m_api.getLogger().logWarning("(Transmitter:ReadCompressionSettings) setServer: Failed to read COMPRESSION/@ACTIVE setting; using default value of " & m_compressionEnabled)
        End Try

        Try
            ' read which algortihm to use
            m_compressionAlg = crtServer.SelectSingleNode("COMPRESSION/@ALGORITHM").Value
        Catch ex As Exception
            m_api.getLogger().logWarning("(Transmitter:ReadCompressionSettings) setServer: Failed to read COMPRESSION/@ALGORITHM setting; using default value of " & m_compressionAlg)
        End Try

        Try
            ' read from which data size the message must be compressed
            Dim cp As String = crtServer.SelectSingleNode("COMPRESSION/@THRESHOLD").Value
            ' The threshold is not bounded. A missing or non-numeric value keeps the current one.
            m_compressionThreshold = Long.Parse(cp)
        Catch ex As Exception
            m_api.getLogger().logWarning("(Transmitter:ReadCompressionSettings) setServer: Failed to read COMPRESSION/@THRESHOLD setting; using default value of " & m_compressionThreshold)
        End Try

        Return 0

    End Function
    ''' <summary>
    ''' The match is made on the local names of the direct element children of Detail. What is
    ''' imported, though, is the whole Detail element, which becomes the document root.
    ''' </summary>
    Private Function getMCCI(ByVal soapEx As SoapException) As XmlDocument
        ' Return XMLNode for  MCCI response message type
        For Each node As XmlNode In soapEx.Detail.ChildNodes
            ' Checking the node name not the node content
            If (node.NodeType = XmlNodeType.Element And node.LocalName.Contains("MCCI_")) Then
                ' DOM requires owner document before appending child
                Dim messageXmlDoc As XmlDocument = New XmlDocument()
                Try
                    Dim messageXmlNode As XmlNode = messageXmlDoc.ImportNode(soapEx.Detail, True)
                    messageXmlDoc.AppendChild(messageXmlNode)
                    Return messageXmlDoc
                Catch ex As Exception
                    m_api.getLogger().logError(ex.Message)
                End Try
            End If
        Next node
        Return Nothing
    End Function


    '''''''''''''''''''''''''''''''''''''''
    ' Methods implemented for ITransmitter
    '''''''''''''''''''''''''''''''''''''''
    Public Function setInteractionID(ByRef strInteractionID As String) As Long Implements ITransmitter.setInteractionID
        m_interactionID = strInteractionID
        Return 0
    End Function

    Public Function getIsEmptySoapHeader() As Boolean Implements ITransmitter.getIsEmptySoapHeader
        Return m_emptySoapHeader
    End Function

    ''' <summary>
    ''' Receives an envelope through ITransmitter. send reads its header when a credentials attempt
    ''' faults.
    ''' </summary>
    Private Function soapResponseReceived(ByVal soapResponse As Microsoft.Web.Services3.SoapEnvelope) As Boolean Implements ITransmitter.soapResponseReceived
        m_soapResponse = soapResponse
        Return True
    End Function

    ''' <summary>
    ''' Returns the UTF-8 text of the base64 BinarySecurityToken found under a header child named
    ''' "Security". Names are matched by local name only, ignoring namespaces. A token that fails to
    ''' decode is skipped and the search continues. Returns Nothing when no token is found.
    ''' </summary>
    Private Function ExtractAuthToken(ByVal headerXmlElement As System.Xml.XmlElement) As String

        If headerXmlElement Is Nothing Then
            m_api.getLogger().logError("(Transmitter:ExtractAuthToken) SOAP header is not found.")
        ElseIf Not headerXmlElement.HasChildNodes Then
            m_api.getLogger().logError("(Transmitter:ExtractAuthToken) SOAP header does not contain any children.")
        Else
            Dim childItemsCollection As System.Xml.XmlNodeList = headerXmlElement.ChildNodes
            Dim childItem As System.Xml.XmlNode
            Dim childChildItemsCollection As System.Xml.XmlNodeList
            Dim childChildItem As System.Xml.XmlNode

            ' iterate over the first level children until:
            ' - Node is named "Security" AND Node has children
            For i = 0 To childItemsCollection.Count - 1
                childItem = childItemsCollection.Item(i)
                If childItem.LocalName.Equals("Security") And childItem.HasChildNodes Then
                    ' get the 2nd level children collection:
                    childChildItemsCollection = childItem.ChildNodes

                    ' iterate over the 2nd level children until:
                    ' - Node is named "BinarySecurityToken"
                    For j = 0 To childChildItemsCollection.Count - 1
                        childChildItem = childChildItemsCollection.Item(j)
                        If childChildItem.LocalName.Equals("BinarySecurityToken") Then
                            ' Found it: return the Node's InnerText Base64-Decoded:
                            Try
                                Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(childChildItem.InnerText))
                            Catch ex As Exception
                                m_api.getLogger().logError("(Transmitter:ExtractAuthToken) Failed to Base64 decode auth-token. Exception: " & ex.Message)
                                Continue For
                            End Try
                        End If
                    Next
                End If
            Next
        End If

        m_api.getLogger().logInfo("(Transmitter:ExtractAuthToken) Failed to extract the auth-token from the SOAP HEADER response.")
        Return Nothing
    End Function

    Private Function saveAuthTokenDetails() As Boolean

        Try
            ' Delete the file when no details are present:
            If My.Computer.FileSystem.FileExists(System.IO.Path.GetTempPath() + AUTHTOKENDETAILS_FILENAME) Then
                My.Computer.FileSystem.DeleteFile(System.IO.Path.GetTempPath() + AUTHTOKENDETAILS_FILENAME)
            End If

            ' Save Auth Details (if present):
            If m_authTokenUsername IsNot Nothing And m_authTokenPasswordHash IsNot Nothing And m_authToken IsNot Nothing Then
                Dim authTokenDetailsStream As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(System.IO.Path.GetTempPath() + AUTHTOKENDETAILS_FILENAME, False, System.Text.Encoding.UTF8)
                Dim aesPasswordKey As String = RxCrypto.GenerateKey(AUTHTOKENDETAILS_ENCRYPTION_PASSWORD)
                Dim encryptedUsername As String = RxCrypto.EncryptString(m_authTokenUsername, aesPasswordKey)
                Dim encryptedPasswordHash As String = RxCrypto.EncryptString(m_authTokenPasswordHash, aesPasswordKey)
                Dim encryptedAuthToken As String = RxCrypto.EncryptString(m_authToken, aesPasswordKey)
                authTokenDetailsStream.WriteLine(encryptedUsername)
                authTokenDetailsStream.WriteLine(encryptedPasswordHash)
                authTokenDetailsStream.WriteLine(encryptedAuthToken)
                ' The stream is closed only after all three lines are written.
                authTokenDetailsStream.Close()
            ElseIf System.IO.File.Exists(System.IO.Path.GetTempPath() + AUTHTOKENDETAILS_FILENAME) Then
                System.IO.File.Delete(System.IO.Path.GetTempPath() + AUTHTOKENDETAILS_FILENAME)
            End If

            Return True
        Catch ex As Exception
            m_api.getLogger().logError("Failed to save auth details to file: " & ex.Message)
            Return False
        End Try
    End Function

    Private Function loadAuthTokenDetails() As Boolean
        Try
            If My.Computer.FileSystem.FileExists(System.IO.Path.GetTempPath() + AUTHTOKENDETAILS_FILENAME) Then
                Using authTokenDetailsStream As System.IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(System.IO.Path.GetTempPath() + AUTHTOKENDETAILS_FILENAME, System.Text.Encoding.UTF8)
                    Dim aesPasswordKey As String = RxCrypto.GenerateKey(AUTHTOKENDETAILS_ENCRYPTION_PASSWORD)
                    ' Lines are read in the order saveAuthTokenDetails writes them: user name,
                    ' password hash, token. If decryption fails part-way, the earlier fields stay set
                    ' and the later ones keep their old values. send uses a token only when all three
                    ' are non-Nothing.
                    m_authTokenUsername = RxCrypto.DecryptString(authTokenDetailsStream.ReadLine(), aesPasswordKey)
                    m_authTokenPasswordHash = RxCrypto.DecryptString(authTokenDetailsStream.ReadLine(), aesPasswordKey)
                    m_authToken = RxCrypto.DecryptString(authTokenDetailsStream.ReadLine(), aesPasswordKey)
                End Using
            End If
            Return True
        Catch ex As Exception
            ' A cache that cannot be read does not stop init. send then falls back to credentials,
            ' because the fields it needs stay Nothing.
            m_api.getLogger().logError("Failed to load auth details from file: " & ex.Message)
            Return False
        End Try

    End Function

End Class
