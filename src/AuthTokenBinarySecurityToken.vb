' Wraps a string credential as a WS-Security binary token whose bytes are the UTF-8 encoding of
' that string. The token is always current and offers no encryption or signing, so it only carries
' the value. Two tokens are equal when their decoded strings match.
Imports Microsoft.Web.Services3.Security.Tokens
Imports Microsoft.Web.Services3.Security.Cryptography

Public Class AuthTokenBinarySecurityToken
    Inherits BinarySecurityToken

    Private m_authToken As String

    Public Sub New(ByVal authToken As String)
        MyBase.New("authToken")
        EncodingType = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary"
        m_authToken = authToken
    End Sub

    Public Overrides Property RawData As Byte()
        Get
            ' The bytes are rebuilt from the string on every read, so a Set followed by a Get
            ' round-trips through UTF-8, and invalid UTF-8 input is replaced during decoding.
            Return System.Text.Encoding.UTF8.GetBytes(m_authToken)
        End Get
        Set(value As Byte())
            m_authToken = System.Text.Encoding.UTF8.GetString(value)
        End Set
    End Property

    Public Overrides ReadOnly Property IsCurrent As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property Key As KeyAlgorithm
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides ReadOnly Property SupportsDataEncryption As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property SupportsDigitalSignature As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function Equals(token As SecurityToken) As Boolean
        ' Any BinarySecurityToken matches when its RawData decodes to the same string, not only
        ' this class; other token types never match.
        Return TypeOf token Is BinarySecurityToken AndAlso m_authToken.Equals(System.Text.Encoding.UTF8.GetString(CType(token, BinarySecurityToken).RawData))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return m_authToken.GetHashCode()
    End Function
End Class
