''' <summary>
''' Mutable holder for one extra SOAP header element: prefix, namespace URI, local name and a value.
''' CustomExtraHeaderOutFilter matches existing header children on the first three and writes the
''' value as the new element's text.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class CustomHeaderNode
    '<soapsdk4:usip3 xmlns:soapsdk4="http://commerceone.com/soap41">
    '    <username>user1</username>
    '    <password>user1p</password>
    '    <agentid>agent1</agentid>
    '    <providerid>229</providerid>
    '    <repositoryid>office1</repositoryid>
    '</soapsdk4:usip3>

    Private m_strPrefix As String
    Private m_strNamespace As String
    Private m_strName As String
    ''' <summary>
    ''' The filter writes this value through InnerText, so any markup in it is escaped rather than
    ''' parsed.
    ''' </summary>
    Private m_strInnerXml As String


    ''' <summary>
    ''' Arguments come in prefix, namespace, name order, unlike CreateElement, which takes prefix,
    ''' name, namespace.
    ''' </summary>
    Public Sub New(strPrefix As String, strNamespace As String, strName As String, innerXml As String)
        m_strPrefix = strPrefix
        m_strNamespace = strNamespace
        m_strName = strName
        m_strInnerXml = innerXml
    End Sub

    Public Function getPrefix() As String
        Return m_strPrefix
    End Function

    Public Sub setPrefix(strPrefix As String)
        m_strPrefix = strPrefix
    End Sub

    Public Function getNamespace() As String
        Return m_strNamespace
    End Function

    Public Sub setNamespace(strNamespace As String)
        m_strNamespace = strNamespace
    End Sub

    Public Function getName() As String
        Return m_strName
    End Function

    Public Sub setName(strName As String)
        m_strName = strName
    End Sub

    Public Function getInnerXml() As String
        Return m_strInnerXml
    End Function

    Public Sub setInnerXml(strInnerXml As String)
        m_strInnerXml = strInnerXml
    End Sub


End Class
