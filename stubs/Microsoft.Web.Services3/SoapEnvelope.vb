' Stand-in for WSE 3.0 (Microsoft.Web.Services3): the SOAP 1.1 envelope and the filter base types,
' with only the members eClaimsAPI calls.
Imports System.Xml

Namespace Microsoft.Web.Services3

    Public Class SoapEnvelope
        Inherits XmlDocument

        Public Const SoapNamespace As String = "http://schemas.xmlsoap.org/soap/envelope/"
        Public Const AddressingNamespace As String = "http://schemas.xmlsoap.org/ws/2004/08/addressing"

        Public Property Encoding As System.Text.Encoding = System.Text.Encoding.UTF8

        Public Sub New()
            LoadXml("<soap:Envelope xmlns:soap='" & SoapNamespace & "' xmlns:wsa='" & AddressingNamespace & "'><soap:Header/></soap:Envelope>")
        End Sub

        Public ReadOnly Property Envelope As XmlElement
            Get
                Return DocumentElement
            End Get
        End Property

        Public ReadOnly Property Header As XmlElement
            Get
                Return ChildOfEnvelope("Header")
            End Get
        End Property

        Public ReadOnly Property Body As XmlElement
            Get
                Return ChildOfEnvelope("Body")
            End Get
        End Property

        Public Function CreateBody() As XmlElement
            If Body Is Nothing Then Envelope.AppendChild(CreateElement("soap", "Body", SoapNamespace))
            Return Body
        End Function

        Private Function ChildOfEnvelope(ByVal localName As String) As XmlElement
            If Envelope Is Nothing Then Return Nothing
            For Each node As XmlNode In Envelope.ChildNodes
                If node.LocalName = localName AndAlso node.NamespaceURI = SoapNamespace Then Return CType(node, XmlElement)
            Next
            Return Nothing
        End Function
    End Class

    Public Enum SoapFilterResult
        ''' <summary>
        ''' WSE 3.0's SoapFilterResult also has a Terminate member, which stops the message from
        ''' going through the rest of the pipeline; this stub defines only Continue.
        ''' </summary>
        [Continue]
    End Enum

    Public MustInherit Class SoapFilter
        Public MustOverride Function ProcessMessage(ByVal envelope As SoapEnvelope) As SoapFilterResult
    End Class

End Namespace

Namespace Microsoft.Web.Services3.Design

    Public Class FilterCreationContext
    End Class

    Public MustInherit Class PolicyAssertion
        Public MustOverride Function CreateClientOutputFilter(ByVal context As FilterCreationContext) As SoapFilter
        Public MustOverride Function CreateClientInputFilter(ByVal context As FilterCreationContext) As SoapFilter
        Public MustOverride Function CreateServiceInputFilter(ByVal context As FilterCreationContext) As SoapFilter
        Public MustOverride Function CreateServiceOutputFilter(ByVal context As FilterCreationContext) As SoapFilter
    End Class

    Public MustInherit Class SecurityPolicyAssertion
        Inherits PolicyAssertion
    End Class

    Public Class Policy
        Public ReadOnly Property Assertions As New List(Of PolicyAssertion)
    End Class

End Namespace
