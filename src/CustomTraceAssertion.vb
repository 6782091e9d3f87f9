' Wires tracing into the client side of a WSE pipeline. CustomTraceAssertion builds an output
' filter that saves every outgoing envelope through the logger under a location and interaction
' id. It also builds an input filter that saves every incoming envelope and then passes it to the
' transmitter. Both filters share the logger given to the assertion, and neither alters the
' message.
Imports System
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Messaging
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3.Addressing
Imports System.Web
Imports Microsoft.Web.Services3.Security
Imports Microsoft.Web.Services3.Security.Tokens
Imports System.Security.Cryptography

<System.Runtime.InteropServices.ComVisible(False)> _
Class CustomTraceAssertion
    Inherits PolicyAssertion
    Private m_logger As ILogging
    Private m_transmitter As ITransmitter
    Private m_strLocation As String
    Private m_interactionID As String

    ''' <summary>
    ''' ByRef only matters during this call. The field stores the object reference, so reassigning
    ''' the caller's variable later does not reach this assertion or its filters.
    ''' </summary>
    Public Sub New(ByVal logger As ILogging, ByRef transmitter As ITransmitter, ByVal strLocation As String, ByVal interactionId As String)
        MyBase.New()
        m_logger = logger
        m_transmitter = transmitter
        m_strLocation = strLocation
        m_interactionID = interactionId

    End Sub

    Public Overrides Function CreateClientOutputFilter(ByVal context As FilterCreationContext) As SoapFilter
        ' Each call builds a new filter over the same logger and the values captured by the
        ' constructor.
        Return New CustomTraceOutFilter(m_logger, m_strLocation, m_interactionID)
    End Function

    Public Overrides Function CreateServiceInputFilter(ByVal context As FilterCreationContext) As SoapFilter
        'no in filter for the client
        Return Nothing
    End Function

    Public Overrides Function CreateServiceOutputFilter(ByVal context As FilterCreationContext) As SoapFilter
        'no out filter for the client
        Return Nothing
    End Function

    Public Overrides Function CreateClientInputFilter(ByVal context As FilterCreationContext) As SoapFilter
        ' Each call builds a new filter sharing this assertion's logger and transmitter objects.
        Return New CustomTraceInFilter(m_logger, m_transmitter)
    End Function

End Class

<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class CustomTraceInFilter
    Inherits SoapFilter
    Private m_logger As ILogging
    Private m_transmitter As ITransmitter

    Public Sub New(ByVal logger As ILogging, ByRef transmitter As ITransmitter)
        MyBase.New()
        m_logger = logger
        m_transmitter = transmitter
    End Sub

    Public Overrides Function ProcessMessage(ByVal envelope As SoapEnvelope) As SoapFilterResult

        ' The envelope is saved before the transmitter sees it, so it is logged even if
        ' soapResponseReceived throws.
        m_logger.saveSoapIn(envelope)
        m_transmitter.soapResponseReceived(envelope)
        Return SoapFilterResult.Continue

    End Function
End Class


<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class CustomTraceOutFilter
    Inherits SoapFilter
    Private m_logger As ILogging
    Private m_strLocation As String
    Private m_interactionID As String

    Public Sub New(ByVal logger As ILogging, ByVal strLocation As String, ByVal interactionID As String)
        MyBase.New()

        m_logger = logger
        m_strLocation = strLocation
        ' A Nothing location or interaction id is replaced by "X" or "Y", so saveSoapOut never
        ' receives Nothing for either value.
        If m_strLocation Is Nothing Then
            m_strLocation = "X"
        End If
        m_interactionID = interactionID
        If m_interactionID Is Nothing Then
            m_interactionID = "Y"
        End If
    End Sub

    Public Overrides Function ProcessMessage(ByVal envelope As SoapEnvelope) As SoapFilterResult

        m_logger.saveSoapOut(envelope, m_strLocation, m_interactionID)
        Return SoapFilterResult.Continue

    End Function
End Class
