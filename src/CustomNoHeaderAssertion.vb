' Policy assertion that keeps a username, password and provider id and hands them to a new
' CustomNoHeaderOutFilter for each outgoing client message. The other filter factories return
' Nothing, so only client output is affected.
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design

<System.Runtime.InteropServices.ComVisible(False)>
Public Class CustomNoHeaderAssertion
    Inherits PolicyAssertion

    Private m_username As String
    Private m_password As String
    Private m_providerID As String
    Private m_logger As ILogging
    ''' <summary>
    ''' The filter later writes the username, password and provider id as plain element text in the
    ''' message body.
    ''' </summary>
    Public Sub New(strUsername As String, strPassword As String, strProviderID As String, logger As ILogging)
        MyBase.New()
        m_username = strUsername
        m_password = strPassword
        m_providerID = strProviderID
        m_logger = logger
    End Sub
    'Override the method that creates a SoapOutputFilter when the Client (presumably...) tries 
    'to send a SOAP message 
    Public Overrides Function CreateClientOutputFilter(context As FilterCreationContext) As SoapFilter
        'Return an instance of our custom filter

        Return New CustomNoHeaderOutFilter(m_username, m_password, m_providerID)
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
