' Security policy assertion that keeps the transmission mode, username, password, auth token and
' logger from its constructor. It gives them to a new CustomSecurityOutFilterEClaims for each
' outgoing client message. The other three filter factories return Nothing, so incoming messages
' and the service side get no filter from it.
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3

<System.Runtime.InteropServices.ComVisible(False)>
Friend Class CustomSecurityAssertion
    Inherits SecurityPolicyAssertion

    'Override the method that creates a SoapOutputFilter when the Client (presumably...) tries 
    'to send a SOAP message                                                            
    Private m_transmissionSecurityMode As Transmitter.TransmissionSecurityMode
    Private m_username As String
    Private m_password As String
    Private m_authToken As String
    Private m_logger As ILogging
    ''' <summary>
    ''' Values are not checked here, so a Nothing credential or logger reaches the filter unchanged.
    ''' </summary>
    Public Sub New(transmissionSecurityMode As Transmitter.TransmissionSecurityMode, username As String, password As String, authToken As String, logger As ILogging)
        MyBase.New()
        m_transmissionSecurityMode = transmissionSecurityMode
        m_username = username
        m_password = password
        m_authToken = authToken
        m_logger = logger
    End Sub
    ''' <summary>
    ''' A new filter is built on every call, so each message gets its own instance with the same
    ''' settings.
    ''' </summary>
    Public Overrides Function CreateClientOutputFilter(context As FilterCreationContext) As SoapFilter
        'Return an instance of our custom filter
        Return New CustomSecurityOutFilterEClaims(m_transmissionSecurityMode, m_username, m_password, m_authToken, m_logger)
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
