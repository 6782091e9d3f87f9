' Stand-in for WSE 3.0 (Microsoft.Web.Services3): a SOAP client that adds WS-Addressing headers,
' runs the policy's client filters and posts the envelope over HTTP.
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Web.Services.Protocols
Imports Microsoft.Web.Services3.Design

Namespace Microsoft.Web.Services3.Addressing

    Public Class Address
        Public ReadOnly Property Value As Uri

        Public Sub New(ByVal uri As Uri)
            Value = uri
        End Sub
    End Class

    Public Class EndpointReference
        Public ReadOnly Property Address As Address

        Public Sub New(ByVal uri As Uri)
            Address = New Address(uri)
        End Sub
    End Class

End Namespace

Namespace Microsoft.Web.Services3.Messaging

    Public Class SoapClient
        Private m_policy As New Policy

        Public ReadOnly Property Destination As Addressing.EndpointReference
        ''' <summary>Milliseconds.</summary>
        Public Property Timeout As Integer = 100000

        Public Sub New(ByVal destination As Uri)
            Me.Destination = New Addressing.EndpointReference(destination)
        End Sub

        Public Sub SetPolicy(ByVal policy As Policy)
            m_policy = policy
        End Sub

        Protected Function SendRequestResponse(ByVal action As String, ByVal envelope As SoapEnvelope) As SoapEnvelope
            AddAddressingHeaders(action, envelope)
            Dim context As New FilterCreationContext
            For Each assertion As PolicyAssertion In m_policy.Assertions
                Dim filter As SoapFilter = assertion.CreateClientOutputFilter(context)
                If filter IsNot Nothing Then filter.ProcessMessage(envelope)
            Next

            Dim request As WebRequest = WebRequest.Create(Destination.Address.Value)
            request.Method = "POST"
            request.Timeout = Timeout
            request.ContentType = "text/xml; charset=" & envelope.Encoding.WebName
            request.Headers("SOAPAction") = """" & action & """"
            Dim bytes As Byte() = envelope.Encoding.GetBytes(envelope.OuterXml)
            Using stream As Stream = request.GetRequestStream()
                stream.Write(bytes, 0, bytes.Length)
            End Using

            Dim response As WebResponse
            Try
                response = request.GetResponse()
            Catch ex As WebException When ex.Response IsNot Nothing
                response = ex.Response
            End Try
            Dim reply As New SoapEnvelope
            Using response
                reply.Load(response.GetResponseStream())
            End Using

            For Each assertion As PolicyAssertion In m_policy.Assertions
                Dim filter As SoapFilter = assertion.CreateClientInputFilter(context)
                If filter IsNot Nothing Then filter.ProcessMessage(reply)
            Next

            Dim fault As XmlElement = Nothing
            If reply.Body IsNot Nothing Then fault = TryCast(reply.Body.SelectSingleNode("*[local-name()='Fault']"), XmlElement)
            If fault IsNot Nothing Then Throw MakeSoapException(fault)
            Return reply
        End Function

        Private Sub AddAddressingHeaders(ByVal action As String, ByVal envelope As SoapEnvelope)
            Dim header As XmlElement = envelope.Header
            If header Is Nothing Then
                header = envelope.CreateElement("soap", "Header", SoapEnvelope.SoapNamespace)
                envelope.Envelope.PrependChild(header)
            End If
            AddHeader(envelope, "Action", action)
            AddHeader(envelope, "MessageID", "uuid:" & Guid.NewGuid().ToString())
            AddHeader(envelope, "ReplyTo", Nothing).AppendChild(envelope.CreateElement("wsa", "Address", SoapEnvelope.AddressingNamespace)).InnerText =
                SoapEnvelope.AddressingNamespace & "/role/anonymous"
            AddHeader(envelope, "To", Destination.Address.Value.AbsoluteUri)
        End Sub

        Private Function AddHeader(ByVal envelope As SoapEnvelope, ByVal name As String, ByVal value As String) As XmlElement
            Dim element As XmlElement = envelope.CreateElement("wsa", name, SoapEnvelope.AddressingNamespace)
            If value IsNot Nothing Then element.InnerText = value
            Return CType(envelope.Header.AppendChild(element), XmlElement)
        End Function

        Private Shared Function MakeSoapException(ByVal fault As XmlElement) As SoapException
            Dim code As String = "", text As String = "", actor As String = ""
            Dim detail As XmlNode = Nothing
            For Each child As XmlNode In fault.ChildNodes
                Select Case child.LocalName
                    Case "faultcode" : code = child.InnerText.Trim()
                    Case "faultstring" : text = child.InnerText
                    Case "faultactor" : actor = child.InnerText
                    Case "detail" : detail = child
                End Select
            Next
            Dim prefix As String = If(code.Contains(":"), code.Substring(0, code.IndexOf(":")), "")
            Dim qname As New XmlQualifiedName(code.Substring(code.IndexOf(":") + 1), fault.GetNamespaceOfPrefix(prefix))
            Return New SoapException(text, qname, actor, detail)
        End Function
    End Class

End Namespace
