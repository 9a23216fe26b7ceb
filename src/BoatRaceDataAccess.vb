' Turns HTML pages from a boat race site into fields of a BoatRaceWebInfoStruct that the caller
' passes ByRef. AnalyzeChokuzen1HTML fills each boat's exhibition data and part changes in
' shussohyoInfo, indexed directly by boat number 1–6, and fills the weather and wind fields of
' chokuzenInfo. The three odds parsers follow one pattern: detect a cancelled or empty page,
' record an odds time, find the table that follows a labelled heading, encode each odds cell as a
' fixed-width field, and flag whether any odds are on sale. Odds encoding relies on the limits and
' placeholder strings from the shared BoatRaceInfo instance. Each method rethrows every exception,
' so writes made before a failure stay in the caller's struct.
Option Strict Off
Option Explicit On
Imports Kcommon
Imports Microsoft.Web.WebView2.WinForms
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports WebDriverManager
Imports OpenQA.Selenium.DevTools
Imports WebDriverManager.DriverConfigs.Impl
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Runtime.Remoting.Channels
Imports System.Net.Http
Imports System.Security.AccessControl
Imports AngleSharp
Imports AngleSharp.Dom
Imports AngleSharp.Html.Parser

Partial Class BoatRaceDataAccess

#Region "起動時関連処理"

    ''' <summary>
    ''' Used only to convert the adjustment-weight text to a decimal in AnalyzeChokuzen1HTML.
    ''' </summary>
    Private TypeChangeCom As New TypeChangeCom
    ''' <summary>
    ''' Supplies the odds ceiling, the field width and the over-ceiling and non-numeric placeholders
    ''' that all three odds parsers append.
    ''' </summary>
    Private BoatRaceInfo As New BoatRaceInfo

    Public Const PAGE_ODDS_TF As Integer = 16

#End Region

#Region "直前情報・展示解析処理"

    ''' <summary>
    ''' 直前情報・展示HTMLファイルの解析
    ''' </summary>
    Public Sub AnalyzeChokuzen1HTML(ByVal pHtmlText As String, ByRef pBoatRaceWebInfo As BoatRaceWebInfoStruct)
        ' Loop counter for the pass over boats 1 to 6 that fills in missing course entries.
        Dim i As Integer

        Try
            ' A page with no data returns at once and leaves the struct unchanged.
            If pHtmlText.Contains("データはありません") Then
                Exit Sub
            End If

            Dim Parser As HtmlParser = New HtmlParser()
            Dim Doc As IDocument = Parser.ParseDocument(pHtmlText)

            '■部品交換情報解析
            'まず全レーサー分の部品交換を解析する（レーサー画像出力のあと、部品交換をチェックするため）
            For Each table As IElement In Doc.QuerySelectorAll("table.is-w748 tbody.is-fs12")
                ' Each matching table body holds one boat, and the first cell of its first row is
                ' the boat number.
                Dim rows = table.QuerySelectorAll("tr")
                If rows.Length = 0 Then Continue For

                ' A missing cell yields Nothing through the null-conditional chain, and
                ' IsNumeric(Nothing) is False, so such a body is skipped.
                Dim cellText = rows(0).QuerySelector("td")?.TextContent?.Trim()
                If Not IsNumeric(cellText) Then Continue For
                ' Used directly as the shussohyoInfo index, so a number outside the array's bounds
                ' throws, and the outer Catch rethrows it.
                Dim iTeiban = CInt(cellText)

                Dim tds = rows(0).QuerySelectorAll("td")

                '展示関連
                pBoatRaceWebInfo.shussohyoInfo(iTeiban).tenjiTime = tds.ElementAtOrDefault(4)?.TextContent?.Replace("&nbsp;", "")?.Trim()
                ' ElementAtOrDefault gives Nothing for a missing column, so the field becomes
                ' Nothing instead of throwing; Trim also removes decoded non-breaking spaces.
                pBoatRaceWebInfo.shussohyoInfo(iTeiban).tilt = tds.ElementAtOrDefault(5)?.TextContent?.Replace("&nbsp;", "")?.Trim()
                pBoatRaceWebInfo.shussohyoInfo(iTeiban).propeller = tds.ElementAtOrDefault(6)?.TextContent?.Replace("&nbsp;", "")?.Trim()

                'チルト・プロペラの下の調整重量
                If rows.Length >= 3 Then
                    ' The adjustment weight sits in the third row, in a cell spanning two rows;
                    ' with fewer rows or no such cell, choseiJyuryo is left as it was.
                    Dim tdChoseiJyuryo = rows(2).QuerySelector("td[rowspan='2']") ' 次の行にマージされている
                    If tdChoseiJyuryo IsNot Nothing Then
                        pBoatRaceWebInfo.shussohyoInfo(iTeiban).choseiJyuryo = TypeChangeCom.str2Dec(tdChoseiJyuryo.TextContent.Replace("&nbsp;", "").Trim())
                    End If
                End If

                '部品交換情報（リストなので複数個ある場合は、１つごとにul liになっているはず）
                For Each li In table.QuerySelectorAll("ul li span")
                    ' Parts are joined with "、", for example two items give "A、B". The text is
                    ' appended to the existing value, so parsing the same page twice into one
                    ' struct repeats the list.
                    If pBoatRaceWebInfo.shussohyoInfo(iTeiban).buhinkokan <> "" Then pBoatRaceWebInfo.shussohyoInfo(iTeiban).buhinkokan += "、"
                    pBoatRaceWebInfo.shussohyoInfo(iTeiban).buhinkokan += li.TextContent.Trim()
                Next
            Next

            '■進入解析
            Dim tenjiCount = 0
            ' Becomes True only if at least one boat image exists; this decides whether the "K"
            ' fill-in below runs.
            Dim existShinnyu As Boolean = False
            ' Images appear in entry order, so tenjiCount is the course position. For example, if
            ' the third image carries number 5, shussohyoInfo(5).tenjiShinnyu becomes "3".
            For Each boatImage As IElement In Doc.QuerySelectorAll("div.table1_boatImage1")
                tenjiCount += 1
                existShinnyu = True
                Dim strTeiban = boatImage.QuerySelector("span.table1_boatImage1Number")?.TextContent?.Trim()
                Dim strTenjiTime = boatImage.QuerySelector("span.table1_boatImage1Time")?.TextContent?.Trim()

                '画像で判別している枠番をそのまま登録
                If (IsNumeric(strTeiban)) Then
                    Dim iTeiban = CInt(strTeiban)
                    pBoatRaceWebInfo.shussohyoInfo(iTeiban).tenjiShinnyu = tenjiCount.ToString()
                    pBoatRaceWebInfo.shussohyoInfo(iTeiban).tenjiStart = strTenjiTime

                End If
            Next

            '6艇目が取れない場合、欠場していて、情報が取れないので、暫定的に「K」をセットする
            If existShinnyu Then
                ' Runs only when some entry was found, so a page without images leaves every
                ' tenjiShinnyu blank instead of setting "K" for all six boats. The = "" test is
                ' also True for Nothing under VB string comparison.
                For i = 1 To 6
                    If pBoatRaceWebInfo.shussohyoInfo(i).tenjiShinnyu = "" Then
                        pBoatRaceWebInfo.shussohyoInfo(i).tenjiShinnyu = "K"
                    End If
                Next
            End If

            ' Without the weather block, every chokuzenInfo field keeps its previous value.
            Dim weatherArea = Doc.QuerySelector("div.weather1_body")
            If weatherArea IsNot Nothing Then

                '気温～波高
                pBoatRaceWebInfo.chokuzenInfo.kion = weatherArea.QuerySelector("span.weather1_bodyUnitLabelTitle:contains('気温')")?.ParentElement?.QuerySelector("span.weather1_bodyUnitLabelData")?.TextContent?.Trim()
                ' Each value is found by its title span's text, then read from the data span under
                ' the same parent; a missing label yields Nothing.
                pBoatRaceWebInfo.chokuzenInfo.fusoku = weatherArea.QuerySelector("span.weather1_bodyUnitLabelTitle:contains('風速')")?.ParentElement?.QuerySelector("span.weather1_bodyUnitLabelData")?.TextContent?.Trim()
                pBoatRaceWebInfo.chokuzenInfo.suion = weatherArea.QuerySelector("span.weather1_bodyUnitLabelTitle:contains('水温')")?.ParentElement?.QuerySelector("span.weather1_bodyUnitLabelData")?.TextContent?.Trim()
                pBoatRaceWebInfo.chokuzenInfo.hako = weatherArea.QuerySelector("span.weather1_bodyUnitLabelTitle:contains('波高')")?.ParentElement?.QuerySelector("span.weather1_bodyUnitLabelData")?.TextContent?.Trim()

                '風向・風速
                '
                '<div class="weather1_bodyUnit is-direction">
                '        <span class="weather1_bodyUnitLabelTitle">風向</span>
                '        <span class="weather1_bodyUnitLabelData">
                '            <p class="weather1_bodyUnitImage is-direction10"></p>
                '        </span>
                '</div>
                '<div class="weather1_bodyUnit is-windDirection">
                '    <span class="weather1_bodyUnitLabelTitle">風速</span>
                '    <span class="weather1_bodyUnitLabelData">
                '        <p style="background-color: #BABABA;" class="weather1_bodyUnitImage is-wind13"></p>
                '        <span>2<span class="is-label1">m</span>
                '    </span>
                '</div>
                Dim classDirection = weatherArea.QuerySelector("div.is-direction p")?.ClassName
                ' The direction image and the wind image both encode a number 1–16 as the suffix
                ' of their class attribute, as in the markup sample above.
                Dim classWindDirection = weatherArea.QuerySelector("div.is-windDirection p")?.ClassName

                Dim gAngle, gWind As Integer
                ' The exact prefix is stripped before parsing, so an extra class or a different
                ' class order makes TryParse fail, and both wind fields are then left unchanged.
                If Integer.TryParse(classDirection?.Replace("weather1_bodyUnitImage is-direction", ""), gAngle) AndAlso
                   Integer.TryParse(classWindDirection?.Replace("weather1_bodyUnitImage is-wind", ""), gWind) Then

                    ' システム出力と逆回りのため計算で補正
                    Dim rel As Integer = 17 - gAngle  ' 17 は 1〜16 を反転させるための基準
                    ' Rotates gWind by the inverted gAngle. With the sample gAngle=10 and
                    ' gWind=13: rel=7, (13+7-1) Mod 16 = 3, plus 1 gives 4, which is "西南西". A
                    ' result outside 1–16 can occur only when gAngle is outside 1–16 (Mod can go
                    ' negative); it matches no case and leaves kazamuki1 unchanged.
                    Dim gAngleCorrected As Integer = If(rel = 16, gWind, ((gWind + rel - 1) Mod 16) + 1)

                    ' 風向名称を取得
                    Select Case gAngleCorrected
                        ' The indices step one compass point at a time from 南 through west, north
                        ' and east.
                        Case 1 : pBoatRaceWebInfo.chokuzenInfo.kazamuki1 = "南"
                        Case 2 : pBoatRaceWebInfo.chokuzenInfo.kazamuki1 = "南南西"
                        Case 3 : pBoatRaceWebInfo.chokuzenInfo.kazamuki1 = "南西"
                        Case 4 : pBoatRaceWebInfo.chokuzenInfo.kazamuki1 = "西南西"
                        Case 5 : pBoatRaceWebInfo.chokuzenInfo.kazamuki1 = "西"
                        Case 6 : pBoatRaceWebInfo.chokuzenInfo.kazamuki1 = "西北西"
                        Case 7 : pBoatRaceWebInfo.chokuzenInfo.kazamuki1 = "北西"
                        Case 8 : pBoatRaceWebInfo.chokuzenInfo.kazamuki1 = "北北西"
                        Case 9 : pBoatRaceWebInfo.chokuzenInfo.kazamuki1 = "北"
                        Case 10 : pBoatRaceWebInfo.chokuzenInfo.kazamuki1 = "北北東"
                        Case 11 : pBoatRaceWebInfo.chokuzenInfo.kazamuki1 = "北東"
                        Case 12 : pBoatRaceWebInfo.chokuzenInfo.kazamuki1 = "東北東"
                        Case 13 : pBoatRaceWebInfo.chokuzenInfo.kazamuki1 = "東"
                        Case 14 : pBoatRaceWebInfo.chokuzenInfo.kazamuki1 = "東南東"
                        Case 15 : pBoatRaceWebInfo.chokuzenInfo.kazamuki1 = "東南"
                        Case 16 : pBoatRaceWebInfo.chokuzenInfo.kazamuki1 = "南南東"
                    End Select

                    ' 風向状況（追い風など）
                    Select Case gWind
                        ' Value 17 means no wind; this clears the kazamuki1 set just above, so
                        ' these two Select blocks must stay in this order.
                        Case 17
                            pBoatRaceWebInfo.chokuzenInfo.kazamuki2 = "無風"
                            pBoatRaceWebInfo.chokuzenInfo.kazamuki1 = ""
                        ' The wind category comes from the raw gWind alone, not the corrected
                        ' angle. Any value not listed here leaves kazamuki2 unchanged.
                        Case 3 To 7
                            pBoatRaceWebInfo.chokuzenInfo.kazamuki2 = "追い風"
                        Case 8 To 10
                            pBoatRaceWebInfo.chokuzenInfo.kazamuki2 = "左横風"
                        Case 11 To 15
                            pBoatRaceWebInfo.chokuzenInfo.kazamuki2 = "向い風"
                        Case 16, 1, 2
                            pBoatRaceWebInfo.chokuzenInfo.kazamuki2 = "右横風"
                    End Select
                End If
            End If

        Catch ex As OperationCanceledException
            ' Cancellation and every other exception are rethrown unchanged; because the struct is
            ' ByRef, any fields already written stay visible to the caller.
            Throw

        Catch ex As Exception
            Throw
        End Try

    End Sub

#End Region

#Region "オッズ解析処理"

    ''' <summary>
    '''  オッズAPIデータの解析　単勝
    ''' </summary>
    Private Sub AnalyzeOdds1HTML(ByVal pHtmlText As String, ByRef pBoatRaceWebInfo As BoatRaceWebInfoStruct)

        Dim Parser As HtmlParser
        Dim Doc As IDocument

        Try

            ' Cancellation is tested before "no data", so a page with both texts counts as
            ' cancelled; odds fields are left untouched in that case.
            If InStr(pHtmlText, "該当レースは中止になりました") <> 0 Then
                pBoatRaceWebInfo.chushiFlg = 1
                Exit Sub
            End If
            If InStr(pHtmlText, "データはありません") <> 0 Then
                Exit Sub
            End If

            Parser = New HtmlParser()
            Doc = Parser.ParseDocument(pHtmlText)

            '時間の情報は、公式サイトと同じ
            Dim timeArea = Doc.QuerySelector("p.tab4_time")
            ' Final odds at the deadline are marked with the sentinel "9999". Otherwise the first
            ' H:MM in the refresh text is padded to HHMM, for example "9:05" becomes "0905". If
            ' neither is found, odds1Time is not changed.
            If timeArea?.TextContent?.Contains("締切時オッズ") = True Then
                pBoatRaceWebInfo.oddsInfo.odds1Time = "9999"
            Else
                Dim updatedElm = Doc.QuerySelector("p.tab4_refreshText")
                If updatedElm IsNot Nothing Then
                    Dim m = Regex.Match(updatedElm.TextContent, "(?<hh>\d{1,2}):(?<mm>\d{1,2})")
                    If m.Success Then
                        pBoatRaceWebInfo.oddsInfo.odds1Time = m.Groups("hh").Value.PadLeft(2, "0"c) & m.Groups("mm").Value.PadLeft(2, "0"c)
                    End If
                End If
            End If

            ' Only a div with class table1 that follows a matching heading as a sibling is
            ' accepted. Exit Do leaves only the sibling search, so a later heading with the same
            ' label overwrites targetArea.
            Dim targetArea As IElement = Nothing

            For Each boxArea As IElement In Doc.QuerySelectorAll("div.title7")
                Dim label = boxArea.QuerySelector("span.title7_mainLabel")
                If label IsNot Nothing AndAlso label.TextContent.Trim() = "単勝オッズ" Then
                    ' 次の兄弟要素を順に探す
                    Dim sibling = boxArea.NextElementSibling
                    Do While sibling IsNot Nothing
                        ' HTML element TagName is uppercase in the DOM, so the comparison uses
                        ' "DIV".
                        If sibling.TagName = "DIV" AndAlso sibling.ClassList.Contains("table1") Then
                            targetArea = sibling
                            Exit Do
                        End If
                        sibling = sibling.NextElementSibling
                    Loop
                End If
            Next

            ' Collects one fixed-width field per odds cell.
            Dim sb As New StringBuilder("")
            '出力に必要なところをググっといってきたら、残りのデータは捨てる仕様
            If targetArea IsNot Nothing Then
                ' Identity order: cell i is boat i+1.
                Dim dataMap() As Integer = {0, 1, 2, 3, 4, 5} '単勝オッズは一号艇から

                Dim odds = targetArea.QuerySelectorAll("table tbody td.oddsPoint")
                For i As Integer = 0 To dataMap.Length - 1
                    ' A missing cell is skipped, not padded, so the string gets shorter and later
                    ' boats shift to earlier positions.
                    If dataMap(i) < odds.Length Then
                        Dim oddsStr = odds(dataMap(i)).TextContent.Trim()
                        '下１ケタになるからそう設定
                        Dim oddsparts = Split(oddsStr, "-")
                        If IsNumeric(oddsparts(0)) Then
                            Dim dOdds = CDec(oddsparts(0))
                            If dOdds <= BoatRaceInfo.GetMaxOddsValue() Then
                                ' Odds are stored in tenths, left-padded to GetMaxOddsKeta digits.
                                ' For example, 12.3 becomes 123, which is "0123" when the width is
                                ' 4. Values above GetMaxOddsValue use the over-ceiling placeholder
                                ' instead.
                                sb.Append(CInt(dOdds * 10).ToString.PadLeft(BoatRaceInfo.GetMaxOddsKeta, "0"c))
                            Else
                                sb.Append(BoatRaceInfo.GetMaxOddsMoji())
                            End If
                        Else
                            ' Non-numeric cell text, such as a dash, is encoded with the minimum
                            ' placeholder.
                            sb.Append(BoatRaceInfo.GetMinOddsMoji())
                        End If
                    End If
                Next
            End If

            ' Assigned even when no table was found, in which case odds1 becomes an empty string.
            pBoatRaceWebInfo.oddsInfo.odds1 = sb.ToString

            'オッズの発売状況チェック
            If sb.ToString.Replace("0", "") <> "" Then
                pBoatRaceWebInfo.oddsInfo.hatsubaiFlg1 = 1
            End If

        Catch ex As OperationCanceledException
            Throw

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    '''  オッズAPIデータの解析　複勝
    ''' </summary>
    Private Sub AnalyzeOdds2HTML(ByVal pHtmlText As String, ByRef pBoatRaceWebInfo As BoatRaceWebInfoStruct)

        Dim Parser As HtmlParser
        Dim Doc As IDocument

        Try

            ' Same cancellation-first ordering as in AnalyzeOdds1HTML, setting the same shared
            ' chushiFlg.
            If InStr(pHtmlText, "該当レースは中止になりました") <> 0 Then
                pBoatRaceWebInfo.chushiFlg = 1
                Exit Sub
            End If
            If InStr(pHtmlText, "データはありません") <> 0 Then
                Exit Sub
            End If

            Parser = New HtmlParser()
            Doc = Parser.ParseDocument(pHtmlText)

            '時間の情報は、公式サイトと同じ
            Dim timeArea = Doc.QuerySelector("p.tab4_time")
            ' Same time rules as the win odds, written to odds2Time.
            If timeArea?.TextContent?.Contains("締切時オッズ") = True Then
                pBoatRaceWebInfo.oddsInfo.odds2Time = "9999"
            Else
                Dim updatedElm = Doc.QuerySelector("p.tab4_refreshText")
                If updatedElm IsNot Nothing Then
                    Dim m = Regex.Match(updatedElm.TextContent, "(?<hh>\d{1,2}):(?<mm>\d{1,2})")
                    If m.Success Then
                        pBoatRaceWebInfo.oddsInfo.odds2Time = m.Groups("hh").Value.PadLeft(2, "0"c) & m.Groups("mm").Value.PadLeft(2, "0"c)
                    End If
                End If
            End If

            ' Looks for the heading labelled 複勝オッズ; as before, the last matching heading wins.
            Dim targetArea As IElement = Nothing

            For Each boxArea As IElement In Doc.QuerySelectorAll("div.title7")
                Dim label = boxArea.QuerySelector("span.title7_mainLabel")
                If label IsNot Nothing AndAlso label.TextContent.Trim() = "複勝オッズ" Then
                    ' 次の兄弟要素を順に探す
                    Dim sibling = boxArea.NextElementSibling
                    Do While sibling IsNot Nothing
                        If sibling.TagName = "DIV" AndAlso sibling.ClassList.Contains("table1") Then
                            targetArea = sibling
                            Exit Do
                        End If
                        sibling = sibling.NextElementSibling
                    Loop
                End If
            Next

            Dim sb As New StringBuilder("")
            '出力に必要なところをググっといってきたら、残りのデータは捨てる仕様
            If targetArea IsNot Nothing Then
                ' One cell per boat in boat order, as for the win odds.
                Dim dataMap() As Integer = {0, 1, 2, 3, 4, 5} '複勝オッズは一号艇から

                Dim odds = targetArea.QuerySelectorAll("table tbody td.oddsPoint")
                For i As Integer = 0 To dataMap.Length - 1
                    If dataMap(i) < odds.Length Then
                        Dim oddsStr = odds(dataMap(i)).TextContent.Trim()
                        '下１ケタになるからそう設定
                        Dim oddsparts = Split(oddsStr, "-")
                        If IsNumeric(oddsparts(0)) Then
                            Dim dOdds = CDec(oddsparts(0))
                            If dOdds <= BoatRaceInfo.GetMaxOddsValue() Then
                                ' Tenths, padded to GetMaxOddsKeta digits, with the same ceiling
                                ' and placeholders as AnalyzeOdds1HTML.
                                sb.Append(CInt(dOdds * 10).ToString.PadLeft(BoatRaceInfo.GetMaxOddsKeta, "0"c))
                            Else
                                sb.Append(BoatRaceInfo.GetMaxOddsMoji())
                            End If
                        Else
                            sb.Append(BoatRaceInfo.GetMinOddsMoji())
                        End If
                    End If
                Next
            End If
            ' Always overwritten, even with an empty string when the table is missing.
            pBoatRaceWebInfo.oddsInfo.odds2 = sb.ToString

            'オッズの発売状況チェック
            If sb.ToString.Replace("0", "") <> "" Then
                ' Set when any non-'0' character appears, and never cleared here.
                pBoatRaceWebInfo.oddsInfo.hatsubaiFlg2 = 1
            End If

        Catch ex As OperationCanceledException
            Throw

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    '''  オッズAPIデータの解析　2連単
    ''' </summary>
    Private Sub AnalyzeOdds3HTML(ByVal pHtmlText As String, ByRef pBoatRaceWebInfo As BoatRaceWebInfoStruct)

        Dim Parser As HtmlParser
        Dim Doc As IDocument

        Try

            ' Same cancelled and empty checks as the other parsers, using String.Contains instead
            ' of InStr.
            If pHtmlText.Contains("該当レースは中止になりました") Then
                pBoatRaceWebInfo.chushiFlg = 1
                Exit Sub
            End If
            If pHtmlText.Contains("データはありません") Then
                Exit Sub
            End If

            Parser = New HtmlParser()
            Doc = Parser.ParseDocument(pHtmlText)

            '時間の情報は、公式サイトと同じ
            Dim timeArea = Doc.QuerySelector("p.tab4_time")
            If timeArea?.TextContent?.Contains("締切時オッズ") = True Then
                ' The "9999" sentinel and HHMM padding go to odds3Time.
                pBoatRaceWebInfo.oddsInfo.odds3Time = "9999"
            Else
                Dim updatedElm = Doc.QuerySelector("p.tab4_refreshText")
                If updatedElm IsNot Nothing Then
                    Dim m = Regex.Match(updatedElm.TextContent, "(?<hh>\d{1,2}):(?<mm>\d{1,2})")
                    If m.Success Then
                        pBoatRaceWebInfo.oddsInfo.odds3Time = m.Groups("hh").Value.PadLeft(2, "0"c) & m.Groups("mm").Value.PadLeft(2, "0"c)
                    End If
                End If
            End If

            ' Looks for the table after the 2連単オッズ heading.
            Dim targetArea As IElement = Nothing

            For Each boxArea As IElement In Doc.QuerySelectorAll("div.title7")
                Dim label = boxArea.QuerySelector("span.title7_mainLabel")
                If label IsNot Nothing AndAlso label.TextContent.Trim() = "2連単オッズ" Then
                    ' 次の兄弟要素を順に探す
                    Dim sibling = boxArea.NextElementSibling
                    Do While sibling IsNot Nothing
                        If sibling.TagName = "DIV" AndAlso sibling.ClassList.Contains("table1") Then
                            targetArea = sibling
                            Exit Do
                        End If
                        sibling = sibling.NextElementSibling
                    Loop
                End If
            Next

            Dim sb As New StringBuilder("")
            If targetArea IsNot Nothing Then

                '画面上は縦に並んでいる組合せを、出力順（横の並び）に並べ替えて取り出す
                Dim dataMap() As Integer = {0, 6, 12, 18, 24,
                                          1, 7, 13, 19, 25,
                                          2, 8, 14, 20, 26,
                                          3, 9, 15, 21, 27,
                                          4, 10, 16, 22, 28,
                                          5, 11, 17, 23, 29}

                ' Cells come in document order, row by row across six columns, one column per
                ' first-place boat, so cell index = row*6 + column. The map reads column 0 rows
                ' 0–4 (0, 6, 12, 18, 24), then column 1, and so on. For example, output field 5
                ' takes cell 1, the top row of the second column, giving 30 fields grouped by
                ' first-place boat.
                Dim odds = targetArea.QuerySelectorAll("table tbody td.oddsPoint")
                For i As Integer = 0 To dataMap.Length - 1
                    ' Missing cells are skipped, so a short table shifts every later combination
                    ' forward.
                    If dataMap(i) < odds.Length Then
                        Dim oddsStr = odds(dataMap(i)).TextContent.Trim()
                        '下１ケタになるからそう設定
                        If IsNumeric(oddsStr) Then
                            Dim dOdds = CDec(oddsStr)
                            If dOdds <= BoatRaceInfo.GetMaxOddsValue() Then
                                ' Tenths, padded to GetMaxOddsKeta digits, for example 45.6
                                ' becomes 456.
                                sb.Append(CInt(dOdds * 10).ToString.PadLeft(BoatRaceInfo.GetMaxOddsKeta, "0"c))
                            Else
                                sb.Append(BoatRaceInfo.GetMaxOddsMoji())
                            End If
                        Else
                            sb.Append(BoatRaceInfo.GetMinOddsMoji())
                        End If
                    End If
                Next
            End If
            ' Always assigned, so a page without the table clears odds3 to an empty string.
            pBoatRaceWebInfo.oddsInfo.odds3 = sb.ToString

            'オッズの発売状況チェック
            If sb.ToString.Replace("0", "") <> "" Then
                ' Same rule as for the other odds: any non-'0' character sets hatsubaiFlg3, which
                ' is never cleared here.
                pBoatRaceWebInfo.oddsInfo.hatsubaiFlg3 = 1
            End If

        Catch ex As OperationCanceledException
            ' Rethrown like every other exception, leaving fields written so far in the caller's
            ' struct.
            Throw

        Catch ex As Exception
            Throw
        End Try

    End Sub

#End Region

End Class
