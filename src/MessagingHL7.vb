' Builds outgoing XML request messages from a template document guided by a mapping file, and
' reads values out of incoming response messages through the same kind of mapping. init loads the
' API and domain configuration; createRequest picks a message type, loads its template into a
' working copy and a pristine copy plus its mapping, and addSection, endSection, setValue and the
' other writers then resolve upper-cased names against the current mapping node and write into the
' working copy. finalizeRequest prunes unused template sections, sets the root namespace, cleans
' interval and nullFlavor markup, logs and optionally validates the result. loadResponse switches
' to reading, after which hasNextSection, hasRecursiveSection and hasNextValue walk matching nodes
' through a small stack of enumerators. Errors go through m_api.setLastError, whose result most
' methods return.
Imports System.Xml
Imports System.Web
Imports System.IO

''' <summary>
''' The three identifiers fix the COM class, interface and event identities under which the class is
''' registered; COM clients bind to these values, so changing one makes the class look different to
''' them.
''' </summary>
<ComClass(MessagingHL7.ClassId, MessagingHL7.InterfaceId, MessagingHL7.EventsId)> _
Public Class MessagingHL7
    Implements IMessaging

#Region "COM GUIDs"
    Public Const ClassId As String = "7e17dd20-5784-4ef6-932f-6f7b03b1e406"
    Public Const InterfaceId As String = "fb34c5c1-a340-4153-b03f-612e31eee3c2"
    Public Const EventsId As String = "bf2cb409-53ec-4b10-b9b1-5a8f3b6a2a4a"
#End Region

    ''' <summary>
    ''' Phase flag read only by endSection: the request phase closes an RxSection pushed by
    ''' addSection, the response phase closes a loop level opened by hasNextSection or
    ''' hasRecursiveSection. createRequest sets REQUEST and loadResponse sets RESPONSE; before
    ''' either it stays NOT_SET, which endSection handles like the response phase.
    ''' </summary>
    Private PHASE_NOT_SET As Integer = -1
    Private PHASE_REQUEST As Integer = 0
    Private PHASE_RESPONSE As Integer = 1
    Private m_crtPhase As Integer = PHASE_NOT_SET

    ''' <summary>
    ''' Mapping element whose SECTIONS and VALUES children are searched when a name is resolved, so
    ''' the same name can mean different things under different sections. It moves down to a
    ''' section's element when the section is entered and back up two levels, past the SECTIONS
    ''' container, when it is left; createRequest and loadResponse reset it to the mapping root.
    ''' </summary>
    Private m_crtNodeInMap As XmlNode = Nothing
    ''' <summary>
    ''' Section element found by the last GetSectionXpath or GetXpathForRecursiveSection call; it is
    ''' copied into m_crtNodeInMap only once the section is actually entered, so a failed add leaves
    ''' the mapping position unchanged.
    ''' </summary>
    Private m_tempCrtNodeInMap As XmlNode = Nothing
    ''' <summary>
    ''' Request section currently being written; addSection inserts new sections under its node, and
    ''' relative value XPaths in setValue and setAllValues are evaluated from it. Outside any
    ''' section it wraps the document element with an empty name.
    ''' </summary>
    Private m_crtSectionInDoc As RxSection = Nothing
    ''' <summary>
    ''' Interaction identifier of the current message, taken from the domain configuration in
    ''' createRequest or from the response in loadResponse; finalizeRequest passes it to the logger
    ''' and getCurrentType returns it.
    ''' </summary>
    Private m_strInteractionId As String = Nothing
    ''' <summary>
    ''' Both flags come from the API configuration in init and become True only for the exact value
    ''' "1". VALIDATE makes finalizeRequest run ValidateRequest; USE_WIPE chooses WIPE-attribute
    ''' pruning instead of NEW-attribute pruning, and addSection marks its copies to match.
    ''' </summary>
    Private m_validate As Boolean = False
    Private m_useWipe As Boolean = False

    Private m_api As Api
    Private m_strDomainPath As String

    ''' <summary>
    ''' Working document that receives sections and values, or holds the loaded response; m_xmlTpl
    ''' keeps the same template untouched, so addSection can clone clean sections from it and count
    ''' how many placeholder copies of a path the template itself contains.
    ''' </summary>
    Private m_xmldoc As HL7Document = New HL7Document
    Private m_xmlTpl As HL7Document = New HL7Document
    Private m_xmlMap As XmlDocument = New XmlDocument
    Private m_xmlDomainCfg As XmlDocument = New XmlDocument
    ''' <summary>
    ''' Stack of open request sections; while inside a section its top is the same object as
    ''' m_crtSectionInDoc, and endSection pops it. createRequest clears it so sections left open by
    ''' an earlier request are dropped.
    ''' </summary>
    Private m_sectionsInDoc As Collections.Stack = New Collections.Stack

    ''' <summary>
    ''' Value iteration state for the response phase: m_crtValue names the value being enumerated by
    ''' m_iValueEnum, and m_crtNode is the node it last produced, read by getNextValue. Setting
    ''' m_crtValue to "" forces the next hasNextValue to start a fresh enumeration.
    ''' </summary>
    Private m_iValueEnum As Collections.IEnumerator
    Private m_crtValue As String
    Private m_crtNode As XmlNode
    ''' <summary>
    ''' Node of the response section currently being visited, and the mapping XPath of that section;
    ''' value and nested section XPaths are evaluated from this node, and a nested section's
    ''' absolute XPath has this XPath stripped as a prefix. Nothing means no loop is active and
    ''' lookups start at the document root.
    ''' </summary>
    Private m_crtNodeInCrtSection As XmlNode
    Private m_crtSectionXPath As String

    ''' <summary>
    ''' Parallel arrays forming a stack of open section loops in the response phase, one slot per
    ''' nesting level holding its name, XPath, matched nodes and enumerator; m_nIndexOfCrtSection is
    ''' the top slot, -1 when empty. The arrays have 21 slots (0 to 20), which bounds the nesting
    ''' depth.
    ''' </summary>
    Private m_aSectionList(20) As XmlNodeList
    Private m_iSectionEnum(20) As Collections.IEnumerator
    Private m_aSectionName(20) As String
    Private m_aSectionXPath(20) As String
    Private m_nIndexOfCrtSection As Integer = -1

    Public Sub New()
        MyBase.New()
    End Sub

#Region "Public interface"

    ''' <summary>
    ''' Reads the API configuration for the two module flags, finds the TERRITORY by name and the
    ''' DOMAIN by name inside it, and loads that domain's configuration, whose folder then prefixes
    ''' every template and mapping path. Must run before any other call, since every method reports
    ''' through m_api. Returns 0, or the value setLastError returns for the failed step.
    ''' </summary>
    Public Function init(ByRef apiInstance As Api, ByVal strApiCfgFile As String, ByVal territory As String, ByVal domain As String) As Long Implements IMessaging.init
        Dim strDomainCfgFile As String
        Dim xmlApiCfg As XmlDocument = New XmlDocument

        m_api = apiInstance

        Try
            xmlApiCfg.Load(strApiCfgFile)
        Catch e As Exception
            Return m_api.setLastError(RxError.ERR_LOAD_API_CONFIG, "Initialize: Failed to open API config file " & strApiCfgFile)
        End Try

        Dim attrValidate As XmlAttribute
        ' A missing attribute or any value other than "1" leaves the flag as it is; nothing here
        ' resets it to False, so on a reused instance a True from an earlier init remains.
        attrValidate = xmlApiCfg.SelectSingleNode("//CONFIG/COMMON/MESSAGING/MODULE/@VALIDATE")
        If Not attrValidate Is Nothing Then
            If "1" = attrValidate.Value Then
                m_validate = True
            End If
        End If

        Dim attrUseWipe As XmlAttribute
        attrUseWipe = xmlApiCfg.SelectSingleNode("//CONFIG/COMMON/MESSAGING/MODULE/@USE_WIPE")
        If Not attrUseWipe Is Nothing Then
            If "1" = attrUseWipe.Value Then
                m_useWipe = True
            End If
        End If

        ' Territory and domain names are placed between single quotes in the XPath, so a name
        ' containing a single quote makes the expression invalid. The domain is searched only
        ' among DOMAIN children of the matched territory.
        Dim nodeTerritory As XmlNode = xmlApiCfg.SelectSingleNode("//CONFIG/TERRITORY[@NAME='" & territory & "']")
        If nodeTerritory Is Nothing Then Return m_api.setLastError(RxError.ERR_LOAD_TERRITORY_CFG, "Initialize: Failed to find territory " & territory & " in " & strApiCfgFile)
        Dim strTerritoryFolder As String = RxUtils.getApiFolder() & nodeTerritory.SelectSingleNode("@CONFIG").Value

        Dim nodeDomain As XmlNode = nodeTerritory.SelectSingleNode("DOMAIN[@NAME='" & domain & "']")
        If nodeDomain Is Nothing Then Return m_api.setLastError(RxError.ERR_LOAD_DOMAIN_CFG, "Initialize: Failed to find domain " & domain & " in " & strApiCfgFile)
        strDomainCfgFile = RxUtils.getApiFolder() & nodeDomain.SelectSingleNode("@CONFIG").Value
        ' Keeps everything up to and including the last path separator of either kind. Example:
        ' for C:\api\cfg/domain.xml the last backslash is at 6 and the slash at 10, so
        ' Substring(0, 11) gives C:\api\cfg/. With no separator both searches give -1 and the
        ' folder is the empty string.
        m_strDomainPath = strDomainCfgFile.Substring(0, Max(strDomainCfgFile.LastIndexOf("\"), strDomainCfgFile.LastIndexOf("/")) + 1)
        Try
            m_xmlDomainCfg.Load(strDomainCfgFile)
        Catch e As Exception
            Return m_api.setLastError(RxError.ERR_LOAD_DOMAIN_CFG, "Initialize: Failed to load domain configuration file " & strDomainCfgFile)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Starts a new request: resolves the message type, loads the template into both documents and
    ''' the mapping, and resets the section context to the document element. Must follow init, since
    ''' paths and lookups use the domain configuration it loaded.
    ''' </summary>
    Public Function createRequest(ByVal strMsgName As String) As Long Implements IMessaging.createRequest
        ' The phase is set before the argument check, so even a failed call makes endSection use
        ' request behaviour.
        m_crtPhase = PHASE_REQUEST

        ' Or evaluates both sides, which is harmless here because comparing Nothing to "" in
        ' Visual Basic gives True rather than an error.
        If strMsgName Is Nothing Or strMsgName = "" Then
            Return m_api.setLastError(RxError.ERR_ARG_EMPTY, "createRequest: Argument cannot be empty.")
        End If
        m_api.getLogger().logInfo("createRequest(" & strMsgName & ")")

        Dim nodeMessage As XmlNode
        ' The argument is first matched as a message NAME and then as an INTERACTION_ID; in the
        ' first case the interaction identifier is read from the TYPE's own INTERACTION_ID child,
        ' in the second the argument itself is used.
        nodeMessage = m_xmlDomainCfg.SelectSingleNode("//DOMAIN/MSG_TYPES/TYPE[NAME='" & strMsgName & "']")
        If nodeMessage Is Nothing Then
            nodeMessage = m_xmlDomainCfg.SelectSingleNode("//DOMAIN/MSG_TYPES/TYPE[INTERACTION_ID='" & strMsgName & "']")
            If nodeMessage Is Nothing Then
                Return m_api.setLastError(RxError.ERR_MSG_NAME_NOT_FOUND, "createRequest: Failed to find in the domain file a message named " & strMsgName)
            Else
                ' strMsgName is actually an interactionId
                m_strInteractionId = strMsgName
            End If
        Else
            m_strInteractionId = nodeMessage.SelectSingleNode("INTERACTION_ID").InnerText.Trim()
        End If

        'find template and mapping configs in target domain config file
        Dim strTemplateCfgFile As String = nodeMessage.SelectSingleNode("TEMPLATE").InnerText.Trim()

        Try
            ' The same template file goes into both documents: m_xmldoc is filled and pruned,
            ' while m_xmlTpl stays as loaded and serves addSection as the source of clean section
            ' copies and placeholder counts.
            m_xmldoc.Load(m_strDomainPath & strTemplateCfgFile)
            m_xmlTpl.Load(m_strDomainPath & strTemplateCfgFile)
        Catch e As Exception
            Return m_api.setLastError(RxError.ERR_LOAD_TEMPLATE, "createRequest: Failed to load template file " & m_strDomainPath & strTemplateCfgFile)
        End Try

        ' The variable is reused for the mapping file name, which is loaded from the same domain
        ' folder as the template.
        strTemplateCfgFile = nodeMessage.SelectSingleNode("MAPPING").InnerText.Trim()
        Try
            m_xmlMap.Load(m_strDomainPath & strTemplateCfgFile)
        Catch e As Exception
            Return m_api.setLastError(RxError.ERR_LOAD_MAPPING, "createRequest: Failed to load mapping file " & m_strDomainPath & strTemplateCfgFile)
        End Try

        Dim nodeRoot As XmlNode
        ' The mapping root is the starting context for section and value names; below, the
        ' document element wrapped in an unnamed RxSection becomes the outermost open section and
        ' the open-section stack is emptied.
        nodeRoot = m_xmlMap.DocumentElement
        ' set the current node pointer to the root of the map 
        m_crtNodeInMap = nodeRoot

        ' initialize current section with doc element but node will not be considered
        m_crtSectionInDoc = New RxSection("", m_xmldoc.DocumentElement, "")
        ' Sections the last request left open belong to its document.
        m_sectionsInDoc.Clear()

        Return 0
    End Function

    ''' <summary>
    ''' Inserts a copy of a template section into the open request section and makes it the new open
    ''' section, so values and nested sections set afterwards land inside it until the matching
    ''' endSection. The name is resolved only among the sections declared under the current mapping
    ''' node.
    ''' </summary>
    Public Function addSection(ByVal strSectionName As String) As Long Implements IMessaging.addSection

        Err.Clear()
        If strSectionName Is Nothing OrElse strSectionName.Trim() = "" Then
            Return m_api.setLastError(RxError.ERR_VAR_EMPTY, "addSection: Name of the section or value cannot be empty.")
        End If
        ' Names are upper-cased before lookup, so section and value element names in the mapping
        ' must be upper case to be found.
        strSectionName = strSectionName.ToUpper()

        m_api.getLogger().logInfo("addSection(" & strSectionName & ")")

        Dim strSectionXpathInMap As String

        strSectionXpathInMap = GetSectionXpath(strSectionName)
        If strSectionXpathInMap = "" Then
            Return Err.Number
        End If

        ' Counts how many copies of this path the unmodified template holds, with a trailing index
        ' dropped. Example: mapping XPath /r/a/b[1] is counted as /r/a/b, and a template with one
        ' b gives 1. Zero means the path names nothing in the template.
        Dim nodeCountInTemplateDoc As Integer = m_xmlTpl.SelectNodes(DropLastIndexFromPath(strSectionXpathInMap)).Count
        If nodeCountInTemplateDoc = 0 Then
            Return m_api.setLastError(RxError.ERR_SECTION_XPATH, "addSection: Bad XPATH (does not identify a node in the template) for section " & strSectionName)
        End If

        Dim strRelativeXpath As String
        ' The section's mapping XPath must start with the open section's absolute XPath; that
        ' prefix plus its separating slash is cut off to get a path relative to the open section
        ' node. Example: open /r/a and section /r/a/b[1] give length 4 + 1 = 5 and the relative
        ' path b[1]. An empty prefix adds no slash and keeps the whole XPath.
        If strSectionXpathInMap.StartsWith(m_crtSectionInDoc.GetAbsoluteXPath()) Then
            Dim nCrtSectionXpathLength As Integer = m_crtSectionInDoc.GetAbsoluteXPath().Length
            If nCrtSectionXpathLength > 0 Then
                nCrtSectionXpathLength += 1
            End If

            'relative path for section
            strRelativeXpath = strSectionXpathInMap.Substring(nCrtSectionXpathLength)
        Else
            Return m_api.setLastError(RxError.ERR_SECTION_XPATH, "addSection: Bad XPATH (does not identify a node in the template) for section " & strSectionName)
        End If

        ' look in current section and see if something can be written
        Dim nodesExistingInDoc As XmlNodeList
        ' The existing nodes on this path under the open section end with the template's
        ' placeholder copies; the insert point is the first of them, found by counting back by the
        ' template's count. Example: template count 1 and three matches, two added sections plus
        ' the placeholder, give index 3 - 1 = 2, so new sections stay in call order ahead of the
        ' placeholder.
        nodesExistingInDoc = m_xmldoc.SelectNodesStartingFromNode(m_crtSectionInDoc.GetSectionNode(), DropLastIndexFromPath(strRelativeXpath))
        ' When fewer nodes exist than the template count, the index falls outside the list, the
        ' indexer returns Nothing, and the insert below fails into the Catch.
        Dim nodeInsertPoint As XmlElement = nodesExistingInDoc(nodesExistingInDoc.Count - nodeCountInTemplateDoc)

        Try
            Dim nodeNewSection As XmlElement
            ' The copy comes from the pristine template, so it carries template content rather
            ' than values already written into earlier copies.
            nodeNewSection = m_xmlTpl.SelectSingleNode(strSectionXpathInMap)

            Dim ImportedSection As XmlElement = m_xmldoc.ImportNode(nodeNewSection, True)
            ' With USE_WIPE the template marks prunable sections with WIPE, and the copy loses
            ' that mark so RemoveAllSectionsWithWipeAttribute keeps it; otherwise the copy gets
            ' NEW="1", which RemoveAllSectionsExceptThoseAdded uses to tell added sections from
            ' template placeholders.
            If m_useWipe Then
                ImportedSection.RemoveAttribute("WIPE")
            Else
                ImportedSection.SetAttribute("NEW", "1")
            End If
            Dim newInsertedNode As XmlNode
            newInsertedNode = nodeInsertPoint.ParentNode.InsertBefore(ImportedSection, nodeInsertPoint)

            ' The inserted node becomes the open section with its mapping XPath as absolute path,
            ' is pushed for endSection to pop, and the mapping position moves to the section's own
            ' element found by GetSectionXpath.
            m_crtSectionInDoc = New RxSection(strSectionName, newInsertedNode, strSectionXpathInMap)
            m_sectionsInDoc.Push(m_crtSectionInDoc)

            ' at the end of addSection the node in map takes into consideration our section
            m_crtNodeInMap = m_tempCrtNodeInMap
        Catch e As System.Exception
            Return m_api.setLastError(RxError.ERR_SECTION_XPATH, "addSection: Bad XPATH (does not identify a node in the template) for section " & strSectionName)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Closes the innermost open section: in the request phase it pops the RxSection stack,
    ''' otherwise it pops one loop level left by hasNextSection or hasRecursiveSection. In both
    ''' cases the mapping position moves back to the enclosing section's element.
    ''' </summary>
    Public Function endSection(ByVal sectionName As String) As Long Implements IMessaging.endSection

        Err.Clear()
        If sectionName Is Nothing OrElse sectionName.Trim() = "" Then
            Return m_api.setLastError(RxError.ERR_VAR_EMPTY, "endSection: Name of the section or value cannot be empty.")
        End If
        sectionName = sectionName.ToUpper()

        m_api.getLogger().logInfo("endSection(" & sectionName & ")")

        If m_crtPhase = PHASE_REQUEST Then

            ' Only the innermost open section can be closed; a different name is rejected and
            ' nothing is popped.
            If m_crtSectionInDoc.GetSectionName() <> sectionName Then
                Return m_api.setLastError(RxError.ERR_SECTION_MISMATCH, "endSection does not match the addSection for a section named " & sectionName)
            End If
            ' Pop and then Peek; when the stack becomes empty Peek throws
            ' InvalidOperationException and the open section falls back to the document element,
            ' as after createRequest.
            m_sectionsInDoc.Pop()
            Try
                m_crtSectionInDoc = m_sectionsInDoc.Peek()
            Catch e As Exception
                m_crtSectionInDoc = New RxSection("", m_xmldoc.DocumentElement, "")
            End Try

            ' we do not exit a section, 
            ' so at the beginning of addSection the node in map has to be the parent node of the node in map
            ' that corresponds to sectionName
            Try
                ' A section element sits inside a SECTIONS container, so two ParentNode steps
                ' reach the enclosing section's element. Example: /CONFIG/SECTIONS/A goes to
                ' SECTIONS and then to CONFIG. If either step yields Nothing the map root is used.
                m_crtNodeInMap = m_crtNodeInMap.ParentNode.ParentNode
            Catch e As Exception
                ' this is not correct but we are optimistic
                m_crtNodeInMap = m_xmlMap.DocumentElement
            End Try
        Else

            ' Response phase. Once hasNextSection or hasRecursiveSection has returned False its
            ' level is already popped, so a call here afterwards closes the enclosing level
            ' instead, or is ignored when none remains.
            If m_nIndexOfCrtSection = -1 Then
                m_api.getLogger().logWarning("endSection: calling endSection does not make sense, since there is no active section; call is ignored;")
                Return 0
            End If

            ' The top slot is emptied, including its enumerator, and the index steps back; the
            ' outer level's enumerator still holds its current node, which becomes the section
            ' context again. At index -1 the array access throws and the Catch restores the
            ' no-loop state.
            m_aSectionName(m_nIndexOfCrtSection) = ""
            m_aSectionXPath(m_nIndexOfCrtSection) = ""
            m_aSectionList(m_nIndexOfCrtSection) = Nothing
            m_iSectionEnum(m_nIndexOfCrtSection) = Nothing

            Try
                m_nIndexOfCrtSection -= 1
                m_crtNodeInCrtSection = m_iSectionEnum(m_nIndexOfCrtSection).Current
                m_crtSectionXPath = m_aSectionXPath(m_nIndexOfCrtSection)
            Catch e As Exception
                m_crtNodeInCrtSection = Nothing
                m_crtSectionXPath = ""
                m_nIndexOfCrtSection = -1
            End Try
            ' we do not exit a section, 
            ' so at the beginning of hasNextSection the node in map has to be the parent node of the node in map
            ' that corresponds to sectionName
            Try
                m_crtNodeInMap = m_crtNodeInMap.ParentNode.ParentNode
            Catch e As Exception
                ' this is not correct but we are optimistic
                m_crtNodeInMap = m_xmlMap.DocumentElement
            End Try
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Inserts a caller-built XML node, copied into the working document, in front of the template
    ''' placeholders of a section path. Unlike addSection it searches the whole document rather than
    ''' the open section, does not open the section, does not move the mapping position and adds no
    ''' NEW mark to the copy.
    ''' </summary>
    Public Function addSectionNode(ByVal strSectionName As String, ByVal newNode As Xml.XmlNode) As Long Implements IMessaging.addSectionNode

        Err.Clear()
        If strSectionName Is Nothing Or strSectionName = "" Then
            Return m_api.setLastError(RxError.ERR_VAR_EMPTY, "addSectionNode: Name of the section or value cannot be empty.")
        End If
        strSectionName = strSectionName.ToUpper()

        m_api.getLogger().logInfo("addSectionNode(" & strSectionName & ")")

        If newNode Is Nothing Then
            Return m_api.setLastError(RxError.ERR_XML_FRAGMENT, "addSectionNode: Failed to load the given XML fragment " & strSectionName)
        End If

        Dim strSectionXpathInMap As String

        strSectionXpathInMap = GetSectionXpath(strSectionName)
        If strSectionXpathInMap = "" Then
            Return Err.Number
        End If

        ' Placeholder count from the template and existing matches from the whole working
        ' document, both on the path without its trailing index; the insert point is then chosen
        ' as in addSection.
        Dim nodeCountInTemplateDoc As Integer = m_xmlTpl.SelectNodes(DropLastIndexFromPath(strSectionXpathInMap)).Count

        Dim nodesExistingInDoc As Xml.XmlNodeList
        nodesExistingInDoc = m_xmldoc.SelectNodes(DropLastIndexFromPath(strSectionXpathInMap))
        Dim nodeInsertPoint As Xml.XmlNode = nodesExistingInDoc(nodesExistingInDoc.Count - nodeCountInTemplateDoc)

        Try
            ' ImportNode makes a deep copy owned by m_xmldoc, since the DOM refuses to insert a
            ' node that belongs to another document. An out-of-range insert point gives Nothing
            ' and lands in the Catch.
            nodeInsertPoint.ParentNode.InsertBefore(m_xmldoc.ImportNode(newNode, True), nodeInsertPoint)
        Catch e As System.Exception
            Err.Number = RxError.ERR_SECT_NOT_FOUND
            Err.Description = "addSectioNode: Failed to find in the template a section named: " & strSectionName
            ' Err is cleared when the Catch ends, so the error is recorded here.
            Return m_api.setLastError(Err.Number, "addSectionNode: " & Err.Description)
        End Try

        ' On success Err.Number is the value left after Err.Clear, and setLastError's result for
        ' it is returned.
        Return m_api.setLastError(Err.Number, "addSectionNode: " & Err.Description)
    End Function

    ''' <summary>
    ''' Parses an XML string and inserts its first top-level node in front of the template
    ''' placeholders of a section path, searching the whole working document like addSectionNode;
    ''' the section is not opened, the mapping position does not move and no NEW mark is added.
    ''' </summary>
    Public Function addSectionXml(ByVal strSectionName As String, ByVal strXmlValue As String) As Long Implements IMessaging.addSectionXml

        Err.Clear()
        If strSectionName Is Nothing Or strSectionName = "" Then
            Return m_api.setLastError(RxError.ERR_VAR_EMPTY, "addSectionXml: Name of the section or value cannot be empty.")
        End If
        strSectionName = strSectionName.ToUpper()

        m_api.getLogger().logInfo("addSectionXml " & strSectionName & ", " & strXmlValue)

        ' Comparing Nothing with = in Visual Basic treats it as "", so Nothing, "" and
        ' whitespace-only text all fail here.
        If strXmlValue = Nothing OrElse strXmlValue.Trim() = "" Then
            Return m_api.setLastError(RxError.ERR_XML_FRAGMENT, "addSectionXml: Failed to load the given XML fragment " & strSectionName)
        End If

        Dim xmlSectionSubtree As New Xml.XmlDocument
        Try
            ' The wrapper lets the fragment have several top-level nodes and use the xsi prefix
            ' without declaring it. A parse failure is passed on with the number and text Err
            ' holds inside the Catch.
            xmlSectionSubtree.LoadXml("<DocRoot xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>" & strXmlValue & "</DocRoot>")
        Catch e As System.Exception
            Return m_api.setLastError(Err.Number, Err.Description)
        End Try

        Dim strSectionXpathInMap As String

        strSectionXpathInMap = GetSectionXpath(strSectionName)
        If strSectionXpathInMap = "" Then
            Return Err.Number
        End If

        Dim nodeCountInTemplateDoc As Integer = m_xmlTpl.SelectNodes(DropLastIndexFromPath(strSectionXpathInMap)).Count

        Dim nodesExistingInDoc As Xml.XmlNodeList
        nodesExistingInDoc = m_xmldoc.SelectNodes(DropLastIndexFromPath(strSectionXpathInMap))
        Dim nodeInsertPoint As Xml.XmlNode = nodesExistingInDoc(nodesExistingInDoc.Count - nodeCountInTemplateDoc)

        Try
            ' xmlSectionSubtree.FirstChild is the wrapper, so only its first child is inserted.
            ' Example: "<a/><b/>" inserts <a/> and drops <b/>.
            Dim newSubtreeImported As Xml.XmlNode = m_xmldoc.ImportNode(xmlSectionSubtree.FirstChild, True)
            nodeInsertPoint.ParentNode.InsertBefore(newSubtreeImported.FirstChild, nodeInsertPoint)
        Catch e As System.Exception
            Err.Number = RxError.ERR_SECT_NOT_FOUND
            Err.Description = "addSectionXml: Failed to find in the template a section named: " & strSectionName
            ' Err is cleared when the Catch ends, so the error is recorded here.
            Return m_api.setLastError(Err.Number, "addSectionXml: " & Err.Description)
        End Try

        Return m_api.setLastError(Err.Number, "addSectionXml: " & Err.Description)
    End Function

    ''' <summary>
    ''' Writes one value into the working document at the XPath the current mapping node gives for
    ''' the name: relative XPaths are evaluated from the open section, absolute ones from the
    ''' document. Returns setLastError's result, with ERR_VAR_NOT_FOUND when no match could take the
    ''' value.
    ''' </summary>
    Public Function setValue(ByVal strVarName As String, ByVal strNewValue As String, Optional ByVal bAppend As Boolean = False) As Long Implements IMessaging.setValue

        Err.Clear()
        If strVarName Is Nothing Or strVarName = "" Then
            Return m_api.setLastError(RxError.ERR_VAR_EMPTY, "setValue: Name of the section or value cannot be empty.")
        End If
        strVarName = strVarName.ToUpper()

        m_api.getLogger().logInfo("setValue (" & strVarName & ", " & strNewValue & ", " & bAppend & ")")

        Dim bIsWritten As Boolean = False
        Dim strXpathOfValue As String
        strXpathOfValue = GetValueXpath(strVarName)
        If strXpathOfValue Is Nothing Then
            Return Err.Number
        End If
        Dim nodeList As Xml.XmlNodeList
        If IsXPathRelative(strXpathOfValue) Then
            ' look in current section and see if something can be written
            nodeList = m_xmldoc.SelectNodesStartingFromNode(m_crtSectionInDoc.GetSectionNode(), strXpathOfValue)
        Else
            ' look everywhere
            nodeList = m_xmldoc.SelectNodes(strXpathOfValue)
        End If

        If IsNothing(nodeList) Then
            Return m_api.setLastError(RxError.ERR_VAR_NOT_FOUND, "setValue: Failed to find in the template a variable named " & strVarName & ". Please check the XPATH in the mapping file.")
        End If

        Dim i As Integer = 0
        ' Goes through the matches in order and writes to the first one that is empty or, with
        ' bAppend, to the first one at all. Example: matches x holding "1" and y empty with
        ' bAppend False: x is skipped and y gets the value; with bAppend True, x becomes "1"
        ' followed by the value.
        Do While i < nodeList.Count And Not bIsWritten
            'We check if node contains plain text, or the string value of an attribute
            Dim nodeWhereToWrite As Xml.XmlNode
            nodeWhereToWrite = nodeList.Item(i)

            ' only one node will get the new value - the most matching one

            Dim nodeWithValue As Xml.XmlNode
            nodeWithValue = nodeList.Item(i)

            Dim strCrtValInDoc As String = ""
            ' For an attribute its value is the current value; for an element it is the trimmed
            ' text of its first Text child, and nodeWithValue then points at that child. An
            ' element with no Text child keeps itself as nodeWithValue with current value "".
            If nodeWhereToWrite.NodeType = Xml.XmlNodeType.Attribute Then
                nodeWithValue = nodeWhereToWrite
                strCrtValInDoc = nodeWhereToWrite.Value
            Else
                For Each nodeChild As XmlNode In nodeWhereToWrite.ChildNodes()
                    If nodeChild.NodeType = Xml.XmlNodeType.Text Then
                        strCrtValInDoc = nodeChild.InnerText.Trim()
                        nodeWithValue = nodeChild
                        Exit For
                    End If
                Next
            End If

            ' Encoding matters only in the element case below, where the value goes into InnerXml;
            ' attribute values and InnerText are escaped by the DOM. Example: a<b is inserted as
            ' the text a&lt;b.
            Dim encStrNewValue As String = HttpUtility.HtmlEncode(strNewValue)
            If strCrtValInDoc = "" Then
                ' With an empty current value, Nothing removes an attribute altogether, and any
                ' other value replaces it.
                If nodeWithValue.NodeType = Xml.XmlNodeType.Attribute Then
                    If strNewValue Is Nothing Then
                        Dim nodeAttrWithValue As Xml.XmlAttribute
                        nodeAttrWithValue = nodeWithValue
                        nodeAttrWithValue.OwnerElement.RemoveAttribute(nodeAttrWithValue.LocalName)
                    Else
                        nodeWithValue.Value = strNewValue
                    End If
                Else
                    ' The encoded value is placed in front of the element's existing markup.
                    ' Example: <v><x/></v> given 5 becomes <v>5<x/></v>.
                    nodeWithValue.InnerXml = encStrNewValue & nodeList.Item(i).InnerXml
                End If
                bIsWritten = True
            Else
                ' A match that already has a value while bAppend is False is left alone and the
                ' loop goes on to the next one.
                If bAppend Then
                    If nodeWithValue.NodeType = Xml.XmlNodeType.Attribute Then
                        If strNewValue Is Nothing Then
                            Dim nodeAttrWithValue As Xml.XmlAttribute
                            nodeAttrWithValue = nodeWithValue
                            nodeAttrWithValue.OwnerElement.RemoveAttribute(nodeAttrWithValue.LocalName)
                        Else
                            nodeWithValue.Value = nodeWithValue.Value & strNewValue
                        End If
                    Else
                        ' Appending uses the trimmed text, so surrounding whitespace is lost: " ab
                        ' " plus "c" gives "abc".
                        nodeWithValue.InnerText = strCrtValInDoc & strNewValue
                    End If
                    bIsWritten = True
                End If
            End If
            i += 1
        Loop
        If Not bIsWritten Then
            Err.Number = RxError.ERR_VAR_NOT_FOUND
            Err.Description = "setValue: Failed to find in the template a variable named " & strVarName
        End If
        Return m_api.setLastError(Err.Number, Err.Description)

    End Function

    ''' <summary>
    ''' Writes the value into every node the name's XPath matches, relative to the open section or
    ''' from the document root, replacing or appending to each node's text. Zero matches is not an
    ''' error.
    ''' </summary>
    Public Function setAllValues(ByVal strVarName As String, ByVal strVarValue As String, Optional ByVal bAppend As Boolean = False) As Long Implements IMessaging.setAllValues

        Err.Clear()
        If strVarName Is Nothing Or strVarName = "" Then
            Return m_api.setLastError(RxError.ERR_VAR_EMPTY, "setAllValues: Name of the section or value cannot be empty.")
        End If
        strVarName = strVarName.ToUpper()

        m_api.getLogger().logInfo("setAllValues (" & strVarName & ", " & strVarValue & ")")

        ' Runtime errors jump to ProcError, and success falls through into it too, so setLastError
        ' receives Err.Number, 0 when nothing failed.
        On Error GoTo ProcError
        Dim strXpathOfValue As String
        strXpathOfValue = GetValueXpath(strVarName)
        If strXpathOfValue Is Nothing Then
            Return Err.Number
        End If
        Dim nodeList As Xml.XmlNodeList
        If IsXPathRelative(strXpathOfValue) Then
            ' look in current section and see if something can be written
            nodeList = m_xmldoc.SelectNodesStartingFromNode(m_crtSectionInDoc.GetSectionNode(), strXpathOfValue)
        Else
            ' look everywhere
            nodeList = m_xmldoc.SelectNodes(strXpathOfValue)
        End If

        Dim i As Integer
        ' Every match gets the value, unlike setValue, which writes one. InnerText escapes it.
        For i = 0 To nodeList.Count - 1
            If (bAppend) Then
                ' Reading InnerText joins all descendant text and setting it replaces all children
                ' with one text node. Example: <v><a>1</a><b>2</b></v> appended with 3 becomes
                ' <v>123</v>.
                nodeList.Item(i).InnerText = nodeList.Item(i).InnerText & strVarValue
            Else
                nodeList.Item(i).InnerText = strVarValue
            End If
        Next

        m_api.getLogger().logInfo("setAllValues: found " & nodeList.Count & " variables to set")

ProcError:
        Return m_api.setLastError(Err.Number, "setAllValues: " & Err.Description)
    End Function

    ''' <summary>
    ''' Finishes the request in a fixed order: prune unused template sections, set the root
    ''' namespace, clean interval and nullFlavor markup, log the document, then optionally validate.
    ''' Returns 0 or the error of the first failing step; a failed namespace step only logs a
    ''' warning.
    ''' </summary>
    Public Overridable Function finalizeRequest() As Long Implements IMessaging.finalizeRequest
        Err.Clear()

        m_api.getLogger().logInfo("finalizeRequest")

        Dim result As Long = 0
        ' The pruning mode must match what addSection did: WIPE mode removes everything still
        ' marked WIPE, the other mode removes matches of writable section paths that lack NEW.
        If m_useWipe Then
            result = RemoveAllSectionsWithWipeAttribute()
        Else
            result = RemoveAllSectionsExceptThoseAdded()
        End If

        If result <> 0 Then
            Return m_api.setLastError(RxError.ERR_REMOVE_TMPL_SECT, "finalizeRequest: Failed to remove the empty template sections.")
        End If

        Try
            ' Sets an attribute named xmlns on the root element. With no root element the cast
            ' gives Nothing, the call throws and only a warning is logged.
            CType(m_xmldoc.SelectSingleNode("/*"), Xml.XmlElement).SetAttribute("xmlns", "urn:hl7-org:v3")
        Catch e As System.Exception
            m_api.getLogger().logWarning("finalizeRequest: Failed to set namespace xmlns urn:hl7-org:v3 at the document root level.")
        End Try

        ' SolveIVL must run before SolveNullFlavor. A child such as <high value="" nullFlavor=""/>
        ' under an IVL element is removed by SolveIVL; if SolveNullFlavor ran first it would strip
        ' both empty attributes, the child would no longer match *[@value] and would remain as
        ' <high/>.
        If SolveIVL() <> 0L Then
            Return m_api.setLastError(RxError.ERR_IVL, "finalizeRequest: Failed to clean up IVL section")
        End If

        If SolveNullFlavor() <> 0L Then
            Return m_api.setLastError(RxError.ERR_NULL_FLAVOR, "finalizeRequest: Failed to clean up nullFlavor attributes.")
        End If

        ' The document is logged before validation, so it is saved even when validation then
        ' fails.
        m_api.getLogger().saveHL7Out(m_xmldoc, m_strInteractionId)

        If m_validate Then
            ' ValidateRequest only logs rule failures as warnings; its result is what setLastError
            ' returns for the Err.Number left at its end.
            If ValidateRequest() <> 0 Then
                Return m_api.setLastError(RxError.ERR_VALIDATION, "finalizeRequest: The business validation (as defined in the mapping file) of xml message failed.")
            End If
        End If

        Return 0
    End Function

    ' The document being built or read; createRequest and loadResponse reload this same object.
    Friend Function getXmlDocument() As HL7Document
        Return m_xmldoc
    End Function

    Public Function getRequest() As String Implements IMessaging.getRequest
        ' Serialises whatever m_xmldoc holds, so after loadResponse this is the response, not the
        ' last request.
        Return m_xmldoc.OuterXml
    End Function

    ''' <summary>
    ''' Loads a response message, extracts the message element from a surrounding envelope,
    ''' determines its interaction identifier, finds the matching TYPE in the domain configuration
    ''' and loads its mapping. All loop and value state is reset, so reading starts at the document
    ''' root with the mapping root as context.
    ''' </summary>
    Public Function loadResponse(ByVal strXmlResponse As String) As Long Implements IMessaging.loadResponse
        Dim nodeMessage As XmlNode

        Err.Clear()
        ' These resets happen before the argument check, so even a failed call ends any loop in
        ' progress; m_crtNodeInMap is reset only once the mapping has loaded.
        m_nIndexOfCrtSection = -1
        m_crtNodeInCrtSection = Nothing
        m_crtValue = ""
        m_crtPhase = PHASE_RESPONSE
        m_strInteractionId = Nothing

        If strXmlResponse Is Nothing Or strXmlResponse = "" Then
            Return m_api.setLastError(RxError.ERR_ARG_EMPTY, "loadResponse: Argument cannot be empty.")
        End If

        Try
            ' Malformed input makes getSoapBodyContent or LoadXml throw, which is reported as
            ' ERR_LOAD_RESPONSE.
            strXmlResponse = getSoapBodyContent(strXmlResponse)
            m_xmldoc.LoadXml(strXmlResponse)
            m_api.getLogger().logInfo("loadResponse: response message loaded successfully")
        Catch e As System.Exception
            Return m_api.setLastError(RxError.ERR_LOAD_RESPONSE, "Failed to load the XML response string.")
        End Try

        Dim xmlel As XmlElement
        ' The identifier comes from the extension attribute of an interactionId element when the
        ' transmitter reports an empty SOAP header, otherwise from the root element's local name.
        ' The unprefixed name in the XPath matches only an interactionId element in no namespace.
        If m_api.getTramsmitterImpl().getIsEmptySoapHeader() Then

            xmlel = m_xmldoc.SelectSingleNode("//*/interactionId")
            If xmlel Is Nothing Then Return m_api.setLastError(RxError.ERR_INTERACTIONID, "loadResponse: Failed to find interactionId in the given response message.")
            m_strInteractionId = xmlel.GetAttribute("extension")
        Else
            xmlel = m_xmldoc.SelectSingleNode("/*")
            m_strInteractionId = xmlel.LocalName
        End If

        ' If the identifier is not a known type, the root's first child is tried instead and, when
        ' that is known, becomes the whole document. Example: an unknown wrapper root whose first
        ' child is a known message element leaves just that element in m_xmldoc.
        nodeMessage = m_xmlDomainCfg.SelectSingleNode("//DOMAIN/MSG_TYPES/TYPE[INTERACTION_ID='" & m_strInteractionId & "']")
        If nodeMessage Is Nothing Then
            ' we continue, this has to work, the known answer document root carries the res interaction id
            xmlel = m_xmldoc.SelectSingleNode("/*").FirstChild
            m_strInteractionId = xmlel.LocalName

            nodeMessage = m_xmlDomainCfg.SelectSingleNode("//DOMAIN/MSG_TYPES/TYPE[INTERACTION_ID='" & m_strInteractionId & "']")
            If nodeMessage Is Nothing Then
                Return m_api.setLastError(RxError.ERR_MSG_TYPE_NOT_FOUND, "loadResponse: Failed to find in the domain.cfg file the definition for interactionId " & m_strInteractionId)
            Else
                ' we need to remove the soapBody
                m_xmldoc.RemoveAll()
                ' RemoveAll detaches the old root, but xmlel still belongs to m_xmldoc, so it can
                ' be appended directly as the new document element.
                m_xmldoc.AppendChild(xmlel)
            End If
        End If
        m_api.getLogger().logInfo("loadResponse: interactionId=" & m_strInteractionId)

        ' The mapping path is relative to the domain folder found by init.
        Dim strMappingCfgFile As String = nodeMessage.SelectSingleNode("MAPPING").InnerText.Trim()
        Try
            m_xmlMap.Load(m_strDomainPath & strMappingCfgFile)
            m_crtNodeInMap = m_xmlMap.DocumentElement
        Catch e As Exception
            Return m_api.setLastError(RxError.ERR_LOAD_MAPPING, "loadResponse: Failed to load mapping file " & strMappingCfgFile)
        End Try
        m_api.getLogger().logInfo("loadResponse: loaded mapping file " & m_strDomainPath & strMappingCfgFile)

        Return 0
    End Function

    Public Function getCurrentType() As String Implements IMessaging.getCurrentType
        ' Nothing until createRequest or loadResponse sets it; loadResponse clears it first, so
        ' after a failed load it holds Nothing or whatever identifier was found before the
        ' failure.
        Return m_strInteractionId
    End Function

    ''' <summary>
    ''' Returns the text of the first node the name's XPath matches, evaluated from the current
    ''' response section node or, outside a loop, from the document root. Returns Nothing when the
    ''' name is unknown or nothing matches.
    ''' </summary>
    Public Function getValue(ByVal strVarName As String) As String Implements IMessaging.getValue

        If strVarName Is Nothing Or strVarName = "" Then
            m_api.setLastError(RxError.ERR_VAR_EMPTY, "getValue: Name of the section or value cannot be empty.")
            Return Nothing
        End If
        strVarName = strVarName.ToUpper()

        m_api.getLogger().logInfo("getValue(" & strVarName & ")")

        Dim strXpathOfValue As String
        strXpathOfValue = GetValueXpath(strVarName)
        If strXpathOfValue Is Nothing Then
            Return Nothing
        End If

        Dim nodeTarget As Xml.XmlNode = Nothing
        If m_crtNodeInCrtSection Is Nothing Then
            nodeTarget = m_xmldoc.SelectSingleNode(strXpathOfValue)
        Else
            nodeTarget = m_xmldoc.SelectSingleNodeStartingFromNode(m_crtNodeInCrtSection, strXpathOfValue)
        End If

        getValue = Nothing
        If Not nodeTarget Is Nothing Then
            Try
                ' FirstChild.InnerText reads only the first child: an attribute's text, or an
                ' element's first child. Example: <v>ab<i>c</i></v> gives ab. A node without
                ' children throws here and yields "".
                getValue = nodeTarget.FirstChild.InnerText
            Catch e As System.Exception
                ' most likely there is no attribute - this is not an error
                getValue = ""
            End Try
        End If

        Return getValue
    End Function

    ''' <summary>
    ''' Returns the matched node itself, still part of m_xmldoc, so changes to it change the loaded
    ''' document. The search context is chosen as in getValue.
    ''' </summary>
    Public Function getValueAsNode(ByVal strVarName As String) As Xml.XmlNode Implements IMessaging.getValueAsNode

        If strVarName Is Nothing Or strVarName = "" Then
            m_api.setLastError(RxError.ERR_VAR_EMPTY, "getValueAsNode: Name of the section or value cannot be empty.")
            Return Nothing
        End If
        strVarName = strVarName.ToUpper()

        m_api.getLogger().logInfo("getValueAsNode(" & strVarName & ")")

        Dim strXpathOfValue As String
        strXpathOfValue = GetValueXpath(strVarName)
        If strXpathOfValue Is Nothing Then
            Return Nothing
        End If

        Try
            If m_crtNodeInCrtSection Is Nothing Then
                Return m_xmldoc.SelectSingleNode(strXpathOfValue)
            Else
                Return m_xmldoc.SelectSingleNodeStartingFromNode(m_crtNodeInCrtSection, strXpathOfValue)
            End If
        Catch e As Exception
            m_api.setLastError(Err.Number, "getValueAsNode" & Err.Description)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the inner markup of the first match, or Nothing with the error recorded when nothing
    ''' matches, since InnerXml is then read from Nothing.
    ''' </summary>
    Public Function getValueAsXml(ByVal strVarName As String) As String Implements IMessaging.getValueAsXml

        If strVarName Is Nothing Or strVarName = "" Then
            m_api.setLastError(RxError.ERR_VAR_EMPTY, "getValueAsXml: Name of the section or value cannot be empty.")
            Return Nothing
        End If
        strVarName = strVarName.ToUpper()

        m_api.getLogger().logInfo("getValueAsXml(" & strVarName & ")")

        Dim strXpathOfValue As String
        strXpathOfValue = GetValueXpath(strVarName)
        If strXpathOfValue Is Nothing Then
            Return Nothing
        End If

        Try
            If m_crtNodeInCrtSection Is Nothing Then
                Return m_xmldoc.SelectSingleNode(strXpathOfValue).InnerXml
            Else
                Return m_xmldoc.SelectSingleNodeStartingFromNode(m_crtNodeInCrtSection, strXpathOfValue).InnerXml
            End If
        Catch e As Exception
            m_api.setLastError(Err.Number, "getValueAsXml: " & Err.Description)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Advances a loop over the occurrences of a section in the loaded document and makes the next
    ''' one the context for values and nested sections; returns False and pops the loop when none
    ''' remain. Call it repeatedly with the same name: a different name, or no active loop, opens a
    ''' new nested level.
    ''' </summary>
    Public Function hasNextSection(ByVal strSectionName As String) As Boolean Implements IMessaging.hasNextSection
        If strSectionName Is Nothing Or strSectionName = "" Then
            m_api.setLastError(RxError.ERR_VAR_EMPTY, "hasNextSection: Name of the section or value cannot be empty.")
            Return False
        End If
        strSectionName = strSectionName.ToUpper()

        hasNextSection = False
        m_api.getLogger().logInfo("hasNextSection(" & strSectionName & ")")

        Dim bIsNewSection As Boolean = False
        If m_nIndexOfCrtSection = -1 Then
            ' starting to work with a list of repeating sections 
            ' we are in main request
            bIsNewSection = True
        ElseIf strSectionName <> m_aSectionName(m_nIndexOfCrtSection) Then
            ' current section in this loop finished, now go after the next repeating section ...
            ' we are in a loop looking for another section with the same name but with a different 
            ' current context (a different encompassing parent node)
            bIsNewSection = True
        End If

        If bIsNewSection Then
            ' this is the first time hasNextSection is called for the new section
            Dim nIndexOfNextSection As Integer = m_nIndexOfCrtSection + 1
            Dim strSectionXpathInMap As String
            ' The name is resolved under the current mapping node; on failure no level is pushed
            ' and False is returned.
            strSectionXpathInMap = GetSectionXpath(strSectionName)
            If strSectionXpathInMap = "" Then
                Return False
            End If
            ' already done in call to GetSectionXpath, but make sure ...
            m_crtNodeInMap = m_tempCrtNodeInMap

            m_aSectionName(nIndexOfNextSection) = strSectionName
            m_aSectionXPath(nIndexOfNextSection) = strSectionXpathInMap

            ' Outside any section the section XPath is evaluated from the root. Inside one, an
            ' absolute XPath must start with the enclosing section's XPath, and that prefix plus
            ' the slash is cut off; a relative XPath is used as it is. Example: enclosing /r/a and
            ' section /r/a/b give b, evaluated from the enclosing node.
            If m_crtNodeInCrtSection Is Nothing Then
                m_aSectionList(nIndexOfNextSection) = m_xmldoc.SelectNodes(strSectionXpathInMap)
            Else
                ' look in current section and see if something can be written
                Dim strRelativeXpath As String
                strRelativeXpath = strSectionXpathInMap
                If Not IsXPathRelative(strSectionXpathInMap) Then
                    If strSectionXpathInMap.StartsWith(m_crtSectionXPath) Then
                        Dim nCrtSectionXpathLength As Integer = m_crtSectionXPath.Length
                        If nCrtSectionXpathLength > 0 Then
                            nCrtSectionXpathLength += 1
                        End If
                        'relative path for section
                        strRelativeXpath = strSectionXpathInMap.Substring(nCrtSectionXpathLength)
                    Else
                        m_api.setLastError(RxError.ERR_SECTION_XPATH, "hasNextSection: Bad XPATH (does not identify a node in the template) for section " & strSectionName)
                        Return False

                    End If
                End If
                m_aSectionList(nIndexOfNextSection) = m_xmldoc.SelectNodesStartingFromNode(m_crtNodeInCrtSection, strRelativeXpath)
            End If
            ' The new level is pushed with a fresh enumerator, so repeated calls with this name
            ' advance it.
            m_nIndexOfCrtSection = nIndexOfNextSection
            ' reset the section iterator
            m_iSectionEnum(nIndexOfNextSection) = m_aSectionList(nIndexOfNextSection).GetEnumerator()
        End If

        Try
            ' test to see if hasNext -> YOU HAVE TO ADVANCE THE ENUMERATOR ANYWAY TO ACCESS ITEMS
            m_iSectionEnum(m_nIndexOfCrtSection).MoveNext()
            m_crtNodeInCrtSection = m_iSectionEnum(m_nIndexOfCrtSection).Current
            m_crtSectionXPath = m_aSectionXPath(m_nIndexOfCrtSection)
        Catch e As Exception
            m_api.setLastError(Err.Number, "hasNextSection: " & e.Message)
            Return False
        End Try

        ' The list is exhausted: the top slot is emptied and popped, the outer level's current
        ' node becomes the context again, and the mapping position moves back up. The enumerator
        ' slot is not cleared; it is replaced when the slot is next pushed.
        If m_crtNodeInCrtSection Is Nothing Then
            hasNextSection = False

            ' no more nodes - end of section; first clean the loop mess ...
            m_aSectionName(m_nIndexOfCrtSection) = ""
            m_aSectionXPath(m_nIndexOfCrtSection) = ""
            m_aSectionList(m_nIndexOfCrtSection) = Nothing

            m_nIndexOfCrtSection -= 1
            Try
                m_crtNodeInCrtSection = m_iSectionEnum(m_nIndexOfCrtSection).Current
                m_crtSectionXPath = m_aSectionXPath(m_nIndexOfCrtSection)
            Catch e As Exception
                m_crtNodeInCrtSection = Nothing
                m_crtSectionXPath = ""
            End Try

            ' we've done a peek in map to move to next section
            ' so we have to reset it to the parent of the section node:
            Try
                ' Two ParentNode steps move from the section's element past SECTIONS to the
                ' enclosing section's element, so a following sibling section resolves in the
                ' right context. If either step yields Nothing the map root is used.
                m_crtNodeInMap = m_crtNodeInMap.ParentNode.ParentNode
            Catch e As Exception
                ' this is not correct but we are optimistic
                m_crtNodeInMap = m_xmlMap.DocumentElement
            End Try
            m_api.getLogger().logInfo("---end loop for section " & strSectionName)

        Else
            ' Clearing m_crtValue and m_crtNode makes the next hasNextValue start a fresh
            ' enumeration in the new section node, even for the same value name.
            hasNextSection = True
            m_crtValue = ""
            m_crtNode = Nothing
        End If

        Return hasNextSection
    End Function

    ''' <summary>
    ''' Works like hasNextSection but iterates the nodes matched by the section's RECURSIVE_XPATH,
    ''' evaluated from the current section node or the root without prefix stripping. The section's
    ''' XPATH is stored as the level's path, so nested hasNextSection calls strip that as their
    ''' prefix.
    ''' </summary>
    Public Function hasRecursiveSection(ByVal strSectionName As String) As Boolean Implements IMessaging.hasRecursiveSection
        If strSectionName Is Nothing Or strSectionName = "" Then
            m_api.setLastError(RxError.ERR_VAR_EMPTY, "hasRecursiveSection: Name of the section or value cannot be empty.")
            Return False
        End If
        strSectionName = strSectionName.ToUpper()

        hasRecursiveSection = False
        m_api.getLogger().logInfo("hasRecursiveSection(" & strSectionName & ")")

        Dim bIsNewSection As Boolean = False
        If m_nIndexOfCrtSection = -1 Then
            ' starting to work with a list of repeating sections 
            ' we are in main request
            bIsNewSection = True
        ElseIf strSectionName <> m_aSectionName(m_nIndexOfCrtSection) Then
            ' current section in this loop finished, now go after the next repeating section ...
            ' we are in a loop looking for another section with the same name but with a different 
            ' current context (a different encompassing parent node)
            bIsNewSection = True
        End If

        If bIsNewSection Then
            ' this is the first time hasRecursiveSection is called for the new section
            Dim nIndexOfNextSection As Integer = m_nIndexOfCrtSection + 1
            Dim strSectionXpathInMap As String
            strSectionXpathInMap = GetXpathForRecursiveSection(strSectionName)
            ' m_strRecursiveXPath is reset at the start of GetXpathForRecursiveSection, so it is
            ' Nothing whenever that lookup failed.
            If strSectionXpathInMap = "" Or m_strRecursiveXPath Is Nothing Then
                Return False
            End If
            ' already done in call to GetXpathForRecursiveSection, but make sure ...
            m_crtNodeInMap = m_tempCrtNodeInMap

            m_aSectionName(nIndexOfNextSection) = strSectionName
            m_aSectionXPath(nIndexOfNextSection) = strSectionXpathInMap

            If m_crtNodeInCrtSection Is Nothing Then
                ' find all XPath are relative to root so no need to consider RelativeXpath to crtSection 
                m_aSectionList(nIndexOfNextSection) = m_xmldoc.SelectNodes(m_strRecursiveXPath)
            Else
                ' check all XPath are relative to crt section
                m_aSectionList(nIndexOfNextSection) = m_xmldoc.SelectNodesStartingFromNode(m_crtNodeInCrtSection, m_strRecursiveXPath)
            End If
            m_nIndexOfCrtSection = nIndexOfNextSection
            ' reset the section iterator
            m_iSectionEnum(m_nIndexOfCrtSection) = m_aSectionList(m_nIndexOfCrtSection).GetEnumerator()
        End If

        Try
            ' test to see if hasNext -> YOU HAVE TO ADVANCE THE ENUMERATOR ANYWAY TO ACCESS ITEMS
            m_iSectionEnum(m_nIndexOfCrtSection).MoveNext()
            m_crtNodeInCrtSection = m_iSectionEnum(m_nIndexOfCrtSection).Current
            m_crtSectionXPath = m_aSectionXPath(m_nIndexOfCrtSection)

        Catch e As Exception
            m_api.setLastError(Err.Number, "hasRecursiveSection: " & e.Message)
            Return False
        End Try

        ' End of list: the same unwinding as in hasNextSection, emptying and popping the top slot,
        ' restoring the outer context and moving the mapping position up two levels.
        If m_crtNodeInCrtSection Is Nothing Then
            hasRecursiveSection = False

            ' no more nodes - end of section; first clean the loop mess ...
            m_aSectionName(m_nIndexOfCrtSection) = ""
            m_aSectionXPath(m_nIndexOfCrtSection) = ""
            m_aSectionList(m_nIndexOfCrtSection) = Nothing

            m_nIndexOfCrtSection -= 1
            Try
                m_crtNodeInCrtSection = m_iSectionEnum(m_nIndexOfCrtSection).Current
                m_crtSectionXPath = m_aSectionXPath(m_nIndexOfCrtSection)
            Catch e As Exception
                m_crtNodeInCrtSection = Nothing
                m_crtSectionXPath = ""
            End Try

            ' we've done a peek in map to move to next section
            ' so we have to reset it to the parent of the section node:
            Try
                m_crtNodeInMap = m_crtNodeInMap.ParentNode.ParentNode
            Catch e As Exception
                ' this is not correct but we are optimistic
                m_crtNodeInMap = m_xmlMap.DocumentElement
            End Try
            m_api.getLogger().logInfo("---end loop for recursive section " & strSectionName)
        Else
            hasRecursiveSection = True
            m_crtValue = ""
            m_crtNode = Nothing
        End If

        Return hasRecursiveSection
    End Function

    ''' <summary>
    ''' Advances through all nodes the value's XPath matches in the current response section, or in
    ''' the whole document outside a loop, and returns True while one is available for getNextValue.
    ''' Calling with the same name continues the enumeration; a new name, or a reset by
    ''' hasNextSection, restarts it.
    ''' </summary>
    Public Function hasNextValue(ByVal strVarName As String) As Boolean Implements IMessaging.hasNextValue
        If strVarName Is Nothing Or strVarName = "" Then
            m_api.setLastError(RxError.ERR_VAR_EMPTY, "hasNextValue: Name of the section or value cannot be empty.")
            Return False
        End If
        strVarName = strVarName.ToUpper()

        hasNextValue = False

        m_api.getLogger().logInfo("hasNextValue(" & strVarName & ")")

        ' Errors jump to ProcError; success falls through into it too, so every pass that gets
        ' this far calls setLastError with Err.Number, 0 when nothing failed.
        On Error GoTo ProcError

        If m_crtValue <> strVarName Then
            m_crtValue = strVarName

            Dim nodeTarget As Xml.XmlElement
            ' Unlike GetValueXpath, this searches VALUES anywhere in the mapping and takes the
            ' first match in document order, not only under the current mapping node.
            nodeTarget = m_xmlMap.SelectSingleNode("//VALUES/" & m_crtValue)
            If nodeTarget Is Nothing Then
                m_api.setLastError(RxError.ERR_VAR_DEF_NOT_FOUND, "hasNextValue: Failed to find in the mapping file the definition for value " & strVarName)
                Return False
            End If
            Dim attrXpath As XmlAttribute = nodeTarget.GetAttributeNode("XPATH")
            If attrXpath Is Nothing Then
                m_api.setLastError(RxError.ERR_XPATH_MISSING, "Failed to find attribute XPATH for section/value " & strVarName)
                Return False
            End If
            Dim strXpathOfValue As String
            strXpathOfValue = attrXpath.Value

            ' get all the nodes found with this xpath
            Dim nodeList As Xml.XmlNodeList
            If m_crtNodeInCrtSection Is Nothing Then
                nodeList = m_xmldoc.SelectNodes(strXpathOfValue)
            Else
                nodeList = m_xmldoc.SelectNodesStartingFromNode(m_crtNodeInCrtSection, strXpathOfValue)
            End If

            m_iValueEnum = nodeList.GetEnumerator()

        End If

        ' again this is the iterator in it's pure form
        m_iValueEnum.MoveNext()
        ' The loop ends when Current is Nothing after the move; getNextValue reads m_crtNode.
        m_crtNode = m_iValueEnum.Current

        If m_crtNode Is Nothing Then
            hasNextValue = False
        Else
            hasNextValue = True
        End If

ProcError:
        m_api.setLastError(Err.Number, "hasNextValue: " & Err.Description)

        Return hasNextValue
    End Function

    ''' <summary>
    ''' Returns the InnerText of the node hasNextValue last reached, without advancing; it gives
    ''' Nothing unless the previous hasNextValue call used the same name and returned True. For an
    ''' element InnerText joins all descendant text.
    ''' </summary>
    Public Function getNextValue(ByVal strVarName As String) As String Implements IMessaging.getNextValue

        getNextValue = Nothing
        If strVarName Is Nothing Or strVarName = "" Then
            m_api.setLastError(RxError.ERR_VAR_EMPTY, "getNextValue: Name of the section or value cannot be empty.")
            Return Nothing
        End If
        strVarName = strVarName.ToUpper()

        m_api.getLogger().logInfo("getNextValue(" & strVarName & ")")

        If m_crtValue <> strVarName Then
            ' this is an illegal stream of calls
            Return Nothing
        End If

        If m_crtNode Is Nothing Then
            ' this is an attempt to call getNext, after hasNext returned false
            Return Nothing
        End If

        Return m_crtNode.InnerText

    End Function

    ''' <summary>
    ''' Only logs the name, the description and the full Base64 content, and returns 0; the document
    ''' is not changed.
    ''' </summary>
    Public Function addFileAttachment(ByVal fileName As String, ByVal fileDescription As String, ByVal fileBase64 As String) As Long Implements IMessaging.addFileAttachment
        m_api.getLogger().logInfo("(MessagingHL7:addFileAttachment) File Name: " & fileName)
        m_api.getLogger().logInfo("(MessagingHL7:addFileAttachment) File Description: " & fileDescription)
        m_api.getLogger().logInfo("(MessagingHL7:addFileAttachment) File Content (Base64): " & fileBase64)
        Return 0
    End Function

#End Region

#Region "Private members"

    ''' <summary>
    ''' Checks the filled request against the mapping: section occurrence counts against MIN and
    ''' MAX, required relative values inside each occurrence, and top-level VALUES against REQD as a
    ''' minimum count. Every failure is only logged as a warning.
    ''' </summary>
    Private Function ValidateRequest() As Long
        ' get all sections and validate each
        Dim arrNodes As Xml.XmlNodeList
        ' Every element directly under any SECTIONS container, at any depth of the mapping.
        arrNodes = m_xmlMap.SelectNodes("//SECTIONS/*")

        Dim i As Integer = 0
        Do While i < arrNodes.Count
            'Validate min occur
            Dim iMin As Integer
            Try
                ' A missing attribute throws on Nothing.Value and a non-numeric one fails
                ' conversion; either gives the default, 0 here and 1000 for MAX below.
                iMin = arrNodes.Item(i).SelectSingleNode("@MIN").Value
            Catch e As System.Exception
                iMin = 0
            End Try

            'Validate max occur
            Dim iMax As Integer
            Try
                iMax = arrNodes.Item(i).SelectSingleNode("@MAX").Value
            Catch
                iMax = 1000
            End Try

            'Validate encrypt attribute
            Dim iEncrypt As Integer
            Try
                iEncrypt = arrNodes.Item(i).SelectSingleNode("@ENCRYPT").Value
            Catch
            End Try

            Dim nodeTarget As Xml.XmlElement
            nodeTarget = arrNodes.Item(i)
            Dim attrXpath As XmlAttribute = nodeTarget.GetAttributeNode("XPATH")
            If attrXpath Is Nothing Then
                m_api.getLogger().logWarning("validateRequest: Failed to find attribute XPATH for section/value " & nodeTarget.Name)
                i = i + 1
                Continue Do
            End If
            Dim strXpathOfValue As String
            strXpathOfValue = attrXpath.Value

            ' get all the nodes found with this xpath
            Dim xNodeList As XmlNodeList
            ' The section XPath is evaluated over the whole document, not relative to any section.
            xNodeList = m_xmldoc.SelectNodes(strXpathOfValue)

            ' Example: with neither attribute any count from 0 to 1000 passes, while MIN 1 and no
            ' match logs a warning.
            If xNodeList.Count < iMin Or xNodeList.Count > iMax Then
                m_api.getLogger().logWarning("Failed validation rule for section " & arrNodes.Item(i).Name)
            End If

            ' is all the data for each node OK? here
            Dim arrChildNodes As XmlNodeList
            arrChildNodes = arrNodes.Item(i).SelectNodes("VALUES/*")

            Dim iReq As Integer
            Dim iNode As Integer
            For iNode = 0 To arrChildNodes.Count - 1
                Try
                    ' Only REQD equal to 1 triggers the per-occurrence value check below.
                    iReq = arrChildNodes.Item(iNode).SelectSingleNode("@REQD").Value
                Catch e As System.Exception
                    iReq = 0
                End Try

                Dim strXPathType As String
                Try
                    strXPathType = arrChildNodes.Item(iNode).SelectSingleNode("@FORMAT").Value
                Catch

                End Try

                Dim strXPathInMap As String
                Try
                    strXPathInMap = arrChildNodes.Item(iNode).SelectSingleNode("@XPATH").Value
                    ' Each occurrence of the section is checked separately; a required value whose
                    ' XPath is absolute is skipped with a warning, and an empty or missing one
                    ' logs a warning naming the section element. A missing XPATH attribute throws
                    ' at the read above and is logged by the outer Catch.
                    For j As Integer = 0 To xNodeList.Count - 1
                        If iReq = 1 Then
                            If Not IsXPathRelative(strXPathInMap) Then
                                m_api.getLogger().logWarning(
                                    "Since XPATH is not relative, ignore validation of value " & arrChildNodes.Item(iNode).Name &
                                        " in section " & nodeTarget.Name)
                            Else
                                Try
                                    Dim strValueNode As String = m_xmldoc.SelectSingleNodeStartingFromNode(xNodeList.Item(j), strXPathInMap).InnerText
                                    If strValueNode = "" Then
                                        m_api.getLogger().logWarning(
                                            "Validation: section " & xNodeList.Item(j).Name & ", value empty: " &
                                                arrChildNodes.Item(iNode).Name)
                                    End If
                                Catch e As Exception
                                    m_api.getLogger().logWarning(
                                        "Validation: section " & xNodeList.Item(j).Name & ", value not found: " &
                                            arrChildNodes.Item(iNode).Name)
                                End Try
                            End If
                        End If
                    Next
                Catch e As Exception
                    m_api.getLogger().logWarning("validateRequest: Failed to find attribute XPATH for section/value " &
                                                arrChildNodes.Item(iNode).Name)
                End Try
            Next
            i = i + 1
        Loop

        ' get all values and validate each
        Dim valuesNodeList As XmlNodeList
        ' Only VALUES directly under a CONFIG root element are checked here.
        valuesNodeList = m_xmlMap.SelectNodes("/CONFIG/VALUES/*")

        i = 0
        Do While i < valuesNodeList.Count

            Dim iReq As Integer
            Try
                iReq = valuesNodeList.Item(i).SelectSingleNode("@REQD").Value
            Catch e As System.Exception
                iReq = 0
            End Try

            Dim strXPathType As String
            Try
                strXPathType = valuesNodeList.Item(i).SelectSingleNode("@FORMAT").Value
            Catch

            End Try

            Dim strXPathInMap As String
            Try
                strXPathInMap = valuesNodeList.Item(i).SelectSingleNode("@XPATH").Value
                ' REQD acts as a minimum number of matches: REQD 1 needs at least one, REQD 2 with
                ' one match logs a warning, and 0 or a missing REQD never warns.
                If m_xmldoc.SelectNodes(strXPathInMap).Count < iReq Then
                    m_api.getLogger().logWarning("validateRequest: Failed validation rule for value " & valuesNodeList.Item(i).Name)
                End If
            Catch e As Exception
                m_api.getLogger().logWarning("validateRequest: Failed to find attribute XPATH for section/value " &
                                            valuesNodeList.Item(i).Name)
            End Try

            i = i + 1
        Loop

        ' Warnings do not set Err, so this passes whatever Err.Number is left, and setLastError's
        ' result is returned.
        ValidateRequest = m_api.setLastError(Err.Number, "ValidateRequest: " & Err.Description)

    End Function

    ''' <summary>
    ''' For each mapping section with WRITE='1', finds all document nodes on its path with every
    ''' index removed and deletes the last one unless it has a nodeID attribute. On Error sends any
    ''' failure, and the normal end, to the single setLastError call at ProcError.
    ''' </summary>
    Private Function RemoveSectionsWhenFinalize() As Long
        On Error GoTo ProcError
        Dim nodeToRemove As XmlElement
        Dim strXpathOfValue As String
        Dim section As XmlElement


        Dim arrNodes As XmlNodeList
        Dim attrNode As XmlAttribute
        arrNodes = m_xmlMap.SelectNodes("//SECTIONS/*[@WRITE='1']")
        Dim i As Integer = 0

        Do While i < arrNodes.Count
            section = CType(arrNodes.Item(i), XmlElement)

            attrNode = section.GetAttributeNode("XPATH")
            If attrNode Is Nothing Then
                Return m_api.setLastError(RxError.ERR_XPATH_MISSING, "finalizeRequest: Failed to find attribute XPATH for section/value " & section.Name)
            End If
            strXpathOfValue = attrNode.Value

            Dim nodeList As Xml.XmlNodeList
            ' and we are looking for the last one - the one we added
            nodeList = m_xmldoc.SelectNodes(DropAllIndexFromPath(strXpathOfValue))
            ' With no match the index is -1 and the item is Nothing, which the check below skips.
            nodeToRemove = nodeList.Item(nodeList.Count - 1)
            ' just to make sure
            If (Not nodeToRemove Is Nothing) Then
                ' if the node does not have the attribute nodeID, then it's been added by hand
                If (nodeToRemove.GetAttributeNode("nodeID") Is Nothing) Then
                    nodeToRemove.ParentNode.RemoveChild(nodeToRemove)
                End If
            End If
            i = i + 1
        Loop

ProcError:
        Return m_api.setLastError(Err.Number, "removeSections: " & Err.Description)

    End Function

    ''' <summary>
    ''' Removes template placeholders in the non-WIPE mode: for every mapping section with a WRITE
    ''' attribute, each document node on its index-free path that lacks NEW is deleted, then NEW is
    ''' stripped from all elements so it does not reach the output. Errors and the normal end both
    ''' reach the setLastError call at ProcError.
    ''' </summary>
    Private Function RemoveAllSectionsExceptThoseAdded() As Long
        On Error GoTo ProcError
        Dim nodeExistingInDoc As XmlElement
        Dim strXpathOfSectionInMap As String
        Dim sectionInMap As XmlElement

        ' [@WRITE] selects sections with the attribute present whatever its value, unlike the
        ' [@WRITE='1'] test in RemoveSectionsWhenFinalize.
        Dim sectionsToDeleteIter As Collections.IEnumerator = m_xmlMap.SelectNodes("//SECTIONS/*[@WRITE]").GetEnumerator()
        Do While sectionsToDeleteIter.MoveNext()
            sectionInMap = CType(sectionsToDeleteIter.Current, XmlElement)

            Dim attrNode As XmlAttribute
            attrNode = sectionInMap.GetAttributeNode("XPATH")
            If attrNode Is Nothing Then
                Return m_api.setLastError(RxError.ERR_XPATH_MISSING, "finalizeRequest: Failed to find attribute XPATH for section/value " & sectionInMap.Name)
            End If
            strXpathOfSectionInMap = attrNode.Value

            Dim aNodeList As Xml.XmlNodeList
            ' Dropping every index makes the path match all occurrences. Example: /r/a[1]/b[2]
            ' becomes /r/a/b.
            aNodeList = m_xmldoc.SelectNodes(DropAllIndexFromPath(strXpathOfSectionInMap))

            Dim existingSiblingNodeIter As Collections.IEnumerator = aNodeList.GetEnumerator
            Do While existingSiblingNodeIter.MoveNext()
                nodeExistingInDoc = CType(existingSiblingNodeIter.Current, XmlElement)
                Dim nNewAttr As XmlNode = nodeExistingInDoc.GetAttributeNode("NEW")
                ' Nodes added by addSection carry NEW and stay; everything else on this path came
                ' from the template and is removed.
                If Not nodeExistingInDoc Is Nothing And nNewAttr Is Nothing Then
                    ' if the node has the attribute NEW, it is kept
                    ' if not, then it comes from the template and it has to be removed
                    nodeExistingInDoc.ParentNode.RemoveChild(nodeExistingInDoc)
                End If
            Loop
        Loop

        ' Runs after all removals, so the marker first decides what is kept and is then stripped
        ' from every element that kept it.
        Dim nodesWithNewAttr As Xml.XmlNodeList = m_xmldoc.SelectNodes("//*[@NEW]")
        Dim nodeWithNewAttrIter As Collections.IEnumerator = nodesWithNewAttr.GetEnumerator
        Do While nodeWithNewAttrIter.MoveNext()
            nodeExistingInDoc = CType(nodeWithNewAttrIter.Current, XmlElement)
            nodeExistingInDoc.Attributes.RemoveNamedItem("NEW")
        Loop
        'OK all flags are reset

ProcError:
        Return m_api.setLastError(Err.Number, "removeSections: " & Err.Description)

    End Function

    ''' <summary>
    ''' Removes every element carrying WIPE, the template's mark for prunable sections; copies made
    ''' by addSection in this mode had the mark removed. The function has no Return, so it yields 0,
    ''' which finalizeRequest treats as success.
    ''' </summary>
    Private Function RemoveAllSectionsWithWipeAttribute() As Long
        Dim nodesToRemove As Xml.XmlNodeList = m_xmldoc.SelectNodes("//*[@WIPE]")
        Dim i As Integer
        For i = 0 To nodesToRemove.Count - 1
            Dim nodeToWipe As Xml.XmlNode = nodesToRemove.Item(i)
            nodeToWipe.ParentNode.RemoveChild(nodeToWipe)
        Next
    End Function

    Private Function IsIndexLastInPath(ByVal strPath As String) As Boolean
        ' True when the last character is "]"; an empty string also gives True because both sides
        ' are 0.
        If InStrRev(strPath, "]") = Len(strPath) Then
            IsIndexLastInPath = True
        Else
            IsIndexLastInPath = False
        End If
    End Function

    Private Function DropLastIndexFromPath(ByVal strPath As String) As String
        Dim strTemp As String
        strTemp = strPath
        If IsIndexLastInPath(strPath) Then
            Dim pos As Integer = InStrRev(strPath, "[")
            If pos > 0 Then
                strTemp = Left(strPath, pos - 1)
            End If
        End If
        Return strTemp
    End Function

    ''' <summary>
    ''' Removes each bracketed part from "[" to the next "]". Example: /a[1]/b[2] becomes /a/b[2]
    ''' and then /a/b.
    ''' </summary>
    Private Function DropAllIndexFromPath(ByVal strPath As String) As String
        On Error Resume Next
        Dim strTemp As String
        strTemp = strPath
        Dim pos As Integer = InStr(strTemp, "[")
        Do While pos > 0
            strTemp = Left(strTemp, pos - 1) & Mid$(strTemp, 1 + InStr(pos + 1, strTemp, "]"))
            pos = InStr(pos + 1, strTemp, "[")
        Loop
        Return strTemp
    End Function

    ''' <summary>
    ''' Larger of two integers; init uses it to pick the later of the two path separators.
    ''' </summary>
    Private Function Max(ByVal i As Integer, ByVal j As Integer) As Integer

        If i < j Then
            Max = j
        Else
            Max = i
        End If

    End Function

    ' This function writes in m_tempCrtNodeInMap (a instance variable) the node in map that matches strSectionName 
    ' and child of m_crtNodeInMap 
    ' the reason is that the current implementation of addSection and hasNextSection cannot write complete names 
    ' but only names without their XPATH encompassing container sections
    ' this allows the same section name to be used in different context with different parent sections
    Private Function GetSectionXpath(ByVal strSectionName As String) As String

        Dim nodeTarget As XmlElement
        ' Only a direct SECTIONS child of the current mapping node is found. On failure the error
        ' is recorded, "" is returned and m_tempCrtNodeInMap keeps its previous value.
        nodeTarget = m_crtNodeInMap.SelectSingleNode("SECTIONS/" & strSectionName)
        If nodeTarget Is Nothing Then
            m_api.setLastError(RxError.ERR_SECT_NOT_DEFINED, "Failed to find in the mapping file the definition for section " & strSectionName & ", child of section " & m_crtNodeInMap.Name)
            Return ""
        End If

        Dim attrXpath As XmlAttribute = nodeTarget.GetAttributeNode("XPATH")
        If attrXpath Is Nothing Then
            m_api.setLastError(RxError.ERR_XPATH_MISSING, "Failed to find attribute XPATH for section/value " & strSectionName)
            Return ""
        End If
        m_tempCrtNodeInMap = nodeTarget
        Return attrXpath.Value
    End Function

    ''' <summary>
    ''' Recursive XPath of the section last resolved by GetXpathForRecursiveSection, read by
    ''' hasRecursiveSection to build its node list.
    ''' </summary>
    Private m_strRecursiveXPath As String = Nothing

    ' This function writes in m_tempCrtNodeInMap (a instance variable) the node in map that matches strSectionName 
    ' and is child of m_crtNodeInMap 
    ' the reason is that the current implementation of addSection and hasNextSection cannot write complete names 
    ' but only names without their XPATH encompassing container sections
    ' this allows the same section name to be used in different context with different parent sections
    ' The function also returns in m_strRecursiveXPath (instance variable) the recursive XPATH.
    Private Function GetXpathForRecursiveSection(ByVal strSectionName As String) As String

        ' Cleared first so that any failed lookup below leaves Nothing for hasRecursiveSection to
        ' detect.
        m_strRecursiveXPath = Nothing

        Dim nodeTarget As XmlElement
        nodeTarget = m_crtNodeInMap.SelectSingleNode("SECTIONS/" & strSectionName)
        If nodeTarget Is Nothing Then
            m_api.setLastError(RxError.ERR_REC_SECT_NOT_DEFINED, "Failed to find in the mapping file the definition for recursive section " & strSectionName)
            Return ""
        End If

        Dim attrXpath As XmlAttribute = nodeTarget.GetAttributeNode("XPATH")
        If attrXpath Is Nothing Then
            m_api.setLastError(RxError.ERR_XPATH_MISSING, "Failed to find attribute XPATH for section/value " & strSectionName)
            Return ""
        End If
        Dim attrRecXPath As XmlAttribute = nodeTarget.GetAttributeNode("RECURSIVE_XPATH")
        If attrRecXPath Is Nothing Then
            m_api.setLastError(RxError.ERR_REC_XPATH_MISSING, "Failed to find attribute RECURSIVE_XPATH for section " & strSectionName)
            Return ""
        End If
        m_tempCrtNodeInMap = nodeTarget
        m_strRecursiveXPath = attrRecXPath.Value

        Return attrXpath.Value
    End Function

    ' This function assumes m_crtNodeInMap set to the parent node for the section
    Private Function IsSectionWriteable(ByVal strSectionName As String) As Boolean
        Dim nodeTarget As XmlElement
        nodeTarget = m_crtNodeInMap.SelectSingleNode("SECTIONS/" & strSectionName)
        If nodeTarget Is Nothing Then
            m_api.setLastError(RxError.ERR_SECT_NOT_DEFINED, "Failed to find in the mapping file the definition for section " & strSectionName & ", child of section " & m_crtNodeInMap.Name)
            Return False
        End If

        Dim attrWrite As XmlAttribute = nodeTarget.GetAttributeNode("WRITE")
        If attrWrite Is Nothing Then
            m_api.setLastError(RxError.ERR_WRITE_MISSING, "Failed to find attribute WRITE for section " & strSectionName & ", child of section " & m_crtNodeInMap.Name)
            Return False
        Else
            ' Only the exact value "1" makes a section writable; any other value counts as read
            ' only.
            If "1" <> attrWrite.Value Then
                m_api.setLastError(RxError.ERR_SECT_READ_ONLY, "Section you are trying to add is defined as read only in mapping file: " & strSectionName & ", child of section " & m_crtNodeInMap.Name)
                Return False
            End If
        End If
        Return True
    End Function

    Private Function GetValueXpath(ByVal strVarName As String) As String
        Dim nodeTarget As XmlElement
        ' Only a direct VALUES child of the current mapping node is found, so values are named
        ' relative to the section being written or read. Returns Nothing on failure, which callers
        ' test with Is Nothing.
        nodeTarget = m_crtNodeInMap.SelectSingleNode("VALUES/" & strVarName)
        If nodeTarget Is Nothing Then
            m_api.setLastError(RxError.ERR_VAR_DEF_NOT_FOUND, "Failed to find in the mapping file the definition for value " & strVarName)
            Return Nothing
        End If

        Dim attrXpath As XmlAttribute = nodeTarget.GetAttributeNode("XPATH")
        If attrXpath Is Nothing Then
            m_api.setLastError(RxError.ERR_XPATH_MISSING, "Failed to find attribute XPATH for section/value " & strVarName)
            Return Nothing
        End If
        Return attrXpath.Value
    End Function

    ' This assumes non empty xpath even if it contains for example "/"
    Private Function IsXPathRelative(ByVal xpath As String) As Boolean
        ' Only a leading slash counts as absolute, so both /r/a and //a are absolute while a and
        ' ./a are relative; an empty string counts as relative.
        If xpath.StartsWith("/") Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Normalises every element with a nullFlavor attribute. An empty nullFlavor removes
    ''' nullFlavor, xsi:nil and every other empty attribute. A non-empty nullFlavor empties the
    ''' element completely, keeping only nullFlavor and, if it had a non-empty xsi:nil, nil="true".
    ''' Example: &lt;x nullFlavor="NI" code="a"&gt;&lt;y/&gt;&lt;/x&gt; becomes &lt;x
    ''' nullFlavor="NI"/&gt;. Failures are logged per element and the result is always 0.
    ''' </summary>
    Private Function SolveNullFlavor() As Long
        Dim nodeList As Xml.XmlNodeList = m_xmldoc.SelectNodes("//*[@nullFlavor]")
        Dim iter As Collections.IEnumerator = nodeList.GetEnumerator
        Do While iter.MoveNext()
            Dim elem As XmlElement = CType(iter.Current(), XmlElement)
            Try ' succeed or ignore            
                Dim strNullFlavor As String = elem.GetAttribute("nullFlavor")
                ' we store the attributes we remove because of the nullFlavor rule
                Dim removeAttr As New ArrayList()

                If "" = strNullFlavor Then
                    ' an empty nullFlavor value means: this node is empty, so the node needs to become
                    ' <elem />
                    elem.Attributes.RemoveNamedItem("nullFlavor")

                    ' remove nil attribute too 
                    '    <elem nullFlavor="" nil="true" />
                    ' becomes
                    '    <elem />
                    elem.Attributes.RemoveNamedItem("nil", "http://www.w3.org/2001/XMLSchema-instance")

                    ' remove any other empty attributes as well
                    For Each attr As XmlAttribute In elem.Attributes
                        ' Names are collected first and removed afterwards, because removing
                        ' attributes inside the For Each would change the collection being
                        ' enumerated.
                        If "" = attr.Value Then
                            removeAttr.Add(attr.LocalName)
                        End If
                    Next
                    For Each localName As String In removeAttr
                        elem.RemoveAttribute(localName)
                    Next
                Else
                    ' a specified nullFlavor value means: the node keeps only the nullFlavor (and nil) attribute
                    Dim nilActive As Boolean = False

                    Dim attributeValue As String = elem.GetAttribute("nil", "http://www.w3.org/2001/XMLSchema-instance")
                    If "" <> attributeValue Then
                        nilActive = True
                    End If

                    ' RemoveAll clears both attributes and children, which is why the nil value is
                    ' read before it.
                    elem.RemoveAll()
                    elem.SetAttribute("nullFlavor", strNullFlavor)
                    If (nilActive) Then
                        elem.SetAttribute("nil", "http://www.w3.org/2001/XMLSchema-instance", "true")
                    End If
                End If
            Catch e As Exception
                m_api.getLogger().logWarning("solveNullFlavor: " & e.Message & " for node " & elem.LocalName)
            End Try
        Loop

        Return 0

    End Function

    ''' <summary>
    ''' For each element marked IVL, removes the marker and then every direct child that has a value
    ''' attribute with both value and nullFlavor empty or absent. Example: an IVL element with
    ''' &lt;low value="5"/&gt; and &lt;high value=""/&gt; keeps low and loses high. Children without
    ''' a value attribute are not examined. Failures are logged and the result is always 0.
    ''' </summary>
    Private Function SolveIVL() As Long
        Dim nodeList As Xml.XmlNodeList = m_xmldoc.SelectNodes("//*[@IVL]")
        Dim nodeIter As Collections.IEnumerator = nodeList.GetEnumerator
        Dim elem As XmlElement
        Dim valueChildList As Xml.XmlNodeList
        Dim nullFlavorList As Xml.XmlNodeList
        Dim childIter As Collections.IEnumerator

        Do While nodeIter.MoveNext()
            elem = CType(nodeIter.Current(), XmlElement)
            Try ' succeed or ignore            
                elem.RemoveAttribute("IVL")

                valueChildList = elem.SelectNodes("*[@value]")
                nullFlavorList = elem.SelectNodes("*[@nullFlavor]")
                childIter = valueChildList.GetEnumerator()
                Do While childIter.MoveNext()
                    Dim childElem As XmlElement = CType(childIter.Current(), XmlElement)
                    Try
                        Dim strValue As String = childElem.GetAttribute("value")
                        Dim strNullFlavor As String = childElem.GetAttribute("nullFlavor")
                        ' GetAttribute returns "" for a missing attribute, so an absent nullFlavor
                        ' counts as empty.
                        If "" = strValue And "" = strNullFlavor Then
                            ' no value and no NF attrib: empty element - remove it
                            elem.RemoveChild(childElem)
                        End If
                    Catch ex As Exception
                        m_api.getLogger().logWarning("solveIVL: " & ex.Message & " for node " & childElem.LocalName)
                    End Try
                Loop
            Catch ex As Exception
                m_api.getLogger().logWarning("solveIVL: " & ex.Message & " for node " & elem.LocalName)
            End Try
        Loop

        Return 0
    End Function

    Private Function SaveMessageToFile() As Long
        ' Saves the working document to a new temporary file only at debug log level; any failure
        ' is ignored, and with no Return the result is 0.
        If m_api.getLogger().getLevel() = m_api.getLogger().LEVEL_DEBUG Then
            Try
                Dim strTempFile As String = Path.GetTempFileName()
                m_xmldoc.Save(strTempFile)
            Catch e As Exception
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns the outer XML of the first element carrying an ITSVersion attribute, taken as the
    ''' message inside an envelope; without one the input is returned as given. Unparseable input
    ''' throws from LoadXml to the caller.
    ''' </summary>
    Private Function getSoapBodyContent(ByVal soapIn As String) As String
        Dim xmlSoap As XmlDocument = New XmlDocument
        xmlSoap.LoadXml(soapIn)
        Dim nodeBody As XmlNode = xmlSoap.SelectSingleNode("//*[@ITSVersion]")
        If Not nodeBody Is Nothing Then
            getSoapBodyContent = nodeBody.OuterXml
        Else
            getSoapBodyContent = soapIn
        End If
        Return getSoapBodyContent
    End Function

#End Region

End Class
