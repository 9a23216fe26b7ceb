' Stand-in for the maker's common library Kcommon (not available): mail sending.
Imports System.Net
Imports System.Net.Mail

Namespace Kcommon
    ''' <summary>
    ''' SMTPでメールを送信する
    ''' </summary>
    Public Class MailCom
        Public Sub SmtpSend(pServer As String, pPort As Integer, pId As String, pPassword As String,
                            pFrom As String, pTo As String, pSubject As String, pBody As String, pAttachment As String)
            Using msg As New MailMessage(pFrom, pTo, pSubject, pBody)
                If pAttachment <> "" Then
                    msg.Attachments.Add(New Attachment(pAttachment))
                End If
                Using client As New SmtpClient(pServer, pPort)
                    client.EnableSsl = (pPort = 587)
                    client.Credentials = New NetworkCredential(pId, pPassword)
                    client.Send(msg)
                End Using
            End Using
        End Sub
    End Class
End Namespace
