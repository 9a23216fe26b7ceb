''' <summary>
''' 公式ページ: 各メソッドが引数からアドレスを組み、既定のブラウザ(xdg-open の代役)へ渡す。
''' </summary>
<Collection("Browser")>
Public Class OfficialWebTests
    ''' <summary>
    ''' All race pages share this prefix. Only the page name and query differ.
    ''' </summary>
    Private Const RACE As String = "https://www.boatrace.jp/owpc/pc/race/"

    <Fact>
    Public Sub Navigations_BuildAddressFromArguments_AndOpenItInBrowser()
        Dim log As New BrowserLog()
        ' The captured time has whole-second precision and is truncated, so it can fall just below
        ' the exact current time. Moving the lower bound back one second keeps the range check
        ' valid.
        Dim before As DateTime = DateTime.Now.AddSeconds(-1)

        ' The navigations run on the test UI thread. The second action is empty because no message
        ' box is expected.
        UiThread.Run(Sub(owner)
                         Dim web As New BoatRaceOfficialWeb()
                         web.BoatRaceOfficialWebNavigate()
                         web.ShussoHyoNavigate("20240506", "02", "07")
                         web.RaceChokuzenNavigate("20240507", "24", "12")
                         web.CPNavigate("20240508", "03", "01")
                         web.KekkaHyoNavigate("20240509", "11", "09")
                         web.OddsHyoNavigate("20240510", "12", "010")
                         web.MonthlyScheduleNavigate()
                         web.WebMember("4444")
                     End Sub,
                     Sub(owner)
                     End Sub)

        Dim after As DateTime = DateTime.Now
        ' The test waits for eight addresses, one per call above. Sorting them ordinally makes the
        ' comparison independent of the order they arrive in.
        Dim urls = log.Wait(8).OrderBy(Function(s) s, StringComparer.Ordinal).ToList()
        ' コンピューター予想には開いた時刻(14 桁)が付く
        Dim cp = urls.Single(Function(s) s.StartsWith(RACE & "pcexpect?"))
        ' The last 14 characters are the time the page was opened, in yyyyMMddHHmmss form.
        Dim time = DateTime.ParseExact(cp.Substring(cp.Length - 14), "yyyyMMddHHmmss", Nothing)
        Assert.InRange(time, before, after)
        ' The race number loses its leading zeros while the venue code keeps them. So "01" becomes
        ' rno=1 while "03" stays jcd=03, and likewise "010" becomes rno=10 below.
        Assert.Equal(RACE & "pcexpect?rno=1&jcd=03&hd=20240508&time=", cp.Substring(0, cp.Length - 14))
        urls.Remove(cp)
        ' These are the seven remaining addresses, in the same ordinal order.
        Assert.Equal({
            "https://www.boatrace.jp/",
            "https://www.boatrace.jp/owpc/pc/data/racersearch/profile?toban=4444",
            RACE & "beforeinfo?rno=12&jcd=24&hd=20240507",
            RACE & "monthlyschedule",
            RACE & "odds3t?rno=10&jcd=12&hd=20240510",
            RACE & "racelist?rno=7&jcd=02&hd=20240506",
            RACE & "raceresult?rno=9&jcd=11&hd=20240509"}, urls.ToArray())
    End Sub
End Class
