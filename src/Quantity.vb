Imports System.Xml

<ComClass(Quantity.ClassId, Quantity.InterfaceId, Quantity.EventsId)>
Public Class Quantity

	Private m_xmlDoc As New XmlDocument
	''' <summary>
	''' Template for the quantity: a DocRoot wrapper declaring the xsi prefix, one element named
	''' quantity with an empty xsi:type, and low, high, center and width children whose value and
	''' unit stay empty until set. Only setNameAndType loads it into m_xmlDoc, so every other member
	''' that reads m_xmlDoc relies on that call coming first.
	''' </summary>
	Private m_strXmlDoc As String = "<DocRoot xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'><quantity xsi:type=''><low value='' unit=''/><high value='' unit=''/><center value='' unit=''/><width value='' unit=''/></quantity></DocRoot>"
	Private m_type As String = ""
	Private IVL_PQ As String = "IVL_PQ"
	Private URG_PQ As String = "URG_PQ"

	Private PQ As String = "PQ"

	''' <summary>
	''' Wraps the fragment in a DocRoot that declares xsi, so fragments using that prefix load, and
	''' returns a deep copy of its first node. Empty or blank input sets Err and returns Nothing;
	''' malformed XML returns Nothing without setting Err.
	''' </summary>
	Public Function parseXml(ByVal strXmlValue As String) As XmlNode
		If strXmlValue = Nothing OrElse strXmlValue.Trim() = "" Then
			parseXml = Nothing
			Err.Number = RxError.ERR_XML_FRAGMENT
			Err.Description = "Quantity::parseXml: Failed to load the given XML fragment " & strXmlValue
			Exit Function
		End If
		Dim xmlDoc As XmlDocument
		xmlDoc = New XmlDocument
		Try
			xmlDoc.LoadXml("<DocRoot xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>" & strXmlValue & "</DocRoot>")
			parseXml = xmlDoc.ImportNode(xmlDoc.FirstChild.FirstChild, True)
		Catch e As Exception
			parseXml = Nothing
		End Try
	End Function

	Public Function parseLiteral(ByVal strQtyDesc As String) As XmlNode
		' Returns the element as it stands, empty placeholders included, whereas getNode strips
		' them.
		parseLiteral = m_xmlDoc.ImportNode(m_xmlDoc.FirstChild.FirstChild, True)
	End Function

	Public Function getNode() As XmlNode
		Try
			' Each pass removes one child whose value is still empty, then queries again. After
			' only setLow and setHigh, the result keeps low and high and drops center and width.
			' The removal stays in m_xmlDoc, so later setters find no node for dropped children.
			Dim xmlNode As XmlNode = m_xmlDoc.SelectSingleNode("//*[@value='']")
			While Not xmlNode Is Nothing
				xmlNode.ParentNode.RemoveChild(xmlNode)
				xmlNode = m_xmlDoc.SelectSingleNode("//*[@value='']")
			End While
			getNode = m_xmlDoc.ImportNode(m_xmlDoc.FirstChild.FirstChild, True)
		Catch e As Exception
			getNode = Nothing
		End Try
	End Function

	Public Function setNameAndType(ByVal strName As String, ByVal strType As String)
		' Only IVL_PQ or URG_PQ are accepted, and only once; the Err object is returned in every
		' case, so callers read Err.Number.
		If (strType <> IVL_PQ) And (strType <> URG_PQ) Then
			Err.Number = RxError.ERR_QTY_UNKNOWN_TYPE
			Err.Description = "Quantity::setNameAndType - Unknown type used for quantity."
		ElseIf (m_type <> "") Then
			Err.Number = RxError.ERR_QTY_TYPE_SET
			Err.Description = "Quantity type was already set."
		Else
			m_type = strType
			' The word quantity appears only in the opening and closing tags, so both become
			' strName. m_type is set before loading, so a name that fails to load still blocks any
			' further call.
			m_strXmlDoc = m_strXmlDoc.Replace("quantity", strName)
			Try
				m_xmlDoc.LoadXml(m_strXmlDoc)
				' The xsi prefix in the XPath must be bound through a namespace manager; the
				' declaration inside the document does not resolve it.
				Dim xmlNsMgr As New XmlNamespaceManager(m_xmlDoc.NameTable)
				xmlNsMgr.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance")
				Dim xmlAttr As XmlAttribute = m_xmlDoc.SelectSingleNode("//@xsi:type", xmlNsMgr)
				xmlAttr.Value = strType
			Catch e As Exception
			End Try
		End If
		setNameAndType = Err
	End Function

	Public Function setBasic(ByVal name As String, ByVal value As String, ByVal unit As String)
		' Builds a standalone element apart from m_xmlDoc, with value and unit placed between
		' single quotes as given. A value or unit containing an apostrophe fails to load, and Err
		' is returned instead of a node.
		Dim xmlFrag As String = "<DocRoot xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'><" & name & " value='" & value & "' unit='" & unit & "'/></DocRoot>"
		Dim xmlDoc As XmlDocument
		xmlDoc = New XmlDocument
		Try
			xmlDoc.LoadXml(xmlFrag)
			setBasic = xmlDoc.ImportNode(xmlDoc.FirstChild.FirstChild, True)
		Catch e As Exception
		End Try
		' The node on success, else the error.
		If setBasic Is Nothing Then setBasic = Err
	End Function

	Public Function setLow(ByVal value As String, ByVal unit As String)
		Try
			' If low is absent, because setNameAndType never ran or getNode removed it, the lookup
			' yields Nothing and the exception is swallowed. setWidth, setHigh and setCenter
			' follow the same pattern.
			Dim xAttr As XmlAttribute = m_xmlDoc.SelectSingleNode("//low/@value")
			xAttr.Value = value
			xAttr = m_xmlDoc.SelectSingleNode("//low/@unit")
			xAttr.Value = unit
		Catch e As Exception
		End Try
		setLow = Err
	End Function

	Public Function setWidth(ByVal value As String, ByVal unit As String)
		Try
			Dim xAttr As XmlAttribute = m_xmlDoc.SelectSingleNode("//width/@value")
			xAttr.Value = value
			xAttr = m_xmlDoc.SelectSingleNode("//width/@unit")
			xAttr.Value = unit
		Catch e As Exception
		End Try
		setWidth = Err
	End Function

	Public Function setHigh(ByVal value As String, ByVal unit As String)
		Try
			Dim xAttr As XmlAttribute = m_xmlDoc.SelectSingleNode("//high/@value")
			xAttr.Value = value
			xAttr = m_xmlDoc.SelectSingleNode("//high/@unit")
			xAttr.Value = unit
		Catch e As Exception
		End Try
		setHigh = Err
	End Function

	Public Function setCenter(ByVal value As String, ByVal unit As String)
		Try
			Dim xAttr As XmlAttribute = m_xmlDoc.SelectSingleNode("//center/@value")
			xAttr.Value = value
			xAttr = m_xmlDoc.SelectSingleNode("//center/@unit")
			xAttr.Value = unit
		Catch e As Exception
		End Try
		setCenter = Err
	End Function

	Public Const ClassId As String = "db3be2d6-9ee3-4899-a80e-5d7c788574de"
	Public Const InterfaceId As String = "e6dc3b94-ac8e-411d-8f99-2732f3845d44"
	Public Const EventsId As String = "4a91afc8-0ad9-4165-9b84-0c4aa921ea9a"

End Class
