Imports System.IO

''' <summary>
''' 出走表・直前情報・予想・結果・オッズの取得と解析。ページは tests/data/web にあり、race sites の
''' 代役 (stubs/RaceSites、test.sh が env.sh で起動し https_proxy を向ける) が配る。
''' </summary>
Public Class DataAccessTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own BoatRaceDataAccess
    ''' after UiThread.Ensure.
    ''' </summary>
    Public Sub New()
        UiThread.Ensure()
    End Sub

    ''' <summary>
    ''' The race day used for every request in this class.
    ''' </summary>
    Private Const HD As String = "20250101"
    ''' <summary>
    ''' An exhibition page whose text contains まわり足. The retry test uses it as the page that
    ''' normally answers.
    ''' </summary>
    Private Const TENJI_URL As String = "https://kyoteibiyori.com/race_shusso.php?place_no=01&race_no=1&hiduke=20250101&slider=4"
    Private ReadOnly da As New BoatRaceDataAccess()

    ''' <summary>
    ''' Builds a race page address for venue 01 on day HD. The page argument picks racelist,
    ''' beforeinfo or pcexpect.
    ''' </summary>
    Private Shared Function Url(page As String, rno As Integer) As String
        Return $"https://www.boatrace.jp/owpc/pc/race/{page}?rno={rno}&jcd=01&hd={HD}"
    End Function

    <Fact>
    Public Async Function GetBoatRaceWebInfo_ReadsEntryListBeforeInfoPredictionAndResult() As Task
        ' Uses the default page set. The race number is passed with a leading zero.
        Dim info = Await da.GetBoatRaceWebInfo(HD, "01", "01")

        ' torePages is a bit set of the pages fetched. 511 has the low nine bits set.
        Assert.Equal(511, info.torePages)
        ' 出走表 (全角の６も6号艇)
        Assert.Equal("艇 一郎", info.shussohyoInfo(1).name)
        Assert.Equal("4006", info.shussohyoInfo(6).torokuNo)
        Assert.Equal("B2", info.shussohyoInfo(6).kyubetsu)
        ' 直前情報: 天候・風、展示 (並んだ順が進入、画像のない6号艇はK)
        Assert.Equal({"12.0℃", "3m", "15.0℃", "2cm", "西南西", "向い風"},
                     {info.chokuzenInfo.kion, info.chokuzenInfo.fusoku, info.chokuzenInfo.suion,
                      info.chokuzenInfo.hako, info.chokuzenInfo.kazamuki1, info.chokuzenInfo.kazamuki2})
        ' The order boats appear in the exhibition gives tenjiShinnyu: boat 2 entered first and
        ' boat 1 second.
        Assert.Equal({"2", "1", "K"}, {info.shussohyoInfo(1).tenjiShinnyu, info.shussohyoInfo(2).tenjiShinnyu, info.shussohyoInfo(6).tenjiShinnyu})
        Assert.Equal("F.03", info.shussohyoInfo(1).tenjiStart)
        Assert.Equal("6.75", info.shussohyoInfo(1).tenjiTime)
        ' コンピュータ予想
        Assert.Equal({"1-2", "1-4", "1-2-3"}, {info.computerizedPredictionInfo.cp2Rkaime1,
                     info.computerizedPredictionInfo.cp2Rkaime4, info.computerizedPredictionInfo.cp3Rkaime1})
        ' 結果: 着順、払戻金、返還、決まり手、進入とスタート、水面気象
        With info.kekkaInfo
            ' kakuteiFlg 1 means the result is confirmed.
            Assert.Equal(1, .kakuteiFlg)
            Assert.Equal({"2", "1", "3", "6"}, { .kekkaTeiban1, .kekkaTeiban2, .kekkaTeiban3, .kekkaTeiban5})
            Assert.Equal({"2-1-3", "1230", "4"}, { .kekka6Kumiban1, .kekka6Kumiban1Haraimodoshi, .kekka6Kumiban1Ninkii})
            Assert.Equal({"1=2=3", "450"}, { .kekka7Kumiban1, .kekka7Kumiban1Haraimodoshi})
            Assert.Equal({"2-1", "620"}, { .kekka3Kumiban1, .kekka3Kumiban1Haraimodoshi})
            ' A kind that did not form still carries 不成立 with its refund amount, and it also sets
            ' kekka4Fuseiritsu.
            Assert.Equal({"不成立", "70"}, { .kekka4Kumiban1, .kekka4Kumiban1Haraimodoshi})
            Assert.Equal(1, .kekka4Fuseiritsu)
            ' Kind 5 has several winning combinations, read into numbered fields such as Kumiban2
            ' and Kumiban3.
            Assert.Equal({"2=3", "200", "1=3"}, { .kekka5Kumiban2, .kekka5Kumiban2Haraimodoshi, .kekka5Kumiban3})
            Assert.Equal({"2", "340"}, { .kekka1Kumiban1, .kekka1Kumiban1Haraimodoshi})
            Assert.Equal({"1", "110"}, { .kekka2Kumiban2, .kekka2Kumiban2Haraimodoshi})
            ' The refunded boat comes back as a string.
            Assert.Equal("5", .henkan)
            Assert.Equal("まくり", .kimarite)
            Assert.Equal({"晴", "北東", "追い風", "2m"}, { .tenko, .kazamuki1, .kazamuki2, .fusoku})
        End With
        ' Only the winning boat gets a kimarite; boat 1 keeps an empty one.
        Assert.Equal({"1", ".08", "まくり"}, {info.shussohyoInfo(2).kekkaShinnyu, info.shussohyoInfo(2).kekkaStart, info.shussohyoInfo(2).kekkaKimarite})
        Assert.Equal({"2", ""}, {info.shussohyoInfo(1).kekkaShinnyu, info.shussohyoInfo(1).kekkaKimarite})
    End Function

    <Fact>
    Public Async Function GetBoatRaceWebInfo_ReadsEachOddsKind() As Task
        ' 32 is written as a bare page bit. Together with the named odds bits, this asks for odds
        ' pages only.
        Dim pages = BoatRaceDataAccess.PAGE_ODDS_TF Or 32 Or BoatRaceDataAccess.PAGE_ODDS_K Or
                    BoatRaceDataAccess.PAGE_ODDS_3T Or BoatRaceDataAccess.PAGE_ODDS_3F
        ' The race number is passed without a leading zero, unlike "01" above.
        Dim info = Await da.GetBoatRaceWebInfo(HD, "01", "1", pages)

        ' When every requested page exists, torePages echoes the request exactly.
        Assert.Equal(pages, info.torePages)
        With info.oddsInfo
            ' 単勝: 10倍で5桁、欠場は00000、上限超えは99999
            Assert.Equal("00015" & "00032" & "00000" & "00123" & "99999" & "00080", .odds1)
            ' 複勝・拡連複は幅の下限
            Assert.Equal("00010" & "00011" & "00000" & "00020" & "00015" & "00033", .odds2)
            ' 2連単は縦の並びを横に (2番目は7番目のセル)
            Assert.Equal(150, .odds3.Length)
            Assert.Equal("00010" & "00070", .odds3.Substring(0, 10))
            ' Offset 25 is the sixth value.
            Assert.Equal("00020", .odds3.Substring(25, 5))
            Assert.Equal("00015" & "00025" & "00045", .odds4.Substring(0, 15))
            Assert.Equal("00011" & "00021" & "00041", .odds5.Substring(0, 15))
            ' 120 triples × 5 digits = 600 characters.
            Assert.Equal(600, .odds6.Length)
            Assert.Equal("00070", .odds6.Substring(5, 5))
            ' Offset 100 is the 21st value.
            Assert.Equal("00020", .odds6.Substring(100, 5))
            Assert.Equal("00072", .odds7.Substring(25, 5))
            Assert.Equal("00062", .odds7.Substring(50, 5))
            ' Every kind on sale sets its hatsubaiFlg to 1.
            Assert.Equal({1, 1, 1, 1, 1, 1, 1}, { .hatsubaiFlg1, .hatsubaiFlg2, .hatsubaiFlg3, .hatsubaiFlg4, .hatsubaiFlg5, .hatsubaiFlg6, .hatsubaiFlg7})
            ' 更新時刻、締切時オッズは9999
            Assert.Equal({"0905", "9999", "9999", "0905", "0905"}, { .odds1Time, .odds3Time, .odds4Time, .odds6Time, .odds7Time})
        End With
        ' A race that runs leaves chushiFlg at 0.
        Assert.Equal(0, info.chushiFlg)
    End Function

    <Fact>
    Public Async Function GetBoatRaceWebInfo_CancelledRace_SetsChushiFlg() As Task
        ' 2R は単勝・複勝と結果のページだけあり、どちらも中止を告げる
        Dim info = Await da.GetBoatRaceWebInfo(HD, "01", "02")

        ' Only the result bit (8) and the win/place odds bit were fetched for race 2.
        Assert.Equal(8 Or BoatRaceDataAccess.PAGE_ODDS_TF, info.torePages)
        Assert.Equal(1, info.chushiFlg)
        ' On a cancelled race, the odds strings stay empty and kakuteiFlg stays 0.
        Assert.Equal("", info.oddsInfo.odds1)
        Assert.Equal(0, info.kekkaInfo.kakuteiFlg)
    End Function

    <Fact>
    Public Async Function GetBoatRaceWebInfo_PagesNotAskedFor_AreLeftOut() As Task
        ' Bits 1 and 8 fetch only the entry list and the result.
        Dim info = Await da.GetBoatRaceWebInfo(HD, "01", "1", 1 Or 8)

        Assert.Equal(9, info.torePages)
        Assert.Equal("艇 一郎", info.shussohyoInfo(1).name)
        Assert.Equal("2-1-3", info.kekkaInfo.kekka6Kumiban1)
        ' Fields from pages not asked for keep their initial values, empty strings and 0.
        Assert.Equal("", info.chokuzenInfo.kion)
        Assert.Equal("", info.shussohyoInfo(1).tenjiStart)
        Assert.Equal("", info.computerizedPredictionInfo.cp2Rkaime1)
        Assert.Equal("", info.oddsInfo.odds1)
        Assert.Equal(0, info.oddsInfo.hatsubaiFlg6)
    End Function

    <Fact>
    Public Async Function GetDeadLineAsync_ReadsGradeAndDeadlines() As Task
        ' Returns 13 strings: the grade code at index 0, then the deadline of race n at index n.
        Dim weight = Await da.GetDeadLineAsync(HD, "01")

        Assert.Equal(13, weight.Length)
        Assert.Equal("2", weight(0))   ' G1
        Assert.Equal("1020", weight(1))
        Assert.Equal("1520", weight(11))
        ' A --:-- deadline comes back as an empty string.
        Assert.Equal("", weight(12))   ' --:--
    End Function

    <Fact>
    Public Async Function GetOriginalTenji_ReadsLapTurnAndStraightOfEachBoat() As Task
        Dim info = Await da.GetOriginalTenji(HD, "01", "01")

        ' Each boat gets lap, turn and straight times, kept as text.
        Assert.Equal({"37.10", "5.10", "6.90"}, {info.shussohyoInfo(1).tenjiShukai, info.shussohyoInfo(1).tenjiMawariashi, info.shussohyoInfo(1).tenjiChokusen})
        Assert.Equal({"37.80", "5.50", "7.10"}, {info.shussohyoInfo(6).tenjiShukai, info.shussohyoInfo(6).tenjiMawariashi, info.shussohyoInfo(6).tenjiChokusen})
    End Function

    <Fact>
    Public Async Function PublicParsers_ReadEntryListBeforeInfoAndPredictionDetails() As Task
        ' The struct and each of the six boat entries are initialised before the parsers write
        ' into them. Index 0 is not used.
        Dim info As BoatRaceDataAccess.BoatRaceWebInfoStruct = Nothing
        info.Initialize()
        For i = 1 To 6
            info.shussohyoInfo(i).Initialize()
        Next

        ' Each parser fills info in place from the text of one page.
        da.AnalyzeShussohyoHTML(Await da.GetHtmlAsync(Url("racelist", 1)), info)
        da.AnalyzeChokuzen1HTML(Await da.GetHtmlAsync(Url("beforeinfo", 1)), info)
        da.AnalyzeComputerizedPredictionHTML(Await da.GetHtmlAsync(Url("pcexpect", 1)), info)

        With info.shussohyoInfo(1)
            Assert.Equal({"東京", "埼玉"}, { .shibu, .shusshin})
            Assert.Equal("30歳", .nenrei)
            ' Numeric columns come back as Decimal.
            Assert.Equal(52D, .weight)
            Assert.Equal({0, 1}, { .countF, .countL})
            Assert.Equal({0.15D, 7.1D, 55D, 70D, 40.1D, 45.5D}, { .averageStart, .zenkokuShoritsu, .zenkoku2ritsu, .zenkoku3ritsu, .motor2ritsu, .boat3ritsu})
            Assert.Equal({"12", "34"}, { .motorNo, .boatNo})
            Assert.Equal({"1", "2", "", "3"}, { .seiseki(1, 1), .seiseki(1, 2), .seiseki(2, 1), .seiseki(2, 2)})
            Assert.Equal({"-0.5", "新"}, { .tilt, .propeller})
            Assert.Equal(0.5D, .choseiJyuryo)
            Assert.Equal("リング×1、ピストン×2", .buhinkokan)
        End With
        Assert.Equal({"6", "F"}, {info.shussohyoInfo(6).seiseki(1, 1), info.shussohyoInfo(6).seiseki(1, 2)})
        Assert.Equal(1, info.shussohyoInfo(6).countF)
        ' Fractional weights such as 47.5 are kept exactly.
        Assert.Equal(47.5D, info.shussohyoInfo(6).weight)
        ' A missing third prediction is an empty string, and cpRate reads 3.
        Assert.Equal({"1-3-2", ""}, {info.computerizedPredictionInfo.cp3Rkaime2, info.computerizedPredictionInfo.cp3Rkaime3})
        Assert.Equal(3, info.computerizedPredictionInfo.cpRate)
    End Function

    <Theory>
    <InlineData(10, 13, "西南西", "向い風")>
    <InlineData(16, 16, "南", "右横風")>
    <InlineData(1, 17, "", "無風")>
    Public Sub AnalyzeChokuzen1HTML_WindDirection_TurnsPageIndexesIntoCompassPointAndKind(direction As Integer, wind As Integer, kazamuki1 As String, kazamuki2 As String)
        ' A minimal page holding only the two weather images. The numbers sit in the class
        ' suffixes is-directionN and is-windN.
        Dim html = $"<div class=""weather1_body""><div class=""is-direction""><p class=""weather1_bodyUnitImage is-direction{direction}""></p></div>" &
                   $"<div class=""is-windDirection""><p class=""weather1_bodyUnitImage is-wind{wind}""></p></div></div>"
        ' info is left uninitialised, and this parser still fills the wind fields.
        Dim info As BoatRaceDataAccess.BoatRaceWebInfoStruct = Nothing

        ' Direction 10 → 西南西 and wind 13 → 向い風; 16 → 南 and 右横風. Direction 1 with wind 17 gives no
        ' compass point and 無風.
        da.AnalyzeChokuzen1HTML(html, info)

        Assert.Equal(kazamuki1, info.chokuzenInfo.kazamuki1)
        Assert.Equal(kazamuki2, info.chokuzenInfo.kazamuki2)
    End Sub

    <Fact>
    Public Sub GetSortShussohyo_Kind31_FlyingStartsFirstLateStartsAsPositive()
        ' Index 0 is unused. Boat 5 is marked K, and boat 6 has no time.
        Dim rows(6) As BoatRaceDataAccess.ShussoHyoStruct
        Dim starts = {"", ".10", "F.05", "L.02", ".03", ".01", "-"}
        Dim shinnyu = {"", "1", "2", "3", "4", "K", "6"}
        For i = 1 To 6
            rows(i).teiban = i.ToString()
            rows(i).tenjiShinnyu = shinnyu(i)
            rows(i).tenjiStart = starts(i)
        Next

        ' Trace: boat 2 is −0.05, boat 3 +0.02, boat 4 0.03 and boat 1 0.10. Boat 5 goes last
        ' despite its .01 because it is K, and boat 6 goes last with no time.
        Dim sorted = da.GetSortShussohyo(31, rows)

        ' F.05 = -0.05, L.02 = +0.02; 欠場(K)・タイムなしは後ろ
        Assert.Equal({"2", "3", "4", "1", "5", "6"}, sorted.Skip(1).Select(Function(r) r.teiban).ToArray())
        ' The input array keeps its order, so the sorted rows come back as a separate array.
        Assert.Equal("1", rows(1).teiban)
    End Sub

    <Fact>
    Public Async Function GetHtmlAsync_ReturnsThePage_AndEmptyForAMissingOne() As Task
        Assert.Contains("まわり足", Await da.GetHtmlAsync(TENJI_URL))
        ' A missing page gives an empty string instead of an exception.
        Assert.Equal("", Await da.GetHtmlAsync("https://kyoteibiyori.com/race_shusso.php?place_no=99"))
    End Function

    <Fact>
    Public Async Function GetHtmlAsync_429_PausesTheSiteForRetryAfter() As Task
        ' Confirms the host answers before the pause is provoked.
        Assert.NotEqual("", Await da.GetHtmlAsync(TENJI_URL))

        ' busy は Retry-After: 2 の 429
        Assert.Equal("", Await da.GetHtmlAsync("https://kyoteibiyori.com/busy"))
        ' During the pause, other pages on the same host also come back empty, without a request
        ' being answered.
        Assert.Equal("", Await da.GetHtmlAsync(TENJI_URL))

        ' 2.5 s outlasts the 2-second Retry-After.
        Await Task.Delay(2500)
        Assert.NotEqual("", Await da.GetHtmlAsync(TENJI_URL))
    End Function

    <Fact>
    Public Async Function DownloadFileAsync_SavesTheFile_AndKeepsItWhenTheNextDownloadFails() As Task
        ' A unique file name keeps separate runs from colliding.
        Dim save = Path.Combine(Path.GetTempPath(), "brc_" & Guid.NewGuid().ToString("N") & ".html")
        Try
            Await da.WarmUpAsync()
            Await da.DownloadFileAsync("https://www1.mbrace.or.jp/od2/B/dindex.html", save)
            ' The file is saved exactly as served, including the trailing LF.
            Assert.Equal("<html><body>番組表ダウンロード</body></html>" & vbLf, File.ReadAllText(save))

            Await da.DownloadFileAsync("https://www1.mbrace.or.jp/od2/B/none.html", save)
            ' A failed download leaves the earlier file's content in place.
            Assert.Contains("番組表ダウンロード", File.ReadAllText(save))
            ' Only the target file matches its name prefix, so no partial copy is left beside it.
            Assert.Single(Directory.GetFiles(Path.GetTempPath(), Path.GetFileName(save) & "*"))
        Finally
            File.Delete(save)
        End Try
    End Function

    <Fact>
    Public Async Function BrowserFetch_WhenTheBrowserCannotStart_CallersFallBackToHttpClient() As Task
        Dim page = Url("pcexpect", 1)
        ' Both calls return Nothing when the browser cannot start.
        Dim text = Await BrowserFetch.GetTextAsync(page)
        Dim bytes = Await BrowserFetch.GetBytesAsync(page)

        If text Is Nothing Then
            ' WebView2 が起動できない (Mono): 本機能は止まり、対象外になる
            Assert.Null(bytes)
            Assert.False(BrowserFetch.Tsukaeru)
            Assert.False(BrowserFetch.Taisho(page))
        Else
            Assert.Contains("予想フォーカス", text)
            Assert.Contains("予想フォーカス", System.Text.Encoding.UTF8.GetString(bytes))
        End If
        ' GetHtmlAsync returns the page either way.
        Assert.Contains("予想フォーカス", Await da.GetHtmlAsync(page))
    End Function
End Class
