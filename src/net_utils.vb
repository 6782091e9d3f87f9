' Adds HTTP response compression support to outgoing web requests. HttpCompressor is an
' HttpWebRequest that asks for gzip on asynchronous calls. It rebuilds each response as an
' HttpDecompressor, carrying its state over through serialization data and two private fields read
' by reflection. HttpCompressorCreator is a request factory that returns the runtime's standard
' request set to POST with automatic gzip and deflate decompression. HttpDecompressor wraps its
' response stream in a gzip or deflate decoder according to the Content-Encoding header.
Imports System
Imports System.Web
Imports System.Text
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design
Imports System.ComponentModel
Imports System.Net
Imports System.Diagnostics.Trace
Imports System.IO.Compression

<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class HttpCompressor
    Inherits HttpWebRequest

    Dim m_UsesProxySemanticsFieldInfo As FieldInfo
    Dim m_ConnectStreamFieldInfo As FieldInfo

    Public Sub New(ByVal serializationInfo As SerializationInfo, ByVal streamingContext As StreamingContext, ByVal uri As Uri)
        MyBase.New(serializationInfo, streamingContext)
        ' The private field lookups on HttpWebResponse happen once per request object and are
        ' reused by EndGetResponse for each response.
        m_UsesProxySemanticsFieldInfo = GetType(HttpWebResponse).GetField("m_UsesProxySemantics", BindingFlags.Instance Or BindingFlags.NonPublic)
        m_ConnectStreamFieldInfo = GetType(HttpWebResponse).GetField("m_ConnectStream", BindingFlags.Instance Or BindingFlags.NonPublic)
    End Sub

    Public Overrides Function BeginGetResponse(ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        ' Only the asynchronous pair is overridden, so a synchronous GetResponse goes to the base
        ' class without this header or the wrapping.
        Headers.Add("Accept-Encoding", "gzip")
        Return MyBase.BeginGetResponse(callback, state)
    End Function

    Public Overrides Function EndGetResponse(ByVal asyncResult As IAsyncResult) As WebResponse
        Dim response As ISerializable = MyBase.EndGetResponse(asyncResult)

        If response Is Nothing Then
            Return Nothing
        End If

        ' The response's state is written into a SerializationInfo for the HttpDecompressor type
        ' and read back by its constructor, giving a response object of the derived type. The two
        ' private fields are then copied across by reflection, so the new object uses the
        ' original's proxy flag and connection stream.
        Dim serializationInfo As New SerializationInfo(GetType(HttpDecompressor), New FormatterConverter)
        Dim streamingContext As StreamingContext = New StreamingContext(StreamingContextStates.All)
        response.GetObjectData(serializationInfo, streamingContext)
        Dim decompressor As New eClaimsAPI.HttpDecompressor(serializationInfo, streamingContext)
        m_UsesProxySemanticsFieldInfo.SetValue(decompressor, m_UsesProxySemanticsFieldInfo.GetValue(response))
        m_ConnectStreamFieldInfo.SetValue(decompressor, m_ConnectStreamFieldInfo.GetValue(response))
        Return decompressor

    End Function

    Public Overrides Function GetRequestStream() As System.IO.Stream

        ' When the base call throws, the message goes to the console and the exception on to
        ' the caller.
        Dim myStream As Stream = Nothing
        Try
            myStream = MyBase.GetRequestStream()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Throw
        End Try
        Return myStream
    End Function

    ''' <summary>
    ''' Copies every instance field, public or not, that GetFields reports for the source's runtime
    ''' type onto target; private fields declared by base classes are not among them. target must
    ''' accept those fields, or SetValue throws. Does nothing when either argument is Nothing.
    ''' </summary>
    Public Sub FieldCopy(ByVal source As Object, ByVal target As Object)

        If Not source Is Nothing And Not target Is Nothing Then
            'Get Fields
            Dim myfields() As FieldInfo = source.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Public)

            Dim i As Integer
            For i = 0 To myfields.Length - 1
                Dim myField As FieldInfo = myfields(i)
                myField.SetValue(target, myField.GetValue(source))
            Next i
        End If

    End Sub

End Class

<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class HttpCompressorCreator
    Implements IWebRequestCreate

    Private m_compressionAlg As String
    Private m_requestString As String

    Public Sub New(ByVal compressionAlg As String)
        m_compressionAlg = compressionAlg
    End Sub

    ''' <summary>
    ''' Stores the string and returns 0 in every case.
    ''' </summary>
    Public Function setRequestString(ByVal requestString As String) As Long
        m_requestString = requestString
        Return 0
    End Function

    Public Function Create(ByVal uri As Uri) As WebRequest Implements IWebRequestCreate.Create
        ' The runtime's own HTTP request for the uri, which a registered prefix does not reach.
        ' Every request it makes is a POST.
        Dim request As HttpWebRequest = CType(WebRequest.CreateDefault(uri), HttpWebRequest)
        request.Method = "POST"
        If Not request Is Nothing Then
            ' AutomaticDecompression makes the runtime decode gzip and deflate bodies itself. The
            ' Accept-Encoding value is the constructor argument, sent unchanged.
            request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            request.Headers.Add(HttpRequestHeader.AcceptEncoding, m_compressionAlg)
        End If
        Return request
    End Function

End Class

<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class HttpDecompressor
    Inherits HttpWebResponse

    Public Sub New(ByVal serInfo As SerializationInfo, ByVal streamingContext As StreamingContext)
        MyBase.New(serInfo, streamingContext)
    End Sub

    Public Overrides Function GetResponseStream() As System.IO.Stream
        Dim responseStream As Stream = MyBase.GetResponseStream()
        ' The comparison ignores case, so GZIP or Deflate also match, and any other or empty
        ' encoding returns the raw stream. The decoder owns the underlying stream, so disposing it
        ' closes the response stream too.
        If String.Compare(ContentEncoding, "gzip", True) = 0 Then
            Return New GZipStream(responseStream, CompressionMode.Decompress)
        ElseIf String.Compare(ContentEncoding, "deflate", True) = 0 Then
            Return New DeflateStream(responseStream, CompressionMode.Decompress)
        Else
            Return responseStream
        End If
    End Function

End Class
