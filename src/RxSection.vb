' Keeps a section name, its XmlNode and an absolute XPath string together as one record, read and
' changed through the Get and Set functions.
Imports System.Xml

'-----------------------------------------------
' wrapper for add[]Section messages
<Runtime.InteropServices.ComVisible(False)> _
Class RxSection
    Private m_sectionName As String
    Private m_absoluteXPath As String
    Private m_sectionNode As XmlNode

    ''' <summary>
    ''' Sets only the node, so the section name and absolute XPath stay Nothing; the path can be set
    ''' later, but the name cannot.
    ''' </summary>
    Sub New(ByRef node As XmlNode)
        m_sectionNode = node
    End Sub

    Sub New(ByVal sectionName As String, ByRef node As XmlNode, ByVal xpath As String)
        m_sectionName = sectionName
        m_sectionNode = node
        m_absoluteXPath = xpath
    End Sub

    Public Function GetSectionName() As String
        Return m_sectionName
    End Function

    Public Function GetAbsoluteXPath() As String
        Return m_absoluteXPath
    End Function

    Public Function SetAbsoluteXPath(ByVal xpath As String) As String
        m_absoluteXPath = xpath
        Return m_absoluteXPath
    End Function

    Public Function GetSectionNode() As XmlNode
        Return m_sectionNode
    End Function

    Public Function SetSectionNode(ByRef node As XmlNode) As XmlNode
        m_sectionNode = node
        Return m_sectionNode
    End Function

End Class
