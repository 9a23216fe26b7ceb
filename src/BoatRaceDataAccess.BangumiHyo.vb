' Downloads one day's race program as an LZH archive, extracts it into the user's application-data
' folder, and parses the Shift-JIS text inside with regular expressions into an array of per-venue
' structures. The async method reports progress through the optional IProgress at each stage and
' awaits a short delay after each report. If the download or the extraction yields no file, it
' shows a topmost message box and returns an empty array instead of throwing. Parsing works in
' three levels: the block between STARTB and FINALB, each venue block between NNBBGN and NNBEND,
' then each race with six fixed-width boat lines.
Option Explicit On

Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Microsoft.VisualBasic

Partial Public Class BoatRaceDataAccess
    Implements IDisposable

    ''' <summary>
    ''' 非同期版 番組表の取得
    ''' </summary>
    Public Async Function GetBangumiHyoAsync(ByVal pKaisaibi As String,
                                         Optional pProgress As IProgress(Of Kcommon.ProgressInfo) = Nothing) As Task(Of BangumiHyoStruct())

        ' Starting from an empty array means every early return hands callers a zero-length array,
        ' never Nothing.
        Dim hyoData() As BangumiHyoStruct = Array.Empty(Of BangumiHyoStruct)()

        Try
            '作業用ディレクトリ取得
            Dim workDir As String
            ' Both the downloaded archive and the extracted text go here, and their names depend
            ' only on the date, so calls for the same date use the same paths.
            workDir = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData

            '番組表が入ったLZHファイルのURL作成 (日付:yyyymmdd）
            Dim dtKaisaibi As Date = CDate(Mid(pKaisaibi, 1, 4) & "/" & Mid(pKaisaibi, 5, 2) & "/" & Mid(pKaisaibi, 7, 2))

            ' pKaisaibi must be yyyymmdd; if CDate cannot parse the rebuilt yyyy/mm/dd string, the
            ' exception falls to the generic handler below and is rethrown.
            Dim kaisaiNen As String = Format(dtKaisaibi, "yyyy")
            Dim Mm As String = Format(dtKaisaibi, "MM")
            Dim Dd As String = Format(dtKaisaibi, "dd")

            Dim bangumiHyoUrl As String
            ' The folder is year plus month (yyyymm), and the file name is "b" plus two-digit
            ' year, month and day, so yyyymmdd gives .../yyyymm/byymmdd.lzh.
            bangumiHyoUrl = "https://www1.mbrace.or.jp/od2/B/" & kaisaiNen & Mm & "/" & "b" & Mid(kaisaiNen, 3, 2) & Mm & Dd & ".lzh"

            '番組表LZHのダウンロード先フルパス
            Dim lzhFilePath As String = workDir & "\b" & Mid(kaisaiNen, 3, 2) & Mm & Dd & ".lzh"

            ' The first string of ProgressInfo carries the status text; the second is left empty
            ' at every stage.
            pProgress?.Report(New Kcommon.ProgressInfo(New String() {Mid(pKaisaibi, 1, 4) & "年" & Mid(pKaisaibi, 5, 2) & "月" & Mid(pKaisaibi, 7, 2) & "日の番組表取得中・・・", ""}))

            '画面更新
            Await Task.Delay(50)

            '番組表のダウンロード
            Await DownloadFileAsync(bangumiHyoUrl, lzhFilePath)

            ''ダウンロード出来ていればファイルが存在する
            If Not My.Computer.FileSystem.FileExists(lzhFilePath) Then
                ' Clears the status text so the progress display is blank while the message box is
                ' up.
                pProgress?.Report(New Kcommon.ProgressInfo(New String() {"", ""}))

                '画面更新
                Await Task.Delay(50)

                ' A missing archive is treated as "not yet published or network error", so the
                ' user is told to retry later and the method returns normally.
                TopMostBox.Show(Mid(pKaisaibi, 1, 4) & "年" & Mid(pKaisaibi, 5, 2) & "月" & Mid(pKaisaibi, 7, 2) & "日の番組表が取得できませんでした。" & vbCrLf &
                                "番組表がまだ公開されていないか、通信エラーの可能性があります。" & vbCrLf &
                                "しばらく経ってから再度実行してください。",
                                Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)

                ' The empty array declared at the start is returned here, so no venues are
                ' reported.
                Return hyoData
            End If

            pProgress?.Report(New Kcommon.ProgressInfo(New String() {"番組表データを解凍しています・・・", ""}))

            '画面更新
            Await Task.Delay(50)

            ' The text expected from extraction uses an uppercase B and a .TXT extension, unlike
            ' the archive name.
            unlha.LhaExtractArchive(lzhFilePath, workDir)

            '解凍して展開されたファイルのフルパス
            Dim hyoFilePath As String
            hyoFilePath = workDir & "\B" & Mid(kaisaiNen, 3, 2) & Mm & Dd & ".TXT"

            '解凍後、中身のテキストファイル
            If Not My.Computer.FileSystem.FileExists(hyoFilePath) Then
                ' Extraction produced no text file, so an error box is shown and the empty array
                ' is returned.
                TopMostBox.Show("解凍ファイルが存在しません", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)

                Return hyoData
            End If

            pProgress?.Report(New Kcommon.ProgressInfo(New String() {"番組表データを解析しています・・・", ""}))

            '画面更新
            Await Task.Delay(50)

            Dim hyoFile As String

            ' All later byte offsets count Shift-JIS bytes, in which each full-width character
            ' takes two bytes.
            Using sr As New System.IO.StreamReader(hyoFilePath, System.Text.Encoding.GetEncoding("Shift-JIS"))
                hyoFile = sr.ReadToEnd()
            End Using

            Dim reDate As Regex
            Dim reJyou As Regex

            Dim matDate As Match
            Dim matJyou As MatchCollection

            '１：日付データ (First)
            reDate = New Regex("STARTB(?<data>(.|\n)*?)FINALB", RegexOptions.IgnoreCase)
            ' Without Singleline the dot skips newlines, hence (.|\n); the lazy quantifier stops
            ' at the first FINALB, so only the first STARTB..FINALB block is used.
            matDate = reDate.Match(hyoFile)

            '２：会場情報
            reJyou = New Regex("(?<kaijyoNo>\d\d)BBGN" &
                        "(?<data>(.|\n)*?)" &
                        "\d\dBEND", RegexOptions.IgnoreCase)

            '３－１：ヘッダー情報
            Dim BangumiHyoHead As String
            ' The title is the line two below the banner, nichime is whatever sits between 第 and 日
            ' two lines further on, and the disclaimer line must follow; a venue block that does
            ' not match keeps only kaijyoNo and its Initialize defaults.
            BangumiHyoHead = ".*?＊＊＊　番組表　＊＊＊\r\n" &
                                "\r\n" &
                                "(?<title>.*?)\r\n" &
                                "\r\n" &
                                ".*?第(?<nichime>.*?)日.*?\r\n" &
                                "\r\n" &
                                ".*?－内容については主催者発行のものと照合して下さい－"

            Dim matDetail As Match

            ' With no STARTB block, hyoData stays empty, but the two files are still deleted
            ' below.
            If matDate.Success Then

                '会場数カウント
                matJyou = reJyou.Matches(matDate.Groups.Item("data").Value)

                '競艇場データ
                Dim dr As New BoatRaceInfo
                Dim zenkaijyoCount As Integer

                '全会場数＋１の配列を生成する
                ReDim hyoData(matJyou.Count)

                ' The array holds venue count plus one elements and the counter is incremented
                ' before use, so venues fill indexes 1..Count and index 0 stays blank; three venue
                ' blocks give a length of 4 with elements 1 to 3 filled.
                zenkaijyoCount = 0

                For Each matJyo As Match In matJyou
                    '会場数カウントアップ
                    zenkaijyoCount += 1

                    '会場コード
                    hyoData(zenkaijyoCount).kaijyoNo = matJyo.Groups.Item("kaijyoNo").Value

                    '会場データ(第○日　○○日目）設定
                    hyoData(zenkaijyoCount).Initialize()

                    Dim reHead As New Regex(BangumiHyoHead, RegexOptions.IgnoreCase)

                    Dim matHead As Match = reHead.Match(matJyo.Groups.Item("data").Value)

                    If matHead.Success Then

                        ' The title line is turned into Shift-JIS bytes and 50 bytes starting at
                        ' 11 are taken, trimmed.
                        hyoData(zenkaijyoCount).title = Trim(TypeChangeCom.byte2str(System.Text.Encoding.GetEncoding("shift-jis").GetBytes(matHead.Groups("title").Value), 11, 50))

                        '第○日部分を全角→半角変換してセット
                        hyoData(zenkaijyoCount).nichime = StrConv(Trim(matHead.Groups("nichime").Value), vbNarrow)

                        'グレード（ＳＧ、Ｇ１～Ｇ３、一般）
                        Dim grade As String = hyoData(zenkaijyoCount).title
                        ' ＳＧ is tested first, then G3, G2 and G1 spellings, in that order, because
                        ' "ＧⅠ" is contained in "ＧⅠⅠ" and "ＧⅠⅠⅠ" (and "ＧＩ" in "ＧＩＩ"); codes are SG
                        ' "1", G1 "2", G2 "3", G3 "4", anything else "0".
                        If InStr(1, grade, "ＳＧ", CompareMethod.Text) <> 0 Then
                            hyoData(zenkaijyoCount).grade = "1"
                        ElseIf InStr(1, grade, "Ｇ３", CompareMethod.Text) <> 0 OrElse
                                InStr(1, grade, "ＧⅢ", CompareMethod.Text) <> 0 OrElse
                                InStr(1, grade, "ＧⅠⅠⅠ", CompareMethod.Text) <> 0 OrElse
                                InStr(1, grade, "ＧＩＩＩ", CompareMethod.Text) <> 0 Then
                            hyoData(zenkaijyoCount).grade = "4"
                        ElseIf InStr(1, grade, "Ｇ２", CompareMethod.Text) <> 0 OrElse
                                InStr(1, grade, "ＧⅡ", CompareMethod.Text) <> 0 OrElse
                                InStr(1, grade, "ＧⅠⅠ", CompareMethod.Text) <> 0 OrElse
                                InStr(1, grade, "ＧＩＩ", CompareMethod.Text) <> 0 Then
                            hyoData(zenkaijyoCount).grade = "3"
                        ElseIf InStr(1, grade, "Ｇ１", CompareMethod.Text) <> 0 OrElse
                                InStr(1, grade, "ＧⅠ", CompareMethod.Text) <> 0 OrElse
                                InStr(1, grade, "ＧＩ", CompareMethod.Text) <> 0 Then
                            hyoData(zenkaijyoCount).grade = "2"
                        Else
                            hyoData(zenkaijyoCount).grade = "0"
                        End If

                        ' Defaults to "0"; any single race of the venue that qualifies below sets
                        ' it to "1".
                        hyoData(zenkaijyoCount).saishubiFlg = "0"

                        Dim reShiteiStr As String
                        Dim reShitei As Regex
                        Dim matShitei As MatchCollection
                        Dim matDetailCount As Integer

                        '３－２：レース情報
                        reShiteiStr = "\r\n(?<raceNo>.*?)Ｒ  (?<raceName>.*?)電話投票締切予定(?<deadLine>.*?)\r\n(.*?)\r\n(.*?)\r\n(.*?)\r\n(.*?)\r\n(?<tei1>.*?)\r\n(?<tei2>.*?)\r\n(?<tei3>.*?)\r\n(?<tei4>.*?)\r\n(?<tei5>.*?)\r\n(?<tei6>.*?)\r\n"
                        ' A race starts at the line holding the number before a full-width Ｒ and
                        ' two spaces; the name runs up to 電話投票締切予定 and the deadline to the line
                        ' end, then four lines are skipped and the next six lines are captured as
                        ' tei1 to tei6.
                        reShitei = New Regex(reShiteiStr, RegexOptions.IgnoreCase)

                        '全レース情報のうち、レース名が優勝を含んていれば優勝戦と判断する
                        matShitei = reShitei.Matches(matJyo.Groups.Item("data").Value)


                        Dim raceNo As String
                        Dim raceName As String
                        Dim denwaShimekiri As String

                        Dim shinnyuHoho As String

                        If matShitei.Count <> 0 Then
                            matDetailCount = 0
                            For Each matDetail In matShitei

                                ' Races are stored from index 1, like venues.
                                matDetailCount += 1

                                'レース番号
                                raceNo = Trim(StrConv(matDetail.Groups.Item("raceNo").Value, vbNarrow)).PadLeft(2, "0")
                                'レース名称
                                raceName = matDetail.Groups.Item("raceName").Value

                                ' Only the first 12 bytes of the race name are kept, with
                                ' full-width and half-width spaces removed.
                                Dim raceNameByte() As Byte = System.Text.Encoding.GetEncoding("shift-jis").GetBytes(matDetail.Groups.Item("raceName").Value)
                                Dim raceNameStr As String = TypeChangeCom.byte2str(raceNameByte, 1, 12).Replace("　", "").Replace(" ", "")

                                ' "優勝" without "準" marks the final, so a semifinal such as 準優勝戦
                                ' does not set the flag.
                                If InStr(raceNameStr, "優勝", CompareMethod.Binary) <> 0 AndAlso InStr(raceNameStr, "準", CompareMethod.Binary) = 0 Then
                                    hyoData(zenkaijyoCount).saishubiFlg = "1"
                                End If

                                ' Unlike the flag above, this searches the full untrimmed race
                                ' name, not the 12-byte cut.
                                If InStr(raceName, "進入固定", CompareMethod.Binary) <> 0 Then
                                    shinnyuHoho = "1"
                                Else
                                    shinnyuHoho = "0"
                                End If


                                '締切時間byte
                                Dim deadLineByte() As Byte = System.Text.Encoding.GetEncoding("shift-jis").GetBytes(matDetail.Groups.Item("deadLine").Value)
                                ' Bytes 1 to 4 and 7 to 10 are joined after narrowing. Bytes 5 and
                                ' 6 are dropped.
                                Dim shimekiriHour As String = TypeChangeCom.byte2str(deadLineByte, 1, 4)
                                Dim shimekiriMinute As String = TypeChangeCom.byte2str(deadLineByte, 7, 4)
                                '締切時間
                                denwaShimekiri = StrConv(shimekiriHour, vbNarrow) & StrConv(shimekiriMinute, vbNarrow)

                                ' The race fields are written into the array element itself, so
                                ' the values persist in hyoData.
                                hyoData(zenkaijyoCount).raceInfo(matDetailCount).raceNo = raceNo
                                hyoData(zenkaijyoCount).raceInfo(matDetailCount).raceName = raceNameStr
                                hyoData(zenkaijyoCount).raceInfo(matDetailCount).denwaShimekiri = denwaShimekiri
                                hyoData(zenkaijyoCount).raceInfo(matDetailCount).shinnyuHoho = shinnyuHoho

                                Dim teiCount As Integer

                                '艇番別情報
                                hyoData(zenkaijyoCount).raceInfo(matDetailCount).Initialize()
                                ' Each boat line is a fixed-width Shift-JIS record read by start
                                ' and length: boat number 1 byte, registration number 5 from 2,
                                ' name 8 from 7, then age, branch, weight, class and the rate
                                ' fields converted by byte2Dec.
                                For teiCount = 1 To 6
                                    '艇番別byte
                                    Dim teibanByte() As Byte = System.Text.Encoding.GetEncoding("shift-jis").GetBytes(matDetail.Groups.Item("tei" & teiCount.ToString).Value)

                                    ' With on an array element of a structure works on that
                                    ' element in place, so every assignment inside lands in
                                    ' hyoData.
                                    With hyoData(zenkaijyoCount).raceInfo(matDetailCount).shussoHyo(teiCount)
                                        '艇番
                                        .teiban = TypeChangeCom.byte2str(teibanByte, 1, 1)
                                        '登録番号
                                        .torokuBango = Trim(TypeChangeCom.byte2str(teibanByte, 2, 5))
                                        '選手名
                                        .senshuMei = TypeChangeCom.byte2str(teibanByte, 7, 8)
                                        '年令
                                        .nenrei = TypeChangeCom.byte2str(teibanByte, 15, 2)
                                        '支部
                                        .shibu = TypeChangeCom.byte2str(teibanByte, 17, 4)
                                        '体重
                                        .taijyu = TypeChangeCom.byte2str(teibanByte, 21, 2)
                                        '級別
                                        .kyubetsu = TypeChangeCom.byte2str(teibanByte, 23, 2)
                                        '全国勝率
                                        .zenkokuShoritsu = TypeChangeCom.byte2Dec(teibanByte, 25, 5)
                                        '全国複勝率
                                        .zenkoku2ritsu = TypeChangeCom.byte2Dec(teibanByte, 30, 6)
                                        '当地勝率
                                        .tochiShoritsu = TypeChangeCom.byte2Dec(teibanByte, 36, 5)
                                        '当地複勝率
                                        .tochi2ritsu = TypeChangeCom.byte2Dec(teibanByte, 41, 6)
                                        'モーター№
                                        .motorbango = Trim(TypeChangeCom.byte2str(teibanByte, 47, 3))
                                        'モーター複勝率
                                        .motor2ritsu = TypeChangeCom.byte2Dec(teibanByte, 50, 6)
                                        'ボート№
                                        .boatbango = Trim(TypeChangeCom.byte2str(teibanByte, 56, 3))
                                        'ボート複勝率
                                        .boat2ritsu = TypeChangeCom.byte2Dec(teibanByte, 59, 6)

                                        '各勝率の初期化
                                        .Initialize()

                                        Dim seisekiCount As Integer

                                        '各成績(とりあえず6つ)
                                        For seisekiCount = 1 To 6
                                            ' Each past result takes two bytes starting at 66:
                                            ' result k reads bytes 66+2(k-1) and the next one, so
                                            ' k=3 reads 70 and 71, and k=6 ends at 77, just before
                                            ' hayami at 78.
                                            .seiseki(seisekiCount, 1) = TypeChangeCom.byte2str(teibanByte, 66 + (seisekiCount - 1) * 2, 1)
                                            .seiseki(seisekiCount, 2) = TypeChangeCom.byte2str(teibanByte, 66 + (seisekiCount - 1) * 2 + 1, 1)
                                        Next

                                        '早見
                                        .hayami = TypeChangeCom.byte2str(teibanByte, 78, 2)

                                    End With
                                Next

                            Next

                        End If

                    End If

                Next

            End If

            '解凍して展開されたファイル
            My.Computer.FileSystem.DeleteFile(hyoFilePath)

            'ダウンロードしたlzh
            My.Computer.FileSystem.DeleteFile(lzhFilePath)

        Catch ex As OperationCanceledException
            ' Cancellation propagates unchanged instead of being turned into an empty result.
            Throw
        Catch ex As Exception
            ' Only an exception whose message is exactly this text is turned into an empty array;
            ' every other one is rethrown.
            If ex.Message = "ファイルが見つかりません" Then
                Return Array.Empty(Of BangumiHyoStruct)()
            End If
            Throw
        End Try

        ' When parsing succeeded, the array still has the blank element 0 in front of the venues.
        Return hyoData

    End Function


End Class
