Imports System.Threading

''' <summary>
''' 映像の窓: WebView2 ランタイムの無いここでは、見出しを出した窓が案内を出してから
''' 映像のアドレス(ライブはプレイヤー、リプレイは場・日・レース・展示の一覧)を
''' ブラウザ(xdg-open の代役)へ渡して閉じる。
''' </summary>
<Collection("Browser")>
Public Class BoatCastFormTests
    ''' <summary>
    ''' Base of the live player address. The expected live URLs add the venue as its two-digit
    ''' number followed by its name.
    ''' </summary>
    Private Const PLAYER As String = "https://front.player.boatrace-cdn.jp/player/"

    ''' <summary>
    ''' Maps a call name to its BoatCastForm opener. Dates are given with dashes, with slashes and
    ''' as plain digits, and one race number has an R suffix. The expected URLs show each of them
    ''' reduced to ymd and a bare race number. Only the Naka variants are expected to show their
    ''' window inside owner.
    ''' </summary>
    Private Shared Sub Hiraku(pCall As String, pOwner As Form)
        Select Case pCall
            Case "LiveOpen" : BoatCastForm.LiveOpen(pOwner, "2")
            Case "LiveOpenNaka" : BoatCastForm.LiveOpenNaka(pOwner, "24")
            Case "ReplayOpen" : BoatCastForm.ReplayOpen(pOwner, "2024-05-06", "01", "12", True)
            Case "ReplayOpenNaka" : BoatCastForm.ReplayOpenNaka(pOwner, "2024/05/06", "2", "7R", False)
        End Select
    End Sub

    Private Shared Function VideoWindows() As List(Of Form)
        ' Lists BoatCastForm instances among the open forms. The list is empty once the window has
        ' handed its URL to the browser and closed.
        Return Application.OpenForms.Cast(Of Form)().Where(Function(f) TypeOf f Is BoatCastForm).ToList()
    End Function

    <Theory>
    <InlineData("LiveOpen", "戸田　実況中継",
                PLAYER & "live?service=boatcast&stadium=02toda&sourceType=mix&dvr=1&audioMode=0&autoplay=1&volume=50&bitrate=low")>
    <InlineData("LiveOpenNaka", "大村　実況中継",
                PLAYER & "live?service=boatcast&stadium=24omura&sourceType=mix&dvr=1&audioMode=0&autoplay=1&volume=50&bitrate=low")>
    <InlineData("ReplayOpen", "桐生　12R　展示リプレイ（05/06）",
                "https://race.boatcast.jp/replay?jo=01&ymd=20240506&race=12&md=T")>
    <InlineData("ReplayOpenNaka", "戸田　7R　本番リプレイ（05/06）",
                "https://race.boatcast.jp/replay?jo=02&ymd=20240506&race=7")>
    Public Sub VideoWindow_ShowsHeader_ThenHandsVideoToBrowser_OneWindowForRepeatedCall(pCall As String, pHeader As String, pUrl As String)
        ' Creating the log points XDG_OPEN_LOG at a fresh temp file, so only the URLs from this
        ' test are read back.
        Dim log As New BrowserLog()
        Dim seen As New List(Of String)
        Dim repeated As Boolean = False
        ' The value -1 shows that the repeated open never ran.
        Dim afterRepeat As Integer = -1

        UiThread.Run(Sub(owner) Hiraku(pCall, owner),
                     Sub(owner)
                         ' 案内が出ている間: 窓は一つ、見出しあり、埋め込みなら親の中
                         For Each f In VideoWindows()
                             seen.Add(f.Text & "|" & f.Visible & "|" & (f.Parent Is owner))
                         Next
                         ' Opens a second time, once only. afterRepeat must stay 1, because a
                         ' repeated call reuses the window instead of adding one.
                         If Not repeated Then
                             repeated = True
                             Hiraku(pCall, owner)
                             afterRepeat = VideoWindows().Count
                         End If
                     End Sub)

        ' Naka calls are expected to be parented to owner. Every header ends with a fixed suffix
        ' after a full-width space.
        Dim embedded As Boolean = pCall.EndsWith("Naka")
        ' seen has exactly one entry, so the check ran once and saw one visible window.
        Assert.Equal({pHeader & "　［BoatRaceCom］|True|" & embedded}, seen.ToArray())
        Assert.Equal(1, afterRepeat)
        ' Exactly one URL reaches the browser, even though the window was opened twice.
        Assert.Equal({pUrl}, log.Wait(1))
        ' Once the URL is handed off, no video window remains open.
        Assert.Empty(VideoWindows())
    End Sub

    <Fact>
    Public Sub VenueOutOfRange_GoesStraightToBrowser_WithoutWindow()
        Dim log As New BrowserLog()
        Dim boxes As Integer = 0

        UiThread.Run(Sub(owner)
                         ' Venues 25 and 0 lie outside 01–24. No window opens, and the URLs drop
                         ' the venue: live goes to the site root, and replay keeps only ymd, race
                         ' and md.
                         BoatCastForm.LiveOpen(owner, "25")
                         BoatCastForm.ReplayOpenNaka(owner, "20240506", "0", "7", True)
                     End Sub,
                     Sub(owner) boxes += 1)

        ' No notice was shown, because boxes counts calls of the second callback and it stayed 0.
        Assert.Equal(0, boxes)
        ' The two hand-offs are sorted before comparing, since they may arrive in either order.
        Assert.Equal({"https://race.boatcast.jp/", "https://race.boatcast.jp/replay?ymd=20240506&race=7&md=T"},
                     log.Wait(2).OrderBy(Function(s) s).ToArray())
    End Sub
End Class

''' <summary>xdg-open の代役が記録するファイルをこのテスト専用にし、届いたアドレスを読む。</summary>
Friend NotInheritable Class BrowserLog
    ''' <summary>
    ''' GetTempFileName creates the file empty, so Wait can read it before anything is logged.
    ''' </summary>
    Private ReadOnly _Path As String = IO.Path.GetTempFileName()

    Public Sub New()
        ' This sets a process-wide variable, so the most recently created BrowserLog receives
        ' every hand-off. Tests that use it must not overlap.
        Environment.SetEnvironmentVariable("XDG_OPEN_LOG", _Path)
    End Sub

    ''' <summary>n 件届くまで(最長 30 秒)待ち、届いたアドレスを返す。</summary>
    Public Function Wait(n As Integer) As String()
        Dim sw = Stopwatch.StartNew()
        Do
            Dim lines = IO.File.ReadAllLines(_Path)
            ' Returns once n lines are present. After 30 seconds it returns whatever has arrived,
            ' so the caller's assertion fails on a short array instead of hanging.
            If lines.Length >= n OrElse sw.Elapsed.TotalSeconds > 30 Then Return lines
            ' Polls every 50 ms.
            Thread.Sleep(50)
        Loop
    End Function
End Class
