' Stands in for the web servers the programs read (the rates server's currentInterest.txt, the
' website's testhttp.txt): a small HTTP server on 127.0.0.1 that the programs reach as their proxy
' (http_proxy). A request for http://host/path is answered with the file <folder>/host/path.
Public Class HttpStub
    Inherits LoopbackServer

    Private m_root As String

    ''' <summary>
    ''' Prepares the server on 127.0.0.1:<paramref name="port"/>, serving files from
    ''' <paramref name="root"/> (one subfolder per host name).
    ''' </summary>
    Public Sub New(ByVal port As Integer, ByVal root As String)
        MyBase.New(port)
        m_root = Path.GetFullPath(root)
    End Sub

    Protected Overrides Sub Serve(ByVal state As Object)
        Using client As TcpClient = DirectCast(state, TcpClient)
            Try
                Dim stream As NetworkStream = client.GetStream()
                Dim request As HttpStubRequest = HttpStubRequest.Read(stream)
                If request Is Nothing Then Return
                Dispatch(request).Write(stream)
            Catch ex As IOException
                ' The client went away; nothing to answer.
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Chooses the answer to a request.
    ''' </summary>
    Private Function Dispatch(ByVal request As HttpStubRequest) As HttpStubResponse
        If ActivatorStub.IsActivateRequest(request) Then Return ActivatorStub.Answer(request)
        Return ServeFile(request)
    End Function

    ''' <summary>
    ''' GET of a file under the host's folder: 200 with the file, else 404 (405 for other methods).
    ''' </summary>
    Private Function ServeFile(ByVal request As HttpStubRequest) As HttpStubResponse
        If request.Method <> "GET" Then
            Return New HttpStubResponse(405, "Method Not Allowed", "text/plain", Encoding.ASCII.GetBytes("Method not allowed" & vbCrLf))
        End If
        Dim file As String = Path.GetFullPath(Path.Combine(Path.Combine(m_root, request.Url.Host.ToLowerInvariant()), _
                                              Uri.UnescapeDataString(request.Url.AbsolutePath).TrimStart("/"c)))
        If Not file.StartsWith(m_root & Path.DirectorySeparatorChar) OrElse Not System.IO.File.Exists(file) Then
            Return New HttpStubResponse(404, "Not Found", "text/plain", Encoding.ASCII.GetBytes("Not found: " & request.Url.ToString() & vbCrLf))
        End If
        Return New HttpStubResponse(200, "OK", ContentTypeOf(file), System.IO.File.ReadAllBytes(file))
    End Function

    Private Shared Function ContentTypeOf(ByVal file As String) As String
        Select Case Path.GetExtension(file).ToLowerInvariant()
            Case ".htm", ".html"
                Return "text/html"
            Case ".xml"
                Return "text/xml"
            Case ".txt"
                Return "text/plain"
            Case Else
                Return "application/octet-stream"
        End Select
    End Function

End Class

''' <summary>
''' One HTTP request as the stand-in received it.
''' </summary>
Public Class HttpStubRequest
    ''' <summary>The method, upper case (GET, POST...).</summary>
    Public Method As String
    ''' <summary>The full address asked for (from a proxy request line, or path plus Host).</summary>
    Public Url As Uri
    ''' <summary>The header lines, by name (case ignored).</summary>
    Public Headers As New Specialized.NameValueCollection(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The body (Content-Length bytes), as UTF-8 text.</summary>
    Public Body As String = ""

    ''' <summary>
    ''' Reads the request line, the headers and the body; Nothing if the connection closed first.
    ''' </summary>
    Public Shared Function Read(ByVal stream As Stream) As HttpStubRequest
        Dim line As String = ReadLine(stream)
        If line Is Nothing OrElse line.Length = 0 Then Return Nothing
        Dim parts As String() = line.Split(" "c)
        Dim request As New HttpStubRequest()
        request.Method = parts(0).ToUpperInvariant()
        line = ReadLine(stream)
        While line IsNot Nothing AndAlso line.Length > 0
            Dim colon As Integer = line.IndexOf(":"c)
            If colon > 0 Then request.Headers.Add(line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim())
            line = ReadLine(stream)
        End While
        If parts(1).StartsWith("/") Then
            request.Url = New Uri("http://" & request.Headers("Host") & parts(1))
        Else
            request.Url = New Uri(parts(1))
        End If
        Dim length As Integer
        If Integer.TryParse(request.Headers("Content-Length"), length) AndAlso length > 0 Then
            Dim buffer(length - 1) As Byte
            Dim done As Integer = 0
            While done < length
                Dim n As Integer = stream.Read(buffer, done, length - done)
                If n <= 0 Then Exit While
                done += n
            End While
            request.Body = Encoding.UTF8.GetString(buffer, 0, done)
        End If
        Return request
    End Function

    ' Reads one CRLF-ended line byte by byte, so the body that follows stays in the stream.
    Private Shared Function ReadLine(ByVal stream As Stream) As String
        Dim bytes As New MemoryStream()
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then
                If bytes.Length = 0 Then Return Nothing
                Exit Do
            End If
            If b = 10 Then Exit Do
            If b <> 13 Then bytes.WriteByte(CByte(b))
        Loop
        Return Encoding.ASCII.GetString(bytes.ToArray())
    End Function
End Class

''' <summary>
''' The answer to a request; the connection closes after it.
''' </summary>
Public Class HttpStubResponse
    ''' <summary>Status code and reason phrase.</summary>
    Public Status As Integer
    ''' <summary>The reason phrase of the status line.</summary>
    Public Reason As String
    ''' <summary>The Content-Type header.</summary>
    Public ContentType As String
    ''' <summary>The body bytes.</summary>
    Public Body As Byte()

    ''' <summary>
    ''' Makes a response with the given status line, type and body.
    ''' </summary>
    Public Sub New(ByVal status As Integer, ByVal reason As String, ByVal contentType As String, ByVal body As Byte())
        Me.Status = status
        Me.Reason = reason
        Me.ContentType = contentType
        Me.Body = body
    End Sub

    ''' <summary>
    ''' Writes the status line, the headers and the body.
    ''' </summary>
    Public Sub Write(ByVal stream As Stream)
        Dim head As String = "HTTP/1.0 " & Status & " " & Reason & vbCrLf & _
            "Content-Type: " & ContentType & vbCrLf & _
            "Content-Length: " & Body.Length & vbCrLf & _
            "Connection: close" & vbCrLf & vbCrLf
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(head)
        stream.Write(bytes, 0, bytes.Length)
        stream.Write(Body, 0, Body.Length)
        stream.Flush()
    End Sub
End Class
