''' <summary>
''' Program.ExceptionProcess: 想定外のエラーはバージョンと内容を付けて設定の宛先へメールし、
''' 想定内の投票エラーは送らない。送信できなくても例外を出さない。
''' </summary>
Public Class MailTests
    <Fact>
    Public Sub ExceptionProcess_MailsUnexpectedErrorOnly_AndNeverRaises()
        ' Program keeps these mail settings in shared fields, so the test saves them here and the
        ' Finally block puts them back; otherwise the loopback address and test recipients would
        ' leak into later tests.
        Dim saved = {Program.ERR_MAIL_SMTP_SERVER, Program.ERR_MAIL_ADD_FROM, Program.ERR_MAIL_ADD_TO}
        Dim savedPort = Program.ERR_MAIL_SMTP_SERVER_PORT_NO
        ' 他のテストが同時に送るメールと区別する印
        Dim tag = Guid.NewGuid().ToString("N")
        Try
            Using smtp As New SmtpTestServer()
                Program.ERR_MAIL_SMTP_SERVER = "127.0.0.1"
                ' SmtpTestServer binds a free loopback port, so the port is read from it rather
                ' than fixed.
                Program.ERR_MAIL_SMTP_SERVER_PORT_NO = smtp.Port
                Program.ERR_MAIL_ADD_FROM = "from@report.test"
                Program.ERR_MAIL_ADD_TO = "to@report.test"

                Program.ExceptionProcess(New InvalidOperationException("想定外のエラー " & tag))
                ' These five message prefixes are the expected vote errors. Each message carries
                ' the tag, so any mail they caused would be caught by the filter below and make
                ' the count more than one.
                For Each expected In {"購入残高が不足しています", "投票をキャンセルしました", "暗証番号が違います",
                                      "現在、精算できません", "舟券の販売が行われていません"}
                    Program.ExceptionProcess(New Exception(expected & tag))
                Next

                ' Keeping only mails whose body contains this run's tag ignores mail from other
                ' tests. Assert.Single then proves that only the unexpected error was mailed.
                Dim mails = smtp.Received().Where(Function(m) m.Body().Contains(tag)).ToList()
                Assert.Single(mails)
                Assert.Equal("from@report.test", mails(0).From)
                Assert.Equal({"to@report.test"}, mails(0).Recipients)
                Dim body = mails(0).Body()
                ' The body must name the version of the assembly that holds OddsCom.
                Assert.Contains("DLL Version:" & GetType(OddsCom).Assembly.GetName().Version.ToString(), body)
                Assert.Contains("想定外のエラー " & tag, body)
            End Using
            ' 待ち受けの止まったポートへの送信は失敗するが、呼び出し元へは何も投げない
            Program.ExceptionProcess(New Exception("送信先なし " & tag))
        Finally
            ' Restoration runs even when an assertion above fails, because it sits in Finally.
            Program.ERR_MAIL_SMTP_SERVER = saved(0)
            Program.ERR_MAIL_ADD_FROM = saved(1)
            Program.ERR_MAIL_ADD_TO = saved(2)
            Program.ERR_MAIL_SMTP_SERVER_PORT_NO = savedPort
        End Try
    End Sub
End Class
