Option Explicit On
Option Strict On

Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class BoatRaceDataAccess
    Implements IDisposable

#Region "レース結果情報解析"
    ''' <summary>
    ''' Parses one race result page into pBoatRaceWebInfo. Each field is written only when its part
    ''' of the page matches. Anything that does not match keeps the value it had on entry.
    ''' </summary>
    Private Sub AnalyzeKekkaHTML(ByVal pHtmlText As String, ByRef pBoatRaceWebInfo As BoatRaceWebInfoStruct)
        ' The sections run in a fixed order: placings, start timings, the payout table with refund
        ' and winning move, then weather. Placings, start timings and weather each search the
        ' whole page text on their own, so a failed match in one leaves the others unaffected, and
        ' every write goes straight into the ByRef structure as it happens.
        Try

            ''レース中止の場合は処理しない
            If InStr(pHtmlText, "レース中止") <> 0 Then
                ' InStr searches the entire page text, so the phrase counts wherever it appears in
                ' the markup. chushiFlg is the only field written on this path; placings, start
                ' timings, payouts and weather all keep the values they had on entry.
                pBoatRaceWebInfo.chushiFlg = 1
                Exit Sub
            End If

            ''レース未確定の場合は処理しない
            If InStr(pHtmlText, "データはありません") <> 0 Then
                ' This exit writes nothing, so the structure comes back exactly as it was passed
                ' in. The cancellation check runs first, so a page containing both phrases is
                ' treated as cancelled and still gets chushiFlg set.
                Exit Sub
            End If

            '' 1) 着順・艇番・レースタイム解析


            '着順
            Dim re_RaceResultTantou As New StringBuilder()

            ' The pattern expects six result rows, one per boat, in finishing order. Placings are
            ' set only when all six rows are found together; otherwise every placing is left as it
            ' was.
            re_RaceResultTantou.Append("<div class=\x22grid is-type2 h-clear h-mt10\x22>[\s\t]*?")
            ' Between tags the pattern allows [\s\t]*?, and since \s already covers tabs and line
            ' breaks, any amount of whitespace is accepted but no other markup. The header,
            ' colgroup and body tags must therefore appear exactly in this order.
            re_RaceResultTantou.Append("<div class=\x22grid_unit\x22>[\s\t]*?")
            re_RaceResultTantou.Append("<div class=\x22table1\x22>[\s\t]*?")
            re_RaceResultTantou.Append("<table class=\x22is-w495\x22>[\s\t]*?")
            ' The four colgroup widths, 52, 55, 228 and 158 pixels, are literal text in the
            ' pattern, so a change to any width or style attribute on the page stops the whole
            ' placing match.
            re_RaceResultTantou.Append("<colgroup span=\x221\x22 style=\x22width:52px;\x22></colgroup>[\s\t]*?")
            re_RaceResultTantou.Append("<colgroup span=\x221\x22 style=\x22width:55px;\x22></colgroup>[\s\t]*?")
            re_RaceResultTantou.Append("<colgroup span=\x221\x22 style=\x22width:228px;\x22></colgroup>[\s\t]*?")
            re_RaceResultTantou.Append("<colgroup span=\x221\x22 style=\x22width:158px;\x22></colgroup>[\s\t]*?")
            re_RaceResultTantou.Append("<thead>[\s\t]*?")
            re_RaceResultTantou.Append("<tr class=\x22is-fs14\x22>[\s\t]*?")
            ' The header cells are matched by their exact labels, which keeps this pattern from
            ' fitting the payout table that shares the table1 and is-w495 classes.
            re_RaceResultTantou.Append("<th>着</th>[\s\t]*?")
            re_RaceResultTantou.Append("<th>枠</th>[\s\t]*?")
            re_RaceResultTantou.Append("<th>ボートレーサー</th>[\s\t]*?")
            re_RaceResultTantou.Append("<th>レースタイム</th>[\s\t]*?")
            re_RaceResultTantou.Append("</tr>[\s\t]*?")
            re_RaceResultTantou.Append("</thead>[\s\t]*?")

            ' Each boat is a separate tbody holding one tr. The six blocks below are identical
            ' apart from the row number in the group names, row1 to row6, so any change to one
            ' row's markup has to be made in all six.
            re_RaceResultTantou.Append("<tbody>[\s\t]*?")
            re_RaceResultTantou.Append("<tr>[\s\t]*?")
            ' The placing cell is captured raw, whatever text it holds, and is converted to
            ' half-width with StrConv in the loop below before it is stored.
            re_RaceResultTantou.Append("<td class=\x22is-fs14\x22>(?<row1Chaku>.*?)</td>[\s\t]*?")
            ' The boat number is taken from the cell text and limited to one digit from 1 to 6.
            ' The digit in the is-boatColor class is accepted separately and is not compared with
            ' it.
            re_RaceResultTantou.Append("<td class=\x22is-fs14 is-fBold is-boatColor[1-6]\x22>(?<row1Teiban>[1-6])</td>[\s\t]*?")
            re_RaceResultTantou.Append("<td class=\x22is-p10-0\x22>[\s\t]*?")
            ' The racer spans are matched only to step over them. Nothing inside them is captured,
            ' so this method stores no racer name or number from the result page.
            re_RaceResultTantou.Append("<span class=\x22is-fs12\x22>.*?</span>[\s\t]*?")
            re_RaceResultTantou.Append("<span class=\x22is-fs18 is-fBold is-lh24__3rdadd\x22>.*?</span>[\s\t]*?")
            re_RaceResultTantou.Append("</td>[\s\t]*?")
            ' The race-time cell is skipped with .*?. With Singleline this lazy part can run
            ' across line breaks, but it stops at the first </td> that lets the rest of the row
            ' match.
            re_RaceResultTantou.Append("<td>.*?</td>[\s\t]*?")
            re_RaceResultTantou.Append("</tr>[\s\t]*?")
            re_RaceResultTantou.Append("</tbody>[\s\t]*?")

            re_RaceResultTantou.Append("<tbody>[\s\t]*?")
            re_RaceResultTantou.Append("<tr>[\s\t]*?")
            re_RaceResultTantou.Append("<td class=\x22is-fs14\x22>(?<row2Chaku>.*?)</td>[\s\t]*?")
            re_RaceResultTantou.Append("<td class=\x22is-fs14 is-fBold is-boatColor[1-6]\x22>(?<row2Teiban>[1-6])</td>[\s\t]*?")
            re_RaceResultTantou.Append("<td class=\x22is-p10-0\x22>[\s\t]*?")
            re_RaceResultTantou.Append("<span class=\x22is-fs12\x22>.*?</span>[\s\t]*?")
            re_RaceResultTantou.Append("<span class=\x22is-fs18 is-fBold is-lh24__3rdadd\x22>.*?</span>[\s\t]*?")
            re_RaceResultTantou.Append("</td>[\s\t]*?")
            re_RaceResultTantou.Append("<td>.*?</td>[\s\t]*?")
            re_RaceResultTantou.Append("</tr>[\s\t]*?")
            re_RaceResultTantou.Append("</tbody>[\s\t]*?")

            re_RaceResultTantou.Append("<tbody>[\s\t]*?")
            re_RaceResultTantou.Append("<tr>[\s\t]*?")
            re_RaceResultTantou.Append("<td class=\x22is-fs14\x22>(?<row3Chaku>.*?)</td>[\s\t]*?")
            re_RaceResultTantou.Append("<td class=\x22is-fs14 is-fBold is-boatColor[1-6]\x22>(?<row3Teiban>[1-6])</td>[\s\t]*?")
            re_RaceResultTantou.Append("<td class=\x22is-p10-0\x22>[\s\t]*?")
            re_RaceResultTantou.Append("<span class=\x22is-fs12\x22>.*?</span>[\s\t]*?")
            re_RaceResultTantou.Append("<span class=\x22is-fs18 is-fBold is-lh24__3rdadd\x22>.*?</span>[\s\t]*?")
            re_RaceResultTantou.Append("</td>[\s\t]*?")
            re_RaceResultTantou.Append("<td>.*?</td>[\s\t]*?")
            re_RaceResultTantou.Append("</tr>[\s\t]*?")
            re_RaceResultTantou.Append("</tbody>[\s\t]*?")

            re_RaceResultTantou.Append("<tbody>[\s\t]*?")
            re_RaceResultTantou.Append("<tr>[\s\t]*?")
            re_RaceResultTantou.Append("<td class=\x22is-fs14\x22>(?<row4Chaku>.*?)</td>[\s\t]*?")
            re_RaceResultTantou.Append("<td class=\x22is-fs14 is-fBold is-boatColor[1-6]\x22>(?<row4Teiban>[1-6])</td>[\s\t]*?")
            re_RaceResultTantou.Append("<td class=\x22is-p10-0\x22>[\s\t]*?")
            re_RaceResultTantou.Append("<span class=\x22is-fs12\x22>.*?</span>[\s\t]*?")
            re_RaceResultTantou.Append("<span class=\x22is-fs18 is-fBold is-lh24__3rdadd\x22>.*?</span>[\s\t]*?")
            re_RaceResultTantou.Append("</td>[\s\t]*?")
            re_RaceResultTantou.Append("<td>.*?</td>[\s\t]*?")
            re_RaceResultTantou.Append("</tr>[\s\t]*?")
            re_RaceResultTantou.Append("</tbody>[\s\t]*?")

            re_RaceResultTantou.Append("<tbody>[\s\t]*?")
            re_RaceResultTantou.Append("<tr>[\s\t]*?")
            re_RaceResultTantou.Append("<td class=\x22is-fs14\x22>(?<row5Chaku>.*?)</td>[\s\t]*?")
            re_RaceResultTantou.Append("<td class=\x22is-fs14 is-fBold is-boatColor[1-6]\x22>(?<row5Teiban>[1-6])</td>[\s\t]*?")
            re_RaceResultTantou.Append("<td class=\x22is-p10-0\x22>[\s\t]*?")
            re_RaceResultTantou.Append("<span class=\x22is-fs12\x22>.*?</span>[\s\t]*?")
            re_RaceResultTantou.Append("<span class=\x22is-fs18 is-fBold is-lh24__3rdadd\x22>.*?</span>[\s\t]*?")
            re_RaceResultTantou.Append("</td>[\s\t]*?")
            re_RaceResultTantou.Append("<td>.*?</td>[\s\t]*?")
            re_RaceResultTantou.Append("</tr>[\s\t]*?")
            re_RaceResultTantou.Append("</tbody>[\s\t]*?")

            re_RaceResultTantou.Append("<tbody>[\s\t]*?")
            re_RaceResultTantou.Append("<tr>[\s\t]*?")
            re_RaceResultTantou.Append("<td class=\x22is-fs14\x22>(?<row6Chaku>.*?)</td>[\s\t]*?")
            re_RaceResultTantou.Append("<td class=\x22is-fs14 is-fBold is-boatColor[1-6]\x22>(?<row6Teiban>[1-6])</td>[\s\t]*?")
            re_RaceResultTantou.Append("<td class=\x22is-p10-0\x22>[\s\t]*?")
            re_RaceResultTantou.Append("<span class=\x22is-fs12\x22>.*?</span>[\s\t]*?")
            re_RaceResultTantou.Append("<span class=\x22is-fs18 is-fBold is-lh24__3rdadd\x22>.*?</span>[\s\t]*?")
            re_RaceResultTantou.Append("</td>[\s\t]*?")
            re_RaceResultTantou.Append("<td>.*?</td>[\s\t]*?")
            re_RaceResultTantou.Append("</tr>[\s\t]*?")
            re_RaceResultTantou.Append("</tbody>[\s\t]*?")

            ' After the sixth row block the pattern expects the table and both enclosing divs to
            ' close, with only whitespace between the closing tags.
            re_RaceResultTantou.Append("</table>[\s\t]*?")
            re_RaceResultTantou.Append("</div>[\s\t]*?")
            re_RaceResultTantou.Append("</div>")

            ' \x22 is the regex escape for a double quote, which avoids doubling quotes inside the
            ' VB literal. Singleline lets .*? cross line breaks in the page source.
            Dim reg_RaceResultTantou = New Regex(re_RaceResultTantou.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' Match returns the first place on the page where the whole pattern fits, and only
            ' that one is used.
            Dim match_RaceResultTantou As Match = reg_RaceResultTantou.Match(pHtmlText)

            Dim moji As String
            Dim teiban As String

            ' When the table does not match, this whole block is skipped and every kekkaTeibanN
            ' and kekkaSeiseki field keeps its entry value.
            If match_RaceResultTantou.Success Then
                ' ch walks the rows in page order, which is finishing order. It only builds the
                ' group names; the placing that is stored comes from the cell text, not from ch.
                For ch As Integer = 1 To 6

                    '着順
                    moji = StrConv(match_RaceResultTantou.Groups("row" & ch.ToString() & "Chaku").Value, VbStrConv.Narrow)
                    '艇番
                    teiban = match_RaceResultTantou.Groups("row" & ch.ToString() & "Teiban").Value

                    '艇番
                    Select Case teiban
                        ' Rows are in finishing order, not boat order, so the boat number read
                        ' from each row picks the target field.
                        Case "1"
                            ' For example, a row holding placing ２ and boat 4 stores "2" in
                            ' kekkaTeiban4 and, below, in shussohyoInfo(4).kekkaSeiseki. If two
                            ' rows named the same boat, the later row would overwrite the earlier
                            ' one.
                            pBoatRaceWebInfo.kekkaInfo.kekkaTeiban1 = moji
                        Case "2"
                            pBoatRaceWebInfo.kekkaInfo.kekkaTeiban2 = moji
                        Case "3"
                            pBoatRaceWebInfo.kekkaInfo.kekkaTeiban3 = moji
                        Case "4"
                            pBoatRaceWebInfo.kekkaInfo.kekkaTeiban4 = moji
                        Case "5"
                            pBoatRaceWebInfo.kekkaInfo.kekkaTeiban5 = moji
                        Case "6"
                            pBoatRaceWebInfo.kekkaInfo.kekkaTeiban6 = moji
                    End Select

                    '艇番別着順情報をセット
                    If IsNumeric(teiban) = True Then
                        '成績
                        pBoatRaceWebInfo.shussohyoInfo(CInt(teiban)).kekkaSeiseki = moji
                    End If

                Next

            End If

            'スタートタイミング情報（直前情報の展示スタートタイミングと同一）
            If InStr(pHtmlText, "スタート情報") <> 0 Then

                ' Each match is one row of the start table. The entry course is the match's
                ' position among all matches on the whole page. Rows must therefore appear in
                ' course order, and no other markup on the page may fit this pattern, or the
                ' course numbers shift.
                Dim reStart As New StringBuilder()
                ' Unlike the placing pattern, every gap here is .*? under Singleline, so any
                ' markup may sit between the parts. A match may therefore begin at an earlier
                ' <tr>, even one in another table, and run forward to the next boat image. Only
                ' the captured groups are used.
                reStart.Append("<tr>.*?")
                reStart.Append("<td>.*?")
                reStart.Append("<div class=\x22table1_boatImage1 is-type1__3rdadd\x22>.*?")
                ' The boat number is read from the span text and limited to 1 to 6. The is-type
                ' digit in the class is accepted but not compared with it.
                reStart.Append("<span class=\x22table1_boatImage1Number is-type[1-6]\x22>(?<kekkaShinnyuTeiban>[1-6])</span>.*?")
                reStart.Append("<span class=\x22table1_boatImage1Line is-type1\x22>.*?")
                ' The boat span and its image tag are matched loosely with .*?>, so their
                ' attributes may change without breaking the match. Nothing inside them is
                ' captured.
                reStart.Append("<span class=\x22table1_boatImage1Boat\x22 .*?>.*?")
                reStart.Append("<img src=.*?>.*?")
                reStart.Append("</span>.*?")
                reStart.Append("</span>.*?")
                ' The timing is reached through its outer span, and the inner span's class is
                ' matched with .*?, so extra class names on it are allowed.
                reStart.Append("<span class=\x22table1_boatImage1Time\x22>.*?")
                ' The inner text is split at whitespace. The timing is everything before the first
                ' whitespace run, and the winning move is the next non-whitespace token. For
                ' example, ".08  まくり " gives ".08" and "まくり".
                reStart.Append("<span class=\x22table1_boatImage1TimeInner.*?\x22>(?<kekkaStart>.*?)[\s]+(?<kekkaKimarite>[^\s]+)[\s]+")
                reStart.Append("</span>.*?")
                reStart.Append("</span>.*?")
                reStart.Append("</div>.*?")
                reStart.Append("</td>.*?")
                ' Each match ends at the first </tr> after the timing span, so Matches resumes
                ' scanning after that row and the next match belongs to the next boat.
                reStart.Append("</tr>")

                Dim regStart As New Regex(reStart.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                ' If the page contains スタート情報 but no row fits, the loop body never runs and no
                ' course, timing or winning-move field is written.
                Dim matchStart As MatchCollection = regStart.Matches(pHtmlText)

                ' Counts matches from 1. The first row found is course 1.
                Dim course As Integer = 0

                For Each match_Start As Match In matchStart
                    course += 1
                    ' teiban is shared with the placing section but is reassigned on every pass,
                    ' so no value from that earlier loop carries over here.
                    teiban = match_Start.Groups("kekkaShinnyuTeiban").Value

                    ' As with placings, a boat number that appears in two rows leaves the later
                    ' row's course in place, because each assignment overwrites.
                    Select Case teiban
                        Case "1"
                            ' The course is recorded per boat number. For example, if boat 3's row
                            ' comes first, kekkaShinnyuTeiban3 becomes "1".
                            pBoatRaceWebInfo.kekkaInfo.kekkaShinnyuTeiban1 = course.ToString()
                        Case "2"
                            pBoatRaceWebInfo.kekkaInfo.kekkaShinnyuTeiban2 = course.ToString()
                        Case "3"
                            pBoatRaceWebInfo.kekkaInfo.kekkaShinnyuTeiban3 = course.ToString()
                        Case "4"
                            pBoatRaceWebInfo.kekkaInfo.kekkaShinnyuTeiban4 = course.ToString()
                        Case "5"
                            pBoatRaceWebInfo.kekkaInfo.kekkaShinnyuTeiban5 = course.ToString()
                        Case "6"
                            pBoatRaceWebInfo.kekkaInfo.kekkaShinnyuTeiban6 = course.ToString()
                    End Select

                    ' The group only accepts a single digit from 1 to 6, so this is always true
                    ' for a match. CInt then indexes shussohyoInfo(1) to shussohyoInfo(6), so the
                    ' array must reach index 6.
                    If IsNumeric(teiban) = True Then
                        '艇番別着順情報をセット
                        pBoatRaceWebInfo.shussohyoInfo(CInt(teiban)).kekkaShinnyu = course.ToString()
                        ' The timing is stored exactly as captured, with no &nbsp; removal or
                        ' trimming, unlike the winning move on the next line. The same course
                        ' value goes to kekkaShinnyu here and to the kekkaInfo field above, so
                        ' both views agree.
                        pBoatRaceWebInfo.shussohyoInfo(CInt(teiban)).kekkaStart = match_Start.Groups("kekkaStart").Value
                        ' &nbsp; is not whitespace to the regex, so it can be captured as the
                        ' winning-move token. Removing it leaves an empty winning move instead of
                        ' the entity text.
                        pBoatRaceWebInfo.shussohyoInfo(CInt(teiban)).kekkaKimarite = match_Start.Groups("kekkaKimarite").Value.Replace("&nbsp;", "")
                    End If
                Next

            End If

            '結果

            Dim re_Kekka2 As New StringBuilder()

            ' The seven bet-type sections must appear in this order: 3連単 (kekka6), 3連複 (kekka7),
            ' 2連単 (kekka3), 2連複 (kekka4), 拡連複 (kekka5), 単勝 (kekka1), 複勝 (kekka2). The digit in
            ' each group name is the field prefix used below, not the section's position.
            re_Kekka2.Append("<div class=\x22grid_unit\x22>[\s\t]*?")
            ' This pattern begins at a grid_unit div rather than the is-type2 grid used for
            ' placings. It must fit in one match from there through all seven sections to the
            ' closing divs, and a failure anywhere leaves every payout field, the refund and the
            ' winning move untouched.
            re_Kekka2.Append("<div class=\x22table1\x22>[\s\t]*?")
            re_Kekka2.Append("<table class=\x22is-w495\x22>[\s\t]*?")
            ' The column widths 88, 180, 133 and 92 pixels are literal, as in the placing table,
            ' so a styling change on the page stops the match.
            re_Kekka2.Append("<colgroup span=\x221\x22 style=\x22width:88px;\x22></colgroup>[\s\t]*?")
            re_Kekka2.Append("<colgroup span=\x221\x22 style=\x22width:180px;\x22></colgroup>[\s\t]*?")
            re_Kekka2.Append("<colgroup span=\x221\x22 style=\x22width:133px;\x22></colgroup>[\s\t]*?")
            re_Kekka2.Append("<colgroup span=\x221\x22 style=\x22width:92px;\x22></colgroup>[\s\t]*?")
            re_Kekka2.Append("<thead>[\s\t]*?")
            re_Kekka2.Append("<tr class=\x22is-fs14\x22>[\s\t]*?")
            ' The header labels 勝式, 組番, 払戻金 and 人気 tie the pattern to the payout table, which
            ' shares its table classes with the placing table.
            re_Kekka2.Append("<th>勝式</th>[\s\t]*?")
            re_Kekka2.Append("<th>組番</th>[\s\t]*?")
            re_Kekka2.Append("<th>払戻金</th>[\s\t]*?")
            re_Kekka2.Append("<th>人気</th>[\s\t]*?")
            re_Kekka2.Append("</tr>[\s\t]*?")
            re_Kekka2.Append("</thead>[\s\t]*?")
            re_Kekka2.Append("<tbody>[\s\t]*?")
            ' Only a section's first row carries the bet-type label in a rowspan cell. Later rows
            ' in the section omit it, so each row-2 block starts directly with the combination
            ' cell.
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            ' The rowspan digit is accepted as any single digit and is not compared with the
            ' number of rows captured.
            re_Kekka2.Append("<td rowspan=\x22[0-9]\x22>3連単</td>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?") '組番
            ' The combination group captures the whole inner cell markup, including the numberSet1
            ' divs and spans. The payout loops parse it again with a smaller pattern.
            re_Kekka2.Append("(?<kekka6Kumiban1>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            ' The payout must sit in an is-payout1 span inside its cell, while popularity is the
            ' plain text of the next cell.
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka6Kumiban1Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka6Kumiban1Ninkii>.*?)</td>[\s\t]*?")
            re_Kekka2.Append("</tr>[\s\t]*?")
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?")
            re_Kekka2.Append("(?<kekka6Kumiban2>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka6Kumiban2Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka6Kumiban2Ninkii>.*?)</td>[\s\t]*?")
            re_Kekka2.Append("</tr>.*?") '3連単は特別で5行以上ある場合がある
            re_Kekka2.Append("</tbody>[\s\t]*?")

            re_Kekka2.Append("<tbody>[\s\t]*?")
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            ' 3連複 must come next, with its label cell reading exactly 3連複. The rowspan value is
            ' again any single digit.
            re_Kekka2.Append("<td rowspan=\x22[0-9]\x22>3連複</td>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?") '組番
            re_Kekka2.Append("(?<kekka7Kumiban1>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka7Kumiban1Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka7Kumiban1Ninkii>.*?)</td>[\s\t]*?")
            re_Kekka2.Append("</tr>[\s\t]*?")
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?")
            re_Kekka2.Append("(?<kekka7Kumiban2>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka7Kumiban2Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka7Kumiban2Ninkii>.*?)</td>[\s\t]*?")
            ' As with 3連単, rows after the second are skipped up to </tbody> and never stored.
            re_Kekka2.Append("</tr>.*?")
            re_Kekka2.Append("</tbody>[\s\t]*?")

            re_Kekka2.Append("<tbody>[\s\t]*?")
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            ' 2連単 follows the two three-boat sections. Its rows use the same cell layout, so only
            ' the label and the group prefix kekka3 differ.
            re_Kekka2.Append("<td rowspan=\x22[0-9]\x22>2連単</td>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?") '組番
            re_Kekka2.Append("(?<kekka3Kumiban1>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka3Kumiban1Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka3Kumiban1Ninkii>.*?)</td>[\s\t]*?")
            re_Kekka2.Append("</tr>[\s\t]*?")
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?")
            re_Kekka2.Append("(?<kekka3Kumiban2>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka3Kumiban2Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka3Kumiban2Ninkii>.*?)</td>[\s\t]*?")
            re_Kekka2.Append("</tr>.*?")
            re_Kekka2.Append("</tbody>[\s\t]*?")

            re_Kekka2.Append("<tbody>[\s\t]*?")
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            ' 2連複 uses the group prefix kekka4 and has the same two-row form as the sections
            ' before it.
            re_Kekka2.Append("<td rowspan=\x22[0-9]\x22>2連複</td>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?") '組番
            re_Kekka2.Append("(?<kekka4Kumiban1>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka4Kumiban1Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka4Kumiban1Ninkii>.*?)</td>[\s\t]*?")
            re_Kekka2.Append("</tr>[\s\t]*?")
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?")
            re_Kekka2.Append("(?<kekka4Kumiban2>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka4Kumiban2Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka4Kumiban2Ninkii>.*?)</td>[\s\t]*?")
            re_Kekka2.Append("</tr>.*?")
            re_Kekka2.Append("</tbody>[\s\t]*?")

            re_Kekka2.Append("<tbody>[\s\t]*?")
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            ' 拡連複 uses the prefix kekka5 and is the only section with more than three named rows
            ' in the pattern.
            re_Kekka2.Append("<td rowspan=\x22[0-9]\x22>拡連複</td>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?") '組番
            re_Kekka2.Append("(?<kekka5Kumiban1>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka5Kumiban1Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka5Kumiban1Ninkii>.*?)</td>[\s\t]*?")
            re_Kekka2.Append("</tr>[\s\t]*?")
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?")
            re_Kekka2.Append("(?<kekka5Kumiban2>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka5Kumiban2Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka5Kumiban2Ninkii>.*?)</td>[\s\t]*?")
            re_Kekka2.Append("</tr>[\s\t]*?") 'ここまで2行あったら大丈夫
            ' The pattern names five 拡連複 rows before skipping to </tbody>. Rows 3 to 5 are stored
            ' only when their cells are not blank.
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?")
            ' Rows 3 to 5 repeat the row-2 layout, and the 拡連複 loop below reads all five groups by
            ' number.
            re_Kekka2.Append("(?<kekka5Kumiban3>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka5Kumiban3Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka5Kumiban3Ninkii>.*?)</td>[\s\t]*?")
            re_Kekka2.Append("</tr>[\s\t]*?")
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?")
            re_Kekka2.Append("(?<kekka5Kumiban4>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka5Kumiban4Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka5Kumiban4Ninkii>.*?)</td>[\s\t]*?")
            re_Kekka2.Append("</tr>[\s\t]*?")
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?")
            re_Kekka2.Append("(?<kekka5Kumiban5>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka5Kumiban5Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka5Kumiban5Ninkii>.*?)</td>[\s\t]*?")
            re_Kekka2.Append("</tr>.*?")
            re_Kekka2.Append("</tbody>[\s\t]*?")

            re_Kekka2.Append("<tbody>[\s\t]*?")
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            ' 単勝 uses the prefix kekka1 and the same two-row form. Its cells hold a single boat
            ' span, which is parsed later by its own pattern.
            re_Kekka2.Append("<td rowspan=\x22[0-9]\x22>単勝</td>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?") '組番
            re_Kekka2.Append("(?<kekka1Kumiban1>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka1Kumiban1Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka1Kumiban1Ninkii>.*?)</td>[\s\t]*?")
            re_Kekka2.Append("</tr>[\s\t]*?")
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?")
            re_Kekka2.Append("(?<kekka1Kumiban2>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka1Kumiban2Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka1Kumiban2Ninkii>.*?)</td>[\s\t]*?")
            re_Kekka2.Append("</tr>.*?")
            re_Kekka2.Append("</tbody>[\s\t]*?")

            re_Kekka2.Append("<tbody>[\s\t]*?")
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            ' 複勝 uses the prefix kekka2 and is the last section. Its three named rows feed a
            ' three-pass loop below.
            re_Kekka2.Append("<td rowspan=\x22[0-9]\x22>複勝</td>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?") '組番
            re_Kekka2.Append("(?<kekka2Kumiban1>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka2Kumiban1Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka2Kumiban1Ninkii>.*?)</td>[\s\t]*?")
            re_Kekka2.Append("</tr>[\s\t]*?")
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?")
            re_Kekka2.Append("(?<kekka2Kumiban2>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka2Kumiban2Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka2Kumiban2Ninkii>.*?)</td>[\s\t]*?")
            re_Kekka2.Append("</tr>[\s\t]*?")
            ' 複勝 is read as three rows before skipping to </tbody>.
            re_Kekka2.Append("<tr class=\x22is-p3-0\x22>[\s\t]*?")
            re_Kekka2.Append("<td>[\s\t]*?")
            re_Kekka2.Append("(?<kekka2Kumiban3>.*?)")
            re_Kekka2.Append("</td>[\s\t]*?")
            re_Kekka2.Append("<td><span class=\x22is-payout1\x22>(?<kekka2Kumiban3Haraimodoshi>.*?)</span></td>[\s\t]*?")
            re_Kekka2.Append("<td>(?<kekka2Kumiban3Ninkii>.*?)</td>[\s\t]*?")
            re_Kekka2.Append("</tr>.*?")
            re_Kekka2.Append("</tbody>[\s\t]*?")

            ' After 複勝 the pattern closes the table and both enclosing divs.
            re_Kekka2.Append("</table>[\s\t]*?")
            re_Kekka2.Append("</div>[\s\t]*?")
            re_Kekka2.Append("</div>")

            Dim reg_Kekka2 = New Regex(re_Kekka2.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' The match is run against the whole page text, and its groups supply every payout row
            ' read below.
            Dim match_Kekka2 As Match = reg_Kekka2.Match(pHtmlText)

            ' These four working values are shared by all seven loops and overwritten row by row.
            ' A row found blank writes nothing, so values left from an earlier row are never
            ' stored for it.
            Dim kumibanCell As String = ""
            Dim kumiban As String = ""
            Dim haraimodoshi As String = ""
            Dim ninkii As String = ""

            ' Payouts, refunds and the winning move are all read only when this whole payout table
            ' matches. If it fails, henkan and kimarite are not read, even though their tables are
            ' matched separately.
            If match_Kekka2.Success Then

                Dim reKumiban As New StringBuilder()

                '払戻金をセット

                '３連単 払戻金
                For row_no As Integer = 1 To 2
                    ' Group names are built from the section prefix and the row number. For
                    ' example, row 2 of 3連単 reads kekka6Kumiban2, kekka6Kumiban2Haraimodoshi and
                    ' kekka6Kumiban2Ninkii.
                    kumibanCell = match_Kekka2.Groups("kekka6Kumiban" & row_no.ToString()).Value
                    ' Blank rows hold only &nbsp;. After it is removed, Trim finds them empty and
                    ' the row is skipped, so its fields keep their values from entry.
                    kumibanCell = kumibanCell.Replace("&nbsp;", "")
                    ' Because Trim runs after &nbsp; is removed, a cell holding only spaces and
                    ' line breaks also counts as blank.
                    If (kumibanCell.Trim() <> "") Then

                        ' Payout text is stripped of &nbsp;, the yen entity and commas. For
                        ' example, "&yen;1,230" becomes "1230".
                        haraimodoshi = match_Kekka2.Groups("kekka6Kumiban" & row_no.ToString() & "Haraimodoshi").Value.Replace("&nbsp;", "").Replace("&yen;", "").Replace(",", "")
                        ' Popularity only has &nbsp; removed and is not trimmed, unlike the
                        ' combination check, which trims before comparing.
                        ninkii = match_Kekka2.Groups("kekka6Kumiban" & row_no.ToString() & "Ninkii").Value.Replace("&nbsp;", "")

                        ' 不成立 and 特払 rows keep the payout, store the word itself as the
                        ' combination, set popularity to "", and raise the bet type's flag. The
                        ' flags are set to 1 here and never reset.
                        If kumibanCell.Trim() = "不成立" Then
                            ' Either row can raise the flag, so 不成立 in row 2 alone still sets
                            ' kekka6Fuseiritsu to 1.
                            pBoatRaceWebInfo.kekkaInfo.kekka6Fuseiritsu = 1

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban1 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban1Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban1Ninkii = ""
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban2 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban2Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban2Ninkii = ""
                            End Select

                        ElseIf kumibanCell.Trim() = "特払" Then
                            pBoatRaceWebInfo.kekkaInfo.kekka6Tokubarai = 1

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban1 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban1Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban1Ninkii = ""
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban2 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban2Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban2Ninkii = ""
                            End Select

                        Else

                            ' The combination builder is cleared before each use, because the same
                            ' StringBuilder serves every bet type.
                            reKumiban.Clear()
                            reKumiban.Append("<div class=\x22numberSet1 is-small\x22>[\s\t]*?")
                            reKumiban.Append("<div class=\x22numberSet1_row\x22>[\s\t]*?")
                            ' Three boat spans joined by "-" text spans are required, with any
                            ' markup between them. The digit in each is-type class is accepted but
                            ' not compared with the captured boat number.
                            reKumiban.Append("<span class=\x22numberSet1_number is-type[1-6]\x22>(?<teiban1>[1-6])</span>.*?<span class=\x22numberSet1_text\x22>-</span>.*?<span class=\x22numberSet1_number is-type[1-6]\x22>(?<teiban2>[1-6])</span>.*?<span class=\x22numberSet1_text\x22>-</span>.*?<span class=\x22numberSet1_number is-type[1-6]\x22>(?<teiban3>[1-6])</span>[\s\t]*?")
                            reKumiban.Append("</div>[\s\t]*?")
                            reKumiban.Append("</div>")

                            ' A new Regex is built for every row that reaches this branch, in each
                            ' of the seven loops.
                            Dim reg_kumiban = New Regex(reKumiban.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                            ' The pattern is matched against the cleaned cell text alone, not the
                            ' whole page, so it cannot pick up boat numbers from another table.
                            Dim match_kumiban As Match = reg_kumiban.Match(kumibanCell)

                            ' When the pattern fits, kumiban is rebuilt from the three captures,
                            ' while haraimodoshi and ninkii keep the values read above.
                            If match_kumiban.Success Then
                                ' Ordered bets join boat numbers with "-". For example, boats 1, 3
                                ' and 5 give "1-3-5".
                                kumiban = match_kumiban.Groups("teiban1").Value + "-" + match_kumiban.Groups("teiban2").Value + "-" + match_kumiban.Groups("teiban3").Value
                            Else
                                ' If the combination markup does not parse, this row's
                                ' combination, payout and popularity are all stored as "",
                                ' replacing any earlier values.
                                kumiban = ""
                                haraimodoshi = ""
                                ninkii = ""
                            End If

                            Select Case row_no
                                Case 1
                                    ' Only rows 1 and 2 exist in this loop, and each writes its
                                    ' own three fields, so row 2 never overwrites row 1.
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban1 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban1Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban1Ninkii = ninkii
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban2 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban2Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban2Ninkii = ninkii
                            End Select

                        End If

                    End If
                Next

                ' The check reads the field as it stands after the loop. It is non-empty when the
                ' first 3連単 row stored a combination, 不成立 or 特払, or when the field already held a
                ' value on entry. A blank first row leaves the field untouched; an unparsed
                ' combination stores "", which leaves kakuteiFlg unset.
                If pBoatRaceWebInfo.kekkaInfo.kekka6Kumiban1 <> "" Then
                    ' kakuteiFlg is set only from the 3連単 section and is never cleared in this
                    ' method, so a value of 1 on entry stays 1.
                    pBoatRaceWebInfo.kekkaInfo.kakuteiFlg = 1
                End If

                '３連複 払戻金
                For row_no As Integer = 1 To 2
                    ' This loop repeats the 3連単 steps with the prefix kekka7 and an "=" separator.
                    ' It does not touch kakuteiFlg.
                    kumibanCell = match_Kekka2.Groups("kekka7Kumiban" & row_no.ToString()).Value
                    kumibanCell = kumibanCell.Replace("&nbsp;", "")
                    If (kumibanCell.Trim() <> "") Then

                        haraimodoshi = match_Kekka2.Groups("kekka7Kumiban" & row_no.ToString() & "Haraimodoshi").Value.Replace("&nbsp;", "").Replace("&yen;", "").Replace(",", "")
                        ninkii = match_Kekka2.Groups("kekka7Kumiban" & row_no.ToString() & "Ninkii").Value.Replace("&nbsp;", "")

                        If kumibanCell.Trim() = "不成立" Then
                            ' The 3連複 flags are separate from the 3連単 flags, so each bet type
                            ' reports 不成立 or 特払 on its own.
                            pBoatRaceWebInfo.kekkaInfo.kekka7Fuseiritsu = 1

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban1 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban1Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban1Ninkii = ""
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban2 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban2Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban2Ninkii = ""
                            End Select

                        ElseIf kumibanCell.Trim() = "特払" Then
                            pBoatRaceWebInfo.kekkaInfo.kekka7Tokubarai = 1

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban1 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban1Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban1Ninkii = ""
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban2 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban2Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban2Ninkii = ""
                            End Select

                        Else

                            reKumiban.Clear()
                            reKumiban.Append("<div class=\x22numberSet1 is-small\x22>[\s\t]*?")
                            reKumiban.Append("<div class=\x22numberSet1_row\x22>[\s\t]*?")
                            ' Unordered bets are recognised by the "=" separator span, so a 3連複
                            ' cell shown with "-" would not parse.
                            reKumiban.Append("<span class=\x22numberSet1_number is-type[1-6]\x22>(?<teiban1>[1-6])</span>.*?<span class=\x22numberSet1_text\x22>=</span>.*?<span class=\x22numberSet1_number is-type[1-6]\x22>(?<teiban2>[1-6])</span>.*?<span class=\x22numberSet1_text\x22>=</span>.*?<span class=\x22numberSet1_number is-type[1-6]\x22>(?<teiban3>[1-6])</span>[\s\t]*?")
                            reKumiban.Append("</div>[\s\t]*?")
                            reKumiban.Append("</div>")

                            Dim reg_kumiban = New Regex(reKumiban.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                            Dim match_kumiban As Match = reg_kumiban.Match(kumibanCell)

                            If match_kumiban.Success Then
                                ' Unordered bets join with "=". For example, boats 2, 4 and 6 give
                                ' "2=4=6".
                                kumiban = match_kumiban.Groups("teiban1").Value + "=" + match_kumiban.Groups("teiban2").Value + "=" + match_kumiban.Groups("teiban3").Value
                            Else
                                ' As for 3連単, an unparsed combination stores "" in all three
                                ' fields of the row, overwriting any entry values.
                                kumiban = ""
                                haraimodoshi = ""
                                ninkii = ""
                            End If

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban1 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban1Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban1Ninkii = ninkii
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban2 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban2Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka7Kumiban2Ninkii = ninkii
                            End Select

                        End If

                    End If
                Next

                '２連単 払戻金
                For row_no As Integer = 1 To 2
                    ' 2連単 repeats the same steps with the prefix kekka3, two boats and "-" as the
                    ' separator.
                    kumibanCell = match_Kekka2.Groups("kekka3Kumiban" & row_no.ToString()).Value
                    kumibanCell = kumibanCell.Replace("&nbsp;", "")
                    If (kumibanCell.Trim() <> "") Then

                        haraimodoshi = match_Kekka2.Groups("kekka3Kumiban" & row_no.ToString() & "Haraimodoshi").Value.Replace("&nbsp;", "").Replace("&yen;", "").Replace(",", "")
                        ninkii = match_Kekka2.Groups("kekka3Kumiban" & row_no.ToString() & "Ninkii").Value.Replace("&nbsp;", "")

                        If kumibanCell.Trim() = "不成立" Then
                            pBoatRaceWebInfo.kekkaInfo.kekka3Fuseiritsu = 1

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban1 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban1Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban1Ninkii = ""
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban2 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban2Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban2Ninkii = ""
                            End Select

                        ElseIf kumibanCell.Trim() = "特払" Then
                            pBoatRaceWebInfo.kekkaInfo.kekka3Tokubarai = 1

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban1 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban1Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban1Ninkii = ""
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban2 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban2Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban2Ninkii = ""
                            End Select

                        Else

                            reKumiban.Clear()
                            reKumiban.Append("<div class=\x22numberSet1 is-small\x22>[\s\t]*?")
                            reKumiban.Append("<div class=\x22numberSet1_row\x22>[\s\t]*?")
                            ' 2連単 expects exactly two boat spans joined by "-".
                            reKumiban.Append("<span class=\x22numberSet1_number is-type[1-6]\x22>(?<teiban1>[1-6])</span>.*?<span class=\x22numberSet1_text\x22>-</span>.*?<span class=\x22numberSet1_number is-type[1-6]\x22>(?<teiban2>[1-6])</span>[\s\t]*?")
                            reKumiban.Append("</div>[\s\t]*?")
                            reKumiban.Append("</div>")

                            Dim reg_kumiban = New Regex(reKumiban.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                            Dim match_kumiban As Match = reg_kumiban.Match(kumibanCell)

                            If match_kumiban.Success Then
                                ' The page order of the two boats is kept. For example, boats 4
                                ' then 1 give "4-1".
                                kumiban = match_kumiban.Groups("teiban1").Value + "-" + match_kumiban.Groups("teiban2").Value
                            Else
                                kumiban = ""
                                haraimodoshi = ""
                                ninkii = ""
                            End If

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban1 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban1Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban1Ninkii = ninkii
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban2 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban2Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka3Kumiban2Ninkii = ninkii
                            End Select

                        End If

                    End If
                Next

                '２連複 払戻金
                For row_no As Integer = 1 To 2
                    ' 2連複 repeats the steps with the prefix kekka4, two boats and "=" as the
                    ' separator.
                    kumibanCell = match_Kekka2.Groups("kekka4Kumiban" & row_no.ToString()).Value
                    kumibanCell = kumibanCell.Replace("&nbsp;", "")
                    If (kumibanCell.Trim() <> "") Then
                        haraimodoshi = match_Kekka2.Groups("kekka4Kumiban" & row_no.ToString() & "Haraimodoshi").Value.Replace("&nbsp;", "").Replace("&yen;", "").Replace(",", "")
                        ninkii = match_Kekka2.Groups("kekka4Kumiban" & row_no.ToString() & "Ninkii").Value.Replace("&nbsp;", "")

                        If kumibanCell.Trim() = "不成立" Then
                            pBoatRaceWebInfo.kekkaInfo.kekka4Fuseiritsu = 1

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban1 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban1Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban1Ninkii = ""
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban2 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban2Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban2Ninkii = ""
                            End Select

                        ElseIf kumibanCell.Trim() = "特払" Then
                            pBoatRaceWebInfo.kekkaInfo.kekka4Tokubarai = 1

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban1 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban1Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban1Ninkii = ""
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban2 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban2Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban2Ninkii = ""
                            End Select

                        Else

                            reKumiban.Clear()
                            reKumiban.Append("<div class=\x22numberSet1 is-small\x22>[\s\t]*?")
                            reKumiban.Append("<div class=\x22numberSet1_row\x22>[\s\t]*?")
                            ' This two-boat "=" pattern is identical to the one used for 拡連複
                            ' below.
                            reKumiban.Append("<span class=\x22numberSet1_number is-type[1-6]\x22>(?<teiban1>[1-6])</span>.*?<span class=\x22numberSet1_text\x22>=</span>.*?<span class=\x22numberSet1_number is-type[1-6]\x22>(?<teiban2>[1-6])</span>[\s\t]*?")
                            reKumiban.Append("</div>[\s\t]*?")
                            reKumiban.Append("</div>")

                            Dim reg_kumiban = New Regex(reKumiban.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                            Dim match_kumiban As Match = reg_kumiban.Match(kumibanCell)

                            If match_kumiban.Success Then
                                kumiban = match_kumiban.Groups("teiban1").Value + "=" + match_kumiban.Groups("teiban2").Value
                            Else
                                kumiban = ""
                                haraimodoshi = ""
                                ninkii = ""
                            End If

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban1 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban1Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban1Ninkii = ninkii
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban2 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban2Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka4Kumiban2Ninkii = ninkii
                            End Select

                        End If

                    End If
                Next

                '拡連複 払戻金

                For row_no As Integer = 1 To 5
                    ' The five passes match the five named 拡連複 row groups, and each row writes its
                    ' own field set, kekka5Kumiban1 to kekka5Kumiban5.
                    kumibanCell = match_Kekka2.Groups("kekka5Kumiban" & row_no.ToString()).Value
                    kumibanCell = kumibanCell.Replace("&nbsp;", "")
                    If (kumibanCell.Trim() <> "") Then
                        haraimodoshi = match_Kekka2.Groups("kekka5Kumiban" & row_no.ToString() & "Haraimodoshi").Value.Replace("&nbsp;", "").Replace("&yen;", "").Replace(",", "")
                        ninkii = match_Kekka2.Groups("kekka5Kumiban" & row_no.ToString() & "Ninkii").Value.Replace("&nbsp;", "")

                        If kumibanCell.Trim() = "不成立" Then
                            ' As elsewhere, any row reading 不成立 raises kekka5Fuseiritsu, even if
                            ' other rows hold normal combinations.
                            pBoatRaceWebInfo.kekkaInfo.kekka5Fuseiritsu = 1

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban1 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban1Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban1Ninkii = ""
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban2 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban2Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban2Ninkii = ""
                                Case 3
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban3 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban3Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban3Ninkii = ""
                                Case 4
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban4 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban4Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban4Ninkii = ""
                                Case 5
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban5 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban5Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban5Ninkii = ""
                            End Select

                        ElseIf kumibanCell.Trim() = "特払" Then
                            pBoatRaceWebInfo.kekkaInfo.kekka5Tokubarai = 1

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban1 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban1Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban1Ninkii = ""
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban2 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban2Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban2Ninkii = ""
                                Case 3
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban3 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban3Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban3Ninkii = ""
                                Case 4
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban4 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban4Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban4Ninkii = ""
                                Case 5
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban5 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban5Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban5Ninkii = ""
                            End Select

                        Else

                            reKumiban.Clear()
                            reKumiban.Append("<div class=\x22numberSet1 is-small\x22>[\s\t]*?")
                            reKumiban.Append("<div class=\x22numberSet1_row\x22>[\s\t]*?")
                            reKumiban.Append("<span class=\x22numberSet1_number is-type[1-6]\x22>(?<teiban1>[1-6])</span>.*?<span class=\x22numberSet1_text\x22>=</span>.*?<span class=\x22numberSet1_number is-type[1-6]\x22>(?<teiban2>[1-6])</span>[\s\t]*?")
                            reKumiban.Append("</div>[\s\t]*?")
                            reKumiban.Append("</div>")

                            Dim reg_kumiban = New Regex(reKumiban.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                            Dim match_kumiban As Match = reg_kumiban.Match(kumibanCell)

                            If match_kumiban.Success Then
                                ' For example, boats 1 and 3 give "1=3", in the order the page
                                ' lists them.
                                kumiban = match_kumiban.Groups("teiban1").Value + "=" + match_kumiban.Groups("teiban2").Value
                            Else
                                kumiban = ""
                                haraimodoshi = ""
                                ninkii = ""
                            End If

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban1 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban1Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban1Ninkii = ninkii
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban2 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban2Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban2Ninkii = ninkii
                                Case 3
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban3 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban3Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban3Ninkii = ninkii
                                Case 4
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban4 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban4Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban4Ninkii = ninkii
                                Case 5
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban5 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban5Haraimodoshi = haraimodoshi
                                    pBoatRaceWebInfo.kekkaInfo.kekka5Kumiban5Ninkii = ninkii
                            End Select

                        End If

                    End If
                Next

                '単勝 払戻金

                For row_no As Integer = 1 To 2
                    ' 単勝 repeats the steps with the prefix kekka1 over two rows, using a
                    ' single-boat pattern.
                    kumibanCell = match_Kekka2.Groups("kekka1Kumiban" & row_no.ToString()).Value
                    kumibanCell = kumibanCell.Replace("&nbsp;", "")
                    If (kumibanCell.Trim() <> "") Then
                        ' Win and place rows store only the combination and payout; no popularity
                        ' is read for them.
                        haraimodoshi = match_Kekka2.Groups("kekka1Kumiban" & row_no.ToString() & "Haraimodoshi").Value.Replace("&nbsp;", "").Replace("&yen;", "").Replace(",", "")

                        ' 単勝 and 複勝 rows reading 不成立 or 特払 store the word and the payout only,
                        ' because these bet types have no popularity field to blank.
                        If kumibanCell.Trim() = "不成立" Then
                            pBoatRaceWebInfo.kekkaInfo.kekka1Fuseiritsu = 1

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka1Kumiban1 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka1Kumiban1Haraimodoshi = haraimodoshi
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka1Kumiban2 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka1Kumiban2Haraimodoshi = haraimodoshi
                            End Select

                        ElseIf kumibanCell.Trim() = "特払" Then
                            pBoatRaceWebInfo.kekkaInfo.kekka1Tokubarai = 1

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka1Kumiban1 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka1Kumiban1Haraimodoshi = haraimodoshi
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka1Kumiban2 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka1Kumiban2Haraimodoshi = haraimodoshi
                            End Select

                        Else

                            reKumiban.Clear()
                            reKumiban.Append("<div class=\x22numberSet1 is-small\x22>[\s\t]*?")
                            reKumiban.Append("<div class=\x22numberSet1_row\x22>[\s\t]*?")
                            ' The trailing .*? before > lets the number span carry extra
                            ' attributes, which the multi-boat patterns do not allow.
                            reKumiban.Append("<span class=\x22numberSet1_number is-type[1-6]\x22.*?>(?<teiban1>[1-6])</span>[\s\t]*?")
                            reKumiban.Append("</div>[\s\t]*?")
                            reKumiban.Append("</div>")

                            Dim reg_kumiban = New Regex(reKumiban.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                            Dim match_kumiban As Match = reg_kumiban.Match(kumibanCell)

                            If match_kumiban.Success Then
                                ' Only the boat number is stored as the combination, for example
                                ' "3".
                                kumiban = match_kumiban.Groups("teiban1").Value
                            Else
                                kumiban = ""
                                haraimodoshi = ""
                                ' ninkii is cleared here, but this loop stores it in no field.
                                ninkii = ""
                            End If

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka1Kumiban1 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka1Kumiban1Haraimodoshi = haraimodoshi
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka1Kumiban2 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka1Kumiban2Haraimodoshi = haraimodoshi
                            End Select

                        End If

                    End If
                Next

                '複勝 払戻金

                For row_no As Integer = 1 To 3
                    ' 複勝 runs three passes, one for each named row group, kekka2Kumiban1 to
                    ' kekka2Kumiban3.
                    kumibanCell = match_Kekka2.Groups("kekka2Kumiban" & row_no.ToString()).Value
                    kumibanCell = kumibanCell.Replace("&nbsp;", "")
                    If (kumibanCell.Trim() <> "") Then
                        haraimodoshi = match_Kekka2.Groups("kekka2Kumiban" & row_no.ToString() & "Haraimodoshi").Value.Replace("&nbsp;", "").Replace("&yen;", "").Replace(",", "")

                        If kumibanCell.Trim() = "不成立" Then
                            pBoatRaceWebInfo.kekkaInfo.kekka2Fuseiritsu = 1

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban1 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban1Haraimodoshi = haraimodoshi
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban2 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban2Haraimodoshi = haraimodoshi
                                Case 3
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban3 = "不成立"
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban3Haraimodoshi = haraimodoshi
                            End Select

                        ElseIf kumibanCell.Trim() = "特払" Then
                            pBoatRaceWebInfo.kekkaInfo.kekka2Tokubarai = 1

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban1 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban1Haraimodoshi = haraimodoshi
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban2 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban2Haraimodoshi = haraimodoshi
                                Case 3
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban3 = "特払"
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban3Haraimodoshi = haraimodoshi
                            End Select

                        Else

                            reKumiban.Clear()
                            reKumiban.Append("<div class=\x22numberSet1 is-small\x22>[\s\t]*?")
                            reKumiban.Append("<div class=\x22numberSet1_row\x22>[\s\t]*?")
                            reKumiban.Append("<span class=\x22numberSet1_number is-type[1-6]\x22.*?>(?<teiban1>[1-6])</span>[\s\t]*?")
                            reKumiban.Append("</div>[\s\t]*?")
                            reKumiban.Append("</div>")

                            Dim reg_kumiban = New Regex(reKumiban.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                            Dim match_kumiban As Match = reg_kumiban.Match(kumibanCell)

                            If match_kumiban.Success Then
                                ' As for 単勝, the single boat number becomes the combination, for
                                ' example "5".
                                kumiban = match_kumiban.Groups("teiban1").Value
                            Else
                                kumiban = ""
                                haraimodoshi = ""
                                ninkii = ""
                            End If

                            Select Case row_no
                                Case 1
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban1 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban1Haraimodoshi = haraimodoshi
                                Case 2
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban2 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban2Haraimodoshi = haraimodoshi
                                Case 3
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban3 = kumiban
                                    pBoatRaceWebInfo.kekkaInfo.kekka2Kumiban3Haraimodoshi = haraimodoshi
                            End Select

                        End If

                    End If
                Next

                ''返還
                Dim reHenkan As New StringBuilder()
                ' The refund panel is matched on its own table class and header.
                reHenkan.Append("<table class=\x22is-w243 is-h168\x22>[\s\t]*?")
                reHenkan.Append("<thead>[\s\t]*?")
                reHenkan.Append("<tr class=\x22is-fs14\x22>[\s\t]*?")
                reHenkan.Append("<th>返還</th>[\s\t]*?")
                reHenkan.Append("</tr>[\s\t]*?")
                reHenkan.Append("</thead>[\s\t]*?")
                reHenkan.Append("<tbody>[\s\t]*?")
                reHenkan.Append("<tr>[\s\t]*?")
                ' The lazy capture stops at the first </td> after optional whitespace, so the cell
                ' may hold any number of boat spans.
                reHenkan.Append("<td>(?<henkan>.*?)[\s\t]*?")
                reHenkan.Append("</td>[\s\t]*?")
                reHenkan.Append("</tr>[\s\t]*?")
                reHenkan.Append("</tbody>[\s\t]*?")
                reHenkan.Append("</table>")

                Dim regHenkan = New Regex(reHenkan.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                ' The refund table is searched across the whole page, independent of where the
                ' payout table matched.
                Dim matchHenkan As Match = regHenkan.Match(pHtmlText)

                ' Without a matching refund table, henkan keeps its entry value unchanged.
                If matchHenkan.Success Then
                    ' Refunded boats are detected by class names inside the cell, not by the
                    ' visible text. They are appended in boat order 1 to 6 whatever the page
                    ' order, so boats 5 and 2 give "25".
                    Dim mojiHenkan As String = matchHenkan.Groups("henkan").Value
                    ' CompareMethod.Text makes the class-name search case-insensitive.
                    If InStr(mojiHenkan, "numberSet1_number is-type1", CompareMethod.Text) <> 0 Then
                        ' henkan is appended to rather than assigned, so it must be empty on entry
                        ' for it to list only this page's boats.
                        pBoatRaceWebInfo.kekkaInfo.henkan &= "1"
                    End If
                    If InStr(mojiHenkan, "numberSet1_number is-type2", CompareMethod.Text) <> 0 Then
                        pBoatRaceWebInfo.kekkaInfo.henkan &= "2"
                    End If
                    If InStr(mojiHenkan, "numberSet1_number is-type3", CompareMethod.Text) <> 0 Then
                        pBoatRaceWebInfo.kekkaInfo.henkan &= "3"
                    End If
                    If InStr(mojiHenkan, "numberSet1_number is-type4", CompareMethod.Text) <> 0 Then
                        pBoatRaceWebInfo.kekkaInfo.henkan &= "4"
                    End If
                    If InStr(mojiHenkan, "numberSet1_number is-type5", CompareMethod.Text) <> 0 Then
                        pBoatRaceWebInfo.kekkaInfo.henkan &= "5"
                    End If
                    ' Each boat is appended at most once, however often its class appears in the
                    ' cell, so henkan grows by zero to six characters.
                    If InStr(mojiHenkan, "numberSet1_number is-type6", CompareMethod.Text) <> 0 Then
                        pBoatRaceWebInfo.kekkaInfo.henkan &= "6"
                    End If
                End If

                ''決まり手

                Dim rekimarite As New StringBuilder()
                ' The winning-move panel is matched on its own table class and header.
                rekimarite.Append("<table class=\x22is-w243 is-h108__3rdadd\x22>[\s\t]*?")
                rekimarite.Append("<thead>[\s\t]*?")
                rekimarite.Append("<tr class=\x22is-fs14\x22>[\s\t]*?")
                rekimarite.Append("<th>決まり手</th>[\s\t]*?")
                rekimarite.Append("</tr>[\s\t]*?")
                rekimarite.Append("</thead>[\s\t]*?")
                rekimarite.Append("<tbody>[\s\t]*?")
                rekimarite.Append("<tr>[\s\t]*?")
                ' The cell class is-fs16 is part of the pattern, and the winning move is the
                ' lazily captured text of that cell.
                rekimarite.Append("<td class=\x22is-fs16\x22>(?<kimarite>.*?)</td>[\s\t]*?")
                rekimarite.Append("</tr>[\s\t]*?")
                rekimarite.Append("</tbody>[\s\t]*?")
                rekimarite.Append("</table>")

                Dim regKimarite = New Regex(rekimarite.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                ' The winning-move table is also searched over the whole page, and its first match
                ' is used.
                Dim matchKimarite As Match = regKimarite.Match(pHtmlText)

                If matchKimarite.Success Then
                    ' &nbsp; is removed and the text trimmed. kimarite keeps its entry value when
                    ' this table does not match.
                    pBoatRaceWebInfo.kekkaInfo.kimarite = matchKimarite.Groups("kimarite").Value.Replace("&nbsp;", "").Trim()
                End If

            End If

            '水面気象情報
            If InStr(pHtmlText, "水面気象情報") <> 0 Then
                ' The whole weather panel is matched as one pattern in page order: direction and
                ' air temperature, weather, wind speed, wind direction, water temperature, wave
                ' height, then the corner image. If any unit is missing or reordered, the match
                ' fails and no weather field is set.
                Dim reWeather As New StringBuilder()
                ' The title paragraph starts the match. From there every unit must follow with
                ' only whitespace between tags.
                reWeather.Append("<p class=\x22weather1_title\x22>水面気象情報</p>[\s\t]*?")
                reWeather.Append("<div class=\x22weather1_body is-type1__3rdadd\x22>[\s\t]*?")
                ' The direction unit carries both the page's direction class and the
                ' air-temperature label.
                reWeather.Append("<div class=\x22weather1_bodyUnit is-direction\x22>[\s\t]*?")
                ' The direction index is taken from the class name that sits between
                ' weather1_bodyUnitImage and is-type1__3rdadd.
                reWeather.Append("<p class=\x22weather1_bodyUnitImage (?<direction>.*?) is-type1__3rdadd\x22></p>[\s\t]*?")
                reWeather.Append("<div class=\x22weather1_bodyUnitLabel\x22>[\s\t]*?")
                reWeather.Append("<span class=\x22weather1_bodyUnitLabelTitle\x22>気温</span>[\s\t]*?")
                reWeather.Append("<span class=\x22weather1_bodyUnitLabelData\x22>[\s\t]*?")
                ' The air temperature is the text before </span>. It is stored only after &nbsp;
                ' removal and Trim.
                reWeather.Append("(?<kion>.*?)[\s\t]*?")
                reWeather.Append("</span>[\s\t]*?")
                reWeather.Append("</div>[\s\t]*?")
                reWeather.Append("</div>[\s\t]*?")
                reWeather.Append("<div class=\x22weather1_bodyUnit is-weather\x22>[\s\t]*?")
                ' The weather image class digit is accepted but not captured, so the stored
                ' weather comes from the label text.
                reWeather.Append("<p class=\x22weather1_bodyUnitImage is-weather[0-9]\x22></p>[\s\t]*?")
                reWeather.Append("<div class=\x22weather1_bodyUnitLabel\x22>[\s\t]*?")
                reWeather.Append("<span class=\x22weather1_bodyUnitLabelTitle\x22>[\s\t]*?")
                ' tenko is the label title text itself, because this unit has no separate data
                ' span.
                reWeather.Append("(?<tenko>.*?)[\s\t]*?")
                reWeather.Append("</span>[\s\t]*?")
                reWeather.Append("</div>[\s\t]*?")
                reWeather.Append("</div>[\s\t]*?")
                reWeather.Append("<div class=\x22weather1_bodyUnit is-wind\x22>[\s\t]*?")
                reWeather.Append("<div class=\x22weather1_bodyUnitLabel\x22>[\s\t]*?")
                reWeather.Append("<span class=\x22weather1_bodyUnitLabelTitle\x22>風速</span>[\s\t]*?")
                reWeather.Append("<span class=\x22weather1_bodyUnitLabelData\x22>[\s\t]*?")
                ' fusoku comes from the wind unit's data span and is stored only after the
                ' direction checks pass.
                reWeather.Append("(?<fusoku>.*?)[\s\t]*?")
                reWeather.Append("</span>[\s\t]*?")
                reWeather.Append("</div>[\s\t]*?")
                reWeather.Append("</div>[\s\t]*?")
                reWeather.Append("<div class=\x22weather1_bodyUnit is-windDirection\x22>[\s\t]*?")
                ' Unlike the direction capture, no trailing class is required here, so the group
                ' takes the whole class text up to the closing quote.
                reWeather.Append("<p class=\x22weather1_bodyUnitImage (?<winddirection>.*?)\x22></p>[\s\t]*?")
                reWeather.Append("</div>[\s\t]*?")
                reWeather.Append("<div class=\x22weather1_bodyUnit is-waterTemperature\x22>[\s\t]*?")
                reWeather.Append("<div class=\x22weather1_bodyUnitLabel\x22>[\s\t]*?")
                reWeather.Append("<span class=\x22weather1_bodyUnitLabelTitle\x22>水温</span>[\s\t]*?")
                reWeather.Append("<span class=\x22weather1_bodyUnitLabelData\x22>[\s\t]*?")
                ' suion is read from the water-temperature unit's data span.
                reWeather.Append("(?<suion>.*?)[\s\t]*?")
                reWeather.Append("</span>[\s\t]*?")
                reWeather.Append("</div>[\s\t]*?")
                reWeather.Append("</div>[\s\t]*?")
                reWeather.Append("<div class=\x22weather1_bodyUnit is-wave\x22>[\s\t]*?")
                reWeather.Append("<div class=\x22weather1_bodyUnitLabel\x22>[\s\t]*?")
                reWeather.Append("<span class=\x22weather1_bodyUnitLabelTitle\x22>波高</span>[\s\t]*?")
                reWeather.Append("<span class=\x22weather1_bodyUnitLabelData\x22>[\s\t]*?")
                ' hako is read from the wave unit's data span.
                reWeather.Append("(?<hako>.*?)[\s\t]*?")
                reWeather.Append("</span>[\s\t]*?")
                reWeather.Append("</div>[\s\t]*?")
                reWeather.Append("</div>[\s\t]*?")
                reWeather.Append("<div class=\x22weather1_corner\x22>[\s\t]*?")
                ' The pattern is anchored on the corner image tag. Its path and size are part of
                ' the match.
                reWeather.Append("<img src=\x22/static_extra/pc/images/img_corner1_2.png\x22 width=\x22191\x22 height=\x2234\x22 alt=\x22\x22[\s]*?/>[\s\t]*?")
                reWeather.Append("</div>[\s\t]*?")
                reWeather.Append("</div>")

                Dim regWeather = New Regex(reWeather.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                ' Only the first match on the page is used.
                Dim matchWeather As Match = regWeather.Match(pHtmlText)

                ' Weather and wave height are stored as soon as the block matches, before the
                ' numeric check on the direction classes.
                If matchWeather.Success Then
                    pBoatRaceWebInfo.kekkaInfo.tenko = matchWeather.Groups("tenko").Value.Replace("&nbsp;", "").Trim()
                    pBoatRaceWebInfo.kekkaInfo.hako = matchWeather.Groups("hako").Value.Replace("&nbsp;", "").Trim()

                    ' The class text is reduced to its trailing index. For example, a capture of
                    ' "is-direction9" leaves "9", which must pass IsNumeric below.
                    Dim moji_direction As String = matchWeather.Groups("direction").Value.Replace("is-direction", "")
                    ' The same reduction applies to the wind class. A capture of "is-wind5" leaves
                    ' "5".
                    Dim moji_winddirection As String = matchWeather.Groups("winddirection").Value.Replace("is-wind", "")

                    ' Both class suffixes must be numeric. Otherwise none of the wind, wind speed,
                    ' air temperature or water temperature fields are set, while tenko and hako
                    ' above have already been written.
                    If IsNumeric(moji_direction) AndAlso IsNumeric(moji_winddirection) Then
                        ' direction only sets the rotation below. windDirection is used twice:
                        ' rotated for the compass name and raw for the wind classification.
                        Dim direction As Integer = CInt(moji_direction)
                        Dim windDirection As Integer = CInt(moji_winddirection)
                        Dim offset As Integer
                        Dim kazamuki1Index As Integer

                        ' The wind index is rotated by the page's direction index so that
                        ' kazamuki1Index below becomes a compass point, with offset =
                        ' 17 - direction. For example, direction 9 and windDirection 3 give
                        ' offset 8 and kazamuki1Index 11, which maps to 北東 below.
                        offset = 17 - direction
                        ' When offset equals 16, the wind index is used without rotation.
                        If offset = 16 Then
                            ' For example, direction 1 gives offset 16, so windDirection 6 maps
                            ' straight to index 6, 西北西.
                            kazamuki1Index = windDirection
                        Else
                            ' For example, direction 5 and windDirection 14 give offset 12 and a
                            ' sum of 26, which is wrapped below to 10, 北北東.
                            kazamuki1Index = windDirection + offset
                            ' Only sums of 17 or more are wrapped back, by subtracting 16. A
                            ' result outside 1 to 16 matches no case below, and kazamuki1 keeps
                            ' the value it had on entry.
                            If kazamuki1Index >= 17 Then
                                ' For example, direction 2 and windDirection 16 give offset 15 and
                                ' a sum of 31, which becomes 15, 東南.
                                kazamuki1Index -= 16
                            End If
                        End If

                        ' The sixteen compass points run clockwise from 南 at index 1, each 360 /
                        ' 16 = 22.5 degrees apart: 5 is 西, 9 is 北, 13 is 東.
                        Select Case kazamuki1Index
                            ' Each case writes kazamuki1 only; kazamuki2 is set in the second
                            ' Select from the raw index.
                            Case 1
                                pBoatRaceWebInfo.kekkaInfo.kazamuki1 = "南"
                            Case 2
                                pBoatRaceWebInfo.kekkaInfo.kazamuki1 = "南南西"
                            Case 3
                                pBoatRaceWebInfo.kekkaInfo.kazamuki1 = "南西"
                            Case 4
                                pBoatRaceWebInfo.kekkaInfo.kazamuki1 = "西南西"
                            Case 5
                                pBoatRaceWebInfo.kekkaInfo.kazamuki1 = "西"
                            Case 6
                                pBoatRaceWebInfo.kekkaInfo.kazamuki1 = "西北西"
                            Case 7
                                pBoatRaceWebInfo.kekkaInfo.kazamuki1 = "北西"
                            Case 8
                                pBoatRaceWebInfo.kekkaInfo.kazamuki1 = "北北西"
                            Case 9
                                pBoatRaceWebInfo.kekkaInfo.kazamuki1 = "北"
                            Case 10
                                pBoatRaceWebInfo.kekkaInfo.kazamuki1 = "北北東"
                            Case 11
                                pBoatRaceWebInfo.kekkaInfo.kazamuki1 = "北東"
                            Case 12
                                pBoatRaceWebInfo.kekkaInfo.kazamuki1 = "東北東"
                            Case 13
                                pBoatRaceWebInfo.kekkaInfo.kazamuki1 = "東"
                            Case 14
                                pBoatRaceWebInfo.kekkaInfo.kazamuki1 = "東南東"
                            Case 15
                                pBoatRaceWebInfo.kekkaInfo.kazamuki1 = "東南"
                            Case 16
                                pBoatRaceWebInfo.kekkaInfo.kazamuki1 = "南南東"
                        End Select

                        ' This classification reads the unrotated windDirection, not
                        ' kazamuki1Index, so it does not depend on direction. For example,
                        ' windDirection 5 is always 追い風. Index 17 means no wind.
                        Select Case windDirection
                            Case 17
                                ' This case runs after the compass name was set, so it must stay
                                ' after the first Select. It blanks any compass name already
                                ' written for a calm reading.
                                pBoatRaceWebInfo.kekkaInfo.kazamuki2 = "無風"
                                pBoatRaceWebInfo.kekkaInfo.kazamuki1 = ""
                            ' Indices 3 to 7 form the tail-wind group and 11 to 15 the head-wind
                            ' group, five each. The two crosswind groups, 8 to 10 and 16, 1, 2,
                            ' are three wide each.
                            Case 3, 4, 5, 6, 7
                                pBoatRaceWebInfo.kekkaInfo.kazamuki2 = "追い風"
                            Case 8, 9, 10
                                pBoatRaceWebInfo.kekkaInfo.kazamuki2 = "左横風"
                            Case 11, 12, 13, 14, 15
                                pBoatRaceWebInfo.kekkaInfo.kazamuki2 = "向い風"
                            ' Together the cases cover 1 to 17, and any other index leaves
                            ' kazamuki2 at its entry value.
                            Case 1, 2, 16
                                pBoatRaceWebInfo.kekkaInfo.kazamuki2 = "右横風"
                        End Select

                        ' Wind speed, air temperature and water temperature are stored only inside
                        ' the numeric direction check, unlike tenko and hako.
                        pBoatRaceWebInfo.kekkaInfo.fusoku = matchWeather.Groups("fusoku").Value.Replace("&nbsp;", "").Trim()
                        ' These three fields have &nbsp; removed and are trimmed, like tenko and
                        ' hako.
                        pBoatRaceWebInfo.kekkaInfo.kion = matchWeather.Groups("kion").Value.Replace("&nbsp;", "").Trim()
                        pBoatRaceWebInfo.kekkaInfo.suion = matchWeather.Groups("suion").Value.Replace("&nbsp;", "").Trim()

                    End If

                End If

            End If

        Catch oce As OperationCanceledException
            ' Throw without an argument keeps the original stack trace. Nothing here undoes fields
            ' already written before the exception.
            Throw
        Catch ex As Exception
            ' Every other exception propagates unchanged in the same way.
            Throw
        Finally
        End Try

    End Sub


#End Region
End Class
