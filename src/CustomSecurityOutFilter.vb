Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Security
Imports Microsoft.Web.Services3.Security.Tokens
Imports Microsoft.Web.Services3.Design
Imports System.Xml

''' <summary>
''' Client-side send filter that signs the SOAP body with an ActiveUserToken built from the stored
''' username and password.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class CustomSecurityOutFilter
    Inherits Microsoft.Web.Services3.Security.SendSecurityFilter

    Private m_username As String
    Private m_password As String
    Private m_logger As ILogging
    'Handler for call to syrafen-server.
    Public Sub New(logger As ILogging)
        ' Empty actor, client side. This constructor leaves username and password Nothing, so the
        ' token is then built from Nothing values.
        MyBase.New("", True)
        m_logger = logger
    End Sub
    'Other handler for call to syrafen-server.
    Public Sub New(username As String, password As String, logger As ILogging)
        MyBase.New("", True)
        m_username = username
        m_password = password
        m_logger = logger
    End Sub

    'Override the SecureMessage method to generate custom security.  This filter adds a signature over the SOAP body
    Public Overrides Sub SecureMessage(envelope As SoapEnvelope, security As Microsoft.Web.Services3.Security.Security)

        ' ===== PATCH FOR MESSAGE ID or ENCRYPTION ISSUE =====

        Dim encryptNodes As XmlNodeList
        ' The leading // searches the whole document, not only the body, for every element with an
        ' ENCRYPT attribute.
        encryptNodes = envelope.Body.SelectNodes("//*[@ENCRYPT]")

        ' WARNING ... FIX follows .. works with current IAG ...
        ' Encryption is disabled from IAG as of 2009-06-23
        If (Not encryptNodes Is Nothing) Then
            For i = 0 To encryptNodes.Count - 1
                Dim n = encryptNodes.Item(i)
                ' The marker and its wsu:Id are stripped so that none of these nodes leave flagged
                ' for encryption. RemoveNamedItem does nothing when the attribute is absent.
                n.Attributes.RemoveNamedItem("ENCRYPT")
                n.Attributes.RemoveNamedItem("Id", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")
            Next
        End If

        ' ===== end PATCH =====


        Dim userToken As New ActiveUserToken(m_username, m_password)

        Dim msgSig As New MessageSignature(userToken)
        msgSig.SignatureOptions = SignatureOptions.IncludeSoapBody

        ' The signature element and the token it refers to both go into the Security header.
        security.Elements.Add(msgSig)
        security.Tokens.Add(userToken)
    End Sub
End Class
