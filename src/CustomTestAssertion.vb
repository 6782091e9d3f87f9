' Defines a client-side WSE policy assertion whose only filter rewrites each outgoing SOAP
' envelope before it is sent. CustomTestAssertion holds an action string and a time-format flag
' and hands both to a new CustomTestOutFilter whenever an outgoing client filter is requested. The
' other three filter slots return Nothing. The filter moves WS-Addressing elements from the older
' namespace to the newer one and stamps the HL7 creationTime value with the current local time. It
' also overwrites the Action header and drops MessageID, ReplyTo and To.
Imports System
Imports System.Xml
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Messaging
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3.Addressing
Imports System.Web
Imports Microsoft.Web.Services3.Security
Imports Microsoft.Web.Services3.Security.Tokens
Imports System.Security.Cryptography

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CustomTestAssertion
    Inherits PolicyAssertion
    Dim m_creationTimeFormatFlag As String
    Dim m_strAction As String

    Public Sub New(ByVal strAction As String, ByVal creationTimeFormatFlag As String)
        MyBase.New()
        m_strAction = strAction
        m_creationTimeFormatFlag = creationTimeFormatFlag
    End Sub

    Public Overrides Function CreateClientOutputFilter(ByVal context As FilterCreationContext) As SoapFilter
        Return New CustomTestOutFilter(m_strAction, m_creationTimeFormatFlag)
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
        'no in filter for the client
        Return Nothing
    End Function
End Class

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CustomTestOutFilter
    Inherits SoapFilter

    Private CREATION_TIME_FORMAT_1 As String = "yyyyMMddHHmmss"
    ''' <summary>
    ''' ffff adds four fractional-second digits and zz the signed two-digit hour offset. The
    ''' following 00 is literal, so an offset of +2 hours ends the value with +0200.
    ''' </summary>
    Private CREATION_TIME_FORMAT_2 As String = "yyyyMMddHHmmss.ffffzz00"
    Private m_creationTimeFormat As String
    Dim m_strAction As String

    ''' <summary>
    ''' Elements in this older addressing namespace are rebuilt in wsaNamespaceURI by
    ''' ProcessMessage.
    ''' </summary>
    Dim oldWsaNamespaceURI As String = "http://schemas.xmlsoap.org/ws/2004/08/addressing"
    Dim wsaNamespaceURI As String = "http://www.w3.org/2005/08/addressing"

    Public Sub New(ByVal strAction As String, ByVal creationTimeFormatFlag As String)

        m_strAction = strAction
        ' Only the exact string "1" selects the 14-digit format. Any other value, including
        ' Nothing, selects the longer one.
        If creationTimeFormatFlag = "1" Then
            m_creationTimeFormat = CREATION_TIME_FORMAT_1
        Else
            m_creationTimeFormat = CREATION_TIME_FORMAT_2
        End If

    End Sub

    Public Overrides Function ProcessMessage(ByVal envelope As SoapEnvelope) As SoapFilterResult

        Dim header As XmlElement = envelope.Header
        Dim body As XmlElement = envelope.Body
        Dim soapEnvelope As XmlElement = envelope.Envelope
        ' Removing and then setting the attribute binds the wsa prefix on the Envelope element to
        ' the newer namespace, whether or not it was declared before.
        soapEnvelope.RemoveAttribute("xmlns:wsa")
        soapEnvelope.SetAttribute("xmlns:wsa", wsaNamespaceURI)

        ' In this manager wsa maps to the newer namespace. As a result, the Action, MessageID,
        ' ReplyTo and To lookups below only match elements in that namespace, including those
        ' produced by the rewrite loop.
        Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(header.OwnerDocument.NameTable)
        nsmgr.AddNamespace("wsse", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd")
        nsmgr.AddNamespace("wsu", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")
        nsmgr.AddNamespace("wsa", wsaNamespaceURI)
        Dim HL7NamespaceURI As String = "urn:hl7-org:v3"
        nsmgr.AddNamespace("hl7", HL7NamespaceURI)

        ' change the addressing namespace from   http://schemas.xmlsoap.org/ws/2004/08/addressing
        'to http://www.w3.org/2005/08/addressing in the header
        Dim addrNodes As XmlNodeList = header.SelectNodes("//*[namespace-uri()='" & oldWsaNamespaceURI & "' ]", nsmgr)
        Dim count As Long = addrNodes.Count
        Dim counter As Long = 0
        Dim addrNode As XmlNode
        ' Each match is replaced by a new wsa element with the same local name and text, appended
        ' at the end of the same parent. Only InnerText is carried over, not attributes or child
        ' elements. With no matches, Item(0) is Nothing, counter stays 0 and the loop ends after
        ' one pass.
        Do
            addrNode = addrNodes.Item(counter)
            If Not addrNode Is Nothing Then
                Dim newNode As XmlElement = header.OwnerDocument.CreateElement("wsa", addrNode.LocalName, wsaNamespaceURI)
                newNode.InnerText = addrNode.InnerText
                addrNode.ParentNode.AppendChild(newNode)
                addrNode.ParentNode.RemoveChild(addrNode)
                counter = counter + 1
            End If
        Loop While counter < count


        'set the creation time element in the body
        Try
            ' If no creationTime value attribute exists, the Nothing result raises an exception on
            ' the next line. The catch swallows it and leaves the body unchanged.
            Dim nodeCrTime As XmlAttribute = body.SelectSingleNode("//hl7:creationTime/@value", nsmgr)
            nodeCrTime.Value = Format(Now, m_creationTimeFormat)
        Catch ex As Exception
            'nothing to do
        End Try

        'set the action element in the header
        Dim act As XmlNode = header.SelectSingleNode("//wsa:Action", nsmgr)
        If Not act Is Nothing Then
            act.InnerText = m_strAction
        End If

        'Remove the MessageID from the header
        Dim messageID As XmlNode = header.SelectSingleNode("//wsa:MessageID", nsmgr)
        If Not messageID Is Nothing Then
            messageID.ParentNode.RemoveChild(messageID)
        End If

        'Remove the ReplyTo from the header
        Dim replyTo As XmlNode = header.SelectSingleNode("//wsa:ReplyTo", nsmgr)
        If Not replyTo Is Nothing Then
            replyTo.ParentNode.RemoveChild(replyTo)
        End If

        'Remove the To from the header
        Dim toChild As XmlNode = header.SelectSingleNode("//wsa:To", nsmgr)
        If Not toChild Is Nothing Then
            toChild.ParentNode.RemoveChild(toChild)
        End If

        Return SoapFilterResult.Continue
    End Function


End Class
