Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Test helper: an SMTP listener on a free loopback port that keeps each mail it receives
''' (envelope and raw data). It speaks just enough SMTP for SmtpClient, AUTH LOGIN included.
''' </summary>
Public Class SmtpTestServer
    Implements IDisposable

    ''' <summary>
    ''' One received message. It holds the envelope sender, the envelope recipients, and the DATA
    ''' text with dot-stuffing removed and every line ending in CRLF.
    ''' </summary>
    Public Class Mail
        Public From As String
        Public Recipients As New List(Of String)
        Public Data As String

        ''' <summary>The body text (SmtpClient sends non-ASCII text as UTF-8 in base64).</summary>
        Public Function Body() As String
            ' The first blank line separates headers from body. The limit of 2 keeps any later
            ' blank lines inside the body.
            Dim parts = Data.Split({vbCrLf & vbCrLf}, 2, StringSplitOptions.None)
            ' The header check is case-insensitive. Base64 line breaks are removed before
            ' decoding, because FromBase64String needs the text as one run.
            If parts(0).ToLowerInvariant().Contains("content-transfer-encoding: base64") Then
                Return Encoding.UTF8.GetString(Convert.FromBase64String(parts(1).Replace(vbCrLf, "")))
            End If
            Return parts(1)
        End Function
    End Class

    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Connection tasks add to this list while tests read it, so every access locks it.
    ''' </summary>
    Private ReadOnly _mails As New List(Of Mail)
    Public ReadOnly Port As Integer

    Public Sub New()
        ' The listener starts before the constructor returns, so a client can connect as soon as
        ' Port is known. The accept loop is not awaited.
        _listener.Start()
        Port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        Dim t = Task.Run(AddressOf AcceptLoop)
    End Sub

    ''' <summary>A snapshot of the mails received so far.</summary>
    Public Function Received() As List(Of Mail)
        ' Returning a copy lets the caller enumerate it while more mail arrives.
        SyncLock _mails
            Return _mails.ToList()
        End SyncLock
    End Function

    Private Async Function AcceptLoop() As Task
        Try
            Do
                Dim client = Await _listener.AcceptTcpClientAsync()
                ' Each connection is served on its own task, so one slow client does not hold up
                ' further accepts.
                Dim t = Task.Run(Sub() Serve(client))
            Loop
        Catch ex As Exception
            ' the listener was stopped
        End Try
    End Function

    Private Sub Serve(client As TcpClient)
        ' Disposing the client closes the stream, so the reader and writer are not disposed
        ' separately.
        Using client
            Dim stream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.UTF8)
            ' UTF8Encoding(False) writes no byte-order mark before the greeting. CRLF line ends
            ' suit SMTP, and AutoFlush sends each reply at once.
            Dim writer As New StreamWriter(stream, New UTF8Encoding(False)) With {.NewLine = vbCrLf, .AutoFlush = True}
            writer.WriteLine("220 localhost SMTP")
            Dim mail As New Mail
            Do
                Dim line = reader.ReadLine()
                If line Is Nothing Then Exit Do
                ' Commands are matched on an upper-case copy, while addresses are cut from the
                ' original line to keep their case.
                Dim cmd = line.ToUpperInvariant()
                If cmd.StartsWith("EHLO") Then
                    writer.WriteLine("250-localhost")
                    ' The final reply line uses a space instead of a hyphen, which ends the
                    ' multi-line EHLO answer.
                    writer.WriteLine("250 AUTH LOGIN")
                ElseIf cmd.StartsWith("AUTH LOGIN") Then
                    ' user name (unless given on the command line), then password
                    If cmd.Trim() = "AUTH LOGIN" Then writer.WriteLine("334 VXNlcm5hbWU6") : reader.ReadLine()
                    ' Credentials are read and discarded, and any login is accepted.
                    writer.WriteLine("334 UGFzc3dvcmQ6") : reader.ReadLine()
                    writer.WriteLine("235 OK")
                ElseIf cmd.StartsWith("MAIL FROM:") Then
                    mail = New Mail With {.From = line.Substring(10).Trim(" "c, "<"c, ">"c)}
                    writer.WriteLine("250 OK")
                ElseIf cmd.StartsWith("RCPT TO:") Then
                    ' Substring(8) skips "RCPT TO:", and each such command adds one recipient.
                    mail.Recipients.Add(line.Substring(8).Trim(" "c, "<"c, ">"c))
                    writer.WriteLine("250 OK")
                ElseIf cmd = "DATA" Then
                    writer.WriteLine("354 End with .")
                    Dim sb As New StringBuilder
                    Do
                        Dim d = reader.ReadLine()
                        ' A lone dot ends the data. A closed connection (Nothing) ends it too.
                        If d Is Nothing OrElse d = "." Then Exit Do
                        ' One leading dot is removed to undo dot-stuffing, so "..x" is stored as
                        ' ".x".
                        sb.Append(If(d.StartsWith("."), d.Substring(1), d)).Append(vbCrLf)
                    Loop
                    mail.Data = sb.ToString()
                    SyncLock _mails
                        _mails.Add(mail)
                    End SyncLock
                    writer.WriteLine("250 OK")
                ElseIf cmd = "QUIT" Then
                    writer.WriteLine("221 Bye")
                    Exit Do
                Else
                    ' Any other command, such as RSET or NOOP, is simply acknowledged.
                    writer.WriteLine("250 OK")
                End If
            Loop
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener makes the pending accept throw, which ends AcceptLoop.
        _listener.Stop()
    End Sub
End Class
