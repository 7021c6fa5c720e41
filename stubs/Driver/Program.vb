' Stand-in for the browser drivers that the gateway's zips hold. Named chromedriver it hands on to
' Debian's chromedriver with the same arguments. Named msedgedriver it lets Chromium stand in for
' Microsoft Edge: it starts Debian's chromedriver on a port of its own and relays Selenium's
' requests to it, turning Edge's new-session capabilities into Chrome's. Both answer --version
' with the real driver's version, in the form each browser's driver prints it.
Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Main chooses its mode from its own executable's file name, so the one build that is zipped under
''' both driver names acts as either driver.
''' </summary>
Module Program
    Private Const REAL_DRIVER As String = "/usr/bin/chromedriver"

    Function Main(args As String()) As Integer
        Dim isEdge = Path.GetFileName(Reflection.Assembly.GetEntryAssembly().Location).ToLower().StartsWith("msedgedriver")
        If args.Contains("--version") Then
            Dim version = RunReal("--version", True)
            Console.WriteLine(If(isEdge, version.Replace("ChromeDriver ", "Microsoft Edge WebDriver "), version))
            Return 0
        End If
        If Not isEdge Then
            ' The real chromedriver's exit code is not passed on, and this stub always returns 0.
            RunReal(String.Join(" ", args), False)
            Return 0
        End If
        Return RelayAsEdge(args)
    End Function

    Private Function RunReal(arguments As String, readOutput As Boolean) As String
        Dim info As New ProcessStartInfo(REAL_DRIVER, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = readOutput}
        Using proc = Process.Start(info)
            Dim output = If(readOutput, proc.StandardOutput.ReadToEnd().Trim(), "")
            proc.WaitForExit()
            Return output
        End Using
    End Function

    Private Function RelayAsEdge(args As String()) As Integer
        ' Without a --port argument this stub has no port for its listener, whereas a real driver
        ' then listens on 9515.
        Dim port = args.Where(Function(a) a.StartsWith("--port=")).Select(Function(a) a.Substring(7)).FirstOrDefault()
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim innerPort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim rest = args.Where(Function(a) Not a.StartsWith("--port="))
        Dim real = Process.Start(New ProcessStartInfo(REAL_DRIVER, String.Join(" ", rest) & " --port=" & innerPort) With {.UseShellExecute = False})

        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://localhost:" & port & "/")
        listener.Start()
        Console.WriteLine("Microsoft Edge WebDriver stand-in on port " & port)
        Do Until real.HasExited
            Dim context = listener.GetContext()
            Dim shutdown = context.Request.Url.AbsolutePath.EndsWith("/shutdown")
            Relay(context, "http://127.0.0.1:" & innerPort)
            If shutdown Then Exit Do
        Loop
        real.WaitForExit(5000)
        listener.Stop()
        Return 0
    End Function

    Private Sub Relay(context As HttpListenerContext, target As String)
        Dim request = CType(WebRequest.Create(target & context.Request.RawUrl), HttpWebRequest)
        request.Method = context.Request.HttpMethod
        request.Timeout = 120000
        Dim body = New StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd()
        If request.Method = "POST" Then
            If context.Request.Url.AbsolutePath.EndsWith("/session") Then
                body = body.Replace("""MicrosoftEdge""", """chrome""").Replace("""ms:edgeOptions""", """goog:chromeOptions""")
            End If
            Dim bytes = Encoding.UTF8.GetBytes(body)
            request.ContentType = "application/json; charset=utf-8"
            request.ContentLength = bytes.Length
            Using stream = request.GetRequestStream()
                stream.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using response
            Dim answer As New MemoryStream()
            response.GetResponseStream().CopyTo(answer)
            context.Response.StatusCode = CInt(response.StatusCode)
            context.Response.ContentType = response.ContentType
            context.Response.ContentLength64 = answer.Length
            context.Response.OutputStream.Write(answer.ToArray(), 0, CInt(answer.Length))
            context.Response.Close()
        End Using
    End Sub
End Module
