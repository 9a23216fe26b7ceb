' Scrapes boat race pages over HTTP and turns them into plain values the rest of the class uses.
' One method reads the day's race-1 list page for a grade code and up to twelve closing times.
' Another fetches a selectable set of nine race pages at once and hands each page string to its
' own parser, all writing into one shared result structure. A third reads display-run times from a
' separate site. In each method a timeout or HTTP error is swallowed, so the caller gets blank
' defaults for whatever was not read, while other exceptions propagate.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Threading.Tasks
Imports WebDriverManager
Imports WebDriverManager.DriverConfigs.Impl
Imports WebDriverManager.Helpers
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Support.UI
Imports System.Net.Http
Imports System.Threading.Tasks.Task
Imports System.Runtime.CompilerServices
Imports AngleSharp.Dom
Imports AngleSharp.Html.Parser

Partial Public Class BoatRaceDataAccess
    Implements IDisposable


    ''' <summary>
    ''' 直前情報取得
    ''' </summary>
    ''' <param name="pKaisaibi">開催日</param>
    ''' <param name="pKaijyoNo">開催場所</param>
    ''' <returns></returns>
    Public Async Function GetDeadLineAsync(pKaisaibi As String, pKaijyoNo As String) As Task(Of String())

        ' Slot 0 holds the grade code and slots 1 to 12 hold closing times as four-digit strings.
        ' Every slot starts as "" so that a missed value reads as empty rather than Nothing.
        Dim deadLines(12) As String
        For CNT As Integer = 0 To 12
            deadLines(CNT) = ""
        Next

        ' Only race 1's list page is fetched, and the closing-time row read from it fills all
        ' twelve time slots.
        Dim url As String = $"https://www.boatrace.jp/owpc/pc/race/racelist?rno=1&jcd={pKaijyoNo}&hd={pKaisaibi}"

        Try
            ' A timeout or HTTP error from this fetch skips all parsing below, so the array keeps
            ' its empty slots.
            Dim html = Await GetHtmlAsync(url)
            Dim parser = New AngleSharp.Html.Parser.HtmlParser()
            Dim document = parser.ParseDocument(html)

            '-------------------------------------------------
            'グレードを取得
            '-------------------------------------------------
            Dim heading = document.QuerySelector("div.heading2_title")
            ' A missing heading, or a class name matching none of the tokens, leaves slot 0 as "".
            ' The checks run in order and the first match wins, so a class name containing both
            ' "ippan" and "G1" gives "0".
            If heading IsNot Nothing Then
                ' クラス名を取得
                Dim className As String = heading.ClassName
                ' クラス名によって条件分岐
                If className.Contains("ippan") Then
                    ' 一般戦
                    deadLines(0) = "0"
                ElseIf className.Contains("SG") Then
                    ' SG
                    deadLines(0) = "1"
                ElseIf className.Contains("G1") Then
                    ' G1（グレード１）
                    deadLines(0) = "2"
                ElseIf className.Contains("G2") Then
                    ' G2（グレード2）
                    deadLines(0) = "3"
                ElseIf className.Contains("G3") Then
                    ' G3（グレード3）
                    deadLines(0) = "4"
                End If
            End If

            '-------------------------------------------------
            '締切予定時刻を取得
            '-------------------------------------------------
            Dim targetRow As IElement = Nothing

            ' クエリセレクタで "tr" 要素を取得
            For Each row As IElement In document.QuerySelectorAll("tr")
                ' The first row with any cell whose text contains the closing-time label is taken.
                ' Exit For here leaves only the cell loop, so the separate check below is what
                ' stops the row scan.
                For Each ele As IElement In row.QuerySelectorAll("td")
                    If ele.TextContent.Contains("締切予定時刻") Then
                        targetRow = row
                        Exit For
                    End If
                Next

                ' ターゲットが見つかったら終了
                If targetRow IsNot Nothing Then
                    Exit For
                End If
            Next

            ' 結果の確認（エラーなく取得できていることを確認）
            If targetRow IsNot Nothing Then
                Dim tds = targetRow.QuerySelectorAll("td")
                ' Cell 0 is the label itself, so cells 1 to 12 map straight to slots 1 to 12. A
                ' shorter row, e.g. 9 cells, fills slots 1 to 8 and leaves the rest "".
                For cnt As Integer = 1 To Math.Min(12, tds.Length - 1)
                    Dim text As String = tds(cnt).TextContent
                    If String.IsNullOrWhiteSpace(text) Then
                        ' 要素がない場合
                        deadLines(cnt) = ""
                    Else
                        ' 要素がある場合の処理
                        ' 例: 締切予定時刻をそのまま使用
                        Dim sanitizedText As String = text.Trim().Replace(":", "")
                        '4桁の数値である場合のみ追加
                        If sanitizedText.Length = 4 AndAlso IsNumeric(sanitizedText) Then
                            ' The colon is stripped and only a four-digit numeric result is kept.
                            ' "15:17" becomes "1517" and is stored, while a placeholder like
                            ' "--:--" becomes "----", fails IsNumeric and leaves the slot "".
                            deadLines(cnt) = sanitizedText
                        Else
                            deadLines(cnt) = ""
                        End If
                    End If
                Next
            End If

        Catch tex As TaskCanceledException
            'タイムアウト発生時に例外を補足し、処理を続行
        Catch hex As HttpRequestException
            'HTTP リクエストエラー発生時に例外を補足し、処理を続行
        Catch oex As OperationCanceledException
            ' TaskCanceledException derives from OperationCanceledException, so its catch must
            ' come first. A timeout is swallowed and the partly filled array returned, while any
            ' other cancellation or error is rethrown.
            Throw
        Catch ex As Exception
            Throw
        End Try

        ' After a swallowed failure the array still has all 13 slots, empty wherever nothing was
        ' read.
        Return deadLines

    End Function

    ''' <summary>
    ''' 直前情報Web問合せ
    ''' </summary>
    ''' <param name="pKaisaibi">開催日</param>
    ''' <param name="pKaijyoNo">開催場所</param>
    ''' <param name="pRaceNo">レース番号</param>
    ''' <param name="pPages">ページコード（ビット演算必要）</param>
    ''' <returns></returns>
    Public Async Function GetBoatRaceWebInfo(pKaisaibi As String, pKaijyoNo As String, pRaceNo As String,
                                      Optional pPages As Integer = 511) As Task(Of BoatRaceWebInfoStruct)

        '初期化
        Dim boatRaceWebInfo As BoatRaceWebInfoStruct
        ' Every string field is set to "" and every flag to 0 up front. A page that is skipped,
        ' fails, or lacks a value then leaves a defined blank instead of Nothing.
        boatRaceWebInfo.chushiFlg = 0
        boatRaceWebInfo.Initialize()
        boatRaceWebInfo.chokuzenInfo.tenko = ""
        boatRaceWebInfo.chokuzenInfo.hako = ""
        boatRaceWebInfo.chokuzenInfo.kazamuki1 = ""
        boatRaceWebInfo.chokuzenInfo.kazamuki2 = ""
        boatRaceWebInfo.chokuzenInfo.fusoku = ""
        boatRaceWebInfo.chokuzenInfo.kion = ""
        boatRaceWebInfo.chokuzenInfo.suion = ""
        For teiban As Integer = 1 To 6
            ' Boats are indexed 1 to 6. Each entry records its own boat number as text, and its
            ' seiseki grid is blanked for rows 1 to 7 in columns 1 and 2.
            With boatRaceWebInfo.shussohyoInfo(teiban)
                .Initialize()
                .teiban = teiban.ToString()
                .name = ""
                .tenjiShinnyu = ""
                .tenjiStart = ""
                .tenjiTime = ""
                .tenjiShukai = ""
                .tenjiMawariashi = ""
                .tenjiChokusen = ""
                .tilt = ""
                .propeller = ""
                .buhinkokan = ""
                .kekkaShinnyu = ""
                .kekkaStart = ""
                .kekkaKimarite = ""
                .kekkaSeiseki = ""
                For cnt As Integer = 1 To 7
                    .seiseki(cnt, 1) = ""
                    .seiseki(cnt, 2) = ""
                Next
            End With
        Next
        boatRaceWebInfo.computerizedPredictionInfo.cp2Rkaime1 = ""
        boatRaceWebInfo.computerizedPredictionInfo.cp2Rkaime2 = ""
        boatRaceWebInfo.computerizedPredictionInfo.cp2Rkaime3 = ""
        boatRaceWebInfo.computerizedPredictionInfo.cp2Rkaime4 = ""
        boatRaceWebInfo.computerizedPredictionInfo.cp3Rkaime1 = ""
        boatRaceWebInfo.computerizedPredictionInfo.cp3Rkaime2 = ""
        boatRaceWebInfo.computerizedPredictionInfo.cp3Rkaime3 = ""
        boatRaceWebInfo.computerizedPredictionInfo.cp3Rkaime4 = ""
        boatRaceWebInfo.computerizedPredictionInfo.cp3Rkaime5 = ""
        boatRaceWebInfo.computerizedPredictionInfo.cp3Rkaime6 = ""
        boatRaceWebInfo.oddsInfo.hatsubaiFlg1 = 0
        boatRaceWebInfo.oddsInfo.hatsubaiFlg2 = 0
        boatRaceWebInfo.oddsInfo.hatsubaiFlg3 = 0
        boatRaceWebInfo.oddsInfo.hatsubaiFlg4 = 0
        boatRaceWebInfo.oddsInfo.hatsubaiFlg5 = 0
        boatRaceWebInfo.oddsInfo.hatsubaiFlg6 = 0
        boatRaceWebInfo.oddsInfo.hatsubaiFlg7 = 0
        boatRaceWebInfo.oddsInfo.odds1Time = ""
        boatRaceWebInfo.oddsInfo.odds2Time = ""
        boatRaceWebInfo.oddsInfo.odds3Time = ""
        boatRaceWebInfo.oddsInfo.odds4Time = ""
        boatRaceWebInfo.oddsInfo.odds5Time = ""
        boatRaceWebInfo.oddsInfo.odds6Time = ""
        boatRaceWebInfo.oddsInfo.odds7Time = ""
        boatRaceWebInfo.oddsInfo.odds1 = ""
        boatRaceWebInfo.oddsInfo.odds2 = ""
        boatRaceWebInfo.oddsInfo.odds3 = ""
        boatRaceWebInfo.oddsInfo.odds4 = ""
        boatRaceWebInfo.oddsInfo.odds5 = ""
        boatRaceWebInfo.oddsInfo.odds6 = ""
        boatRaceWebInfo.oddsInfo.odds7 = ""
        boatRaceWebInfo.kekkaInfo.kakuteiFlg = 0
        boatRaceWebInfo.kekkaInfo.kekkaTeiban1 = ""
        boatRaceWebInfo.kekkaInfo.kekkaTeiban2 = ""
        boatRaceWebInfo.kekkaInfo.kekkaTeiban3 = ""
        boatRaceWebInfo.kekkaInfo.kekkaTeiban4 = ""
        boatRaceWebInfo.kekkaInfo.kekkaTeiban5 = ""
        boatRaceWebInfo.kekkaInfo.kekkaTeiban6 = ""
        boatRaceWebInfo.kekkaInfo.kekka1Fuseiritsu = 0
        boatRaceWebInfo.kekkaInfo.kekka2Fuseiritsu = 0
        boatRaceWebInfo.kekkaInfo.kekka3Fuseiritsu = 0
        boatRaceWebInfo.kekkaInfo.kekka4Fuseiritsu = 0
        boatRaceWebInfo.kekkaInfo.kekka5Fuseiritsu = 0
        boatRaceWebInfo.kekkaInfo.kekka6Fuseiritsu = 0
        boatRaceWebInfo.kekkaInfo.kekka7Fuseiritsu = 0
        boatRaceWebInfo.kekkaInfo.kekka1Tokubarai = 0
        boatRaceWebInfo.kekkaInfo.kekka2Tokubarai = 0
        boatRaceWebInfo.kekkaInfo.kekka3Tokubarai = 0
        boatRaceWebInfo.kekkaInfo.kekka4Tokubarai = 0
        boatRaceWebInfo.kekkaInfo.kekka5Tokubarai = 0
        boatRaceWebInfo.kekkaInfo.kekka6Tokubarai = 0
        boatRaceWebInfo.kekkaInfo.kekka7Tokubarai = 0
        boatRaceWebInfo.kekkaInfo.henkan = ""
        boatRaceWebInfo.kekkaInfo.kimarite = ""
        boatRaceWebInfo.kekkaInfo.tenko = ""
        boatRaceWebInfo.kekkaInfo.hako = ""
        boatRaceWebInfo.kekkaInfo.kazamuki1 = ""
        boatRaceWebInfo.kekkaInfo.kazamuki2 = ""
        boatRaceWebInfo.kekkaInfo.fusoku = ""
        boatRaceWebInfo.kekkaInfo.kion = ""
        boatRaceWebInfo.kekkaInfo.suion = ""

        Try
            ' CInt normalizes the race number, so "01" and "1" both give rno=1. A non-numeric
            ' value throws here and, not being a timeout or HTTP error, is rethrown.
            Dim query = $"rno={CInt(pRaceNo).ToString()}&jcd={pKaijyoNo}&hd={pKaisaibi}"
            Dim urls = New String() {
        $"https://www.boatrace.jp/owpc/pc/race/racelist?{query}",
        $"https://www.boatrace.jp/owpc/pc/race/beforeinfo?{query}",
        $"https://www.boatrace.jp/owpc/pc/race/pcexpect?{query}",
        $"https://www.boatrace.jp/owpc/pc/race/raceresult?{query}",
        $"https://www.boatrace.jp/owpc/pc/race/oddstf?{query}",
        $"https://www.boatrace.jp/owpc/pc/race/odds2tf?{query}",
        $"https://www.boatrace.jp/owpc/pc/race/oddsk?{query}",
        $"https://www.boatrace.jp/owpc/pc/race/odds3t?{query}",
        $"https://www.boatrace.jp/owpc/pc/race/odds3f?{query}"
    }

            ' pageCodes(i) is the bit for urls(i), and pPages selects pages by these bits. The
            ' default 511 has the low nine bits set.
            Dim pageCodes = New Integer() {
        1,
        2,
        4,
        8,
        PAGE_ODDS_TF,
        32,
        PAGE_ODDS_K,
        PAGE_ODDS_3T,
        PAGE_ODDS_3F
    }

            'すべて非同期で取得を開始
            Dim tasks As Task(Of String)() = Enumerable _
        .Range(0, urls.Length) _
        .Select(Function(i)
                    ' Unselected pages complete at once with "", so WhenAll still yields one entry
                    ' per URL and the indexes stay aligned with urls. For example, pPages = 3
                    ' fetches only the race list and before-info pages.
                    If (pPages And pageCodes(i)) = 0 Then
                        Return Task.FromResult("")
                    End If
                    Return GetHtmlAsync(urls(i))
                End Function) _
        .ToArray()

            'すべてのタスクが終わるまで待機
            Dim htmlArr As String() = Await Task.WhenAll(tasks)

            'ページコードが取得済なら保存
            For i As Integer = 0 To htmlArr.Length - 1
                ' torePages records which pages actually returned content. With pPages = 3 and
                ' both fetches non-empty, bits 1 and 2 are ORed in, while skipped or blank pages
                ' add no bit.
                If htmlArr(i) IsNot Nothing AndAlso htmlArr(i).Trim() <> "" Then
                    boatRaceWebInfo.torePages = boatRaceWebInfo.torePages Or pageCodes(i)
                End If
            Next

            ' The parsers run in parallel, each reading one page string and writing into the same
            ' result. Pages 4 and 5 each feed two odds parsers, and a parser given "" receives the
            ' empty string for a page that was not selected.
            Dim parseTasks As New List(Of Task)
            parseTasks.Add(Task.Run(Sub() AnalyzeShussohyoHTML(htmlArr(0), boatRaceWebInfo)))
            parseTasks.Add(Task.Run(Sub() AnalyzeChokuzen1HTML(htmlArr(1), boatRaceWebInfo)))
            parseTasks.Add(Task.Run(Sub() AnalyzeComputerizedPredictionHTML(htmlArr(2), boatRaceWebInfo)))
            parseTasks.Add(Task.Run(Sub() AnalyzeKekkaHTML(htmlArr(3), boatRaceWebInfo)))
            parseTasks.Add(Task.Run(Sub() AnalyzeOdds1HTML(htmlArr(4), boatRaceWebInfo)))
            parseTasks.Add(Task.Run(Sub() AnalyzeOdds2HTML(htmlArr(4), boatRaceWebInfo)))
            parseTasks.Add(Task.Run(Sub() AnalyzeOdds3HTML(htmlArr(5), boatRaceWebInfo)))
            parseTasks.Add(Task.Run(Sub() AnalyzeOdds4HTML(htmlArr(5), boatRaceWebInfo)))
            parseTasks.Add(Task.Run(Sub() AnalyzeOdds5HTML(htmlArr(6), boatRaceWebInfo)))
            parseTasks.Add(Task.Run(Sub() AnalyzeOdds6HTML(htmlArr(7), boatRaceWebInfo)))
            parseTasks.Add(Task.Run(Sub() AnalyzeOdds7HTML(htmlArr(8), boatRaceWebInfo)))

            'すべてのタスクの終了を待つ
            Await Task.WhenAll(parseTasks)

        Catch tex As TaskCanceledException
            'タイムアウト発生時に例外を補足し、処理を続行
        Catch hex As HttpRequestException
            'HTTP リクエストエラー発生時に例外を補足し、処理を続行
        Catch oex As OperationCanceledException
            ' A timeout or HTTP failure from any fetch makes the first WhenAll throw before any
            ' parser starts. The structure then comes back with only the blank defaults. The catch
            ' order follows the same reason as in GetDeadLineAsync.
            Throw
        Catch ex As Exception
            Throw
        End Try

        ' The result holds data only from pages that were both selected in pPages and returned
        ' content.
        Return boatRaceWebInfo

    End Function

    ''' <summary>
    ''' 直前情報Web問合せ
    ''' </summary>
    ''' <param name="pKaisaibi">開催日</param>
    ''' <param name="pKaijyoNo">開催場所</param>
    ''' <param name="pRaceNo">レース番号</param>
    ''' <returns></returns>
    Public Async Function GetOriginalTenji(pKaisaibi As String, pKaijyoNo As String, pRaceNo As String) As Task(Of BoatRaceWebInfoStruct)

        ' Only the three display-run fields of each boat are explicitly blanked. The remaining
        ' fields keep what the Nothing start plus Initialize leaves in them.
        Dim tenjiInfo As BoatRaceWebInfoStruct = Nothing
        tenjiInfo.Initialize()

        For teiban As Integer = 1 To 6
            tenjiInfo.shussohyoInfo(teiban).tenjiShukai = ""
            tenjiInfo.shussohyoInfo(teiban).tenjiMawariashi = ""
            tenjiInfo.shussohyoInfo(teiban).tenjiChokusen = ""
        Next

        ' This fetch goes to a different site from the other methods. The race number again passes
        ' through CInt, but here outside the Try, so a non-numeric value throws straight to the
        ' caller.
        Dim url As String = "https://kyoteibiyori.com/race_shusso.php?place_no=" & pKaijyoNo & "&race_no=" & CInt(pRaceNo).ToString() & "&hiduke=" & pKaisaibi & "&slider=4"

        Try
            Dim html = Await GetHtmlAsync(url)
            Dim parser = New AngleSharp.Html.Parser.HtmlParser()
            Dim document = parser.ParseDocument(html)

            'オリジナル展示の表(一周・まわり足・直線の行、1～6号艇の値が順に並ぶ)
            For Each row As IElement In document.QuerySelectorAll("tr")
                ' A row qualifies only with at least seven children: cell 0 is the label and cells
                ' 1 to 6 are boats 1 to 6. Extra cells are ignored, and rows with other labels
                ' change nothing.
                Dim cells = row.Children
                If cells.Length < 7 Then Continue For
                For teiban As Integer = 1 To 6
                    Dim value As String = cells(teiban).TextContent.Trim()
                    ' A later row with the same label overwrites values taken from an earlier one.
                    Select Case cells(0).TextContent.Trim()
                        Case "一周" : tenjiInfo.shussohyoInfo(teiban).tenjiShukai = value
                        ' Both spellings of the turning label map to the same field.
                        Case "まわり足", "回り足" : tenjiInfo.shussohyoInfo(teiban).tenjiMawariashi = value
                        Case "直線" : tenjiInfo.shussohyoInfo(teiban).tenjiChokusen = value
                    End Select
                Next
            Next

        Catch tex As TaskCanceledException
            'タイムアウト発生時に例外を補足し、処理を続行
        Catch hex As HttpRequestException
            'HTTP リクエストエラー発生時に例外を補足し、処理を続行
        Catch oex As OperationCanceledException
            ' After a swallowed timeout or HTTP error, the three fields for every boat stay "".
            Throw
        Catch ex As Exception
            Throw
        End Try

        Return tenjiInfo
    End Function

End Class
