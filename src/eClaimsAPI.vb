''' <summary>
''' Declares the contracts for a claims-messaging client, split into logging, message building and
''' reading, queuing, transport and polling roles, plus IApi, a facade that repeats many of their
''' signatures. Each role interface opens with an init that receives the Api by reference and a
''' configuration file path; IMessaging, ITransmitter and IPolling also take a territory and a
''' domain. A request is built with createRequest, section and value calls, closed with
''' finalizeRequest and read back with getRequest. A reply is loaded with loadResponse and read with
''' the getValue and hasNext/getNext members. As interfaces, these fix only signatures; call order
''' and the meaning of each Long result are left to implementers.
''' </summary>
Public Interface ILogging
    ''' <summary>
    ''' Interfaces here cannot hold constants, so levels are functions, each paired with a STRING_
    ''' name that matches the getLevel/setLevel and getStrLevel/setStrLevel forms.
    ''' </summary>
    Function LEVEL_ERROR() As Integer
    Function LEVEL_WARNING() As Integer
    Function LEVEL_INFO() As Integer
    Function LEVEL_DEBUG() As Integer

    Function STRING_ERROR() As String
    Function STRING_WARNING() As String
    Function STRING_INFO() As String
    Function STRING_DEBUG() As String

    ''' <summary>
    ''' Because api is ByRef, an implementation may replace the caller's reference, not just use it.
    ''' </summary>
    Function init(ByRef api As Api, ByVal strConfigFile As String) As Long

    Function getLevel() As Integer
    Function getStrLevel() As String
    Function setLevel(ByVal newLevel As Integer) As Integer
    Function setStrLevel(ByVal newLevel As String) As String
    Function enable(ByVal enableFlag As Boolean) As Boolean
    Function logDebug(ByVal s As String) As Long
    Function logInfo(ByVal s As String) As Long
    Function logWarning(ByVal s As String) As Long
    Function logError(ByVal s As String) As Long
    ''' <summary>
    ''' The documents are passed ByVal, which is the default here, so an implementation can alter
    ''' their contents but cannot swap the caller's variable.
    ''' </summary>
    Function saveHL7Out(xmlDoc As Xml.XmlDocument, Optional ByVal interactionId As String = "") As Long
    Function saveSoapOut(xmlDoc As Xml.XmlDocument, Optional ByVal location As String = "", Optional ByVal interactionId As String = "") As Long
    Function saveSoapIn(xmlDoc As Xml.XmlDocument) As Long
End Interface

Public Interface IMessaging
    Function init(ByRef api As Api, ByVal strConfigFile As String, ByVal territory As String, ByVal domain As String) As Long
    Function createRequest(ByVal strMsgName As String) As Long
    Function addSection(ByVal strSectionName As String) As Long
    Function endSection(ByVal sectionName As String) As Long
    Function addSectionNode(ByVal strVarName As String, ByVal newNode As Xml.XmlNode) As Long
    Function addSectionXml(ByVal strVarName As String, ByVal strXmlValue As String) As Long
    ''' <summary>
    ''' Both setters take identical arguments, and bAppend is False when omitted.
    ''' </summary>
    Function setValue(ByVal strVarName As String, ByVal strVarValue As String, Optional bAppend As Boolean = False) As Long
    Function setAllValues(ByVal strVarName As String, ByVal strVarValue As String, Optional bAppend As Boolean = False) As Long
    Function finalizeRequest() As Long
    Function getRequest() As String
    Function loadResponse(ByVal strXmlResponse As String) As Long
    Function getCurrentType() As String
    Function getValue(ByVal strVarName As String) As String
    Function getValueAsNode(ByVal strVarName As String) As Xml.XmlNode
    Function getValueAsXml(ByVal strVarName As String) As String

    ''' <summary>
    ''' The hasNext* members return Boolean while getNextValue returns the value, giving a
    ''' test-then-read pair for walking repeated sections and values.
    ''' </summary>
    Function hasRecursiveSection(ByVal strSectionName As String) As Boolean
    Function hasNextSection(ByVal strSectionName As String) As Boolean
    Function hasNextValue(ByVal strVarName As String) As Boolean
    Function getNextValue(ByVal strVarName As String) As String
    ''' <summary>
    ''' This overload takes file content as fileBase64, whereas IApi.addFileAttachment takes a
    ''' filePath.
    ''' </summary>
    Function addFileAttachment(ByVal fileName As String, ByVal fileDescription As String, ByVal fileBase64 As String) As Long
End Interface

Public Interface IQueuing
    Function init(ByRef api As Api, ByVal strConfigFile As String) As Long
    ''' <summary>
    ''' Queuing is enabled with a user name, password and role, the same three values
    ''' ITransmitter.setUserCredentials takes.
    ''' </summary>
    Function enableQueuing(ByVal userName As String, ByVal pswd As String, ByVal role As String) As Long
    ''' <summary>
    ''' ttlType is a String, not a number.
    ''' </summary>
    Function put(ByVal msg As String, ByVal ttlType As String) As Long
    Function pull() As String
    Function discardQueue() As Long
    Function disableQueuing() As Long
End Interface

Public Interface ITransmitter
    Function init(ByRef api As Api, ByVal strConfigFile As String, ByVal territory As String, ByVal domain As String) As Long
    Function setServer(ByVal strServerName As String) As Long
    Function getServer() As String
    Function setUserCredentials(ByVal userName As String, ByVal password As String, ByVal role As String) As Long
    Function send(ByVal strMsg As String) As Long
    Function getResponse() As String
    Function addXmlToHeader(ByVal strPrefix As String, ByVal strNamespace As String, ByVal strName As String, ByVal innerXml As String) As Long
    Function prepareForNewRequest(ByVal strTemp As String) As Long
    Function enableCompression() As Long
    Function disableCompression() As Long

    ''' <summary>
    ''' The ID is ByRef, so an implementation may write back to the caller's variable.
    ''' </summary>
    Function setInteractionID(ByRef strInteractionID As String) As Long
    Function getIsEmptySoapHeader() As Boolean
    ''' <summary>
    ''' Takes the SOAP envelope type from the Microsoft.Web.Services3 library and reports a Boolean.
    ''' </summary>
    Function soapResponseReceived(ByVal soapResponse As Microsoft.Web.Services3.SoapEnvelope) As Boolean
End Interface

''' <summary>
''' Without an access modifier this interface is Friend, visible only inside its assembly; IApi
''' below is the same.
''' </summary>
Interface IPolling
    Function init(ByRef api As Api, ByVal strConfigFile As String, ByVal territory As String, ByVal domain As String) As Long
    ''' <summary>
    ''' Unlike enableQueuing, polling is enabled with a user name and role but no password.
    ''' </summary>
    Function enablePolling(ByVal userName As String, ByVal role As String) As Long
    Function poll(ByVal sPollRequest As String) As Long
    ''' <summary>
    ''' Returns a Long, unlike the Boolean hasNext* members of IMessaging.
    ''' </summary>
    Function hasPollResponse() As Long
    Function getPollResponse() As String
End Interface

Interface IApi
    ''' <summary>
    ''' Only this init makes the configuration file optional; it defaults to Nothing, and no Api
    ''' reference is taken.
    ''' </summary>
    Function init(ByVal territory As String, ByVal domain As String, Optional ByVal configFile As String = Nothing) As Long
    Function setBaseFolder(ByVal strBasePath As String) As Long


    ' MESSAGING ----------------------------------------------------------------------
    Function createRequest(ByVal strMsgName As String) As Long
    ''' <summary>
    ''' With createRequest above, these repeat every IMessaging signature except init and
    ''' addFileAttachment.
    ''' </summary>
    Function addSection(ByVal strSectionName As String) As Long
    Function endSection(ByVal sectionName As String) As Long
    Function addSectionNode(ByVal strVarName As String, ByVal newNode As Xml.XmlNode) As Long
    Function addSectionXml(ByVal strVarName As String, ByVal strXmlValue As String) As Long
    Function setValue(ByVal strVarName As String, ByVal strVarValue As String, Optional bAppend As Boolean = False) As Long
    Function setAllValues(ByVal strVarName As String, ByVal strVarValue As String, Optional bAppend As Boolean = False) As Long
    Function finalizeRequest() As Long

    Function getRequest() As String

    Function loadResponse(ByVal strXmlResponse As String) As Long
    Function getCurrentType() As String
    Function getValue(ByVal strVarName As String) As String
    Function getValueAsNode(ByVal strVarName As String) As Xml.XmlNode
    Function getValueAsXml(ByVal strVarName As String) As String
    Function hasNextSection(ByVal strSectionName As String) As Boolean
    Function hasNextValue(ByVal strVarName As String) As Boolean
    Function getNextValue(ByVal strVarName As String) As String
    Function hasRecursiveSection(ByVal strSectionName As String) As Boolean

    ' QUEUING ----------------------------------------------------------------------
    Function setServer(ByVal strServerName As String) As Long
    ''' <summary>
    ''' setServer through disableCompression repeat ITransmitter signatures; enableQueuing through
    ''' discardQueue repeat IQueuing ones.
    ''' </summary>
    Function setUserCredentials(ByVal userName As String, ByVal password As String, ByVal role As String) As Long
    Function addXmlToHeader(ByVal strPrefix As String, ByVal strNamespace As String, ByVal strName As String, ByVal innerXml As String) As Long
    Function send(ByVal strMsg As String) As Long
    Function getResponse() As String
    Function enableCompression() As Long
    Function disableCompression() As Long
    Function enableQueuing(ByVal userName As String, ByVal pswd As String, ByVal role As String) As Long
    Function disableQueuing() As Long
    Function put(ByVal msg As String, ByVal ttlType As String) As Long
    Function pull() As String
    Function discardQueue() As Long

    ' API ---------------------------------------------------------------------
    Function getVersion() As String
    Function getLastError() As String
    ''' <summary>
    ''' nErr is ByRef, so the implementation may change the caller's variable.
    ''' </summary>
    Function getErrorDesc(ByRef nErr As Integer) As String
    Function getStatus() As Long
    Function getStatusDesc() As String

    Function setLanguage(ByVal lang As String) As Long
    Function getLanguage() As String
    ''' <summary>
    ''' Returns a String rather than the Long that the other setters here return.
    ''' </summary>
    Function setMessageId(ByVal strMessageId As String) As String
    Function getMessageId() As String

    ''' <summary>
    ''' Typed as Object, so callers need a cast or late binding to reach logger members.
    ''' </summary>
    Function getLogger() As Object
    ' New File Attachment Function
    Function addFileAttachment(ByVal fileName As String, ByVal fileDescription As String, ByVal filePath As String) As Long
End Interface
