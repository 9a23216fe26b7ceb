' Opens pages of the boat-racing website in an external program by building a URL and starting it
' as a process. Each public method first checks that a network interface is up. It then builds one
' URL from fixed path text plus its arguments and passes it to the private WebNavigate, which
' checks the network again and calls Process.Start. The class keeps no state, so the methods can
' be called in any order on any instance. Network and I/O exceptions are shown to the user in a
' message box and swallowed; any other exception goes to Program.ExceptionProcess and is rethrown.
Option Strict On
Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.IO

''' <summary>
''' Has no fields and an empty constructor, so every instance behaves the same and each call depends
''' only on its arguments and the current network state.
''' </summary>
Public Class BoatRaceOfficialWeb

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' WEB ナビゲート
    ''' </summary>
    Public Sub BoatRaceOfficialWebNavigate()
        ' The catch clauses below are tried in order, so the specific network and I/O types must
        ' stay ahead of the final Exception clause; a clause placed after it would never be
        ' reached.
        Try

            'インターネット未接続ならば
            If NetworkInterface.GetIsNetworkAvailable = False Then
                'メッセージ表示
                TopMostBox.Show("ネットワークに接続されていません。" & vbCr & "ネットワークの接続を確認後してください。" & vbCr & "確認後に、再度、ソフトをご起動してください。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Returns normally after the message, so the caller cannot tell that nothing was
                ' opened.
                Exit Sub
            End If

            Dim pUrl As String
            ' The top page needs no parameters, so the URL is a fixed string.
            pUrl = "https://www.boatrace.jp/"

            ' WebNavigate catches the same exception types itself, so an error of those types
            ' there is reported inside it, and this method returns as if navigation had gone
            ' ahead.
            WebNavigate(pUrl)

        Catch ex As System.Net.CookieException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As HttpListenerException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As ProtocolViolationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As WebException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As SocketException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As NetworkInformationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As PingException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As IOException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As Exception
            ' Any other exception is passed to Program.ExceptionProcess before leaving. When it
            ' comes from WebNavigate, that method has already passed it to ExceptionProcess and
            ' rethrown it, so the handler runs once there and once here.
            Program.ExceptionProcess(ex)
            ' Throw with no operand rethrows the same exception object with its original stack
            ' trace, which Throw ex would reset.
            Throw

        End Try
    End Sub


    ''' <summary>
    ''' 出走表
    ''' </summary>
    ''' <param name="pKaisaibi">開催日</param>
    ''' <param name="pKaijyoNo">開催場No.</param>
    ''' <param name="pRaceNo">レースNo.</param>
    Public Sub ShussoHyoNavigate(pKaisaibi As String, pKaijyoNo As String, pRaceNo As String)
        Try

            'インターネット未接続ならば
            If NetworkInterface.GetIsNetworkAvailable = False Then
                'メッセージ表示
                TopMostBox.Show("ネットワークに接続されていません。" & vbCr & "ネットワークの接続を確認後してください。" & vbCr & "確認後に、再度、ソフトをご起動してください。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Same early exit as the other methods: without a network interface nothing is
                ' opened and no exception reaches the caller.
                Exit Sub
            End If

            Dim pUrl As String
            ' CInt turns the race number text into an Integer, so a padded value such as "05"
            ' becomes 5 and the query reads rno=5. A fractional value such as "3.5" is rounded to
            ' even, giving 4. Empty or non-numeric text raises InvalidCastException, which none of
            ' the specific clauses catch, so it reaches the final Exception clause. The venue and
            ' date arguments are joined verbatim, with no trimming, escaping or check, so callers
            ' must pass them in the exact form the page expects.
            pUrl = "https://www.boatrace.jp/owpc/pc/race/racelist?rno=" & CInt(pRaceNo).ToString & "&jcd=" & pKaijyoNo & "&hd=" & pKaisaibi

            ' Only the URL differs between the race pages; the network check, the launch and most
            ' error handling are delegated to WebNavigate.
            WebNavigate(pUrl)

        Catch ex As System.Net.CookieException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As HttpListenerException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As ProtocolViolationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As WebException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As SocketException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As NetworkInformationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As PingException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As IOException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As Exception
            Program.ExceptionProcess(ex)
            ' An InvalidCastException from the CInt conversion above ends up here: it is logged
            ' through Program.ExceptionProcess and then propagates to the caller.
            Throw

        End Try
    End Sub


    ''' <summary>
    ''' レース直前情報
    ''' </summary>
    ''' <param name="pKaisaibi">開催日</param>
    ''' <param name="pKaijyoNo">開催場No.</param>
    ''' <param name="pRaceNo">レースNo.</param>
    Public Sub RaceChokuzenNavigate(pKaisaibi As String, pKaijyoNo As String, pRaceNo As String)
        ' NetworkInterface.GetIsNetworkAvailable reports only whether some network interface other
        ' than loopback or tunnel is up, so passing the check says nothing about whether the site
        ' itself can be reached.
        Try

            'インターネット未接続ならば
            If NetworkInterface.GetIsNetworkAvailable = False Then
                'メッセージ表示
                TopMostBox.Show("ネットワークに接続されていません。" & vbCr & "ネットワークの接続を確認後してください。" & vbCr & "確認後に、再度、ソフトをご起動してください。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            Dim pUrl As String
            ' Here the Integer is joined with & directly instead of through ToString. The &
            ' operator converts it the same way, so a race number of "07" still yields rno=7,
            ' exactly as in the other race URLs.
            pUrl = "https://www.boatrace.jp/owpc/pc/race/beforeinfo?rno=" & CInt(pRaceNo) & "&jcd=" & pKaijyoNo & "&hd=" & pKaisaibi

            WebNavigate(pUrl)

        Catch ex As System.Net.CookieException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As HttpListenerException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As ProtocolViolationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As WebException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As SocketException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As NetworkInformationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As PingException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As IOException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As Exception
            ' Unexpected exceptions, including a failed race number conversion, are reported and
            ' rethrown rather than swallowed, as in every method of this class.
            Program.ExceptionProcess(ex)
            Throw

        End Try
    End Sub

    ''' <summary>
    ''' コンピューター予想
    ''' </summary>
    ''' <param name="pKaisaibi">開催日</param>
    ''' <param name="pKaijyoNo">開催場No.</param>
    ''' <param name="pRaceNo">レースNo.</param>
    Public Sub CPNavigate(pKaisaibi As String, pKaijyoNo As String, pRaceNo As String)
        Try

            'インターネット未接続ならば
            If NetworkInterface.GetIsNetworkAvailable = False Then
                'メッセージ表示
                TopMostBox.Show("ネットワークに接続されていません。" & vbCr & "ネットワークの接続を確認後してください。" & vbCr & "確認後に、再度、ソフトをご起動してください。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            Dim pUrl As String
            ' The extra time parameter is the current local time formatted as fourteen digits:
            ' four for the year, then two each for month, day, 24-hour hour, minute and second. As
            ' a result, two calls made in different seconds produce different URLs even for the
            ' same race, while the other three parameters are built as on the other race pages.
            pUrl = "https://www.boatrace.jp/owpc/pc/race/pcexpect?rno=" & CInt(pRaceNo) & "&jcd=" & pKaijyoNo & "&hd=" & pKaisaibi & "&time=" & Now.ToString("yyyyMMddHHmmss")

            WebNavigate(pUrl)

        Catch ex As System.Net.CookieException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As HttpListenerException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As ProtocolViolationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As WebException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As SocketException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As NetworkInformationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As PingException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As IOException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw

        End Try
    End Sub


    ''' <summary>
    ''' 結果表
    ''' </summary>
    ''' <param name="pKaisaibi">開催日</param>
    ''' <param name="pKaijyoNo">開催場No.</param>
    ''' <param name="pRaceNo">レースNo.</param>
    Public Sub KekkaHyoNavigate(pKaisaibi As String, pKaijyoNo As String, pRaceNo As String)
        Try

            'インターネット未接続ならば
            If NetworkInterface.GetIsNetworkAvailable = False Then
                'メッセージ表示
                TopMostBox.Show("ネットワークに接続されていません。" & vbCr & "ネットワークの接続を確認後してください。" & vbCr & "確認後に、再度、ソフトをご起動してください。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            Dim pUrl As String
            ' Builds the query the same way as the race list, with the race number normalized by
            ' CInt and the venue and date inserted as given.
            pUrl = "https://www.boatrace.jp/owpc/pc/race/raceresult?rno=" & CInt(pRaceNo).ToString & "&jcd=" & pKaijyoNo & "&hd=" & pKaisaibi

            WebNavigate(pUrl)

        Catch ex As System.Net.CookieException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As HttpListenerException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As ProtocolViolationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As WebException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As SocketException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As NetworkInformationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As PingException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As IOException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw

        End Try
    End Sub


    ''' <summary>
    ''' オッズ表
    ''' </summary>
    ''' <param name="pKaisaibi">開催日</param>
    ''' <param name="pKaijyoNo">開催場No.</param>
    ''' <param name="pRaceNo">レースNo.</param>
    Public Sub OddsHyoNavigate(pKaisaibi As String, pKaijyoNo As String, pRaceNo As String)
        Try

            'インターネット未接続ならば
            If NetworkInterface.GetIsNetworkAvailable = False Then
                'メッセージ表示
                TopMostBox.Show("ネットワークに接続されていません。" & vbCr & "ネットワークの接続を確認後してください。" & vbCr & "確認後に、再度、ソフトをご起動してください。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            Dim pUrl As String
            ' The rno, jcd and hd parameter names are identical across all five race URLs, so a
            ' change to the format of one argument must be made the same way in every method that
            ' builds them.
            pUrl = "https://www.boatrace.jp/owpc/pc/race/odds3t?rno=" & CInt(pRaceNo).ToString & "&jcd=" & pKaijyoNo & "&hd=" & pKaisaibi

            WebNavigate(pUrl)

        Catch ex As System.Net.CookieException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As HttpListenerException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As ProtocolViolationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As WebException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As SocketException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As NetworkInformationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As PingException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As IOException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw

        End Try
    End Sub


    ''' <summary>
    ''' 月間スケジュール
    ''' </summary>
    Public Sub MonthlyScheduleNavigate()
        Try

            'インターネット未接続ならば
            If NetworkInterface.GetIsNetworkAvailable = False Then
                'メッセージ表示
                TopMostBox.Show("ネットワークに接続されていません。" & vbCr & "ネットワークの接続を確認後してください。" & vbCr & "確認後に、再度、ソフトをご起動してください。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            Dim pUrl As String
            ' The monthly schedule takes no arguments, so the URL is constant and the only failure
            ' paths are the network check and the launch in WebNavigate.
            pUrl = "https://www.boatrace.jp/owpc/pc/race/monthlyschedule"

            WebNavigate(pUrl)

        Catch ex As System.Net.CookieException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As HttpListenerException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As ProtocolViolationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As WebException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As SocketException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As NetworkInformationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As PingException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As IOException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw

        End Try
    End Sub


    ''' <summary>
    ''' WEBメンバー
    ''' </summary>
    ''' <param name="pTrorkuBango">登録番号</param>
    Public Sub WebMember(pTrorkuBango As String)
        ' Takes one argument only; the rest of the flow, from the network check to the error
        ' handling, matches the race page methods.
        Try

            'インターネット未接続ならば
            If NetworkInterface.GetIsNetworkAvailable = False Then
                'メッセージ表示
                TopMostBox.Show("ネットワークに接続されていません。" & vbCr & "ネットワークの接続を確認後してください。" & vbCr & "確認後に、再度、ソフトをご起動してください。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            Dim pUrl As String
            ' Unlike the race number, pTrorkuBango is appended without a CInt conversion. Leading
            ' zeros or spaces in it therefore reach the query unchanged, and a non-numeric value
            ' raises no exception here.
            pUrl = "https://www.boatrace.jp/owpc/pc/data/racersearch/profile?toban=" & pTrorkuBango

            WebNavigate(pUrl)

        Catch ex As System.Net.CookieException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As HttpListenerException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As ProtocolViolationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As WebException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As SocketException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As NetworkInformationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As PingException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As IOException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw

        End Try
    End Sub


    ''' <summary>
    ''' ＷＥＢ ナビゲート
    ''' </summary>
    ''' <param name="pUrl">URL</param>
    Private Sub WebNavigate(pUrl As String)
        ' WebNavigate is the single place that starts a process. Because it catches and reports
        ' the listed network and I/O exceptions itself, its callers receive only the exceptions it
        ' rethrows from its last clause.
        Try

            'ネットワークに接続されていないならば
            If NetworkInterface.GetIsNetworkAvailable = False Then
                'メッセージ表示
                TopMostBox.Show("ネットワークに接続されていません。" & vbCr & "ネットワークの接続を確認後してください。" & vbCr & "確認後に、再度、ソフトをご起動してください。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Repeats the public methods' check so that WebNavigate also refuses to launch
                ' when called on its own. The same message is shown, and the method returns
                ' without starting a process.
                Exit Sub
            End If

            ' Process.Start with a single string treats the URL as the file to open; the Process
            ' it returns, or Nothing, is discarded. Failures it raises, such as a Win32Exception
            ' when nothing can open the URL, are not among the types listed below and go to the
            ' final clause.
            Process.Start(pUrl)

        Catch ex As System.Net.CookieException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As HttpListenerException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As ProtocolViolationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As WebException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As SocketException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As NetworkInformationException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As PingException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As IOException
            TopMostBox.Show(ex.Message, "通信時の例外", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As Exception
            Program.ExceptionProcess(ex)
            ' After ExceptionProcess, the rethrown exception reaches the calling public method,
            ' whose own final clause handles it a second time before rethrowing it further.
            Throw

        End Try
    End Sub

End Class
