Imports System.IO
Imports System.Threading

''' <summary>
''' LZH のデータ: 番組表 (GetBangumiHyoAsync)、期別成績 (GetFantechoAsync と 期別データDL)、
''' unlha.LhaExtractArchive。書庫は jlha で作り tests/data/web に置いたもので、race sites の
''' 代役 (stubs/RaceSites) が配る。番組表 b250105.lzh は 02 (第5日、ＧＩＩ) と 24 (第6日、一般) の
''' 2場、各2レース。期別 fan2504.lzh は3人、fan2510.lzh は LZH でない (HTML の) 応答。
''' </summary>
Public Class LzhTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so UiThread.Ensure runs before each one.
    ''' </summary>
    Public Sub New()
        UiThread.Ensure()
    End Sub

    ''' <summary>
    ''' The data folder is found three levels above the test binary's folder, then under data/web.
    ''' </summary>
    Private Shared ReadOnly WebDir As String =
        Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "data", "web"))

    Private Shared Function NewDir(name As String) As String
        ' The parent folder name has a space and a GUID. Runs do not collide, and the tests
        ' exercise paths that contain spaces.
        Dim d As String = Path.Combine(Path.GetTempPath(), "lzhtest " & Guid.NewGuid.ToString("N"), name)
        Directory.CreateDirectory(d)
        Return d
    End Function

    <Fact>
    Public Async Function GetBangumiHyoAsync_ReadsVenuesRacesAndBoats() As Task
        ' Downloads the day's archive, extracts it and parses it.
        Dim hyo = Await New BoatRaceDataAccess().GetBangumiHyoAsync("20250105")

        ' 0 は空、1 から会場
        Assert.Equal(3, hyo.Length)
        Assert.Null(hyo(0).kaijyoNo)
        ' ＧＩＩ は G2 (G1 より先に見る)、準優勝戦だけでは最終日でない
        Assert.Equal({"02", "ＧＩＩ浜辺特別競走", "5", "3", "0"},
                     {hyo(1).kaijyoNo, hyo(1).title, hyo(1).nichime, hyo(1).grade, hyo(1).saishubiFlg})
        ' Only the venue on its final day gets saishubiFlg 1.
        Assert.Equal({"24", "一般　山里新春杯", "6", "0", "1"},
                     {hyo(2).kaijyoNo, hyo(2).title, hyo(2).nichime, hyo(2).grade, hyo(2).saishubiFlg})

        With hyo(1).raceInfo(1)
            ' Race numbers and deadlines keep their text form, for example "01" and "1030".
            Assert.Equal({"01", "予選", "1030", "0"}, { .raceNo, .raceName, .denwaShimekiri, .shinnyuHoho})
        End With
        With hyo(1).raceInfo(2)
            ' shinnyuHoho is 1 for this race and 0 for the others shown.
            Assert.Equal({"02", "準優勝戦", "1105", "1"}, { .raceNo, .raceName, .denwaShimekiri, .shinnyuHoho})
        End With
        With hyo(2).raceInfo(2)
            Assert.Equal({"12", "優勝戦", "1615", "0"}, { .raceNo, .raceName, .denwaShimekiri, .shinnyuHoho})
            Assert.Equal("4303", .shussoHyo(3).torokuBango)
        End With
        ' Race slots beyond the two in the archive keep raceNo = Nothing.
        Assert.Null(hyo(1).raceInfo(3).raceNo)

        With hyo(1).raceInfo(1).shussoHyo(1)
            ' The fields are fixed-width, so hayami keeps its leading space (" 7").
            Assert.Equal({"1", "4001", "浜田一郎", "35", "東京", "52", "A1", "12", "34", " 7"},
                         { .teiban, .torokuBango, .senshuMei, .nenrei, .shibu, .taijyu, .kyubetsu, .motorbango, .boatbango, .hayami})
            Assert.Equal({6.5D, 45.2D, 7.1D, 50D, 38.5D, 33.3D},
                         { .zenkokuShoritsu, .zenkoku2ritsu, .tochiShoritsu, .tochi2ritsu, .motor2ritsu, .boat2ritsu})
            ' 今節成績 "1 2S3F4 5L6 " は2バイトずつ
            Assert.Equal({"1", " ", "2", "S", "3", "F", "4", " ", "5", "L", "6", " "},
                         Enumerable.Range(1, 6).SelectMany(Function(n) { .seiseki(n, 1), .seiseki(n, 2)}).ToArray())
        End With
        With hyo(1).raceInfo(1).shussoHyo(6)
            ' The name keeps its full-width space padding, and race 1's result pair is "6 ".
            Assert.Equal({"6", "4006", "林六郎　", "A1", "6 ", "56"}, { .teiban, .torokuBango, .senshuMei, .kyubetsu, .seiseki(1, 1) & .seiseki(1, 2), .hayami})
        End With

        ' 書庫と展開したテキストは消える
        Dim work As String = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
        ' After parsing, neither the downloaded archive nor the extracted text is left in the user
        ' application-data folder.
        Assert.False(File.Exists(Path.Combine(work, "b250105.lzh")))
        Assert.False(File.Exists(Path.Combine(work, "B250105.TXT")))
    End Function

    <Fact>
    Public Async Function GetFantechoAsync_OneRecordPerRacerWithPeriod() As Task
        ' This period's archive holds three racers, one record each.
        Dim fan = Await New BoatRaceDataAccess().GetFantechoAsync("2504")

        Assert.Equal({"4001", "4002", "4003"}, fan.Select(Function(f) f.torokuBango).ToArray())
        ' fanYY04 は前年11月1日から4月30日
        Assert.All(fan, Sub(f) Assert.Equal({"2504", "20241101", "20250430"}, {f.kikan, f.kikanFrom, f.kikanTo}))
        ' naiyo keeps the raw fixed-width record line unchanged.
        Assert.Equal("4002川上次郎　　　大阪A2 5.80", fan(1).naiyo)
    End Function

    <Fact>
    Public Async Function GetFantechoAsync_DownloadNotLzh_NoRecordsAndNoFile() As Task
        ' This period's download is an HTML page, not LZH.
        Dim fan = Await New BoatRaceDataAccess().GetFantechoAsync("2510")

        Assert.Empty(fan)
        ' A failed period leaves no archive file behind.
        Assert.False(File.Exists(Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "fan2510.lzh")))
    End Function

    <Fact>
    Public Sub BtnKibetsu_ShowsPeriodDataCount()
        Dim shown As String = Nothing
        Using closer As New DialogCloser()
            Dim form As TestMainForm = Nothing
            ' The form is built, shown and clicked on the UI thread, and the click reports its
            ' result in a message box.
            UiThread.Invoke(Sub()
                                form = New TestMainForm()
                                form.Show()
                                CType(form.Controls("BtnKibetsu"), Button).PerformClick()
                            End Sub)
            ' 結果のメッセージボックスを読んで閉じる
            Dim sw = Stopwatch.StartNew()
            ' Waits up to 60 s for the first closed box text. If none arrives, shown stays Nothing
            ' and the assertion fails.
            Do Until closer.Texts.TryDequeue(shown) OrElse sw.Elapsed.TotalSeconds > 60
                Thread.Sleep(100)
            Loop
            ' Closes the form on its own thread before the closer stops polling.
            UiThread.Invoke(AddressOf form.Close)
        End Using

        ' The box text reports the number of period records read.
        Assert.Equal("Count:3", shown)
    End Sub

    <Fact>
    Public Sub LhaExtractArchive_WritesStoredNameIntoFolderWithSpace()
        Dim outDir As String = NewDir("out dir")
        ' The archive name has a space and sits beside the output folder, in the temp parent.
        Dim archive As String = Path.Combine(outDir, "..", "b 250105.lzh")
        File.Copy(Path.Combine(WebDir, "www1.mbrace.or.jp", "od2", "B", "202501", "b250105.lzh"), archive)

        ' Extraction goes straight to outDir, without any download.
        unlha.LhaExtractArchive(archive, outDir)

        ' 大文字で格納された名前のまま(番組表は B<yyMMdd>.TXT を開く)
        Assert.Equal({"B250105.TXT"}, Directory.GetFiles(outDir).Select(Function(f) Path.GetFileName(f)).ToArray())
        Dim text As String = File.ReadAllText(Path.Combine(outDir, "B250105.TXT"), System.Text.Encoding.GetEncoding("Shift-JIS"))
        ' The text is Shift-JIS with CRLF line ends and begins and ends with the file markers.
        Assert.StartsWith("STARTB" & vbCrLf & "02BBGN" & vbCrLf, text)
        Assert.EndsWith("24BEND" & vbCrLf & "FINALB" & vbCrLf, text)
    End Sub

    <Fact>
    Public Sub LhaExtractArchive_MissingFileAndNonArchive_Throw()
        Dim outDir As String = NewDir("out")
        ' A missing archive raises ApplicationException with its own message.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() unlha.LhaExtractArchive(Path.Combine(outDir, "none.lzh"), outDir))
        Assert.Equal("ファイルが見つかりません", ex.Message)

        Dim notLzh As String = Path.Combine(outDir, "x.lzh")
        File.WriteAllText(notLzh, "<html>not found</html>")
        ' A file that is not an archive raises ApplicationException with a different message.
        ex = Assert.Throws(Of ApplicationException)(Sub() unlha.LhaExtractArchive(notLzh, outDir))
        Assert.Equal("対応書庫ではありません", ex.Message)
    End Sub
End Class
