' Stand-in for the EHR SOAP web service: a small HTTP server on 127.0.0.1 that authenticates WS-Security
' and usip3 requests, answers HL7 claim requests with a computed reply and keeps owed replies for polling.
' Usage: EhrServer <port> <user:password>... [--busy N]   (the first N requests get a retryable fault)
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

Module Program

    Const Soap As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Const Wsse As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"
    Const Wsu As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd"
    Const Hl7 As String = "urn:hl7-org:v3"

    ReadOnly Users As New Dictionary(Of String, String)
    ReadOnly Tokens As New Dictionary(Of String, String)
    ReadOnly Owed As New Dictionary(Of String, List(Of XmlElement))
    Dim busyFaults As Integer
    Dim nextId As Integer = 1000

    ''' <summary>A soap:Fault to send back.</summary>
    Class FaultException
        Inherits Exception
        Public ReadOnly Code As String
        Public ReadOnly Detail As XmlElement

        Sub New(ByVal code As String, ByVal text As String, Optional ByVal detail As XmlElement = Nothing)
            MyBase.New(text)
            Me.Code = code
            Me.Detail = detail
        End Sub
    End Class

    Function Main(ByVal args As String()) As Integer
        For i As Integer = 1 To args.Length - 1
            If args(i) = "--busy" Then
                busyFaults = CInt(args(i + 1))
                i += 1
            ElseIf args(i).Contains(":") Then
                Users(args(i).Split(":"c)(0)) = args(i).Substring(args(i).IndexOf(":") + 1)
            End If
        Next
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("listening on " & args(0))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString())
                context.Response.Abort()
            End Try
        Loop
    End Function

    Sub Answer(ByVal context As HttpListenerContext)
        Dim request As New XmlDocument()
        request.Load(context.Request.InputStream)
        Dim reply As New XmlDocument()
        reply.LoadXml("<soap:Envelope xmlns:soap='" & Soap & "'><soap:Header/><soap:Body/></soap:Envelope>")
        Dim status As Integer = 200
        Try
            reply.DocumentElement.LastChild.AppendChild(reply.ImportNode(Handle(request, reply), True))
        Catch fault As FaultException
            status = 500
            Dim element As XmlElement = reply.CreateElement("soap", "Fault", Soap)
            Dim code As XmlElement = Add(element, "faultcode", fault.Code)
            code.SetAttribute("xmlns:wsse", Wsse)
            Add(element, "faultstring", fault.Message)
            If fault.Detail IsNot Nothing Then Add(element, "detail").AppendChild(reply.ImportNode(fault.Detail, True))
            reply.DocumentElement.LastChild.AppendChild(element)
        End Try

        Dim bytes As Byte() = Encoding.UTF8.GetBytes(reply.OuterXml)
        Dim response As HttpListenerResponse = context.Response
        response.StatusCode = status
        response.ContentType = "text/xml; charset=utf-8"
        If (context.Request.Headers("Accept-Encoding") & "").ToLower().Contains("gzip") Then
            Dim zipped As New MemoryStream()
            Using gzip As New GZipStream(zipped, CompressionMode.Compress)
                gzip.Write(bytes, 0, bytes.Length)
            End Using
            bytes = zipped.ToArray()
            response.AddHeader("Content-Encoding", "gzip")
        End If
        response.ContentLength64 = bytes.Length
        response.OutputStream.Write(bytes, 0, bytes.Length)
        response.Close()
    End Sub

    ''' <summary>Authenticates the request and returns the body of the reply.</summary>
    Function Handle(ByVal request As XmlDocument, ByVal reply As XmlDocument) As XmlElement
        If busyFaults > 0 Then
            busyFaults -= 1
            Throw New FaultException("soap:Server", "Server busy, please retry later")
        End If
        Dim ns As New XmlNamespaceManager(request.NameTable)
        ns.AddNamespace("soap", Soap)
        ns.AddNamespace("wsse", Wsse)
        ns.AddNamespace("wsu", Wsu)
        Dim payload As XmlElement = CType(request.SelectSingleNode("/soap:Envelope/soap:Body/*", ns), XmlElement)

        If payload.LocalName = "usip3" Then
            Login(payload.SelectSingleNode("username").InnerText, payload.SelectSingleNode("password").InnerText)
            Dim hl7Message As New XmlDocument()
            hl7Message.LoadXml(payload.SelectSingleNode("necst").InnerText)
            Dim answer As XmlElement = reply.CreateElement("necstResponse")
            answer.InnerText = "<?xml version=""1.0"" encoding=""UTF-8""?><NECST.Message>" & Process(hl7Message.DocumentElement).OuterXml & "</NECST.Message>"
            Return answer
        End If

        Dim security As XmlElement = CType(request.SelectSingleNode("/soap:Envelope/soap:Header/wsse:Security", ns), XmlElement)
        If security IsNot Nothing Then
            Dim binary As XmlNode = security.SelectSingleNode("wsse:BinarySecurityToken", ns)
            If binary IsNot Nothing Then
                If Not Tokens.ContainsKey(Encoding.UTF8.GetString(Convert.FromBase64String(binary.InnerText))) Then
                    Throw New FaultException("wsse:InvalidSecurity", "The security token is not valid")
                End If
            Else
                Dim user As String = security.SelectSingleNode("wsse:UsernameToken/wsse:Username", ns).InnerText
                Dim password As XmlElement = CType(security.SelectSingleNode("wsse:UsernameToken/wsse:Password", ns), XmlElement)
                If password.GetAttribute("Type").EndsWith("#PasswordDigest") Then
                    Dim nonce As Byte() = Convert.FromBase64String(security.SelectSingleNode("wsse:UsernameToken/wsse:Nonce", ns).InnerText)
                    Dim created As String = security.SelectSingleNode("wsse:UsernameToken/wsu:Created", ns).InnerText
                    Dim known As String = ""
                    Users.TryGetValue(user, known)
                    Dim digest As Byte() = SHA1.Create().ComputeHash(nonce.Concat(Encoding.UTF8.GetBytes(created & known)).ToArray())
                    Login(user, If(Convert.ToBase64String(digest) = password.InnerText, known, Nothing))
                Else
                    Login(user, password.InnerText)
                End If
                Dim token As String = Convert.ToBase64String(Guid.NewGuid().ToByteArray())
                Tokens(token) = user
                Dim header As XmlElement = CType(reply.DocumentElement.FirstChild.AppendChild(reply.CreateElement("wsse", "Security", Wsse)), XmlElement)
                Add(header, "wsse:BinarySecurityToken", Convert.ToBase64String(Encoding.UTF8.GetBytes(token)), Wsse).SetAttribute("ValueType", "authToken")
            End If
        End If
        Return Process(payload)
    End Function

    Sub Login(ByVal user As String, ByVal password As String)
        If password Is Nothing OrElse Not Users.ContainsKey(user) OrElse Users(user) <> password Then
            Throw New FaultException("wsse:FailedAuthentication", "The user name or password is not valid")
        End If
    End Sub

    ''' <summary>Computes the HL7 reply to an HL7 request.</summary>
    Function Process(ByVal message As XmlElement) As XmlElement
        Dim ns As New XmlNamespaceManager(message.OwnerDocument.NameTable)
        ns.AddNamespace("hl7", Hl7)
        Dim requestId As String = Value(message, "hl7:id/@root", ns)
        Dim sender As String = Value(message, "hl7:sender/hl7:device/hl7:id/@extension", ns)

        If message.LocalName = "MCCI_MT100100.Message" Then
            If Not Users.ContainsKey(sender) Then Return Acknowledgement("AR", "Unknown sender " & sender, requestId)
            If Not Owed.ContainsKey(sender) Then Owed(sender) = New List(Of XmlElement)
            Dim queue As List(Of XmlElement) = Owed(sender)
            Dim target As String = Value(message, "hl7:acknowledgement/hl7:targetMessage/hl7:id/@extension", ns)
            If queue.Count > 0 AndAlso target <> "" AndAlso Value(queue(0), "hl7:id/@extension", ns) = target Then queue.RemoveAt(0)
            If queue.Count > 0 Then Return queue(0)
            Dim empty As XmlDocument = NewMessage("MCCI_MT100300.Message", "MCCI_IN100005", requestId)
            Return empty.DocumentElement
        End If

        Dim claims As XmlNodeList = message.SelectNodes("hl7:controlActEvent/hl7:subject/hl7:claim", ns)
        If message.LocalName <> "FICR_IN600102" OrElse claims.Count = 0 OrElse requestId = "" Then
            Throw New FaultException("soap:Client", "Message rejected", Acknowledgement("AE", "Not a claim request with an id and at least one claim", requestId))
        End If
        Dim result As XmlElement = ClaimResult(message, claims, ns)
        If Not Owed.ContainsKey(sender) Then Owed(sender) = New List(Of XmlElement)
        Owed(sender).Add(ClaimResult(message, claims, ns))
        Return result
    End Function

    Function ClaimResult(ByVal message As XmlElement, ByVal claims As XmlNodeList, ByVal ns As XmlNamespaceManager) As XmlElement
        Dim doc As XmlDocument = NewMessage("FICR_IN610102", "FICR_IN610102", Value(message, "hl7:id/@root", ns))
        Dim root As XmlElement = doc.DocumentElement
        For Each pair As String() In {New String() {"receiver", "sender"}, New String() {"sender", "receiver"}}
            Dim party As XmlElement = Add(root, pair(0), Nothing, Hl7)
            Add(party, "telecom", Nothing, Hl7).SetAttribute("value", Value(message, "hl7:" & pair(1) & "/hl7:telecom/@value", ns))
            Dim id As XmlElement = Add(Add(party, "device", Nothing, Hl7), "id", Nothing, Hl7)
            id.SetAttribute("root", Value(message, "hl7:" & pair(1) & "/hl7:device/hl7:id/@root", ns))
            id.SetAttribute("extension", Value(message, "hl7:" & pair(1) & "/hl7:device/hl7:id/@extension", ns))
        Next
        Dim subject As XmlElement = Add(Add(root, "controlActEvent", Nothing, Hl7), "subject", Nothing, Hl7)
        For Each claim As XmlElement In claims
            Dim result As XmlElement = Add(subject, "claimResult", Nothing, Hl7)
            Add(result, "id", Nothing, Hl7).SetAttribute("extension", Value(claim, "hl7:id/@extension", ns))
            Add(result, "netAmt", Nothing, Hl7).SetAttribute("value", Value(claim, "hl7:netAmt/@value", ns))
            For Each item As XmlElement In claim.SelectNodes("hl7:component/hl7:item", ns)
                Dim resultItem As XmlElement = Add(Add(result, "component", Nothing, Hl7), "item", Nothing, Hl7)
                Add(resultItem, "code", Nothing, Hl7).SetAttribute("code", Value(item, "hl7:code/@code", ns))
                Add(resultItem, "quantity", Nothing, Hl7).SetAttribute("value", Value(item, "hl7:quantity/@value", ns))
            Next
        Next
        Return root
    End Function

    ''' <summary>An MCCI acknowledgement with the given type code and reason.</summary>
    Function Acknowledgement(ByVal typeCode As String, ByVal reason As String, ByVal target As String) As XmlElement
        Dim doc As XmlDocument = NewMessage("MCCI_MT000300.Message", "MCCI_IN000002", target)
        Dim ack As XmlElement = CType(doc.DocumentElement.SelectSingleNode("*[local-name()='acknowledgement']"), XmlElement)
        ack.SetAttribute("typeCode", typeCode)
        Add(ack, "typeCode", Nothing, Hl7).SetAttribute("code", typeCode)
        Add(Add(Add(ack, "acknowledgementAnnotation", Nothing, Hl7), "text", Nothing, Hl7), "reference", Nothing, Hl7).SetAttribute("value", reason)
        Return doc.DocumentElement
    End Function

    ''' <summary>An HL7 message with its own id, creation time, interaction id and the acknowledged message.</summary>
    Function NewMessage(ByVal rootName As String, ByVal interactionId As String, ByVal target As String) As XmlDocument
        Dim doc As New XmlDocument()
        Dim root As XmlElement = CType(doc.AppendChild(doc.CreateElement(rootName, Hl7)), XmlElement)
        root.SetAttribute("ITSVersion", "XML_1.0")
        nextId += 1
        Dim id As XmlElement = Add(root, "id", Nothing, Hl7)
        id.SetAttribute("root", "2.16.840.1.113883.19.1")
        id.SetAttribute("extension", CStr(nextId))
        Add(root, "creationTime", Nothing, Hl7).SetAttribute("value", Now.ToString("yyyyMMddHHmmss"))
        Dim interaction As XmlElement = Add(root, "interactionId", Nothing, Hl7)
        interaction.SetAttribute("root", "2.16.840.1.113883.1.6")
        interaction.SetAttribute("extension", interactionId)
        Dim ack As XmlElement = Add(root, "acknowledgement", Nothing, Hl7)
        ack.SetAttribute("typeCode", "AA")
        Add(Add(ack, "targetMessage", Nothing, Hl7), "id", Nothing, Hl7).SetAttribute("root", target)
        Return doc
    End Function

    Function Add(ByVal parent As XmlElement, ByVal name As String, Optional ByVal text As String = Nothing, Optional ByVal ns As String = "") As XmlElement
        Dim element As XmlElement = parent.OwnerDocument.CreateElement(name, ns)
        If text IsNot Nothing Then element.InnerText = text
        Return CType(parent.AppendChild(element), XmlElement)
    End Function

    Function Value(ByVal context As XmlNode, ByVal xpath As String, ByVal ns As XmlNamespaceManager) As String
        Dim node As XmlNode = context.SelectSingleNode(xpath, ns)
        Return If(node Is Nothing, "", node.Value)
    End Function

End Module
