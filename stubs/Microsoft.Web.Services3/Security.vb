' Stand-in for WSE 3.0 (Microsoft.Web.Services3): WS-Security headers, tokens, XML encryption and
' signature, with only the members eClaimsAPI calls.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Xml
Imports Microsoft.Web.Services3.Security.Cryptography
Imports Microsoft.Web.Services3.Security.Tokens

Namespace Microsoft.Web.Services3.Security

    Friend Module WssNames
        Public Const Wsse As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"
        Public Const Wsu As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd"
        Public Const TokenProfile As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-username-token-profile-1.0"
        Public Const Xenc As String = "http://www.w3.org/2001/04/xmlenc#"

        Public Function NewElement(ByVal doc As XmlDocument, ByVal prefix As String, ByVal name As String, ByVal ns As String, Optional ByVal text As String = Nothing) As XmlElement
            Dim element As XmlElement = doc.CreateElement(prefix, name, ns)
            If text IsNot Nothing Then element.InnerText = text
            Return element
        End Function

        ''' <summary>The element's wsu:Id, given one if it has none.</summary>
        Public Function WsuId(ByVal element As XmlElement) As String
            If Not element.HasAttribute("Id", Wsu) Then element.SetAttributeNode(element.OwnerDocument.CreateAttribute("wsu", "Id", Wsu)).Value = "Id-" & Guid.NewGuid().ToString()
            Return element.GetAttribute("Id", Wsu)
        End Function

        Public Function FindByWsuId(ByVal doc As XmlDocument, ByVal id As String) As XmlElement
            Return TryCast(doc.SelectSingleNode("//*[@*[local-name()='Id']='" & id & "']"), XmlElement)
        End Function
    End Module

    ''' <summary>The contents of one wsse:Security header.</summary>
    Public Class Security
        Private m_actor As String

        Public ReadOnly Property Tokens As New List(Of SecurityToken)
        Public ReadOnly Property Elements As New List(Of SecurityElement)

        Public Sub New(ByVal actor As String)
            m_actor = actor
        End Sub

        Friend Function GetXml(ByVal envelope As SoapEnvelope) As XmlElement
            Dim header As XmlElement = NewElement(envelope, "wsse", "Security", Wsse)
            If m_actor <> "" Then header.SetAttribute("actor", SoapEnvelope.SoapNamespace, m_actor)
            Dim timestamp As XmlElement = NewElement(envelope, "wsu", "Timestamp", Wsu)
            WsuId(timestamp)
            timestamp.AppendChild(NewElement(envelope, "wsu", "Created", Wsu, Date.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")))
            timestamp.AppendChild(NewElement(envelope, "wsu", "Expires", Wsu, Date.UtcNow.AddMinutes(5).ToString("yyyy-MM-ddTHH:mm:ssZ")))
            header.AppendChild(timestamp)
            For Each token As SecurityToken In Tokens
                header.AppendChild(token.GetXml(envelope))
            Next
            For Each element As SecurityElement In Elements
                header.AppendChild(element.GetXml(envelope))
            Next
            Return header
        End Function
    End Class

    Public MustInherit Class SecurityElement
        Friend MustOverride Function GetXml(ByVal envelope As SoapEnvelope) As XmlElement
    End Class

    ''' <summary>Writes its own wsse:Security header after SecureMessage has filled it.</summary>
    Public MustInherit Class SendSecurityFilter
        Inherits SoapFilter

        Private m_actor As String

        Protected Sub New(ByVal actor As String, ByVal clientSide As Boolean)
            m_actor = actor
        End Sub

        Public MustOverride Sub SecureMessage(ByVal envelope As SoapEnvelope, ByVal security As Security)

        Public Overrides Function ProcessMessage(ByVal envelope As SoapEnvelope) As SoapFilterResult
            Dim security As New Security(m_actor)
            SecureMessage(envelope, security)
            envelope.Header.AppendChild(security.GetXml(envelope))
            Return SoapFilterResult.Continue
        End Function
    End Class

    ''' <summary>Encrypts the content of the referenced elements (and of the body) with the token's key.</summary>
    Public Class EncryptedData
        Inherits SecurityElement

        Private m_token As SecurityToken
        Private m_references As New List(Of String)

        Public Property IncludeBodyElement As Boolean = True

        Public Sub New(ByVal token As SecurityToken)
            m_token = token
        End Sub

        Public Sub AddReference(ByVal id As String, ByVal type As String)
            m_references.Add(id)
        End Sub

        Friend Overrides Function GetXml(ByVal envelope As SoapEnvelope) As XmlElement
            Dim targets As New List(Of XmlElement)
            If IncludeBodyElement Then targets.Add(envelope.Body)
            For Each id As String In m_references
                targets.Add(FindByWsuId(envelope, id))
            Next
            Dim list As XmlElement = NewElement(envelope, "xenc", "ReferenceList", Xenc)
            Using aes As New RijndaelManaged With {.Key = m_token.Key.KeyBytes}
                For Each target As XmlElement In targets
                    aes.GenerateIV()
                    Dim data As New Xml.EncryptedData With {.Type = EncryptedXml.XmlEncElementContentUrl,
                        .Id = "EncryptedContent-" & Guid.NewGuid().ToString(),
                        .EncryptionMethod = New EncryptionMethod(EncryptedXml.XmlEncAES256Url)}
                    data.CipherData.CipherValue = New EncryptedXml().EncryptData(target, aes, True)
                    EncryptedXml.ReplaceElement(target, data, True)
                    list.AppendChild(NewElement(envelope, "xenc", "DataReference", Xenc)).Attributes.Append(envelope.CreateAttribute("URI")).Value = "#" & data.Id
                Next
            End Using
            Return list
        End Function
    End Class

    <Flags>
    Public Enum SignatureOptions
        IncludeSoapBody = 1
    End Enum

    ''' <summary>An HMAC-SHA1 XML signature keyed by the token.</summary>
    Public Class MessageSignature
        Inherits SecurityElement

        Private m_token As SecurityToken

        Public Property SignatureOptions As SignatureOptions

        Public Sub New(ByVal token As SecurityToken)
            m_token = token
        End Sub

        Friend Overrides Function GetXml(ByVal envelope As SoapEnvelope) As XmlElement
            Dim signed As New WsuSignedXml(envelope)
            signed.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl
            If (SignatureOptions And SignatureOptions.IncludeSoapBody) <> 0 Then
                Dim reference As New Reference("#" & WsuId(envelope.Body))
                reference.AddTransform(New XmlDsigExcC14NTransform())
                signed.AddReference(reference)
            End If
            signed.ComputeSignature(New HMACSHA1(m_token.Key.KeyBytes))
            Return CType(envelope.ImportNode(signed.GetXml(), True), XmlElement)
        End Function

        Private Class WsuSignedXml
            Inherits SignedXml

            Public Sub New(ByVal doc As XmlDocument)
                MyBase.New(doc)
            End Sub

            Public Overrides Function GetIdElement(ByVal doc As XmlDocument, ByVal id As String) As XmlElement
                Return FindByWsuId(doc, id)
            End Function
        End Class
    End Class

End Namespace

Namespace Microsoft.Web.Services3.Security.Cryptography

    ''' <summary>A symmetric key taken from a security token.</summary>
    Public Class KeyAlgorithm
        Friend ReadOnly KeyBytes As Byte()

        Friend Sub New(ByVal keyBytes As Byte())
            Me.KeyBytes = keyBytes
        End Sub
    End Class

End Namespace

Namespace Microsoft.Web.Services3.Security.Tokens

    Public MustInherit Class SecurityToken
        Public MustOverride ReadOnly Property IsCurrent As Boolean
        Public MustOverride ReadOnly Property Key As KeyAlgorithm
        Public MustOverride ReadOnly Property SupportsDataEncryption As Boolean
        Public MustOverride ReadOnly Property SupportsDigitalSignature As Boolean
        Public MustOverride Overloads Function Equals(ByVal token As SecurityToken) As Boolean
        Public MustOverride Overrides Function GetHashCode() As Integer
        Friend MustOverride Function GetXml(ByVal doc As XmlDocument) As XmlElement
    End Class

    ''' <summary>
    ''' WSE 3.0's PasswordOption also has a SendNone member, which this stub lacks.
    ''' </summary>
    Public Enum PasswordOption
        SendHashed
        SendPlainText
    End Enum

    ''' <summary>wsse:UsernameToken; the two-argument form sends a password digest.</summary>
    Public Class UsernameToken
        Inherits SecurityToken

        Private m_username, m_password As String
        Private m_option As PasswordOption
        Private m_nonce As Byte() = New Byte(15) {}
        Private m_created As String = Date.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")

        Public Sub New(ByVal username As String, ByVal password As String)
            Me.New(username, password, PasswordOption.SendHashed)
        End Sub

        Public Sub New(ByVal username As String, ByVal password As String, ByVal passwordOption As PasswordOption)
            m_username = username
            m_password = password
            m_option = passwordOption
            RandomNumberGenerator.Create().GetBytes(m_nonce)
        End Sub

        Public Overrides ReadOnly Property IsCurrent As Boolean = True
        Public Overrides ReadOnly Property SupportsDataEncryption As Boolean = True
        Public Overrides ReadOnly Property SupportsDigitalSignature As Boolean = True

        Public Overrides ReadOnly Property Key As KeyAlgorithm
            Get
                Return New KeyAlgorithm(SHA256.Create().ComputeHash(Concat(Encoding.UTF8.GetBytes(m_password), m_nonce, Encoding.UTF8.GetBytes(m_created))))
            End Get
        End Property

        Public Overrides Function Equals(ByVal token As SecurityToken) As Boolean
            Return token Is Me
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return m_nonce.GetHashCode()
        End Function

        Friend Overrides Function GetXml(ByVal doc As XmlDocument) As XmlElement
            Dim token As XmlElement = NewElement(doc, "wsse", "UsernameToken", Wsse)
            WsuId(token)
            token.AppendChild(NewElement(doc, "wsse", "Username", Wsse, m_username))
            If m_option = PasswordOption.SendPlainText Then
                token.AppendChild(NewElement(doc, "wsse", "Password", Wsse, m_password)).Attributes.Append(doc.CreateAttribute("Type")).Value = TokenProfile & "#PasswordText"
            Else
                Dim digest As Byte() = SHA1.Create().ComputeHash(Concat(m_nonce, Encoding.UTF8.GetBytes(m_created), Encoding.UTF8.GetBytes(m_password)))
                token.AppendChild(NewElement(doc, "wsse", "Password", Wsse, Convert.ToBase64String(digest))).Attributes.Append(doc.CreateAttribute("Type")).Value = TokenProfile & "#PasswordDigest"
            End If
            token.AppendChild(NewElement(doc, "wsse", "Nonce", Wsse, Convert.ToBase64String(m_nonce)))
            token.AppendChild(NewElement(doc, "wsu", "Created", Wsu, m_created))
            Return token
        End Function

        Private Shared Function Concat(ParamArray parts As Byte()()) As Byte()
            Return parts.SelectMany(Function(part) part).ToArray()
        End Function
    End Class

    ''' <summary>wsse:BinarySecurityToken holding the Base64 of RawData.</summary>
    Public MustInherit Class BinarySecurityToken
        Inherits SecurityToken

        Private m_valueType As String

        Public Property EncodingType As String
        Public MustOverride Property RawData As Byte()

        Protected Sub New(ByVal valueType As String)
            m_valueType = valueType
        End Sub

        Friend Overrides Function GetXml(ByVal doc As XmlDocument) As XmlElement
            Dim token As XmlElement = NewElement(doc, "wsse", "BinarySecurityToken", Wsse, Convert.ToBase64String(RawData))
            token.SetAttribute("ValueType", m_valueType)
            token.SetAttribute("EncodingType", EncodingType)
            WsuId(token)
            Return token
        End Function
    End Class

End Namespace
