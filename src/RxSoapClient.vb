' Sends a SOAP envelope to the endpoint URI given at construction and returns the reply envelope,
' passing action and message straight to SoapClient's SendRequestResponse.
Imports Microsoft.Web.Services3.Messaging
Imports Microsoft.Web.Services3
Imports System.Web.Services.Protocols

Class RxSoapClient
    Inherits SoapClient

    Private m_logger As ILogging

    Public Sub New(ByVal logger As ILogging, ByVal uri As System.Uri)
        MyBase.New(uri)
        m_logger = logger
    End Sub

    Public Function SendRequest(ByVal strAction As String, _
                                ByVal soapMessage As SoapEnvelope) _
                  As SoapEnvelope

        Return MyBase.SendRequestResponse(strAction, soapMessage)

    End Function

End Class
