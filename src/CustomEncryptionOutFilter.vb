' Client-side security filter that builds a UsernameToken in the style chosen by the transmission
' mode, adding a second binary token in auth-token mode. It stamps the HL7 creationTime with the
' current local time, adds the tokens to the security header, and encrypts every element marked
' with an ENCRYPT attribute. The creation-time format is fixed at construction. The username token
' is built before encryption because it also keys the EncryptedData.
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Security
Imports Microsoft.Web.Services3.Security.Tokens

<System.Runtime.InteropServices.ComVisible(False)>
Friend Class CustomEncryptionOutFilter
    Inherits Microsoft.Web.Services3.Security.SendSecurityFilter

    Private CREATION_TIME_FORMAT_1 As String = "yyyyMMddHHmmss"
    ''' <summary>
    ''' The short form gives fourteen digits, year through seconds; the long form adds four
    ''' fractional-second digits and the UTC offset hours.
    ''' </summary>
    Private CREATION_TIME_FORMAT_2 As String = "yyyyMMddHHmmss.ffffzz00"
    Private m_creationTimeFormat As String

    Private m_transmissionSecurityMode As Transmitter.TransmissionSecurityMode
    Private m_username As String
    Private m_password As String
    Private m_authToken As String
    Private m_logger As ILogging

    ' Some providers require the creation date to follow a different format than others.
    Public Sub New(ByVal logger As ILogging, creationTimeFormatFlag As String)
        MyBase.New("", True)
        ' Only the exact string "1" selects the short form; Nothing, an empty string or any other
        ' value falls to the long form.
        If creationTimeFormatFlag = "1" Then
            m_creationTimeFormat = CREATION_TIME_FORMAT_1
        Else
            m_creationTimeFormat = CREATION_TIME_FORMAT_2
        End If

        m_logger = logger
    End Sub

    Public Sub New(ByVal transmissionSecurityMode As Transmitter.TransmissionSecurityMode, ByVal username As String, ByVal password As String, ByVal authToken As String, ByVal logger As ILogging, creationTimeFormatFlag As String)
        MyBase.New("", True)

        If creationTimeFormatFlag = "1" Then
            m_creationTimeFormat = CREATION_TIME_FORMAT_1
        Else
            m_creationTimeFormat = CREATION_TIME_FORMAT_2
        End If

        m_transmissionSecurityMode = transmissionSecurityMode
        m_username = username
        m_password = password
        m_authToken = authToken
        m_logger = logger
    End Sub
    'Override the SecureMessage method to generate custom security.  This filter adds the tokens and an EncryptedData to the request
    Public Overrides Sub SecureMessage(envelope As SoapEnvelope, security As Microsoft.Web.Services3.Security.Security)
        Dim userToken As UsernameToken = Nothing
        Dim authSecurityToken As BinarySecurityToken = Nothing
        ' PASSWORD_HASH sends the Base64 SHA-1 of the password. Any mode other than this one and
        ' AUTH_TOKEN sends the password as plain text.
        If m_transmissionSecurityMode = Transmitter.TransmissionSecurityMode.PASSWORD_HASH Then
            m_logger.logInfo("(CustomEncryptionOutFilter:SecureMessage) Adding hashed password.")
            ' SHA-1 yields 20 bytes, so the token's password is always a 28-character Base64
            ' string whatever the password length.
            Dim hashedPassword As String = hashString(m_password)
            userToken = New UsernameToken(m_username, hashedPassword)
        ElseIf Transmitter.TransmissionSecurityMode.AUTH_TOKEN = m_transmissionSecurityMode Then
            m_logger.logInfo("(CustomEncryptionOutFilter:SecureMessage) Adding auth-token.")
            ' The password slot gets a single space so the token still has one; the real
            ' credential travels in the binary token added after it.
            userToken = New UsernameToken(m_username, " ", PasswordOption.SendPlainText)
            authSecurityToken = New AuthTokenBinarySecurityToken(m_authToken)
        Else
            m_logger.logInfo("(CustomEncryptionOutFilter:SecureMessage) Adding plain password.")
            userToken = New UsernameToken(m_username, m_password, PasswordOption.SendPlainText)
        End If

        Dim body As System.Xml.XmlElement = envelope.Body
        Dim nsm As New System.Xml.XmlNamespaceManager(body.OwnerDocument.NameTable)
        nsm.AddNamespace("hl7", "urn:hl7-org:v3")

        Try
            ' The // path searches the whole envelope document. With no creationTime value,
            ' SelectSingleNode returns Nothing and .Value throws; the catch only logs and leaves
            ' the message as is.
            body.SelectSingleNode("//hl7:creationTime/@value", nsm).Value = Format(Now(), m_creationTimeFormat)
            m_logger.logDebug("creationTime format is " + m_creationTimeFormat)
        Catch ex As Exception
            m_logger.logWarning("creationTime/@value was not found in the current message, therefore was not re-set")
        End Try

        ' Every branch above sets userToken, so it is always added, and the auth token, when
        ' present, follows it.
        security.Tokens.Add(userToken)
        If Not authSecurityToken Is Nothing Then
            security.Tokens.Add(authSecurityToken)
        End If

        ' Encryption is keyed to the same username token, so this must follow the branch that
        ' builds it; Nothing means no element was marked.
        Dim encData As EncryptedData = GetCmetsToEncrypt(envelope.Body, userToken)
        If Not encData Is Nothing Then
            security.Elements.Add(encData)
        End If
    End Sub


    ''' <summary>
    ''' Looks for all Xml nodes with an ENCRYPT attribute in the document of the given Xml Element,
    ''' marks each with a wsu:Id attribute and references it in an EncryptedData instance.
    ''' </summary>
    ''' <param name="body"></param>
    ''' <param name="userToken"></param>
    ''' <returns>EncryptedData instance</returns>
    Private Function GetCmetsToEncrypt(ByVal body As System.Xml.XmlElement, ByVal userToken As UsernameToken) As EncryptedData
        Dim encData As EncryptedData = Nothing

        Dim nodeList As System.Xml.XmlNodeList = body.SelectNodes("//*[@ENCRYPT]")
        If nodeList.Count <> 0 Then
            m_logger.logInfo("Encryption: found " & nodeList.Count & " parts to encrypt")
            encData = New EncryptedData(userToken)
            ' Only the listed elements are encrypted, not the whole body. The xmlenc Content
            ' reference type encrypts each element's children and text while its tag and
            ' attributes stay.
            encData.IncludeBodyElement = False
            For Each node As System.Xml.XmlNode In nodeList
                'add a wsu:Id attribute to the CMET node

                Dim wsuAttr As System.Xml.XmlAttribute = body.OwnerDocument.CreateAttribute("wsu", "Id", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")
                ' A new GUID per element keeps Ids unique; if a wsu:Id already exists, Append
                ' replaces it. So three marked elements give three Ids and three references in one
                ' EncryptedData.
                Dim nodeGuid As Guid = Guid.NewGuid()
                wsuAttr.Value = nodeGuid.ToString
                node.Attributes.Append(wsuAttr)

                'include it in the EncryptedData part
                encData.AddReference(nodeGuid.ToString, "http://www.w3.org/2001/04/xmlenc#Content")
            Next
        Else
            m_logger.logInfo("Encryption: no parts to encrypt")
        End If
        Return encData
    End Function


    Private Function hashString(sourceStr As String) As String
        Dim sourceBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(sourceStr)
        Dim sha As New System.Security.Cryptography.SHA1Managed()
        Dim hashValue() As Byte = sha.ComputeHash(sourceBytes)
        Return Convert.ToBase64String(hashValue)
    End Function

End Class
