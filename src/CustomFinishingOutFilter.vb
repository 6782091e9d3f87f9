Imports Microsoft.Web.Services3
Imports System.Xml

''' <summary>
''' Final outgoing filter. It moves WS-Addressing headers to the 2005/08 namespace, reshapes the
''' Security headers, fills To, From, ReplyTo and MessageID from the HL7 body and the constructor
''' values, and appends a language element.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class CustomFinishingOutFilter
    Inherits SoapFilter


    Private m_ehrRole As String
    Private m_lang As String
    Private m_strAction As String
    Private m_strMessageId As String = Nothing
    Private m_strMessageIdSource As String
    Private oldWsaNamespaceURI As String = "http://schemas.xmlsoap.org/ws/2004/08/addressing"
    Private wsaNamespaceURI As String = "http://www.w3.org/2005/08/addressing"

    Public Sub New(ehrRole As String, lang As String, strAction As String, strMessageId As String, strMessageIdSource As String)
        MyBase.New()

        m_lang = lang
        m_ehrRole = ehrRole
        m_strAction = strAction
        m_strMessageId = strMessageId
        m_strMessageIdSource = strMessageIdSource

    End Sub

    Public Overrides Function ProcessMessage(envelope As SoapEnvelope) As SoapFilterResult
        '' Remove the xmlns:wsa tag
        ''
        Dim objSoapHeader As XmlElement = envelope.Header
        Dim objSoapBody As XmlElement = envelope.Body

        Dim objSoapEnvelope As XmlElement = envelope.Envelope

        ' Rebinds the envelope's wsa prefix to the 2005/08 namespace that every wsa element
        ' created below uses.
        objSoapEnvelope.RemoveAttribute("xmlns:wsa")
        objSoapEnvelope.SetAttribute("xmlns:wsa", wsaNamespaceURI)

        Dim objNSMEnvelope As New XmlNamespaceManager(objSoapEnvelope.OwnerDocument.NameTable)
        objNSMEnvelope.AddNamespace("wsa", wsaNamespaceURI)

        ' XPath prefixes match by namespace URI, so they need not equal the prefixes used in the
        ' message.
        Dim objNSM As New XmlNamespaceManager(objSoapHeader.OwnerDocument.NameTable)
        objNSM.AddNamespace("wsse", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd")
        objNSM.AddNamespace("wsu", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")
        objNSM.AddNamespace("wsa", wsaNamespaceURI)
        objNSM.AddNamespace("xenc", "http://www.w3.org/2001/04/xmlenc#")
        Dim strNamespaceHL7V3 As String = "urn:hl7-org:v3"
        objNSM.AddNamespace("hl7", strNamespaceHL7V3)

        ' Fix the wsa namespace on all nodes
        ' Get wsa-version on all nodes
        Dim strAnonymousAddressWSA As String = "http://www.w3.org/2005/08/addressing/anonymous"

        ' The leading // searches the whole document, so matching elements outside the header are
        ' rewritten too.
        Dim objNodes As XmlNodeList = objSoapHeader.SelectNodes("//*[namespace-uri()='" & oldWsaNamespaceURI & "' ]", objNSM)
        Dim intCnt, i As Long
        intCnt = objNodes.Count
        i = 0
        ' With no matches, the single pass finds Nothing and the loop ends.
        Do
            Dim objNode As XmlNode = objNodes.Item(i)
            If Not objNode Is Nothing Then
                ' Only the local name and text are copied. Attributes and child elements of the
                ' old node are dropped, and the new node goes to the end of the same parent.
                Dim childNode As XmlElement = objSoapHeader.OwnerDocument.CreateElement("wsa", objNode.LocalName, wsaNamespaceURI)
                childNode.InnerText = objNode.InnerText
                objNode.ParentNode.AppendChild(childNode)
                objNode.ParentNode.RemoveChild(objNode)
                i += 1
            End If
        Loop While i < intCnt

        ' Mess with the security tokens so that the timestamp comes first (SOAP-Signing workaround)
        Dim objOldSecurity1 As XmlNode = objSoapHeader.SelectSingleNode("//wsse:Security[1]", objNSM)
        ' Security[n] picks a Security by its position among siblings. The header needs one direct
        ' Security child, and a second whenever an xenc:ReferenceList exists, or the calls below
        ' throw.
        Dim objOldSecurity2 As XmlNode = objSoapHeader.SelectSingleNode("//wsse:Security[2]", objNSM)
        Dim objKey As XmlNode = objSoapHeader.SelectSingleNode("//xenc:ReferenceList", objNSM)
        ' Cloned before the first Security is removed, because the list may sit inside it.
        If Not objKey Is Nothing Then objOldSecurity2.AppendChild(objKey.Clone())
        objSoapHeader.RemoveChild(objOldSecurity1)

        ' Only the first Timestamp still in the document is removed.
        Dim objTimestamp As XmlNode = objSoapHeader.SelectSingleNode("//wsu:Timestamp", objNSM)
        If Not objTimestamp Is Nothing Then
            'use against envelope for older Security element
            objTimestamp.ParentNode.RemoveChild(objTimestamp)
        End If

        ' DONE with Security

        ' Get the Action, To, From and ReplyTo addresses
        '
        ' Set all fields to flat values
        ' For some reason wsa-version-1 are added ...
        Dim objWSAAction As XmlNode = objSoapHeader.SelectSingleNode("//wsa:Action", objNSM)
        ' Action is only overwritten. It is never added when missing.
        If Not objWSAAction Is Nothing Then
            objWSAAction.InnerText = m_strAction
        End If

        ' All four body values are required. A missing telecom or device id throws here and stops
        ' the send. The first match in document order is used.
        Dim strTo As String = objSoapBody.SelectSingleNode("//hl7:receiver/hl7:telecom/@value", objNSM).Value
        Dim strEndpointId As String = objSoapBody.SelectSingleNode("//hl7:receiver/hl7:device/hl7:id/@root", objNSM).Value
        Dim strFrom As String = objSoapBody.SelectSingleNode("//hl7:sender/hl7:telecom/@value", objNSM).Value
        Dim strSenderEndpointId As String = objSoapBody.SelectSingleNode("//hl7:sender/hl7:device/hl7:id/@root", objNSM).Value


        Dim objWSATo As XmlNode = objSoapHeader.SelectSingleNode("//wsa:To", objNSM)
        If Not objWSATo Is Nothing Then
            objWSATo.InnerText = strTo 'strTo we need to get this from the body now not the header/IIC
            Dim endpointAttr As XmlAttribute = objWSATo.OwnerDocument.CreateAttribute("endpointID")
            endpointAttr.InnerText = strEndpointId
            ' Append replaces an existing endpointID, so repeated runs do not duplicate it. The
            ' attribute has no namespace.
            objWSATo.Attributes.Append(endpointAttr)

        Else
            ' code to insert Address node if none exists
            Dim childNode As XmlElement = objSoapHeader.OwnerDocument.CreateElement("wsa", "To", wsaNamespaceURI)
            childNode.InnerText = strTo
            Dim endpointAttr As XmlAttribute = childNode.OwnerDocument.CreateAttribute("endpointID")
            endpointAttr.InnerText = strEndpointId
            childNode.Attributes.Append(endpointAttr)
            ' A newly created To goes at the end of the header.
            objSoapHeader.AppendChild(childNode)

        End If
        ' Read again so that the anchor for From is set whether To was updated or created.
        Dim headerTo As XmlNode = objSoapHeader.SelectSingleNode("//wsa:To", objNSM)
        Dim objWSAFrom As XmlNode = objSoapHeader.SelectSingleNode("//wsa:From", objNSM)

        'if the from node already exists then well just update with the new values
        If Not objWSAFrom Is Nothing Then
            ' An existing From must have a wsa:Address child, or this line throws.
            Dim objWSAFromAddress As XmlNode = objSoapHeader.SelectSingleNode("//wsa:From/wsa:Address", objNSM)
            objWSAFromAddress.InnerText = strFrom

            Dim endpointAttr As XmlAttribute = objWSAFrom.OwnerDocument.CreateAttribute("endpointID")
            endpointAttr.InnerText = strSenderEndpointId
            objWSAFrom.Attributes.Append(endpointAttr)


        Else
            'insert address WSAFrom element here - more code here to build up the From Node
            Dim childNode As XmlElement = objSoapHeader.OwnerDocument.CreateElement("wsa", "From", wsaNamespaceURI)
            Dim childaddressNode As XmlElement = objSoapHeader.OwnerDocument.CreateElement("wsa", "Address", wsaNamespaceURI)
            childaddressNode.InnerText = strFrom
            childNode.AppendChild(childaddressNode)

            Dim endpointAttr As XmlAttribute = childNode.OwnerDocument.CreateAttribute("endpointID")
            endpointAttr.InnerText = strSenderEndpointId
            childNode.Attributes.Append(endpointAttr)
            ' A newly created From goes directly after To.
            objSoapHeader.InsertAfter(childNode, headerTo)
        End If

        Dim objWSAReplyTo As XmlNode = objSoapHeader.SelectSingleNode("//wsa:ReplyTo", objNSM)
        If Not objWSAReplyTo Is Nothing Then
            Dim objWSAReplyToAddress As XmlNode = objSoapHeader.SelectSingleNode("//wsa:ReplyTo/wsa:Address", objNSM)
            If Not objWSAReplyToAddress Is Nothing Then
                ' ReplyToAddress exists, just reset the value if necessary
                If objWSAReplyTo.InnerText = strAnonymousAddressWSA Then
                    objWSAReplyToAddress.InnerText = objWSAReplyTo.InnerText
                Else
                    objWSAReplyToAddress.InnerText = strAnonymousAddressWSA
                End If
                ' Clearing the text also drops the Address, which is then put back as the only
                ' child.
                objWSAReplyTo.InnerText = Nothing
                objWSAReplyTo.AppendChild(objWSAReplyToAddress)
            Else
                ' ReplyToAddress does not exists, create and reset the value if necessary
                objWSAReplyToAddress = objSoapHeader.OwnerDocument.CreateElement("wsa", "Address", wsaNamespaceURI)
                ' Both outcomes set the anonymous address.
                If objWSAReplyTo.InnerText = strAnonymousAddressWSA Then
                    objWSAReplyToAddress.InnerText = objWSAReplyTo.InnerText
                Else
                    objWSAReplyToAddress.InnerText = strAnonymousAddressWSA
                End If
                ' Clearing the text drops any earlier content, so after the append ReplyTo holds
                ' only the Address.
                objWSAReplyTo.InnerText = Nothing
                objWSAReplyTo.AppendChild(objWSAReplyToAddress)
            End If
        Else
            ' should create whole part
            Dim childNodeParent As XmlElement = objSoapHeader.OwnerDocument.CreateElement("wsa", "ReplyTo", wsaNamespaceURI)
            Dim childNode As XmlNode = objSoapHeader.OwnerDocument.CreateElement("wsa", "Address", wsaNamespaceURI)
            childNode.InnerText = strAnonymousAddressWSA
            childNodeParent.AppendChild(childNode)
            ' A newly created ReplyTo goes at the end of the header and holds the anonymous
            ' address.
            objSoapHeader.AppendChild(childNodeParent)
        End If
        'end reply to

        'begin messageid
        ' Set the MessageId here to the refence number on rewrite
        '
        If m_strMessageIdSource = "internal" Then

            ' Only the exact value "internal" takes the id from the body: the root of the first
            ' hl7:id in document order. Any failure, including no match, falls back to the literal
            ' "NOT SET".
            Try
                Dim objMessageID As XmlAttribute = objSoapBody.SelectSingleNode("//hl7:id/@root", objNSM)
                m_strMessageId = objMessageID.Value
            Catch ex As Exception
                m_strMessageId = "NOT SET"  '' CHECK THIS When IIC support is in place
            End Try
        End If

        ' When there is no id and the source is not "internal", an existing MessageID is left
        ' unchanged and none is added.
        If Not m_strMessageId Is Nothing Then
            ' The id is sent with a uuid: prefix, so 1234 becomes "uuid:1234". A newly created
            ' MessageID goes at the end of the header.
            Dim objWSAMessageId As XmlNode = objSoapHeader.SelectSingleNode("//wsa:MessageID", objNSM)
            If Not objWSAMessageId Is Nothing Then
                ' UPDATE, standard refer to IIC message id in 4.2, special extension to this impl is to use the client's message id,
                '   which is passed into here even though 4.2 compat clients will not be sending it.
                objWSAMessageId.InnerText = "uuid:" & m_strMessageId


            Else

                Dim childNode As XmlElement = objSoapHeader.OwnerDocument.CreateElement("wsa", "MessageID", wsaNamespaceURI)
                childNode.InnerText = "uuid:" & m_strMessageId
                objSoapHeader.AppendChild(childNode)
            End If

        End If
        ' Always appended, in no namespace. A Nothing language gives an empty element, and each
        ' run adds another one.
        Dim langNode As XmlElement = objSoapHeader.OwnerDocument.CreateElement("language")
        langNode.InnerText = m_lang
        objSoapHeader.AppendChild(langNode)

        Return SoapFilterResult.Continue
    End Function
End Class
