' Stand-in for Microsoft Edge's WebDriver (msedgedriver) and, for WebDriverManager, the Edge install: Debian's chromedriver and Chromium do the work.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' Listens on the port Selenium gives (--port=N), starts chromedriver on a free port and passes the
''' WebDriver protocol through. Only what Edge and Chromium name differently is rewritten: the new
''' session's capabilities, and the betting site's address (to BET_SITE_URL, the local stand-in).
''' </summary>
Module MsEdgeDriver
    Private Const EDGE_APP_PATH As String = "HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\App Paths\msedge.exe"
    Private Const BET_SITE As String = "https://ib.mbrace.or.jp"
    ' Chromium on this machine needs these (no sandbox as root, no outside network)
    Private ReadOnly CHROMIUM_ARGS As String() = {"--no-sandbox", "--disable-gpu", "--disable-quic", "--no-first-run",
        "--disable-background-networking", "--disable-component-update", "--disable-sync", "--disable-dev-shm-usage"}

    Private _ChromeDriver As Process
    Private _ChromeUrl As String = ""
    Private ReadOnly _Json As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}

    Function Main(args As String()) As Integer
        If args.Contains("--version") Then
            ' chromedriver's version under Edge's driver name
            Dim v As String = RunChromeDriverVersion()
            Console.WriteLine("Microsoft Edge WebDriver " & v)
            Return 0
        End If
        If args.Contains("--register") Then
            ' WebDriverManager takes Edge's version from the FileVersion of the file registered here
            Dim self As String = Reflection.Assembly.GetExecutingAssembly().Location
            ' Microsoft Edge WebDriver has no --register option; here it writes this program's own
            ' path as the default value of Edge's App Paths entry in the current user's registry
            ' and prints this program's file version.
            Microsoft.Win32.Registry.SetValue(EDGE_APP_PATH, "", self)
            Console.WriteLine(FileVersionInfo.GetVersionInfo(self).FileVersion)
            Return 0
        End If

        Dim port As Integer = 9515
        For Each a As String In args
            If a.StartsWith("--port=") Then port = CInt(a.Substring(7))
        Next

        Dim chromePort As Integer = FreePort()
        _ChromeUrl = "http://127.0.0.1:" & chromePort.ToString()
        Dim psi As New ProcessStartInfo(If(Environment.GetEnvironmentVariable("CHROMEDRIVER"), "/usr/bin/chromedriver"), "--port=" & chromePort.ToString())
        psi.UseShellExecute = False
        ' its output is read and dropped here, so that no pipe of the caller stays open through it
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        _ChromeDriver = Process.Start(psi)
        _ChromeDriver.BeginOutputReadLine()
        _ChromeDriver.BeginErrorReadLine()
        WaitChromeDriver()

        ' a plain TcpListener: Mono's HttpListener can fail on a connection that comes while it starts
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("msedgedriver stand-in on port " & port.ToString() & " -> chromedriver " & _ChromeUrl)

        Dim watch As New Threading.Thread(AddressOf WatchParent) With {.IsBackground = True}
        watch.Start()

        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Handle(client))
        Loop
    End Function

    ''' <summary>One HTTP request per connection: read it, rewrite it where Edge differs, forward it, answer</summary>
    Private Sub Handle(client As TcpClient)
        Dim path As String = ""
        Try
            Using client
                Dim s As NetworkStream = client.GetStream()
                Dim head As New List(Of Byte)
                Do Until head.Count >= 4 AndAlso head(head.Count - 4) = 13 AndAlso head(head.Count - 3) = 10 AndAlso head(head.Count - 2) = 13 AndAlso head(head.Count - 1) = 10
                    Dim b As Integer = s.ReadByte()
                    If b < 0 Then Return
                    head.Add(CByte(b))
                Loop
                Dim lines As String() = Encoding.ASCII.GetString(head.ToArray()).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim method As String = lines(0).Split(" "c)(0)
                path = lines(0).Split(" "c)(1)
                Dim length As Integer = 0
                For Each h As String In lines.Skip(1)
                    Dim i As Integer = h.IndexOf(":"c)
                    Dim name As String = h.Substring(0, i).Trim().ToLowerInvariant(), value As String = h.Substring(i + 1).Trim()
                    If name = "content-length" Then length = CInt(value)
                    If name = "expect" AndAlso value.ToLowerInvariant() = "100-continue" Then
                        Dim cont As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                        s.Write(cont, 0, cont.Length)
                    End If
                Next
                Dim data(length - 1) As Byte
                Dim got As Integer = 0
                Do While got < length
                    Dim n As Integer = s.Read(data, got, length - got)
                    If n <= 0 Then Return
                    got += n
                Loop
                Dim body As String = Encoding.UTF8.GetString(data)
                If method = "POST" AndAlso path = "/session" Then
                    body = ToChromiumSession(body)
                ElseIf method = "POST" AndAlso Text.RegularExpressions.Regex.IsMatch(path, "^/session/[^/]+/url$") Then
                    body = ToLocalSite(body)
                End If

                Dim status As Integer
                Dim contentType As String = "application/json; charset=utf-8"
                Dim answer As Byte() = Forward(method, path, body, status, contentType)
                Dim top As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & status.ToString() & " " & CType(status, HttpStatusCode).ToString() & vbCrLf &
                    "Content-Type: " & contentType & vbCrLf & "Content-Length: " & answer.Length.ToString() & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                s.Write(top, 0, top.Length)
                s.Write(answer, 0, answer.Length)
                s.Flush()
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("msedgedriver stand-in: " & path & ": " & ex.Message)
        End Try
        If path = "/shutdown" Then
            _ChromeDriver.WaitForExit(5000)
            Environment.Exit(0)
        End If
    End Sub

    Private Function Forward(method As String, path As String, body As String, ByRef status As Integer, ByRef contentType As String) As Byte()
        Dim req As HttpWebRequest = CType(WebRequest.Create(_ChromeUrl & path), HttpWebRequest)
        req.Method = method
        req.Proxy = Nothing
        req.Timeout = 600000
        req.ReadWriteTimeout = 600000
        If method = "POST" Then
            Dim b As Byte() = Encoding.UTF8.GetBytes(body)
            req.ContentType = "application/json; charset=utf-8"
            req.ContentLength = b.Length
            Using s As Stream = req.GetRequestStream()
                s.Write(b, 0, b.Length)
            End Using
        End If
        Dim res As HttpWebResponse
        Try
            res = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            res = CType(ex.Response, HttpWebResponse)
        End Try
        Using res
            status = CInt(res.StatusCode)
            If res.ContentType <> "" Then contentType = res.ContentType
            Using ms As New MemoryStream()
                res.GetResponseStream().CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>Edge's new-session capabilities as Chromium's</summary>
    Private Function ToChromiumSession(body As String) As String
        Dim root As Dictionary(Of String, Object) = _Json.Deserialize(Of Dictionary(Of String, Object))(body)
        Dim caps As Dictionary(Of String, Object) = TryCast(If(root.ContainsKey("capabilities"), root("capabilities"), Nothing), Dictionary(Of String, Object))
        If caps Is Nothing Then Return body
        If caps.ContainsKey("alwaysMatch") Then ToChromium(CType(caps("alwaysMatch"), Dictionary(Of String, Object)))
        If caps.ContainsKey("firstMatch") Then
            For Each m As Object In CType(caps("firstMatch"), ArrayList)
                ToChromium(CType(m, Dictionary(Of String, Object)))
            Next
        End If
        Return _Json.Serialize(root)
    End Function

    Private Sub ToChromium(c As Dictionary(Of String, Object))
        If c.ContainsKey("browserName") AndAlso CStr(c("browserName")) = "MicrosoftEdge" Then c("browserName") = "chrome"
        If Not c.ContainsKey("ms:edgeOptions") Then Return
        Dim opt As Dictionary(Of String, Object) = CType(c("ms:edgeOptions"), Dictionary(Of String, Object))
        For Each k As String In c.Keys.Where(Function(x) x.StartsWith("ms:")).ToList()
            c.Remove(k)
        Next
        opt("binary") = If(Environment.GetEnvironmentVariable("CHROMIUM_BINARY"), "/usr/bin/chromium")
        Dim args As New ArrayList()
        If opt.ContainsKey("args") Then args = CType(opt("args"), ArrayList)
        ' Unlike msedgedriver, which passes a session's browser arguments on unchanged, this adds
        ' each fixed flag above that is missing, plus --headless when DISPLAY is unset, and sets
        ' the browser binary. A capability set without ms:edgeOptions gets none of these.
        For Each a As String In CHROMIUM_ARGS
            If Not args.Contains(a) Then args.Add(a)
        Next
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")) AndAlso Not args.Contains("--headless") Then args.Add("--headless")
        opt("args") = args
        c("goog:chromeOptions") = opt
    End Sub

    ''' <summary>The betting site's address to the local stand-in's</summary>
    Private Function ToLocalSite(body As String) As String
        Dim site As String = Environment.GetEnvironmentVariable("BET_SITE_URL")
        If String.IsNullOrEmpty(site) Then Return body
        Dim root As Dictionary(Of String, Object) = _Json.Deserialize(Of Dictionary(Of String, Object))(body)
        Dim url As String = CStr(root("url"))
        If url.StartsWith(BET_SITE, StringComparison.OrdinalIgnoreCase) Then
            root("url") = site.TrimEnd("/"c) & url.Substring(BET_SITE.Length)
        End If
        Return _Json.Serialize(root)
    End Function

    Private Function RunChromeDriverVersion() As String
        Dim psi As New ProcessStartInfo(If(Environment.GetEnvironmentVariable("CHROMEDRIVER"), "/usr/bin/chromedriver"), "--version")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Using p As Process = Process.Start(psi)
            Dim s As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Dim m = Text.RegularExpressions.Regex.Match(s, "\d+(\.\d+)+")
            Return m.Value
        End Using
    End Function

    Private Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    Private Sub WaitChromeDriver()
        Dim limit As DateTime = Now.AddSeconds(20)
        Do
            Try
                Dim st As Integer
                Forward("GET", "/status", "", st, "")
                If st = 200 Then Return
            Catch
            End Try
            If Now > limit OrElse _ChromeDriver.HasExited Then Throw New Exception("chromedriver did not start")
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>When the program that started this driver is gone, chromedriver and its browsers end too</summary>
    Private Sub WatchParent()
        Dim first As Integer = ParentPid()
        Do
            Threading.Thread.Sleep(1000)
            ' Unlike msedgedriver, which keeps running after the program that started it has
            ' ended, this checks the parent pid once a second. On Linux an orphaned process gets a
            ' new parent, so a changed pid sends /shutdown to chromedriver and then ends this
            ' process.
            If ParentPid() <> first Then
                Try
                    Forward("GET", "/shutdown", "", 0, "")
                    _ChromeDriver.WaitForExit(5000)
                Catch
                End Try
                Environment.Exit(0)
            End If
        Loop
    End Sub

    Private Function ParentPid() As Integer
        Dim s As String = File.ReadAllText("/proc/self/stat")
        Return CInt(s.Substring(s.LastIndexOf(")"c) + 2).Split(" "c)(1))
    End Function
End Module
