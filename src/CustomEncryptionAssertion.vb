' Policy assertion that keeps the security mode, credentials, auth token, logger and creation-time
' flag from its constructor. It gives them unchanged to a new CustomEncryptionOutFilter for each
' outgoing client message. The other three filter factories return Nothing, so incoming messages
' and the service side get no processing from it.
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design

<System.Runtime.InteropServices.ComVisible(False)>
Friend Class CustomEncryptionAssertion
    Inherits SecurityPolicyAssertion
    'Override the method that creates a SoapOutputFilter when the Client (presumably...) tries 
    'to send a SOAP message 
    Private m_creationTimeFormatFlag As String
    Private m_transmissionSecurityMode As Transmitter.TransmissionSecurityMode
    Private m_username As String
    Private m_password As String
    Private m_authToken As String
    Private m_logger As ILogging

    Public Sub New(transmissionSecurityMode As Transmitter.TransmissionSecurityMode, username As String, password As String, authToken As String, logger As ILogging, creationTimeFormatFlag As String)
        MyBase.New()
        ' The flag is passed through untouched; the filter reads exactly "1" as the short
        ' creation-time format and any other value as the long one.
        m_creationTimeFormatFlag = creationTimeFormatFlag
        m_transmissionSecurityMode = transmissionSecurityMode
        m_username = username
        m_password = password
        m_authToken = authToken
        m_logger = logger

    End Sub

    ''' <summary>
    ''' A new filter is built on every call, so each message is processed by its own instance with
    ''' the same settings.
    ''' </summary>
    Public Overrides Function CreateClientOutputFilter(context As FilterCreationContext) As SoapFilter
        'Return an instance of our custom filter
        Return New CustomEncryptionOutFilter(m_transmissionSecurityMode, m_username, m_password, m_authToken, m_logger, m_creationTimeFormatFlag)
    End Function

    Public Overrides Function CreateServiceInputFilter(context As FilterCreationContext) As SoapFilter
        Return Nothing
    End Function

    Public Overrides Function CreateServiceOutputFilter(context As FilterCreationContext) As SoapFilter
        Return Nothing
    End Function

    Public Overrides Function CreateClientInputFilter(context As FilterCreationContext) As SoapFilter
        Return Nothing
    End Function
End Class
