' Rewrites each outgoing message into a credential-wrapped form. It drops the wsa namespace
' declaration and the first child of the document's first node. It then builds a usip3 element at
' the front of the body holding username, password, provider id and a necst element. The body's
' last element is moved into necst, serialized, removed, and put back as escaped text, so the
' payload travels as a string rather than XML.
Imports Microsoft.Web.Services3
Imports System.Xml

<System.Runtime.InteropServices.ComVisible(False)>
Friend Class CustomNoHeaderOutFilter
    Inherits SoapFilter

    Private m_username As String
    Private m_password As String
    Private m_providerID As String

    Public Sub New(username As String, password As String, providerID As String)
        MyBase.New()
        m_username = username
        m_password = password
        m_providerID = providerID
    End Sub

    Public Overrides Function ProcessMessage(envelope As SoapEnvelope) As SoapFilterResult
        '' Remove the al tag
        ''
        envelope.Envelope.RemoveAttribute("xmlns:wsa")

        '' Add a security tag "soapsdk4:usip3"
        Dim Header As XmlElement = envelope.Header
        Dim Body As XmlElement = envelope.Body

        'also remove the al tag

        envelope.FirstChild.RemoveChild(envelope.FirstChild.FirstChild)


        Dim soapsdk4Usip3 As XmlElement = Body.OwnerDocument.CreateElement("soapsdk4", "usip3", "http://necst.dordelio.com/message/")
        Body.InsertBefore(soapsdk4Usip3, Body.FirstChild)
        Dim soapsdk4Username As XmlElement = soapsdk4Usip3.OwnerDocument.CreateElement("username")
        soapsdk4Username.InnerText = m_username
        Dim soapsdk4Password As XmlElement = soapsdk4Usip3.OwnerDocument.CreateElement("password")
        soapsdk4Password.InnerText = m_password
        Dim soapsdk4ProviderId As XmlElement = soapsdk4Usip3.OwnerDocument.CreateElement("providerid")
        soapsdk4ProviderId.InnerText = m_providerID

        ' This is read after usip3 is inserted at the front, so LastChild is the original last
        ' body element; CType throws if that node is not an element.
        Dim BodyNode As XmlElement = CType(Body.LastChild, XmlElement)
        Dim soapsdk4Necst As XmlElement = soapsdk4Usip3.OwnerDocument.CreateElement("necst")
        ' Appending moves the payload out of the body, so after the RemoveChild below only its
        ' serialized copy remains in the message.
        soapsdk4Necst.AppendChild(BodyNode)

        Dim payloadXml As String = soapsdk4Necst.InnerXml
        soapsdk4Necst.RemoveChild(BodyNode) ' remove xml content
        ' Setting InnerText escapes the markup, so "<a/>" is sent as "&lt;a/&gt;" and the service
        ' receives text, not XML.
        soapsdk4Necst.InnerText = payloadXml ' add the content as escaped text (Message)

        soapsdk4Usip3.AppendChild(soapsdk4Necst)

        ' Each insert goes to the front, so inserting providerid, then password, then username
        ' leaves the order username, password, providerid, necst.
        soapsdk4Usip3.InsertBefore(soapsdk4ProviderId, soapsdk4Usip3.FirstChild)
        soapsdk4Usip3.InsertBefore(soapsdk4Password, soapsdk4Usip3.FirstChild)
        soapsdk4Usip3.InsertBefore(soapsdk4Username, soapsdk4Usip3.FirstChild)

        Return SoapFilterResult.Continue
    End Function

    Private Function HTMLEncode(ByVal Text As String) As String

        Dim sWork As String = Text
        Dim Pos As Integer
        Dim Curr As Integer
        Dim HTML As String
        For Pos = Len(sWork) To 1 Step -1
            Curr = Asc(Mid(sWork, Pos, 1))
            Select Case Curr
                Case 60 : HTML = "&lt;"
                Case 62 : HTML = "&gt;"
                Case Is < 32, Is > 127
                    Select Case Curr
                        Case 13
                            HTML = "&#" & Curr & ";"
                        Case 32
                            ' Leave spaces as is
                        Case Else
                    End Select
                Case Else   ' Do not encode
            End Select
            If Len(HTML) Then sWork = Left(sWork, Pos - 1) & HTML & Mid(sWork, Pos + 1)
            HTML = ""
        Next
        Return sWork
    End Function

End Class
