' Replaces or adds SOAP header elements from a list of CustomHeaderNode entries. For each entry,
' the first header child with the same local name, prefix and namespace is removed. A new element
' carrying the entry's value as text is then appended at the end of the header. An entry that
' throws is skipped without stopping the rest.
Imports System.Xml
Imports Microsoft.Web.Services3

<System.Runtime.InteropServices.ComVisible(False)>
Friend Class CustomExtraHeaderOutFilter
    Inherits SoapFilter

    Dim m_extraHeaderElements As ArrayList

    Public Sub New(extraHeaderElements As ArrayList)
        MyBase.New()
        Me.m_extraHeaderElements = extraHeaderElements
    End Sub

    Public Overrides Function ProcessMessage(envelope As SoapEnvelope) As SoapFilterResult
        Dim objSoapHeader As XmlElement = envelope.Header

        Dim extraHeaderNode As CustomHeaderNode
        Dim extraHeaderElement As XmlElement

        'add custom header nodes
        Dim j As Integer

        ' The list must not be Nothing, since Count is read outside the Try; an empty list leaves
        ' the header unchanged.
        For j = 0 To m_extraHeaderElements.Count - 1
            Try
                extraHeaderNode = CType(m_extraHeaderElements.Item(j), CustomHeaderNode)


                If objSoapHeader.HasChildNodes Then 'still not required, but does save us two attempts at searching the xml
                    Dim headerNodes As XmlNodeList = objSoapHeader.ChildNodes
                    Dim headerNode As XmlNode

                    Dim headerIndex As Integer = 0
                    For headerIndex = 0 To headerNodes.Count - 1
                        headerNode = headerNodes.Item(headerIndex)
                        ' Only the first match is removed, and the loop exits before the changed
                        ' child list is read again, so further duplicates remain.
                        If headerNode.LocalName.Equals(extraHeaderNode.getName) And headerNode.Prefix.Equals(extraHeaderNode.getPrefix) And headerNode.NamespaceURI.Equals(extraHeaderNode.getNamespace) Then
                            objSoapHeader.RemoveChild(headerNode)
                            Exit For
                        End If
                    Next
                End If

                'add fresh copies
                extraHeaderElement = objSoapHeader.OwnerDocument.CreateElement(extraHeaderNode.getPrefix, extraHeaderNode.getName, extraHeaderNode.getNamespace)
                ' InnerText escapes any markup, so the value is sent as text, not parsed as XML.
                extraHeaderElement.InnerText = extraHeaderNode.getInnerXml
                objSoapHeader.AppendChild(extraHeaderElement)
            Catch ex As Exception

            End Try


        Next j


        Return SoapFilterResult.Continue
    End Function
End Class
