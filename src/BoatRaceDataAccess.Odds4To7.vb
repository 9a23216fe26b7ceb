' Turns the HTML of four race odds pages into fixed-width strings stored on the caller's
' BoatRaceWebInfoStruct, one page per bet type, labelled on the page as 2連複, 拡連複, 3連単 and 3連複.
' Each method follows the same path: stop early on a cancellation or no-data notice, parse the
' text with AngleSharp, record the odds time, find the table that follows the matching section
' title, then reorder its odds cells through a fixed index map. Each cell is encoded using the
' limits and markers from BoatRaceInfo. Each method writes its own oddsN, oddsNTime and
' hatsubaiFlgN fields, and any of them may set the shared chushiFlg.
Option Explicit On
Option Strict On

Imports System.Text
Imports System.Text.RegularExpressions
Imports AngleSharp.Html.Parser
Imports AngleSharp.Dom

Partial Public Class BoatRaceDataAccess
    Implements IDisposable

#Region "定数"

    ''' <summary>
    ''' The three page constants are distinct powers of two (64, 128, 256), so they can be combined
    ''' with Or and tested with And without overlapping.
    ''' </summary>
    Public Const PAGE_ODDS_K As Integer = 64
    Public Const PAGE_ODDS_3T As Integer = 128
    Public Const PAGE_ODDS_3F As Integer = 256

#End Region

    '   オッズ４の要素文字列分解
    Private Sub AnalyzeOdds4HTML(pHtmlText As String, ByRef pBoatRaceWebInfo As BoatRaceWebInfoStruct)
        ' Reads the 2連複 page. pBoatRaceWebInfo is passed ByRef, so every field assigned below
        ' reaches the caller's variable. The early exits leave odds4 and its flag as they were.
        Try
            ' The cancellation notice is checked before the no-data notice, so a page carrying
            ' both is recorded as cancelled.
            If InStr(pHtmlText, "該当レースは中止になりました") <> 0 Then
                pBoatRaceWebInfo.chushiFlg = 1
                Exit Sub
            End If
            ' A no-data page leaves every field untouched, chushiFlg included.
            If InStr(pHtmlText, "データはありません") <> 0 Then
                Exit Sub
            End If

            'データ補完
            Dim parser As New HtmlParser()
            ' The page is parsed only after both text checks pass, so cancelled and empty pages
            ' never reach the parser.
            Dim document As IDocument = parser.ParseDocument(pHtmlText)

            ' The null-conditional gives Nothing when p.tab4_time is absent, and If treats that as
            ' false, so such a page falls through to the refresh-time branch. "9999" marks odds
            ' taken at the close.
            If document.QuerySelector("p.tab4_time")?.TextContent.Contains("締切時オッズ") Then
                pBoatRaceWebInfo.oddsInfo.odds4Time = "9999"
            Else
                Dim refresh As IElement = document.QuerySelector("p.tab4_refreshText")
                If refresh IsNot Nothing Then
                    ' Takes the first h:mm in the refresh text and zero-pads both parts, so "9:05"
                    ' becomes "0905" and "12:3" becomes "1203". With no match, the previous
                    ' odds4Time stays.
                    Dim timeMatch As Match = Regex.Match(refresh.TextContent, "(?<hh>\d{1,2}):(?<mm>\d{1,2})")
                    If timeMatch.Success Then
                        pBoatRaceWebInfo.oddsInfo.odds4Time =
                            timeMatch.Groups("hh").Value.PadLeft(2, "0"c) &
                            timeMatch.Groups("mm").Value.PadLeft(2, "0"c)
                    End If
                End If
            End If

            Dim targetTable As IElement = Nothing
            Dim titles = document.QuerySelectorAll("div.title7")

            ' The loop does not stop at the first hit. If several titles carry the label, the
            ' table after the last one that has a table1 sibling wins.
            For Each title As IElement In titles
                Dim mainLabel = title.QuerySelector("span.title7_mainLabel")
                If mainLabel IsNot Nothing AndAlso mainLabel.TextContent.Trim() = "2連複オッズ" Then
                    ' 次の div.table1 を見つける
                    Dim sibling = title.NextElementSibling
                    ' Walks forward through the following siblings only, skipping any other
                    ' elements between the title and its table. TagName is compared in upper case,
                    ' which is how AngleSharp reports HTML tag names.
                    Do While sibling IsNot Nothing
                        If sibling.TagName = "DIV" AndAlso sibling.ClassList.Contains("table1") Then
                            targetTable = sibling
                            Exit Do
                        End If
                        sibling = sibling.NextElementSibling
                    Loop
                End If
            Next

            Dim sbWork As New StringBuilder("")

            If targetTable IsNot Nothing Then
                ' Output position i takes cell dataMap(i) in document order. For example, output 1
                ' is cell 1, output 2 is cell 3 and output 5 is cell 2. The map covers 15 cells.
                Dim dataMap As Integer() = {0, 1, 3, 6, 10, 2, 4, 7, 11, 5, 8, 12, 9, 13, 14}

                ' Only td.oddsPoint cells inside a table's tbody are collected, in document order,
                ' which is the order dataMap indexes.
                Dim dataAry = targetTable.QuerySelectorAll("table tbody td.oddsPoint")

                For i As Integer = 0 To dataMap.Length - 1
                    ' Cells missing from the page are skipped rather than padded, so a short table
                    ' yields a shorter string and later values move forward.
                    If dataMap(i) < dataAry.Length Then

                        Dim odds As String = dataAry(dataMap(i)).TextContent.Trim()
                        If IsNumeric(odds) Then
                            Dim dOdds As Decimal = CDec(odds)
                            ' Odds above GetMaxOddsValue are replaced by the max-odds marker
                            ' instead of being scaled.
                            If dOdds > BoatRaceInfo.GetMaxOddsValue() Then
                                'オッズが最大値を上回る
                                sbWork.Append(BoatRaceInfo.GetMaxOddsMoji())
                            Else
                                ' Stores the odds in tenths as an integer, so 12.3 becomes "123"
                                ' before being zero-padded to GetMaxOddsKeta digits.
                                ' Convert.ToInt32 rounds halves to the even integer.
                                Dim work As String = Convert.ToInt32(dOdds * 10).ToString()
                                sbWork.Append(work.PadLeft(BoatRaceInfo.GetMaxOddsKeta(), "0"c))
                            End If
                        Else
                            ' Any non-numeric cell, an empty one included, becomes the min-odds
                            ' marker, so the entry keeps its slot.
                            sbWork.Append(BoatRaceInfo.GetMinOddsMoji())
                        End If
                    End If

                Next

            End If

            ' This is assigned even when no table was found, in which case odds4 becomes an empty
            ' string.
            pBoatRaceWebInfo.oddsInfo.odds4 = sbWork.ToString
            ' Marks sales as open when the string holds any character other than '0'. An empty or
            ' all-zero string leaves hatsubaiFlg4 unchanged, because this code never resets it to
            ' 0.
            If sbWork.ToString.Replace("0", "") <> "" Then
                pBoatRaceWebInfo.oddsInfo.hatsubaiFlg4 = 1
            End If
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Sub

    '   オッズ5の要素文字列分解
    Private Sub AnalyzeOdds5HTML(pHtmlText As String, ByRef pBoatRaceWebInfo As BoatRaceWebInfoStruct)
        ' Reads the 拡連複 page with the same flow as AnalyzeOdds4HTML, writing odds5, odds5Time and
        ' hatsubaiFlg5.
        Try
            If InStr(pHtmlText, "該当レースは中止になりました") <> 0 Then
                pBoatRaceWebInfo.chushiFlg = 1
                Exit Sub
            End If
            If InStr(pHtmlText, "データはありません") <> 0 Then
                Exit Sub
            End If

            'データ補完
            Dim parser As New HtmlParser()
            Dim document As IDocument = parser.ParseDocument(pHtmlText)

            If document.QuerySelector("p.tab4_time")?.TextContent.Contains("締切時オッズ") Then
                pBoatRaceWebInfo.oddsInfo.odds5Time = "9999"
            Else
                Dim refresh As IElement = document.QuerySelector("p.tab4_refreshText")
                If refresh IsNot Nothing Then
                    Dim timeMatch As Match = Regex.Match(refresh.TextContent, "(?<hh>\d{1,2}):(?<mm>\d{1,2})")
                    If timeMatch.Success Then
                        pBoatRaceWebInfo.oddsInfo.odds5Time =
                            timeMatch.Groups("hh").Value.PadLeft(2, "0"c) &
                            timeMatch.Groups("mm").Value.PadLeft(2, "0"c)
                    End If
                End If
            End If

            Dim targetTable As IElement = Nothing
            Dim titles = document.QuerySelectorAll("div.title7")

            For Each title As IElement In titles
                Dim mainLabel = title.QuerySelector("span.title7_mainLabel")
                ' Only an exact match after trimming counts, so a title with extra words beside
                ' the label is ignored.
                If mainLabel IsNot Nothing AndAlso mainLabel.TextContent.Trim() = "拡連複オッズ" Then
                    ' 次の div.table1 を見つける
                    Dim sibling = title.NextElementSibling
                    Do While sibling IsNot Nothing
                        If sibling.TagName = "DIV" AndAlso sibling.ClassList.Contains("table1") Then
                            targetTable = sibling
                            Exit Do
                        End If
                        sibling = sibling.NextElementSibling
                    Loop
                End If
            Next

            Dim sbWork As New StringBuilder("")

            If targetTable IsNot Nothing Then
                ' Uses the same 15-cell reordering as the 2連複 table.
                Dim dataMap As Integer() = {0, 1, 3, 6, 10, 2, 4, 7, 11, 5, 8, 12, 9, 13, 14}

                Dim dataAry = targetTable.QuerySelectorAll("table tbody td.oddsPoint")

                For i As Integer = 0 To dataMap.Length - 1
                    If dataMap(i) < dataAry.Length Then

                        Dim odds As String = dataAry(dataMap(i)).TextContent.Trim()
                        ' A cell shown as a range such as "1.2-1.5" is cut at each "-", and only
                        ' the part before the first one, the lower value, is encoded. Text without
                        ' a hyphen comes back whole as element 0, and an empty cell gives a single
                        ' empty element, which then fails IsNumeric.
                        Dim wkAry As String() = Split(odds, "-")

                        If IsNumeric(wkAry(0)) Then
                            Dim dOdds As Decimal = CDec(wkAry(0))
                            If dOdds > BoatRaceInfo.GetMaxOddsValue() Then
                                'オッズが最大値を上回る
                                sbWork.Append(BoatRaceInfo.GetMaxOddsMoji())
                            Else
                                Dim work As String = Convert.ToInt32(dOdds * 10).ToString()
                                sbWork.Append(work.PadLeft(BoatRaceInfo.GetMaxOddsKeta(), "0"c))
                            End If
                        Else
                            sbWork.Append(BoatRaceInfo.GetMinOddsMoji())
                        End If
                    End If

                Next

            End If

            ' This is empty when no 拡連複 title with a following table1 is found.
            pBoatRaceWebInfo.oddsInfo.odds5 = sbWork.ToString
            If sbWork.ToString.Replace("0", "") <> "" Then
                pBoatRaceWebInfo.oddsInfo.hatsubaiFlg5 = 1
            End If

        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Sub

    '   オッズ6の要素文字列分解
    Private Sub AnalyzeOdds6HTML(pHtmlText As String, ByRef pBoatRaceWebInfo As BoatRaceWebInfoStruct)
        ' Reads the 3連単 page. It uses String.Contains instead of InStr, but tests the same two
        ' notices in the same order.
        Try
            If pHtmlText.Contains("該当レースは中止になりました") Then
                pBoatRaceWebInfo.chushiFlg = 1
                Exit Sub
            End If
            If pHtmlText.Contains("データはありません") Then
                Exit Sub
            End If

            'データ補完
            Dim parser As New HtmlParser()
            Dim document As IDocument = parser.ParseDocument(pHtmlText)

            If document.QuerySelector("p.tab4_time")?.TextContent.Contains("締切時オッズ") Then
                pBoatRaceWebInfo.oddsInfo.odds6Time = "9999"
            Else
                Dim refresh As IElement = document.QuerySelector("p.tab4_refreshText")
                If refresh IsNot Nothing Then
                    Dim timeMatch As Match = Regex.Match(refresh.TextContent, "(?<hh>\d{1,2}):(?<mm>\d{1,2})")
                    If timeMatch.Success Then
                        pBoatRaceWebInfo.oddsInfo.odds6Time =
                            timeMatch.Groups("hh").Value.PadLeft(2, "0"c) &
                            timeMatch.Groups("mm").Value.PadLeft(2, "0"c)
                    End If
                End If
            End If

            Dim targetTable As IElement = Nothing
            Dim titles = document.QuerySelectorAll("div.title7")

            For Each title As IElement In titles
                Dim mainLabel = title.QuerySelector("span.title7_mainLabel")
                If mainLabel IsNot Nothing AndAlso mainLabel.TextContent.Trim() = "3連単オッズ" Then
                    ' 次の div.table1 を見つける
                    Dim sibling = title.NextElementSibling
                    Do While sibling IsNot Nothing
                        If sibling.TagName = "DIV" AndAlso sibling.ClassList.Contains("table1") Then
                            targetTable = sibling
                            Exit Do
                        End If
                        sibling = sibling.NextElementSibling
                    Loop
                End If
            Next

            Dim sbWork As New StringBuilder("")

            If targetTable IsNot Nothing Then
                ' Reads 120 cells with a stride of 6. Outputs 0 to 19 take cells 0, 6, up to 114,
                ' and outputs 20 to 39 take cells 1, 7, up to 115. So all cells whose index leaves
                ' remainder 0 when divided by 6 come first, then remainder 1, up to remainder 5.
                Dim dataMap As Integer() = {0, 6, 12, 18, 24, 30, 36, 42, 48, 54, 60, 66, 72, 78, 84, 90, 96, 102, 108, 114,
                                            1, 7, 13, 19, 25, 31, 37, 43, 49, 55, 61, 67, 73, 79, 85, 91, 97, 103, 109, 115,
                                            2, 8, 14, 20, 26, 32, 38, 44, 50, 56, 62, 68, 74, 80, 86, 92, 98, 104, 110, 116,
                                            3, 9, 15, 21, 27, 33, 39, 45, 51, 57, 63, 69, 75, 81, 87, 93, 99, 105, 111, 117,
                                            4, 10, 16, 22, 28, 34, 40, 46, 52, 58, 64, 70, 76, 82, 88, 94, 100, 106, 112, 118,
                                            5, 11, 17, 23, 29, 35, 41, 47, 53, 59, 65, 71, 77, 83, 89, 95, 101, 107, 113, 119}

                Dim dataAry = targetTable.QuerySelectorAll("table tbody td.oddsPoint")

                For i As Integer = 0 To dataMap.Length - 1
                    ' With fewer than 120 cells, each stride group loses its out-of-range entries,
                    ' so the group boundaries no longer fall every 20 positions in the output.
                    If dataMap(i) < dataAry.Length Then

                        Dim odds As String = dataAry(dataMap(i)).TextContent.Trim()
                        If IsNumeric(odds) Then
                            Dim dOdds As Decimal = CDec(odds)
                            If dOdds > BoatRaceInfo.GetMaxOddsValue() Then
                                'オッズが最大値を上回る
                                sbWork.Append(BoatRaceInfo.GetMaxOddsMoji())
                            Else
                                Dim work As String = Convert.ToInt32(dOdds * 10).ToString()
                                sbWork.Append(work.PadLeft(BoatRaceInfo.GetMaxOddsKeta(), "0"c))
                            End If
                        Else
                            sbWork.Append(BoatRaceInfo.GetMinOddsMoji())
                        End If
                    End If

                Next
            End If

            ' This is empty when no 3連単 title with a following table1 is found.
            pBoatRaceWebInfo.oddsInfo.odds6 = sbWork.ToString
            If sbWork.ToString.Replace("0", "") <> "" Then
                pBoatRaceWebInfo.oddsInfo.hatsubaiFlg6 = 1
            End If

        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Sub

    '   オッズ7の要素文字列分解
    Private Sub AnalyzeOdds7HTML(pHtmlText As String, ByRef pBoatRaceWebInfo As BoatRaceWebInfoStruct)
        ' Reads the 3連複 page with the same flow, writing odds7, odds7Time and hatsubaiFlg7.
        Try
            If pHtmlText.Contains("該当レースは中止になりました") Then
                pBoatRaceWebInfo.chushiFlg = 1
                Exit Sub
            End If
            If pHtmlText.Contains("データはありません") Then
                Exit Sub
            End If

            'データ補完
            Dim parser As New HtmlParser()
            Dim document As IDocument = parser.ParseDocument(pHtmlText)

            If document.QuerySelector("p.tab4_time")?.TextContent.Contains("締切時オッズ") Then
                pBoatRaceWebInfo.oddsInfo.odds7Time = "9999"
            Else
                Dim refresh As IElement = document.QuerySelector("p.tab4_refreshText")
                If refresh IsNot Nothing Then
                    Dim timeMatch As Match = Regex.Match(refresh.TextContent, "(?<hh>\d{1,2}):(?<mm>\d{1,2})")
                    If timeMatch.Success Then
                        pBoatRaceWebInfo.oddsInfo.odds7Time =
                            timeMatch.Groups("hh").Value.PadLeft(2, "0"c) &
                            timeMatch.Groups("mm").Value.PadLeft(2, "0"c)
                    End If
                End If
            End If

            Dim targetTable As IElement = Nothing
            Dim titles = document.QuerySelectorAll("div.title7")

            For Each title As IElement In titles
                Dim mainLabel = title.QuerySelector("span.title7_mainLabel")
                If mainLabel IsNot Nothing AndAlso mainLabel.TextContent.Trim() = "3連複オッズ" Then
                    ' 次の div.table1 を見つける
                    Dim sibling = title.NextElementSibling
                    Do While sibling IsNot Nothing
                        If sibling.TagName = "DIV" AndAlso sibling.ClassList.Contains("table1") Then
                            targetTable = sibling
                            Exit Do
                        End If
                        sibling = sibling.NextElementSibling
                    Loop
                End If
            Next

            Dim sbWork As New StringBuilder("")

            If targetTable IsNot Nothing Then
                ' Twenty cells are regrouped into runs of 10, 6, 3 and 1. For example, output 5
                ' takes cell 6, output 10 takes cell 5 and output 16 takes cell 12.
                Dim dataMap As Integer() = {0, 1, 2, 3, 4, 6, 8, 10, 13, 16,
                                            5, 7, 9, 11, 14, 17,
                                            12, 15, 18,
                                            19}

                Dim dataAry = targetTable.QuerySelectorAll("table tbody td.oddsPoint")

                For i As Integer = 0 To dataMap.Length - 1
                    If dataMap(i) < dataAry.Length Then

                        Dim odds As String = dataAry(dataMap(i)).TextContent.Trim()
                        If IsNumeric(odds) Then
                            Dim dOdds As Decimal = CDec(odds)
                            If dOdds > BoatRaceInfo.GetMaxOddsValue() Then
                                'オッズが最大値を上回る
                                sbWork.Append(BoatRaceInfo.GetMaxOddsMoji())
                            Else
                                Dim work As String = Convert.ToInt32(dOdds * 10).ToString()
                                sbWork.Append(work.PadLeft(BoatRaceInfo.GetMaxOddsKeta(), "0"c))
                            End If
                        Else
                            sbWork.Append(BoatRaceInfo.GetMinOddsMoji())
                        End If
                    End If

                Next
            End If

            ' This is empty when no 3連複 title with a following table1 is found.
            pBoatRaceWebInfo.oddsInfo.odds7 = sbWork.ToString
            If sbWork.ToString.Replace("0", "") <> "" Then
                pBoatRaceWebInfo.oddsInfo.hatsubaiFlg7 = 1
            End If

        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Sub

End Class
