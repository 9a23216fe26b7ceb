' Holds the settings for error-notification mail and the routine that sends it. ExceptionProcess
' checks an exception's message against a list of phrases. Only when none of them is present does
' it build a message with this assembly's version and mail it through one shared MailCom instance,
' using the module's server, port, account and address fields.
Imports System.Text
Imports Kcommon
Imports System.Windows.Forms

Module Program
    '**********************************************************************
    '定数定義
    '**********************************************************************
#Region "エラー時のメール通知用パラメータ定義"
    ''' <summary>
    ''' エラー時メール送信元(系統別) 
    ''' </summary>
    Public ERR_MAIL_ADD_FROM As String = "support@mail.example"

    ''' <summary>
    ''' エラー時メール送信先(系統別)
    ''' </summary>
    Public ERR_MAIL_ADD_TO As String = "support@mail.example"

    ''' <summary>
    ''' エラー時メール送信に使用するSMTPサーバ(系統別)
    ''' </summary>
    Public ERR_MAIL_SMTP_SERVER As String = "smtp.mail.example"

    ''' <summary>
    ''' エラー時メール送信に使用するSMTPサーバアカウントのID(系統別)
    ''' </summary>
    Public ERR_MAIL_SMTP_SERVER_ACCOUNT_ID As String = "support@mail.example"

    ''' <summary>
    ''' エラー時メール送信に使用するSMTPサーバアカウントのパスワード(系統別)
    ''' </summary>
    Public ERR_MAIL_SMTP_SERVER_ACCOUNT_PWD As String = "<SMTP_PASSWORD>"

    ''' <summary>
    ''' エラー時メール送信に使用するSMTPサーバの接続ポート(系統別)
    ''' </summary>
    Public ERR_MAIL_SMTP_SERVER_PORT_NO As Integer = 587
#End Region

    'メールクラス
    Private MailCom As New Kcommon.MailCom()

    ''' <summary>
    ''' 例外処理(通常通り ExitProcess する場合)
    ''' </summary>
    ''' <param name="pEx">例外情報</param>
    ''' <remarks></remarks>
    Public Sub ExceptionProcess(ByVal pEx As Exception)
        ' Any exception raised while building or sending the mail is swallowed, so calling this
        ' from a Catch block cannot raise a second error.
        Try
            ' InStr returns 0 when a phrase is absent, so mail goes out only if none of these
            ' thirteen phrases occurs; messages about balance, closed sales, credentials,
            ' unavailable login, deposit or settlement, and cancellation are not mailed.
            If InStr(pEx.Message, "購入可能な金額") = 0 AndAlso
                InStr(pEx.Message, "購入残高が不足") = 0 AndAlso
                InStr(pEx.Message, "舟券の販売が行われていません") = 0 AndAlso
                InStr(pEx.Message, "締切・欠場などの理由") = 0 AndAlso
                InStr(pEx.Message, "当該レース場は最終レース締切済み") = 0 AndAlso
                InStr(pEx.Message, "加入者番号") = 0 AndAlso
                InStr(pEx.Message, "暗証番号") = 0 AndAlso
                InStr(pEx.Message, "認証用パスワード") = 0 AndAlso
                InStr(pEx.Message, "投票用パスワード") = 0 AndAlso
                InStr(pEx.Message, "現在、ログインできません") = 0 AndAlso
                InStr(pEx.Message, "現在、入金できません") = 0 AndAlso
                InStr(pEx.Message, "現在、精算できません") = 0 AndAlso
                InStr(pEx.Message, "キャンセル") = 0 Then

                'DLLのバージョン情報を取得する
                'バージョン情報はAssemblyInfo.vbに記載されいてる
                Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
                ' GetExecutingAssembly returns the assembly that contains this module, so the
                ' version reported is this library's rather than the calling program's.
                Dim at As Reflection.AssemblyName = asm.GetName()
                Dim ver As Version = at.Version
                Dim sb As New StringBuilder("")
                sb.Append("BoatRaceComでエラーが発生しました。")
                sb.Append("DLL Version:" & ver.ToString())
                sb.Append(vbCrLf)
                ' The body is the fixed header and version on one line, then CRLF, then the
                ' exception message; the stack trace is not included.
                sb.Append(pEx.Message)

                'メール送信
                MailCom.SmtpSend(ERR_MAIL_SMTP_SERVER,
                                 ERR_MAIL_SMTP_SERVER_PORT_NO,
                                 ERR_MAIL_SMTP_SERVER_ACCOUNT_ID,
                                 ERR_MAIL_SMTP_SERVER_ACCOUNT_PWD,
                                 ERR_MAIL_ADD_FROM,
                                 ERR_MAIL_ADD_TO,
                                 "BoatRaceComエラー通知",
                                 sb.ToString(),
                                 "")

            End If
        Catch ex As Exception
            '処理なし
        End Try
    End Sub

End Module
