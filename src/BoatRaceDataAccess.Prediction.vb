' Parses pages from the boat race site into the caller's BoatRaceWebInfoStruct, which both public
' methods receive ByRef and fill in place. AnalyzeShussohyoHTML runs one large regular expression
' over the start-list HTML, treats each matching tbody as one racer and stores that racer's
' profile, statistics and recent finishing positions under the racer's boat number.
' AnalyzeComputerizedPredictionHTML parses the prediction page into a DOM with AngleSharp. It
' finds the focus unit by its heading text and reads up to ten combination rows through
' GetYosoKaime, plus a level number taken from a CSS class. Both methods rethrow every exception
' unchanged, so a failure can leave the struct partly filled.
Imports System.Text
Imports System.Text.RegularExpressions
Imports AngleSharp
Imports AngleSharp.Dom
Imports AngleSharp.Html.Parser
Imports KCom = Kcommon.CommonModule
Imports SCom = Kcommon.StrConvInfo
Imports TCom = Kcommon.TypeChangeCom
Imports MCom = Kcommon.MathCom

Partial Public Class BoatRaceDataAccess
    Implements IDisposable

'''	<summary>
'''	出走表の基本項目の取得
'''	</summary>
Public Sub AnalyzeShussohyoHTML(ByVal pHtmlText As String, ByRef pBoatRaceWebInfo As BoatRaceWebInfoStruct)
	' Both Catch branches rethrow, so a regex, conversion or index error reaches the caller after
	' some racers may already have been written.
	Try
		' A page that contains the no-data message returns at once and leaves pBoatRaceWebInfo
		' exactly as it was passed in.
		If InStr(pHtmlText, "データはありません") <> 0 Then
			Return
		End If

		' The pattern matches one tbody made of four rows: profile, statistics and the first
		' result row, then three more rows of fourteen cells each. The lazy .*? groups and
		' [\s\t]*? gaps let the whitespace between tags vary.
		Dim wSb As New System.Text.StringBuilder
		wSb.Append("<tbody.*?>[\s\t]*?")
		wSb.Append("<tr>[\s\t]*?")
		' \x22 is a double quote; the boat-number cell must carry the class is-boatColor plus one
		' digit and span four rows.
		wSb.Append("<td class=\x22is-boatColor[0-9] is-fs14\x22 rowspan=\x224\x22>(?<teiban>.*?)</td>[\s\t]*?")
		wSb.Append("<td rowspan=\x224\x22>[\s\t]*?")
		wSb.Append("<a .*?><img .*?/></a>[\s\t]*?")
		wSb.Append("</td>[\s\t]*?")
		wSb.Append("<td rowspan=\x224\x22>[\s\t]*?")
		wSb.Append("<div .*?>[\s\t]*?")
		' The registration number is the text before the slash, and the class comes from the span
		' that follows it.
		wSb.Append("(?<torokuNo>.*?)[\s\t]*?")
		wSb.Append("/[\s\t]*<span .*?>(?<kyubetsu>.*?)</span>[\s\t]*?")
		wSb.Append("</div>[\s\t]*?")
		wSb.Append("<div class=\x22is-fs18 is-fBold\x22>[\s\t]*?")
		wSb.Append("<a .*?>(?<name>.*?)</a>[\s\t]*?")
		wSb.Append("</div>[\s\t]*?")
		wSb.Append("<div class=\x22is-fs11\x22>[\s\t]*?")
		' Branch and birthplace are split by a slash, then a br tag, then age and weight split by
		' another slash.
		wSb.Append("(?<shibu>.*?)/(?<shusshin>.*?)[\s\t]*?")
		wSb.Append("<br[\s]*?/>(?<nenrei>.*?)/(?<weight>.*?)[\s\t]*?")
		wSb.Append("</div>[\s\t]*?")
		wSb.Append("</td>[\s\t]*?")
		wSb.Append("<td.*?>[\s\t]*?")
		' The literal letters F and L prefix the two counts, and the third line of the cell is the
		' average start.
		wSb.Append("F(?<fcount>.*?)[\s\t]*?")
		wSb.Append("<br[\s]*?/>L(?<lcount>.*?)[\s\t]*?")
		wSb.Append("<br[\s]*?/>(?<averageStart>.*?)[\s\t]*?")
		wSb.Append("</td>[\s\t]*?")
		wSb.Append("<td.*?>[\s\t]*?")
		wSb.Append("(?<zenkokuShoritsu>.*?)[\s\t]*?")
		wSb.Append("<br[\s]*?/>(?<zenkoku2ritsu>.*?)[\s\t]*?")
		wSb.Append("<br[\s]*?/>(?<zenkoku3ritsu>.*?)[\s\t]*?")
		wSb.Append("</td>[\s\t]*?")
		wSb.Append("<td.*?>[\s\t]*?")
		wSb.Append("(?<tochiShoritsu>.*?)[\s\t]*?")
		wSb.Append("<br[\s]*?/>(?<tochi2ritsu>.*?)[\s\t]*?")
		wSb.Append("<br[\s]*?/>(?<tochi3ritsu>.*?)[\s\t]*?")
		wSb.Append("</td>[\s\t]*?")
		wSb.Append("<td.*?>[\s\t]*?")
		wSb.Append("(?<motorNo>.*?)[\s\t]*?")
		wSb.Append("<br[\s]*?/>(?<motor2ritsu>.*?)[\s\t]*?")
		wSb.Append("<br[\s]*?/>(?<motor3ritsu>.*?)[\s\t]*?")
		wSb.Append("</td>[\s\t]*?")
		wSb.Append("<td.*?>[\s\t]*?")
		wSb.Append("(?<boatNo>.*?)[\s\t]*?")
		wSb.Append("<br[\s]*?/>(?<boat2ritsu>.*?)[\s\t]*?")
		wSb.Append("<br[\s]*?/>(?<boat3ritsu>.*?)[\s\t]*?")
		wSb.Append("</td>[\s\t]*?")
		wSb.Append("<td rowspan=\x224\x22>[\s]*?</td>[\s\t]*?")
		wSb.Append("<td class=\x22(?<seiseki11TeibanStyle>.*?)\x22>(?<seiseki11RaceNo>.*?)</td>[\s\t]*?")
		wSb.Append("<td class=\x22(?<seiseki12TeibanStyle>.*?)\x22>(?<seiseki12RaceNo>.*?)</td>[\s\t]*?")
		wSb.Append("<td class=\x22(?<seiseki21TeibanStyle>.*?)\x22>(?<seiseki21RaceNo>.*?)</td>[\s\t]*?")
		wSb.Append("<td class=\x22(?<seiseki22TeibanStyle>.*?)\x22>(?<seiseki22RaceNo>.*?)</td>[\s\t]*?")
		wSb.Append("<td class=\x22(?<seiseki31TeibanStyle>.*?)\x22>(?<seiseki31RaceNo>.*?)</td>[\s\t]*?")
		wSb.Append("<td class=\x22(?<seiseki32TeibanStyle>.*?)\x22>(?<seiseki32RaceNo>.*?)</td>[\s\t]*?")
		wSb.Append("<td class=\x22(?<seiseki41TeibanStyle>.*?)\x22>(?<seiseki41RaceNo>.*?)</td>[\s\t]*?")
		wSb.Append("<td class=\x22(?<seiseki42TeibanStyle>.*?)\x22>(?<seiseki42RaceNo>.*?)</td>[\s\t]*?")
		wSb.Append("<td class=\x22(?<seiseki51TeibanStyle>.*?)\x22>(?<seiseki51RaceNo>.*?)</td>[\s\t]*?")
		wSb.Append("<td class=\x22(?<seiseki52TeibanStyle>.*?)\x22>(?<seiseki52RaceNo>.*?)</td>[\s\t]*?")
		wSb.Append("<td class=\x22(?<seiseki61TeibanStyle>.*?)\x22>(?<seiseki61RaceNo>.*?)</td>[\s\t]*?")
		wSb.Append("<td class=\x22(?<seiseki62TeibanStyle>.*?)\x22>(?<seiseki62RaceNo>.*?)</td>[\s\t]*?")
		wSb.Append("<td class=\x22(?<seiseki71TeibanStyle>.*?)\x22>(?<seiseki71RaceNo>.*?)</td>[\s\t]*?")
		wSb.Append("<td class=\x22(?<seiseki72TeibanStyle>.*?)\x22>(?<seiseki72RaceNo>.*?)</td>[\s\t]*?")
		' The last cell of the first row closes the per-racer block of that row.
		wSb.Append("<td rowspan=\x224\x22>(?<hayamiLinkMoji>.*?)</td>[\s\t]*?")
		wSb.Append("</tr>[\s\t]*?")

		' The next three rows are expected to list their cells in the same fourteen-column order
		' as the first row.
		wSb.Append("<tr>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki11Shinnyu>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki12Shinnyu>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki21Shinnyu>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki22Shinnyu>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki31Shinnyu>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki32Shinnyu>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki41Shinnyu>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki42Shinnyu>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki51Shinnyu>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki52Shinnyu>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki61Shinnyu>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki62Shinnyu>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki71Shinnyu>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki72Shinnyu>.*?)</td>[\s\t]*?")
		wSb.Append("</tr>[\s\t]*?")

		wSb.Append("<tr>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki11StartTiming>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki12StartTiming>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki21StartTiming>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki22StartTiming>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki31StartTiming>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki32StartTiming>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki41StartTiming>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki42StartTiming>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki51StartTiming>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki52StartTiming>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki61StartTiming>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki62StartTiming>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki71StartTiming>.*?)</td>[\s\t]*?")
		wSb.Append("<td.*?>(?<seiseki72StartTiming>.*?)</td>[\s\t]*?")
		wSb.Append("</tr>[\s\t]*?")

		' The finishing-position row must carry the is-fBold class, and each of its cells is
		' expected to wrap its value in an anchor.
		wSb.Append("<tr class=\x22is-fBold\x22>[\s\t]*?")
		wSb.Append("<td.*?><a.*?>(?<seiseki11Chaku>.*?)</a></td>[\s\t]*?")
		wSb.Append("<td.*?><a.*?>(?<seiseki12Chaku>.*?)</a></td>[\s\t]*?")
		wSb.Append("<td.*?><a.*?>(?<seiseki21Chaku>.*?)</a></td>[\s\t]*?")
		wSb.Append("<td.*?><a.*?>(?<seiseki22Chaku>.*?)</a></td>[\s\t]*?")
		wSb.Append("<td.*?><a.*?>(?<seiseki31Chaku>.*?)</a></td>[\s\t]*?")
		wSb.Append("<td.*?><a.*?>(?<seiseki32Chaku>.*?)</a></td>[\s\t]*?")
		wSb.Append("<td.*?><a.*?>(?<seiseki41Chaku>.*?)</a></td>[\s\t]*?")
		wSb.Append("<td.*?><a.*?>(?<seiseki42Chaku>.*?)</a></td>[\s\t]*?")
		wSb.Append("<td.*?><a.*?>(?<seiseki51Chaku>.*?)</a></td>[\s\t]*?")
		wSb.Append("<td.*?><a.*?>(?<seiseki52Chaku>.*?)</a></td>[\s\t]*?")
		wSb.Append("<td.*?><a.*?>(?<seiseki61Chaku>.*?)</a></td>[\s\t]*?")
		wSb.Append("<td.*?><a.*?>(?<seiseki62Chaku>.*?)</a></td>[\s\t]*?")
		wSb.Append("<td.*?><a.*?>(?<seiseki71Chaku>.*?)</a></td>[\s\t]*?")
		wSb.Append("<td.*?><a.*?>(?<seiseki72Chaku>.*?)</a></td>[\s\t]*?")
		wSb.Append("</tr>[\s\t]*?")
		wSb.Append("</tbody>")

		' Singleline lets . cross line breaks, so lazy groups can span the multi-line HTML, and
		' IgnoreCase tolerates upper-case tags and attributes.
		Dim wRegex As New System.Text.RegularExpressions.Regex(wSb.ToString, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
		Dim wMatchCol As MatchCollection = wRegex.Matches(pHtmlText)
		Dim wTeiban As String
		Dim wIndex As Integer
		' Each match is one racer's tbody; blocks that do not fit the pattern produce no match and
		' are silently skipped.
		For Each wMatch As Match In wMatchCol
            ' The boat number is narrowed from full width to half width before the numeric test,
            ' so a full-width digit three becomes "3" and CInt gives 3; a non-numeric value skips
            ' the block.
            wTeiban = StrConv(wMatch.Groups.Item("teiban").Value, vbNarrow)
			If IsNumeric(wTeiban) = False Then
				Continue For
			End If
            ' The boat number itself is the index, so boat 3 fills shussohyoInfo(3); the bounds of
            ' shussohyoInfo decide which numbers can be stored, and a number outside them throws.
            wIndex = CInt(wTeiban)
            ' Because pBoatRaceWebInfo is ByRef, these assignments reach the caller's struct.
            With pBoatRaceWebInfo.shussohyoInfo(wIndex)
                .teiban = wTeiban
                ' Registration number, class, name, branch, birthplace, age, motor number and boat
                ' number are stored as captured text; the counts go through str2Int and the rates,
                ' weight and average start go through str2Dec.
                .torokuNo = wMatch.Groups.Item("torokuNo").Value
                .kyubetsu = wMatch.Groups.Item("kyubetsu").Value
                .name = wMatch.Groups.Item("name").Value
                .shibu = wMatch.Groups.Item("shibu").Value
                .shusshin = wMatch.Groups.Item("shusshin").Value
                .nenrei = wMatch.Groups.Item("nenrei").Value
                .weight = TypeChangeCom.str2Dec(wMatch.Groups.Item("weight").Value)
                .countF = TypeChangeCom.str2Int(wMatch.Groups.Item("fcount").Value)
                .countL = TypeChangeCom.str2Int(wMatch.Groups.Item("lcount").Value)
                .averageStart = TypeChangeCom.str2Dec(wMatch.Groups.Item("averageStart").Value)
                .zenkokuShoritsu = TypeChangeCom.str2Dec(wMatch.Groups.Item("zenkokuShoritsu").Value)
                .zenkoku2ritsu = TypeChangeCom.str2Dec(wMatch.Groups.Item("zenkoku2ritsu").Value)
                .zenkoku3ritsu = TypeChangeCom.str2Dec(wMatch.Groups.Item("zenkoku3ritsu").Value)
                .tochiShoritsu = TypeChangeCom.str2Dec(wMatch.Groups.Item("tochiShoritsu").Value)
                .tochi2ritsu = TypeChangeCom.str2Dec(wMatch.Groups.Item("tochi2ritsu").Value)
                .tochi3ritsu = TypeChangeCom.str2Dec(wMatch.Groups.Item("tochi3ritsu").Value)
                .motorNo = wMatch.Groups.Item("motorNo").Value
                .motor2ritsu = TypeChangeCom.str2Dec(wMatch.Groups.Item("motor2ritsu").Value)
                .motor3ritsu = TypeChangeCom.str2Dec(wMatch.Groups.Item("motor3ritsu").Value)
                .boatNo = wMatch.Groups.Item("boatNo").Value
                .boat2ritsu = TypeChangeCom.str2Dec(wMatch.Groups.Item("boat2ritsu").Value)
                .boat3ritsu = TypeChangeCom.str2Dec(wMatch.Groups.Item("boat3ritsu").Value)

                ' seiseki(i, j) is the j-th cell of the i-th pair of result columns. For example,
                ' seiseki42Chaku goes to seiseki(4, 2). Removing &nbsp; turns an empty cell into
                ' an empty string before full-width characters are narrowed.
                .seiseki(1, 1) = StrConv(wMatch.Groups.Item("seiseki11Chaku").Value.Replace("&nbsp;", ""), vbNarrow)
                .seiseki(1, 2) = StrConv(wMatch.Groups.Item("seiseki12Chaku").Value.Replace("&nbsp;", ""), vbNarrow)
                .seiseki(2, 1) = StrConv(wMatch.Groups.Item("seiseki21Chaku").Value.Replace("&nbsp;", ""), vbNarrow)
                .seiseki(2, 2) = StrConv(wMatch.Groups.Item("seiseki22Chaku").Value.Replace("&nbsp;", ""), vbNarrow)
                .seiseki(3, 1) = StrConv(wMatch.Groups.Item("seiseki31Chaku").Value.Replace("&nbsp;", ""), vbNarrow)
                .seiseki(3, 2) = StrConv(wMatch.Groups.Item("seiseki32Chaku").Value.Replace("&nbsp;", ""), vbNarrow)
                .seiseki(4, 1) = StrConv(wMatch.Groups.Item("seiseki41Chaku").Value.Replace("&nbsp;", ""), vbNarrow)
                .seiseki(4, 2) = StrConv(wMatch.Groups.Item("seiseki42Chaku").Value.Replace("&nbsp;", ""), vbNarrow)
                .seiseki(5, 1) = StrConv(wMatch.Groups.Item("seiseki51Chaku").Value.Replace("&nbsp;", ""), vbNarrow)
                .seiseki(5, 2) = StrConv(wMatch.Groups.Item("seiseki52Chaku").Value.Replace("&nbsp;", ""), vbNarrow)
                .seiseki(6, 1) = StrConv(wMatch.Groups.Item("seiseki61Chaku").Value.Replace("&nbsp;", ""), vbNarrow)
                .seiseki(6, 2) = StrConv(wMatch.Groups.Item("seiseki62Chaku").Value.Replace("&nbsp;", ""), vbNarrow)
                .seiseki(7, 1) = StrConv(wMatch.Groups.Item("seiseki71Chaku").Value.Replace("&nbsp;", ""), vbNarrow)
                .seiseki(7, 2) = StrConv(wMatch.Groups.Item("seiseki72Chaku").Value.Replace("&nbsp;", ""), vbNarrow)
            End With
        Next

	Catch ex As OperationCanceledException
		' Throw without an argument keeps the original stack trace; cancellation is caught
		' separately but is treated the same as any other error.
		Throw
	Catch ex As Exception
		Throw
	Finally
	End Try
End Sub

'''	<summary>
'''	コンピュータ予想の取得（HTMLより）
'''	</summary>
Public Sub AnalyzeComputerizedPredictionHTML(ByVal pHtmlText As String, ByRef pBoatRaceWebInfo As BoatRaceWebInfoStruct)

	' As in AnalyzeShussohyoHTML, every exception is rethrown, so fields written before a failure
	' stay set.
	Try
    ' HTML 解析
    Dim wParser As New HtmlParser()
    ' The AngleSharp parser builds a DOM even from loosely formed markup, so this method selects
    ' by CSS classes instead of matching exact tag text.
    Dim wDoc = wParser.ParseDocument(pHtmlText)

    ' 「予想フォーカス」ユニット取得
    Dim wFocusUnit = wDoc.QuerySelectorAll("div.grid_unit") _
                        .FirstOrDefault(Function(d) d.QuerySelector("span.title6_mainLabel")?.TextContent.Trim() = "予想フォーカス")
    ' The unit is chosen by its trimmed heading label, and ?. makes a unit without the label
    ' compare as Nothing and be passed over. When no unit matches, the method exits and leaves
    ' every prediction field untouched.
    If wFocusUnit Is Nothing Then Exit Sub

    ' Rows are taken in document order: indexes 0 to 3 fill the two-boat combinations and 4 to 9
    ' the three-boat ones. A page with fewer rows sets the remaining fields to empty strings.
    Dim wRows As List(Of IElement) = wFocusUnit.QuerySelectorAll("div.numberSet2_row").ToList()
    pBoatRaceWebInfo.computerizedPredictionInfo.cp2Rkaime1 = GetYosoKaime(wRows, 0)
    pBoatRaceWebInfo.computerizedPredictionInfo.cp2Rkaime2 = GetYosoKaime(wRows, 1)
    pBoatRaceWebInfo.computerizedPredictionInfo.cp2Rkaime3 = GetYosoKaime(wRows, 2)
    pBoatRaceWebInfo.computerizedPredictionInfo.cp2Rkaime4 = GetYosoKaime(wRows, 3)
    pBoatRaceWebInfo.computerizedPredictionInfo.cp3Rkaime1 = GetYosoKaime(wRows, 4)
    pBoatRaceWebInfo.computerizedPredictionInfo.cp3Rkaime2 = GetYosoKaime(wRows, 5)
    pBoatRaceWebInfo.computerizedPredictionInfo.cp3Rkaime3 = GetYosoKaime(wRows, 6)
    pBoatRaceWebInfo.computerizedPredictionInfo.cp3Rkaime4 = GetYosoKaime(wRows, 7)
    pBoatRaceWebInfo.computerizedPredictionInfo.cp3Rkaime5 = GetYosoKaime(wRows, 8)
    pBoatRaceWebInfo.computerizedPredictionInfo.cp3Rkaime6 = GetYosoKaime(wRows, 9)
    ' The level comes from a class such as is-lv4: removing the prefix leaves "4", so cpRate
    ' becomes 4. With no such element or class, cpRate keeps its previous value. A non-integer
    ' remainder makes Integer.Parse throw, and that exception is rethrown.
    Dim wStarDiv = wFocusUnit.QuerySelector("p.state2_lv")
    If wStarDiv IsNot Nothing Then
        Dim wLvClass = wStarDiv.ClassList.FirstOrDefault(Function(c) c.StartsWith("is-lv"))
        If wLvClass IsNot Nothing Then
            pBoatRaceWebInfo.computerizedPredictionInfo.cpRate = Integer.Parse(wLvClass.Replace("is-lv", ""))
        End If
    End If

    Catch ex As OperationCanceledException
	    Throw
    Catch ex As Exception
	    Throw
    Finally
    End Try

End Sub

''' <summary>
''' Joins the trimmed text of the direct child text nodes and elements of one row, dropping blank
''' pieces. For example, three spans holding 1, 2 and 3 separated by whitespace give "123". An index
''' past the last row returns "".
''' </summary>
Private Function GetYosoKaime(ByVal rows As IList(Of IElement), ByVal index As Integer) As String
    If rows.Count <= index Then Return ""
    Dim nodes = rows(index).ChildNodes.Where(Function(n) TypeOf n Is IText OrElse TypeOf n Is IElement)
    Dim texts = nodes.Select(Function(n) n.TextContent.Trim()).Where(Function(s) s <> "").ToList()
    Return String.Concat(texts)
End Function

End Class
