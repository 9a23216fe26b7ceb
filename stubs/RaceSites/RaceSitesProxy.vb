' Stand-in for the race data servers www.boatrace.jp, www1.mbrace.or.jp and kyoteibiyori.com (not reachable here): a local HTTPS proxy that serves the files of a folder.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

''' <summary>
''' Answers CONNECT for the three race hosts, then speaks TLS with the given certificate and
''' answers GET requests from the folder: https://host/path?a=1&amp;b=2 is the file
''' folder/host/path@a=1,b=2 (a path ending in "/" is folder/host/path/index.html).
''' A missing file is a 404; when only "file.429" exists, the answer is 429 with its text as
''' Retry-After. Files ending in .lzh go out as application/octet-stream, all else as UTF-8 HTML.
''' Arguments: folder, server certificate (.pfx, empty password), file to write the port to.
''' </summary>
Module RaceSitesProxy
    Private ReadOnly Hosts As String() = {"www.boatrace.jp", "www1.mbrace.or.jp", "kyoteibiyori.com"}
    Private _Root As String
    Private _Cert As X509Certificate2

    Sub Main(args As String())
        _Root = Path.GetFullPath(args(0))
        _Cert = New X509Certificate2(args(1), "")
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        File.WriteAllText(args(2) & ".tmp", CType(listener.LocalEndpoint, IPEndPoint).Port.ToString())
        File.Move(args(2) & ".tmp", args(2))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Try
                Dim net As NetworkStream = client.GetStream()
                Dim head As List(Of String) = ReadHead(net)
                If head Is Nothing Then Return
                Dim parts As String() = head(0).Split(" "c)
                Dim host As String = parts(1).Split(":"c)(0).ToLowerInvariant()
                If parts(0) <> "CONNECT" OrElse Not Hosts.Contains(host) Then
                    Reply(net, "403 Forbidden", "", New Byte() {}, "")
                    Return
                End If
                Send(net, "HTTP/1.1 200 Connection Established" & vbCrLf & vbCrLf)
                Using tls As New SslStream(net)
                    tls.AuthenticateAsServer(_Cert, False, SslProtocols.Tls12, False)
                    Do
                        Dim req As List(Of String) = ReadHead(tls)
                        If req Is Nothing Then Exit Do
                        Answer(tls, host, req(0).Split(" "c)(1))
                    Loop
                End Using
            Catch ex As Exception
                ' The client went away or the handshake failed; the connection just ends.
            End Try
        End Using
    End Sub

    ''' <summary>Reads the request line and headers; Nothing when the stream ends first.</summary>
    Private Function ReadHead(s As Stream) As List(Of String)
        Dim buf As New List(Of Byte)
        Do
            Dim b As Integer = s.ReadByte()
            If b < 0 Then Return Nothing
            buf.Add(CByte(b))
            Dim n As Integer = buf.Count
            If n >= 4 AndAlso buf(n - 4) = 13 AndAlso buf(n - 3) = 10 AndAlso buf(n - 2) = 13 AndAlso buf(n - 1) = 10 Then Exit Do
        Loop
        Return Encoding.ASCII.GetString(buf.ToArray()).Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries).ToList()
    End Function

    Private Function MapPath(host As String, target As String) As String
        Dim q As Integer = target.IndexOf("?"c)
        Dim p As String = Uri.UnescapeDataString(If(q < 0, target, target.Substring(0, q)))
        If p.Contains("..") Then Return Nothing
        If p.EndsWith("/") Then p &= "index.html"
        Dim file As String = Path.Combine(_Root, host, p.TrimStart("/"c))
        If q >= 0 Then file &= "@" & target.Substring(q + 1).Replace("&", ",")
        Return file
    End Function

    Private Sub Answer(s As Stream, host As String, target As String)
        Dim file As String = MapPath(host, target)
        If file IsNot Nothing AndAlso IO.File.Exists(file) Then
            Dim type As String = If(file.EndsWith(".lzh", StringComparison.OrdinalIgnoreCase), "application/octet-stream", "text/html; charset=utf-8")
            Reply(s, "200 OK", type, IO.File.ReadAllBytes(file), "")
        ElseIf file IsNot Nothing AndAlso IO.File.Exists(file & ".429") Then
            Reply(s, "429 Too Many Requests", "", New Byte() {}, "Retry-After: " & IO.File.ReadAllText(file & ".429").Trim() & vbCrLf)
        Else
            Reply(s, "404 Not Found", "", New Byte() {}, "")
        End If
    End Sub

    Private Sub Reply(s As Stream, status As String, type As String, body As Byte(), extra As String)
        Send(s, "HTTP/1.1 " & status & vbCrLf &
                If(type = "", "", "Content-Type: " & type & vbCrLf) &
                "Content-Length: " & body.Length.ToString() & vbCrLf & extra & vbCrLf)
        s.Write(body, 0, body.Length)
        s.Flush()
    End Sub

    Private Sub Send(s As Stream, text As String)
        Dim b As Byte() = Encoding.ASCII.GetBytes(text)
        s.Write(b, 0, b.Length)
        s.Flush()
    End Sub
End Module
