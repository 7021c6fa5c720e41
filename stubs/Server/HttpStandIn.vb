' The stand-in server's own small HTTP/1.1 server, on 127.0.0.1 only. A connection that opens
' with CONNECT (the browser's https_proxy) is answered 200 and then spoken to over TLS with the
' certificate the setup made for *.gst.gov.in, so the portal's fixed https addresses reach this
' process; any other connection is plain HTTP (the gateway, the usage counter and the portal's
' APIs as the library calls them itself). Every request goes to Router.Handle.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

''' <summary>
''' ReadRequest parses each request into a StandInRequest, and WriteResponse writes out the
''' StandInResponse that the router returns. Serve loops over the requests on one connection. After
''' a CONNECT it swaps its stream for an SslStream, so later requests on that connection are read
''' over TLS and marked Secure. Start accepts connections on a background thread and gives each one
''' its own background thread, and Serve drops connection errors without a reply.
''' </summary>
Public Class StandInRequest
    Public Method As String
    Public Path As String
    Public Query As String
    Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Body As String = ""
    Public Secure As Boolean

    Public Function Header(name As String) As String
        Dim value As String = Nothing
        Return If(Headers.TryGetValue(name, value), value, "")
    End Function

    ''' <summary>The origin the client used: https://host for the browser, http://host:port for direct calls.</summary>
    Public ReadOnly Property Origin As String
        Get
            Return If(Secure, "https://", "http://") & Header("Host")
        End Get
    End Property
End Class

Public Class StandInResponse
    Public Status As Integer = 200
    Public Reason As String = "OK"
    Public ContentType As String = "application/json"
    Public Body As Byte() = {}
    Public Headers As New List(Of KeyValuePair(Of String, String))

    Public Shared Function Text(body As String, Optional contentType As String = "application/json", Optional status As Integer = 200, Optional reason As String = "OK") As StandInResponse
        Return New StandInResponse With {.Body = Encoding.UTF8.GetBytes(body), .ContentType = contentType, .Status = status, .Reason = reason}
    End Function

    Public Sub AddHeader(name As String, value As String)
        Headers.Add(New KeyValuePair(Of String, String)(name, value))
    End Sub
End Class

Public Class HttpStandIn
    Private ReadOnly m_Listener As TcpListener
    Private ReadOnly m_Certificate As X509Certificate2

    Public Sub New(port As Integer, certificatePath As String)
        m_Listener = New TcpListener(IPAddress.Loopback, port)
        If File.Exists(certificatePath) Then m_Certificate = New X509Certificate2(certificatePath, "")
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(m_Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        m_Listener.Start()
        Dim acceptor As New Thread(Sub()
                                       Do
                                           Dim client = m_Listener.AcceptTcpClient()
                                           Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                                           worker.Start()
                                       Loop
                                   End Sub) With {.IsBackground = True}
        acceptor.Start()
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream As Stream = client.GetStream()
                Dim secure = False
                Do
                    Dim request = ReadRequest(stream)
                    If request Is Nothing Then Exit Do
                    If request.Method = "CONNECT" Then
                        If m_Certificate Is Nothing Then
                            WriteRaw(stream, "HTTP/1.1 502 No certificate" & vbCrLf & vbCrLf)
                            Exit Do
                        End If
                        WriteRaw(stream, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                        Dim tls As New SslStream(stream)
                        tls.AuthenticateAsServer(m_Certificate, False, System.Security.Authentication.SslProtocols.Tls12, False)
                        stream = tls
                        secure = True
                        Continue Do
                    End If
                    request.Secure = secure
                    Dim response As StandInResponse
                    Try
                        response = Router.Handle(request)
                    Catch ex As Exception
                        response = StandInResponse.Text(ex.ToString(), "text/plain", 500, "Internal Server Error")
                    End Try
                    WriteResponse(stream, response)
                Loop
            End Using
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Catch ex As System.Security.Authentication.AuthenticationException
        Catch ex As AggregateException When TypeOf ex.InnerException Is IOException
        End Try
    End Sub

    Private Shared Function ReadLine(stream As Stream) As String
        Dim bytes As New List(Of Byte)
        Do
            Dim b = stream.ReadByte()
            If b < 0 Then Return If(bytes.Count = 0, Nothing, Encoding.ASCII.GetString(bytes.ToArray()))
            If b = 10 Then Exit Do
            If b <> 13 Then bytes.Add(CByte(b))
        Loop
        Return Encoding.UTF8.GetString(bytes.ToArray())
    End Function

    Private Shared Function ReadRequest(stream As Stream) As StandInRequest
        Dim first = ReadLine(stream)
        If String.IsNullOrEmpty(first) Then Return Nothing
        Dim parts = first.Split(" "c)
        Dim request As New StandInRequest With {.Method = parts(0)}
        Dim target = parts(1)
        If target.StartsWith("http://") OrElse target.StartsWith("https://") Then target = New Uri(target).PathAndQuery
        Dim q = target.IndexOf("?"c)
        request.Path = If(q < 0, target, target.Substring(0, q))
        request.Query = If(q < 0, "", target.Substring(q + 1))
        Do
            Dim line = ReadLine(stream)
            If String.IsNullOrEmpty(line) Then Exit Do
            Dim colon = line.IndexOf(":"c)
            ' A repeated header name replaces the earlier value here, whereas HTTP joins repeated
            ' values with commas.
            If colon > 0 Then request.Headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
        Loop
        ' Only Content-Length bodies are read, so a chunked request body, which HTTP/1.1 allows,
        ' is not decoded by this server.
        Dim length = 0
        Integer.TryParse(request.Header("Content-Length"), length)
        If length > 0 Then
            Dim body(length - 1) As Byte
            Dim read = 0
            Do While read < length
                Dim n = stream.Read(body, read, length - read)
                If n <= 0 Then Exit Do
                read += n
            Loop
            request.Body = Encoding.UTF8.GetString(body, 0, read)
        End If
        Return request
    End Function

    Private Shared Sub WriteRaw(stream As Stream, text As String)
        Dim bytes = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
        stream.Flush()
    End Sub

    Private Shared Sub WriteResponse(stream As Stream, response As StandInResponse)
        Dim head As New StringBuilder()
        head.Append("HTTP/1.1 " & response.Status & " " & response.Reason & vbCrLf)
        head.Append("Content-Type: " & response.ContentType & vbCrLf)
        head.Append("Content-Length: " & response.Body.Length & vbCrLf)
        head.Append("Cache-Control: no-store" & vbCrLf)
        For Each pair In response.Headers
            head.Append(pair.Key & ": " & pair.Value & vbCrLf)
        Next
        head.Append(vbCrLf)
        Dim bytes = Encoding.UTF8.GetBytes(head.ToString())
        stream.Write(bytes, 0, bytes.Length)
        stream.Write(response.Body, 0, response.Body.Length)
        stream.Flush()
    End Sub
End Class
