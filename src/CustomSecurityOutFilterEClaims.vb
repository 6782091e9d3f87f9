' Prepares outgoing SOAP messages on the client side by stripping marker attributes from flagged
' elements and attaching WS-Security tokens chosen by the configured transmission mode.
' SecureMessage first cleans every element carrying an ENCRYPT attribute. It then builds a
' UsernameToken, plus a binary token in auth-token mode, and adds them to the message's security
' tokens. hashString supplies the password digest for the hash mode. The mode and credentials are
' fixed at construction and read again for every message.
Imports System
Imports System.Text
Imports System.Xml
Imports System.Web.Services
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Messaging
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3.Addressing
Imports System.Web
Imports Microsoft.Web.Services3.Security
Imports Microsoft.Web.Services3.Security.Tokens
Imports System.Security.Cryptography

<System.Runtime.InteropServices.ComVisible(False)> _
Class CustomSecurityOutFilterEClaims
    Inherits SendSecurityFilter

    Dim m_transmissionSecurityMode As Transmitter.TransmissionSecurityMode
    Dim m_username As String
    Dim m_password As String
    Dim m_authToken As String
    Private m_logger As ILogging

    'Constructor 
    Public Sub New(ByVal logger As ILogging)
        ' The base call passes an empty actor string and True for the client-side flag. This
        ' constructor leaves the mode at its enum zero value and the username, password and auth
        ' token as Nothing.
        MyBase.New("", True)
        m_logger = logger
    End Sub

    Public Sub New(ByVal transmissionSecurityMode As Transmitter.TransmissionSecurityMode,
                   ByVal username As String, ByVal password As String, ByVal authToken As String, ByVal logger As ILogging)
        MyBase.New("", True)
        m_transmissionSecurityMode = transmissionSecurityMode
        m_username = username
        m_password = password
        m_authToken = authToken
        m_logger = logger
    End Sub

    Public Overrides Sub SecureMessage(ByVal envelope As SoapEnvelope, ByVal security As Security)

        ' The path starts with //, so the search covers the whole envelope document, not only the
        ' body.
        Dim xmlNodes As XmlNodeList = envelope.Body.SelectNodes("//*[@ENCRYPT]")
        If Not xmlNodes Is Nothing Then
            For itr As Integer = 0 To xmlNodes.Count - 1
                Dim xmlNod As XmlNode = xmlNodes.Item(itr)
                ' remove the encrypt attribute
                xmlNod.Attributes.RemoveNamedItem("ENCRYPT")
                'remove the id attribute for the element to be encrypted
                xmlNod.Attributes.RemoveNamedItem("Id", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")
            Next
        End If

        Dim token As UsernameToken = Nothing
        Dim bToken As BinarySecurityToken = Nothing

        ' Any mode other than PASSWORD_HASH and AUTH_TOKEN falls through to sending the password in
        ' plain text.
        If m_transmissionSecurityMode = Transmitter.TransmissionSecurityMode.PASSWORD_HASH Then
            m_logger.logInfo("(CustomSecurityOutFilterEClaims:SecureMessage) Adding hashed password.")
            ' The Base64 SHA-1 digest takes the place of the password in the token, and the plain
            ' password is not added in this mode.
            Dim hashedPassword As String = hashString(m_password)
            token = New UsernameToken(m_username, hashedPassword)
        ElseIf Transmitter.TransmissionSecurityMode.AUTH_TOKEN = m_transmissionSecurityMode Then
            m_logger.logInfo("(CustomSecurityOutFilterEClaims:SecureMessage) Adding auth-token.")
            ' The username token carries a single space as its password, sent as plain text. The
            ' credential itself travels in the separate binary token built from m_authToken.
            token = New UsernameToken(m_username, " ", PasswordOption.SendPlainText)
            bToken = New AuthTokenBinarySecurityToken(m_authToken)
        Else
            m_logger.logInfo("(CustomSecurityOutFilterEClaims:SecureMessage) Adding plain password.")
            token = New UsernameToken(m_username, m_password, PasswordOption.SendPlainText)
        End If

        ' In auth-token mode both tokens are added, the username token first. In the other modes
        ' only the username token is added.
        security.Tokens.Add(token)
        If Not bToken Is Nothing Then
            security.Tokens.Add(bToken)
        End If

    End Sub

    ''' <summary>
    ''' Encodes the text as UTF-8, hashes it with SHA-1 and returns the 20-byte digest as Base64.
    ''' That result is always 28 characters ending in one =, whatever the password length.
    ''' </summary>
    Private Function hashString(ByVal sourceStr As String) As String
        Dim unicoder As New UTF8Encoding()
        Dim uniData As Byte() = unicoder.GetBytes(sourceStr)
        ' Uses Sha1Managed
        Dim hash As SHA1 = New SHA1Managed()
        Dim shaData As Byte() = hash.ComputeHash(uniData)
        Return System.Convert.ToBase64String(shaData)
    End Function
End Class
