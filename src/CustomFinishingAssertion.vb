' Policy assertion that keeps the role, language, action and message-id settings and passes them
' to a new CustomFinishingOutFilter for each outgoing client message. The other filter factories
' return Nothing, so nothing else is altered.
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design

<System.Runtime.InteropServices.ComVisible(False)>
Friend Class CustomFinishingAssertion
    Inherits PolicyAssertion

    Private m_ehrRole As String
    Private m_lang As String
    Private m_strAction As String
    Private m_strMessageId As String
    ''' <summary>
    ''' When this equals "internal", the filter reads the message id from the HL7 body instead.
    ''' Otherwise the id given here is used, and if that is Nothing no MessageID is written.
    ''' </summary>
    Private m_strMessageIdSource As String

    Public Sub New(ehrRole As String, lang As String, strAction As String, strMessageId As String, strMessageIdSource As String)
        MyBase.New()
        m_ehrRole = ehrRole
        m_lang = lang
        m_strAction = strAction
        m_strMessageId = strMessageId
        m_strMessageIdSource = strMessageIdSource

    End Sub

    'Override the method that creates a SoapOutputFilter when the client tries 
    'to send a SOAP message 
    Public Overrides Function CreateClientOutputFilter(context As FilterCreationContext) As SoapFilter
        'Return an instance of our custom filter
        Return New CustomFinishingOutFilter(m_ehrRole, m_lang, m_strAction, m_strMessageId, m_strMessageIdSource)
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
