Imports System.Drawing

''' <summary>
''' BoatRaceInfo: 名前・マーク・場・グレード・色の対応表、締切からの発走時刻、買い目の位置番号。
''' </summary>
Public Class BoatRaceInfoTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so UiThread.Ensure runs before every test here.
    ''' </summary>
    Public Sub New()
        UiThread.Ensure()
    End Sub

    Private ReadOnly info As New BoatRaceInfo()

    ''' <summary>
    ''' Colours are compared as ARGB integers. Color equality also compares the name, so Color.White
    ''' and an RGB-built white would not be equal as Color values.
    ''' </summary>
    Private Shared Function Argb(ParamArray colors() As Color) As Integer()
        Return colors.Select(Function(c) c.ToArgb()).ToArray()
    End Function

    <Fact>
    Public Sub BetTypeNamesMarksAndGrades()
        ' 勝式名と番号は往復し、別の書き方や空白入りも番号になる
        Assert.Equal({"単勝式", "複勝式", "２連単", "２連複", "拡連複", "３連単", "３連複", ""},
                     Enumerable.Range(1, 8).Select(AddressOf info.GetKachishikiMoji))
        ' Numbers 1–7 survive a number → name → number round trip. 8 is left out because its name
        ' is empty.
        Assert.Equal(Enumerable.Range(1, 7), Enumerable.Range(1, 7).Select(Function(k) info.GetKachishikiNo(info.GetKachishikiMoji(k))))
        ' Surrounding half-width spaces, full-width spaces and tabs are ignored, and other
        ' spellings still map: ワイド → 5, 二連複 → 4, 3連単 → 6. An unknown kind gives 0.
        Assert.Equal({5, 6, 4, 1, 0}, {"ワイド", " 3連単　", "二連複", vbTab & "単勝", "4連単"}.Select(AddressOf info.GetKachishikiNo))

        Dim one2seven = Enumerable.Range(1, 7)
        ' Circled numbers exist only for 1–6, so 7 gives an empty string.
        Assert.Equal({"①", "②", "③", "④", "⑤", "⑥", ""}, one2seven.Select(AddressOf info.GetMaruNumber))
        ' Both functions share one table: four marks for places 1–4, circled numbers for 5 and 6,
        ' and empty for 7.
        For Each mark In New Func(Of Integer, String)() {AddressOf info.GetNinkiMark, AddressOf info.GetJyuniMark}
            Assert.Equal({"◎", "〇", "△", "×", "⑤", "⑥", ""}, one2seven.Select(mark))
        Next
        ' These two differ from the pair above only in using full-width digits for 5 and 6.
        For Each mark In New Func(Of Integer, String)() {AddressOf info.GetNinkiMark2, AddressOf info.GetRankMark}
            Assert.Equal({"◎", "〇", "△", "×", "５", "６", ""}, one2seven.Select(mark))
        Next
        ' 0 and any value other than 1 or 2 give an empty name.
        Assert.Equal({"男", "女", ""}, {1, 2, 0}.Select(AddressOf info.GetSexName))
        ' Grades are string codes "0"–"4". "5" is outside the table and gives an empty string.
        Assert.Equal({"一般", "ＳＧ", "Ｇ１", "Ｇ２", "Ｇ３", ""}, {"0", "1", "2", "3", "4", "5"}.Select(AddressOf info.GetGradeName))
    End Sub

    <Fact>
    Public Sub VenueNumbersNamesAndPages()
        ' 場番号 01〜24 は名前(桁揃え・詰め)と往復し、どの場にも別々のホームページがある
        For n = 1 To 24
            ' GetKaijyoNo pads the number to two digits, for example 9 → "09".
            Dim no = info.GetKaijyoNo(n)
            Assert.Equal(n.ToString("00"), no)
            ' Every name is three characters long. Shorter names are padded with full-width
            ' spaces, and the compact form strips them.
            Assert.Equal(3, info.GetKaijyoName(no).Length)
            Assert.Equal(info.GetKaijyoCompactName(no), info.GetKaijyoName(no).Replace("　", ""))
            ' The padded name maps back to the same number.
            Assert.Equal(no, info.GetKaijyoNameNo(info.GetKaijyoName(no)))
        Next
        Dim pages = Enumerable.Range(1, 24).Select(Function(n) info.GetKaijyoHPurl(info.GetKaijyoNo(n))).ToArray()
        ' Each venue page address starts with http, and the Distinct check shows all 24 differ.
        Assert.All(pages, Sub(p) Assert.StartsWith("http", p))
        Assert.Equal(24, pages.Distinct().Count())

        ' Numbers outside 1–24 give an empty string.
        Assert.Equal({"", ""}, {0, 25}.Select(AddressOf info.GetKaijyoNo))
        ' Name lookup accepts hiragana, katakana and kanji forms of a venue. A name that is not a
        ' venue gives an empty string.
        Assert.Equal({"01", "11", "11", "24", ""}, {"きりゅう", "琵琶湖", "びわこ", "オオムラ", "東京"}.Select(AddressOf info.GetKaijyoNameNo))
        ' 09 is padded on both sides to reach three characters, while a three-character name such
        ' as 03's needs no padding.
        Assert.Equal({"　津　", "津", "江戸川"}, {info.GetKaijyoName("09"), info.GetKaijyoCompactName("09"), info.GetKaijyoCompactName("03")})
        ' The unpadded "1" and the out-of-range "25" give empty strings from every lookup.
        Assert.Equal({"", "", ""}, {info.GetKaijyoName("1"), info.GetKaijyoCompactName("25"), info.GetKaijyoHPurl("1")})
    End Sub

    <Fact>
    Public Sub ColourLookups()
        ' 艇番の色: 白黒赤青黄緑、それ以外は1号艇と同じ
        Dim tei = {1, 2, 3, 4, 5, 6, 7}.Select(AddressOf info.GetTeiBanColor).ToArray()
        ' Boats outside 1–6 fall back to boat 1's colours, as 7 shows.
        Assert.Equal(Argb(Color.White, Color.Black, Color.Red, Color.Blue, Color.Yellow, Color.Green, Color.White), tei.Select(Function(c) c.bgColor.ToArgb()))
        ' Black text on the white and yellow backgrounds, and white text on the others.
        Assert.Equal(Argb(Color.Black, Color.White, Color.White, Color.White, Color.Black, Color.White, Color.Black), tei.Select(Function(c) c.frColor.ToArgb()))

        ' 勝式は RGB で作った背景色、表にない値は Color.Empty
        Assert.Equal(Argb(Color.FromArgb(255, 128, 0), Color.FromArgb(128, 255, 255), Color.FromArgb(255, 128, 255), Color.Empty),
                     {1, 5, 7, 8}.Select(Function(k) info.GetKakeshikiColor(k).bgColor.ToArgb()))
        ' Classes A1, A2, B1 and B2 have colours, and an empty class gives Color.Empty.
        Assert.Equal(Argb(Color.Red, Color.Blue, Color.LightGreen, Color.Gray, Color.Empty),
                     {"A1", "A2", "B1", "B2", ""}.Select(Function(k) info.GetKyubetsuColor(k).bgColor.ToArgb()))
        ' Unlike the other lookups, an empty result falls back to a pale yellow rather than
        ' Color.Empty.
        Assert.Equal(Argb(Color.Red, Color.Yellow, Color.Gray, Color.Black, Color.FromArgb(255, 255, 192)),
                     {"1", "3", "6", "F", ""}.Select(Function(s) info.GetSeriesSeisekiColor(s).bgColor.ToArgb()))
        ' Ranks past 6 give Color.Empty.
        Assert.Equal(Argb(Color.Red, Color.LightPink, Color.Gray, Color.Empty),
                     {1, 4, 6, 7}.Select(Function(r) info.GetRankingColor(r).bgColor.ToArgb()))
        ' Sex 0 gives white.
        Assert.Equal(Argb(Color.SkyBlue, Color.Pink, Color.White),
                     {1, 2, 0}.Select(Function(s) info.GetSexColor(s).bgColor.ToArgb()))
    End Sub

    <Fact>
    Public Sub GetHassoHHMM_AddsFourMinutesToDeadline()
        ' The cases cover hour rollover (1557 → 1601, 0956 → 1000) and the latest deadline that
        ' stays within the day (2355 → 2359).
        Dim table = {({"1530", "1534"}), ({"0800", "0804"}), ({"1557", "1601"}), ({"0956", "1000"}),
                     ({"0959", "1003"}), ({"2355", "2359"})}
        Assert.Equal(table.Select(Function(t) t(1)), table.Select(Function(t) info.GetHassoHHMM(t(0))))
    End Sub

    <Fact>
    Public Sub BetPositions_NumberEveryCombinationOnceInOrder()
        ' 組番を小さい順に並べると 1 から途切れず重ならずに番号が付く
        Dim b = Enumerable.Range(1, 6)
        ' There are 6 × 5 = 30 ordered pairs. Taken in x-then-y order, they must give positions
        ' 1–30 exactly in sequence.
        Assert.Equal(Enumerable.Range(1, 30), From x In b From y In b Where x <> y Select info.Get2RTPos(x, y))
        ' Unordered pairs need x < y, which gives 15 positions. Reversed pairs are bad input, as
        ' the last test shows.
        Assert.Equal(Enumerable.Range(1, 15), From x In b From y In b Where x < y Select info.Get2RFPos(x, y))
        Assert.Equal(Enumerable.Range(1, 15), From x In b From y In b Where x < y Select info.GetKakuRFPos(x, y))
        ' There are 6 × 5 × 4 = 120 ordered triples of distinct boats.
        Assert.Equal(Enumerable.Range(1, 120),
                     From x In b From y In b From z In b Where x <> y AndAlso y <> z AndAlso x <> z Select info.Get3RTPos(x, y, z))
        ' Ascending triples number C(6,3) = 20.
        Assert.Equal(Enumerable.Range(1, 20),
                     From x In b From y In b From z In b Where x < y AndAlso y < z Select info.Get3RFPos(x, y, z))
    End Sub

    <Fact>
    Public Sub BadParameters_ShowErrorBoxAndReturnZero()
        ' このスレッドで表示されたメッセージボックスをテストから閉じ、閉じた数を数える
        Using closer As New DialogCloser()
            ' "2356" + 4 would pass midnight, and "12:0" and "153" are malformed. Each returns
            ' "0000".
            Assert.Equal({"0000", "0000", "0000"}, {"2356", "12:0", "153"}.Select(AddressOf info.GetHassoHHMM))
            ' Reversed, repeated and unsorted boat numbers each return 0.
            Assert.Equal({0, 0, 0, 0}, {info.Get2RFPos(2, 1), info.GetKakuRFPos(3, 3), info.Get3RFPos(1, 3, 2), info.Get3RFPos(2, 2, 5)})
            Dim closed = closer.Texts.Count
            ' Seven bad calls (3 times + 4 positions) give one message box each.
            Assert.Equal(7, closed)
        End Using
    End Sub
End Class
