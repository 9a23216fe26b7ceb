' Translates boat-race codes into display text, colours and table positions. Venue numbers map to
' names, short names and home-page addresses, and names map back to numbers. Bet-type numbers and
' names map both ways. Boat, class, result, rank and sex values map to foreground/background pairs
' returned as ColorInfoStruct. The Get...Pos functions turn a bet's boat combination into a
' 1-based slot using _MaxKyosoSu, so with six boats exacta fills 1–30, quinella and wide 1–15,
' trifecta 1–120 and trio 1–20. Lookups pass exceptions to Program.ExceptionProcess and rethrow,
' while invalid time or unordered position input pops a TopMostBox error and returns a fallback
' instead.
Imports Kcommon.Util

''' <summary>
''' BoadRaceの各種情報の取得や変換を行うクラス
''' </summary>
''' <remarks></remarks>
Public Class BoatRaceInfo

    Public ColorInfo As ColorInfoStruct
    ''' <summary>
    ''' Foreground/background pair returned by every Get...Color method. A field that a method
    ''' leaves unassigned keeps the structure default, Color.Empty, which is what unmatched codes
    ''' get from GetKakeshikiColor, GetKyubetsuColor and GetRankingColor.
    ''' </summary>
    Public Structure ColorInfoStruct
        Dim bgColor As System.Drawing.Color '背景色
        Dim frColor As System.Drawing.Color '前景色
    End Structure

    ''' <summary>
    ''' Number of venues. GetKaijyoNo accepts 1 through this value, which matches the "01"–"24"
    ''' codes known to the name and address lookups.
    ''' </summary>
    Private _MaxKaijyoSu As Integer = 24
    Private _MaxRaceSu As Integer = 12
    ''' <summary>
    ''' Boats per race. Every Get...Pos formula is built on it, so changing it renumbers all slots;
    ''' for example, exacta slots become (n−1)·n.
    ''' </summary>
    Private _MaxKyosoSu As Integer = 6
    ''' <summary>
    ''' The "/" operator yields the Double 9999.9, which is then converted to Decimal; it equals the
    ''' digits of _MaxOddsMoji divided by ten.
    ''' </summary>
    Private _MaxOddsValue As Decimal = 99999 / 10
    ''' <summary>
    ''' The upper and lower odds strings are each _MaxOddsKeta (five) characters long.
    ''' </summary>
    Private _MaxOddsMoji As String = "99999"
    Private _MinOddsMoji As String = "00000"
    Private _MaxOddsKeta As Integer = 5

    ''' <summary>
    ''' The limit fields are only read through these getters; no member here modifies them.
    ''' </summary>
    Public Function GetMaxKaijyoSu() As Integer
        Return _MaxKaijyoSu
    End Function
    Public Function GetMaxRaceSu() As Integer
        Return _MaxRaceSu
    End Function
    Public Function GetMaxKyosoSu() As Integer
        Return _MaxKyosoSu
    End Function
    Public Function GetMaxOddsKeta() As Integer
        Return _MaxOddsKeta
    End Function
    Public Function GetMaxOddsValue() As Decimal
        Return _MaxOddsValue
    End Function
    Public Function GetMaxOddsMoji() As String
        Return _MaxOddsMoji
    End Function
    Public Function GetMinOddsMoji() As String
        Return _MinOddsMoji
    End Function

    ''' <summary>
    ''' Returns a fixed home-page address for each two-digit code "01"–"24" and "" for anything
    ''' else. The match is exact, so "1" or " 01" yields "", and an integer venue number must go
    ''' through GetKaijyoNo first.
    ''' </summary>
    Public Function GetKaijyoHPurl(pKaijyoNo As String) As String
        If pKaijyoNo = "01" Then Return "https://www.kiryu-kyotei.com/"
        If pKaijyoNo = "02" Then Return "https://www.boatrace-toda.jp/"
        If pKaijyoNo = "03" Then Return "https://www.boatrace-edogawa.com/"
        If pKaijyoNo = "04" Then Return "https://www.heiwajima.gr.jp/"
        If pKaijyoNo = "05" Then Return "https://www.boatrace-tamagawa.com/"
        If pKaijyoNo = "06" Then Return "http://www.boatrace-hamanako.jp/"
        If pKaijyoNo = "07" Then Return "https://www.gamagori-kyotei.com/"
        If pKaijyoNo = "08" Then Return "https://www.boatrace-tokoname.jp/"
        If pKaijyoNo = "09" Then Return "https://www.boatrace-tsu.com/"
        If pKaijyoNo = "10" Then Return "https://www.mikuni.gr.jp/"
        If pKaijyoNo = "11" Then Return "https://www.boatrace-biwako.jp/"
        If pKaijyoNo = "12" Then Return "https://www.suminoe.gr.jp/"
        If pKaijyoNo = "13" Then Return "https://www.boatrace-amagasaki.jp/"
        If pKaijyoNo = "14" Then Return "https://www.n14.jp/"
        If pKaijyoNo = "15" Then Return "https://www.marugame-kyotei.jp/"
        If pKaijyoNo = "16" Then Return "https://www.kojimaboat.jp/"
        If pKaijyoNo = "17" Then Return "https://www.boatrace-miyajima.com/"
        If pKaijyoNo = "18" Then Return "https://www.boatrace-tokuyama.jp/"
        If pKaijyoNo = "19" Then Return "https://www.shimonoseki.gr.jp/"
        If pKaijyoNo = "20" Then Return "https://www.wmb.jp/"
        If pKaijyoNo = "21" Then Return "https://www.boatrace-ashiya.com/"
        If pKaijyoNo = "22" Then Return "https://www.boatrace-fukuoka.com/"
        If pKaijyoNo = "23" Then Return "https://www.boatrace-karatsu.jp/"
        If pKaijyoNo = "24" Then Return "https://www.omurakyotei.jp/"

        Return ""
    End Function


    ''' <summary>
    ''' Reverse of GetKachishikiNo: 1–7 give the canonical bet-type names, with full-width digits
    ''' where a digit appears, and anything else gives "". GetKachishikiNo accepts each of these
    ''' names, so number → name → number round-trips.
    ''' </summary>
    Public Function GetKachishikiMoji(pKachishiki As Integer) As String
        Dim pStr As String = ""
        Try
            Select Case pKachishiki
                Case 1
                    pStr = "単勝式"
                Case 2
                    pStr = "複勝式"
                Case 3
                    pStr = "２連単"
                Case 4
                    pStr = "２連複"
                Case 5
                    pStr = "拡連複"
                Case 6
                    pStr = "３連単"
                Case 7
                    pStr = "３連複"
                Case Else
                    pStr = ""
            End Select
        Catch ex As Exception
            ' Program.ExceptionProcess receives the exception first, then the bare Throw rethrows
            ' the same exception with its stack trace, so callers still see the failure; the other
            ' Catch blocks here follow the same pattern.
            Program.ExceptionProcess(ex)
            Throw
        End Try

        Return pStr
    End Function
    Public Function GetKachishikiNo(pKachishikiName As String) As Integer
        Dim pVal As Integer = 0
        ' Tabs, half-width spaces and full-width spaces are stripped first, so "３ 連 単" still
        ' matches. This runs outside the Try, so a Nothing argument throws NullReferenceException
        ' without reaching Program.ExceptionProcess.
        Dim pName As String = pKachishikiName.Replace(vbTab, "").Replace(" ", "").Replace("　", "")
        Try
            ' Each type accepts several aliases: short forms without 式, kanji and half-width
            ' digits for the numbered types, and ワイド for 5. Anything unmatched gives 0, which
            ' GetKachishikiMoji maps back to "".
            Select Case pName
                Case "単勝式", "単勝"
                    pVal = 1
                Case "複勝式", "複勝"
                    pVal = 2
                Case "２連単", "二連単", "2連単"
                    pVal = 3
                Case "２連複", "二連複", "2連複"
                    pVal = 4
                Case "拡連複", "ワイド"
                    pVal = 5
                Case "３連単", "三連単", "3連単"
                    pVal = 6
                Case "３連複", "三連複", "3連複"
                    pVal = 7
                Case Else
                    pVal = 0
            End Select
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try

        Return pVal
    End Function

    Public Function GetKakeshikiColor(pKakeshiki As Integer) As ColorInfoStruct
        Dim pColorInfo As ColorInfoStruct
        Try
            ' Keyed by the same 1–7 bet-type numbers as GetKachishikiNo, with black text for every
            ' type. RGB packs red, green and blue into an OLE colour integer that
            ' ColorTranslator.FromOle unpacks. There is no Case Else, so an unknown number returns
            ' both fields as Color.Empty.
            Select Case pKakeshiki
                Case 1
                    pColorInfo.frColor = Color.Black
                    pColorInfo.bgColor = ColorTranslator.FromOle(RGB(255, 128, 0)) 'オレンジ
                Case 2
                    pColorInfo.frColor = Color.Black
                    pColorInfo.bgColor = ColorTranslator.FromOle(RGB(255, 192, 128)) 'ベージュ
                Case 3
                    pColorInfo.frColor = Color.Black '黒が見やすい
                    pColorInfo.bgColor = ColorTranslator.FromOle(RGB(255, 255, 128)) 'やや黄色
                Case 4
                    pColorInfo.frColor = Color.Black
                    pColorInfo.bgColor = ColorTranslator.FromOle(RGB(128, 255, 128)) '黄緑
                Case 5 'ワイド
                    pColorInfo.frColor = Color.Black
                    pColorInfo.bgColor = ColorTranslator.FromOle(RGB(128, 255, 255)) 'やや緑
                Case 6
                    pColorInfo.frColor = Color.Black
                    pColorInfo.bgColor = ColorTranslator.FromOle(RGB(192, 192, 255)) '青紫
                Case 7
                    pColorInfo.frColor = Color.Black
                    pColorInfo.bgColor = ColorTranslator.FromOle(RGB(255, 128, 255)) 'やや赤紫
            End Select
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try

        Return pColorInfo
    End Function

    '艇番の色
    Public Function GetTeiBanColor(pTeiban As Integer) As ColorInfoStruct
        ' Boat numbers 1–6 each get a fixed pair that puts light text on a dark background or dark
        ' text on a light one. Any other number falls back to boat 1's black on white.
        Dim pColorInfo As ColorInfoStruct
        Try
            Select Case pTeiban
                Case 1
                    pColorInfo.frColor = Color.Black
                    pColorInfo.bgColor = Color.White
                Case 2
                    pColorInfo.frColor = Color.White
                    pColorInfo.bgColor = Color.Black
                Case 3
                    pColorInfo.frColor = Color.White
                    pColorInfo.bgColor = Color.Red
                Case 4
                    pColorInfo.frColor = Color.White
                    pColorInfo.bgColor = Color.Blue
                Case 5
                    pColorInfo.frColor = Color.Black
                    pColorInfo.bgColor = Color.Yellow
                Case 6
                    pColorInfo.frColor = Color.White
                    pColorInfo.bgColor = Color.Green
                Case Else
                    pColorInfo.frColor = Color.Black
                    pColorInfo.bgColor = Color.White
            End Select
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try
        Return pColorInfo
    End Function

    '級別の色
    Public Function GetKyubetsuColor(pKyubetsu As String) As ColorInfoStruct
        Dim pColorInfo As ColorInfoStruct
        Try
            ' Class codes are matched as whole strings, so a value with padding such as " A1"
            ' misses. With no Case Else, unmatched codes leave both colours Color.Empty.
            Select Case pKyubetsu
                Case "A1"
                    pColorInfo.frColor = Color.White
                    pColorInfo.bgColor = Color.Red
                Case "A2"
                    pColorInfo.frColor = Color.White
                    pColorInfo.bgColor = Color.Blue
                Case "B1"
                    pColorInfo.frColor = Color.Black
                    pColorInfo.bgColor = Color.LightGreen
                Case "B2"
                    pColorInfo.frColor = Color.White
                    pColorInfo.bgColor = Color.Gray
            End Select
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try
        Return pColorInfo
    End Function

    'シリーズ成績の色
    Public Function GetSeriesSeisekiColor(pSeiseki As String) As ColorInfoStruct
        Dim pColorInfo As ColorInfoStruct
        Try
            ' Results 1–3 each get their own colours, 4–6 share grey, and F, L and S share white
            ' on black. Anything else, including "" or a multi-character value, gets black on the
            ' pale yellow background.
            Select Case pSeiseki
                '1着からのランクをイメージ
                Case "1"
                    pColorInfo.frColor = Color.White
                    pColorInfo.bgColor = Color.Red
                Case "2"
                    pColorInfo.frColor = Color.White
                    pColorInfo.bgColor = Color.Blue
                Case "3"
                    pColorInfo.frColor = Color.Black
                    pColorInfo.bgColor = Color.Yellow
                Case "4", "5", "6"
                    pColorInfo.frColor = Color.White
                    pColorInfo.bgColor = Color.Gray
                Case "F", "L", "S"
                    pColorInfo.frColor = Color.White
                    pColorInfo.bgColor = Color.Black
                Case Else
                    pColorInfo.frColor = Color.Black
                    pColorInfo.bgColor = ColorTranslator.FromOle(RGB(255, 255, 192)) 'やや黄色
            End Select
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try
        Return pColorInfo
    End Function

    Public Function GetRankingColor(pRank As Integer) As ColorInfoStruct
        Dim pColorInfo As ColorInfoStruct
        Try
            ' Ranks 1–3 use the same pairs as classes A1, A2 and B1 in GetKyubetsuColor, 4 gets
            ' light pink, and 5 and 6 share grey. Ranks outside 1–6 leave both colours
            ' Color.Empty.
            Select Case pRank
                Case 1
                    pColorInfo.frColor = Color.White
                    pColorInfo.bgColor = Color.Red
                Case 2
                    pColorInfo.frColor = Color.White
                    pColorInfo.bgColor = Color.Blue
                Case 3
                    pColorInfo.frColor = Color.Black
                    pColorInfo.bgColor = Color.LightGreen
                Case 4
                    pColorInfo.frColor = Color.Black
                    pColorInfo.bgColor = Color.LightPink
                Case 5, 6
                    pColorInfo.frColor = Color.White
                    pColorInfo.bgColor = Color.Gray
            End Select
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try

        Return pColorInfo
    End Function

    '性別の色
    Public Function GetSexColor(pSex As Integer) As ColorInfoStruct
        Dim pColorInfo As ColorInfoStruct
        Try
            ' Uses the same 1/2 coding as GetSexName. Any other value gives black on white rather
            ' than Color.Empty.
            Select Case pSex
                Case 1
                    pColorInfo.frColor = Color.Blue
                    pColorInfo.bgColor = Color.SkyBlue
                Case 2
                    pColorInfo.frColor = Color.Red
                    pColorInfo.bgColor = Color.Pink
                Case Else
                    pColorInfo.frColor = Color.Black
                    pColorInfo.bgColor = Color.White
            End Select
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try
        Return pColorInfo
    End Function

    '文字①
    Public Function GetMaruNumber(pNumber As Integer) As String
        ' Values 1–6 give the circled digits; other values give "".
        Dim pStr As String = ""
        Try
            Select Case pNumber
                Case 1
                    pStr = "①"
                Case 2
                    pStr = "②"
                Case 3
                    pStr = "③"
                Case 4
                    pStr = "④"
                Case 5
                    pStr = "⑤"
                Case 6
                    pStr = "⑥"
                Case Else
                    pStr = ""
            End Select
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try
        Return pStr
    End Function

    '性別名称
    Public Function GetSexName(pSex As Integer) As String
        Dim pStr As String = ""
        Try
            Select Case pSex
                Case 1
                    pStr = "男"
                Case 2
                    pStr = "女"
                Case Else
                    pStr = ""
            End Select
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try
        Return pStr
    End Function

    ''' <summary>
    ''' Values 1–4 get symbol marks, then 5 and 6 get circled digits. GetJyuniMark returns exactly
    ''' the same strings, while GetNinkiMark2 and GetRankMark use full-width digits for 5 and 6.
    ''' </summary>
    Public Function GetNinkiMark(pNinki As Integer) As String
        Dim pStr As String = ""
        Try
            Select Case pNinki
                Case 1
                    pStr = "◎"
                Case 2
                    pStr = "〇"
                Case 3
                    pStr = "△"
                Case 4
                    pStr = "×"
                Case 5
                    pStr = "⑤"
                Case 6
                    pStr = "⑥"
                Case Else
                    pStr = ""
            End Select
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try
        Return pStr
    End Function

    ''' <summary>
    ''' Same mapping as GetNinkiMark for every input, circled ⑤ and ⑥ included.
    ''' </summary>
    Public Function GetJyuniMark(pNinki As Integer) As String
        Dim pStr As String = ""
        Try
            Select Case pNinki
                Case 1
                    pStr = "◎"
                Case 2
                    pStr = "〇"
                Case 3
                    pStr = "△"
                Case 4
                    pStr = "×"
                Case 5
                    pStr = "⑤"
                Case 6
                    pStr = "⑥"
                Case Else
                    pStr = ""
            End Select
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try
        Return pStr
    End Function

    ''' <summary>
    ''' Same as GetNinkiMark except that 5 and 6 become the full-width digits "５" and "６" instead of
    ''' circled ones. GetRankMark matches it value for value.
    ''' </summary>
    Public Function GetNinkiMark2(pNinki As Integer) As String
        Dim pStr As String = ""
        Try
            Select Case pNinki
                Case 1
                    pStr = "◎"
                Case 2
                    pStr = "〇"
                Case 3
                    pStr = "△"
                Case 4
                    pStr = "×"
                Case 5
                    pStr = "５"
                Case 6
                    pStr = "６"
                Case Else
                    pStr = ""
            End Select
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try

        Return pStr
    End Function

    ''' <summary>
    ''' Returns the same string as GetNinkiMark2 for every input.
    ''' </summary>
    Public Function GetRankMark(pNinki As Integer) As String
        Dim pStr As String = ""
        Try
            Select Case pNinki
                Case 1
                    pStr = "◎"
                Case 2
                    pStr = "〇"
                Case 3
                    pStr = "△"
                Case 4
                    pStr = "×"
                Case 5
                    pStr = "５"
                Case 6
                    pStr = "６"
                Case Else
                    pStr = ""
            End Select
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try

        Return pStr
    End Function


    Public Function GetKaijyoNo(pKaijyoNum As Integer) As String
        Dim pKey As String = ""
        Try
            ' IsNumeric is always true for an Integer argument, so the range check alone decides
            ' the result: 7 → "07", 24 → "24", and 0 or 25 → "". The padded result is the
            ' two-digit form expected by GetKaijyoName, GetKaijyoCompactName and GetKaijyoHPurl.
            If IsNumeric(pKaijyoNum) AndAlso 0 < pKaijyoNum AndAlso pKaijyoNum <= _MaxKaijyoSu Then
                pKey = CStr(pKaijyoNum).PadLeft(2, "0"c)
            End If

        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try

        Return pKey
    End Function
    Public Function GetKaijyoNameNo(pKaijyoName As String) As String
        Dim pName As String = pKaijyoName.Replace(" ", "").Replace("　", "")
        Dim pNo As String = ""
        Try
            ' Each venue matches its kanji, hiragana or katakana form. Venue 11 also matches
            ' "びわこ", the form both name functions return, so their output round-trips. Unknown
            ' names give "".
            Select Case pName
                Case "桐生", "きりゅう", "キリュウ"
                    pNo = "01"
                Case "戸田", "とだ", "トダ"
                    pNo = "02"
                Case "江戸川", "えどがわ", "エドガワ"
                    pNo = "03"
                Case "平和島", "へいわじま", "ヘイワジマ"
                    pNo = "04"
                Case "多摩川", "たまがわ", "タマガワ"
                    pNo = "05"
                Case "浜名湖", "はまなこ", "ハマナコ"
                    pNo = "06"
                Case "蒲郡", "がまごおり", "ガマゴオリ"
                    pNo = "07"
                Case "常滑", "とこなめ", "トコナメ"
                    pNo = "08"
                Case "津", "つ", "ツ"
                    pNo = "09"
                Case "三国", "みくに", "ミクニ"
                    pNo = "10"
                Case "琵琶湖", "びわこ", "ビワコ"
                    pNo = "11"
                Case "住之江", "すみのえ", "スミノエ"
                    pNo = "12"
                Case "尼崎", "あまがさき", "アマガサキ"
                    pNo = "13"
                Case "鳴門", "なると", "ナルト"
                    pNo = "14"
                Case "丸亀", "まるがめ", "マルガメ"
                    pNo = "15"
                Case "児島", "こじま", "コジマ"
                    pNo = "16"
                Case "宮島", "みやじま", "ミヤジマ"
                    pNo = "17"
                Case "徳山", "とくやま", "トクヤマ"
                    pNo = "18"
                Case "下関", "しものせき", "シモノセキ"
                    pNo = "19"
                Case "若松", "わかまつ", "ワカマツ"
                    pNo = "20"
                Case "芦屋", "あしや", "アシヤ"
                    pNo = "21"
                Case "福岡", "ふくおか", "フクオカ"
                    pNo = "22"
                Case "唐津", "からつ", "カラツ"
                    pNo = "23"
                Case "大村", "おおむら", "オオムラ"
                    pNo = "24"
                Case Else
                    pNo = ""
            End Select

        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try

        Return pNo
    End Function
    Public Function GetKaijyoName(pKaijyoNo As String) As String
        Dim pKaijyoName As String = ""
        Try
            ' Every name returned here is three characters wide. Two-kanji names get a full-width
            ' space in the middle and the one-kanji name gets one on each side;
            ' GetKaijyoCompactName returns the same names unpadded. Codes must be exact two-digit
            ' strings.
            Select Case pKaijyoNo
                Case "01"
                    pKaijyoName = "桐　生"
                Case "02"
                    pKaijyoName = "戸　田"
                Case "03"
                    pKaijyoName = "江戸川"
                Case "04"
                    pKaijyoName = "平和島"
                Case "05"
                    pKaijyoName = "多摩川"
                Case "06"
                    pKaijyoName = "浜名湖"
                Case "07"
                    pKaijyoName = "蒲　郡"
                Case "08"
                    pKaijyoName = "常　滑"
                Case "09"
                    pKaijyoName = "　津　"
                Case "10"
                    pKaijyoName = "三　国"
                Case "11"
                    pKaijyoName = "びわこ"
                Case "12"
                    pKaijyoName = "住之江"
                Case "13"
                    pKaijyoName = "尼　崎"
                Case "14"
                    pKaijyoName = "鳴　門"
                Case "15"
                    pKaijyoName = "丸　亀"
                Case "16"
                    pKaijyoName = "児　島"
                Case "17"
                    pKaijyoName = "宮　島"
                Case "18"
                    pKaijyoName = "徳　山"
                Case "19"
                    pKaijyoName = "下　関"
                Case "20"
                    pKaijyoName = "若　松"
                Case "21"
                    pKaijyoName = "芦　屋"
                Case "22"
                    pKaijyoName = "福　岡"
                Case "23"
                    pKaijyoName = "唐　津"
                Case "24"
                    pKaijyoName = "大　村"
                Case Else
                    pKaijyoName = ""
            End Select
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try
        Return pKaijyoName
    End Function
    Public Function GetKaijyoCompactName(pKaijyoNo As String) As String
        Dim pKaijyoName As String = ""
        Try
            ' Unpadded counterpart of GetKaijyoName for the same codes, and GetKaijyoNameNo
            ' accepts each of its results as well.
            Select Case pKaijyoNo
                Case "01"
                    pKaijyoName = "桐生"
                Case "02"
                    pKaijyoName = "戸田"
                Case "03"
                    pKaijyoName = "江戸川"
                Case "04"
                    pKaijyoName = "平和島"
                Case "05"
                    pKaijyoName = "多摩川"
                Case "06"
                    pKaijyoName = "浜名湖"
                Case "07"
                    pKaijyoName = "蒲郡"
                Case "08"
                    pKaijyoName = "常滑"
                Case "09"
                    pKaijyoName = "津"
                Case "10"
                    pKaijyoName = "三国"
                Case "11"
                    pKaijyoName = "びわこ"
                Case "12"
                    pKaijyoName = "住之江"
                Case "13"
                    pKaijyoName = "尼崎"
                Case "14"
                    pKaijyoName = "鳴門"
                Case "15"
                    pKaijyoName = "丸亀"
                Case "16"
                    pKaijyoName = "児島"
                Case "17"
                    pKaijyoName = "宮島"
                Case "18"
                    pKaijyoName = "徳山"
                Case "19"
                    pKaijyoName = "下関"
                Case "20"
                    pKaijyoName = "若松"
                Case "21"
                    pKaijyoName = "芦屋"
                Case "22"
                    pKaijyoName = "福岡"
                Case "23"
                    pKaijyoName = "唐津"
                Case "24"
                    pKaijyoName = "大村"
                Case Else
                    pKaijyoName = ""
            End Select
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try
        Return pKaijyoName
    End Function

    '文字②
    Public Function GetGradeName(pGradeCd As String) As String
        Dim pVal As String = ""
        Try
            ' Grade codes "0"–"4" become full-width labels. Any other code, including "00" or "",
            ' yields "".
            Select Case pGradeCd
                Case "0" '一般
                    pVal = "一般"
                Case "1" 'SG
                    pVal = "ＳＧ"
                Case "2" 'G1
                    pVal = "Ｇ１"
                Case "3" 'G2
                    pVal = "Ｇ２"
                Case "4" 'G3
                    pVal = "Ｇ３"
                Case Else
                    pVal = ""
            End Select
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            Throw
        End Try

        Return pVal

    End Function

    ''' <summary>
    ''' Adds four minutes to a four-digit HHMM string, carrying into the hour: "0930" → "0934",
    ''' "1058" → "1102", "2355" → "2359".
    ''' </summary>
    Public Function GetHassoHHMM(pShimekiriHHMM As String) As String
        Try
            ' Input that is not four numeric characters shows a topmost error box and returns
            ' "0000" instead of throwing.
            If Not (IsNumeric(pShimekiriHHMM) AndAlso Len(pShimekiriHHMM) = 4) Then
                Call TopMostBox.Show("GetHassoHHMM：パラメータが不正です", "メッセージ", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return "0000"
            End If
            ' This compares two four-character digit strings, so it orders them like times. From
            ' "2356" on, the carry would produce hour 24, so those inputs are rejected the same
            ' way.
            If pShimekiriHHMM >= "2356" Then
                Call TopMostBox.Show("GetHassoHHMM：パラメータが不正です", "メッセージ", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return "0000"
            End If

            ' Minutes 56–59 wrap to 00–03 of the next hour, with the hour padded back to two
            ' digits: "1459" → "15" & "03". Other minutes just get 4 added and padded: "0805" →
            ' "08" & "09".
            Select Case Mid(pShimekiriHHMM, 3, 2)
                Case "56"
                    Return (CInt(Mid(pShimekiriHHMM, 1, 2)) + 1).ToString().PadLeft(2, "0"c) & "00"
                Case "57"
                    Return (CInt(Mid(pShimekiriHHMM, 1, 2)) + 1).ToString().PadLeft(2, "0"c) & "01"
                Case "58"
                    Return (CInt(Mid(pShimekiriHHMM, 1, 2)) + 1).ToString().PadLeft(2, "0"c) & "02"
                Case "59"
                    Return (CInt(Mid(pShimekiriHHMM, 1, 2)) + 1).ToString().PadLeft(2, "0"c) & "03"
                Case Else
                    Return Mid(pShimekiriHHMM, 1, 2) & (CInt(Mid(pShimekiriHHMM, 3, 2)) + 4).ToString().PadLeft(2, "0"c)
            End Select
        Catch ex As Exception
            ' Unlike the other handlers, this one rethrows without calling
            ' Program.ExceptionProcess.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Gives the 1-based exacta slot for first boat pA and second boat pB, ordered by pA then pB.
    ''' Each first boat owns _MaxKyosoSu−1 consecutive slots, and c shifts pB up by one when pB is
    ''' below pA, since pA paired with itself has no slot. Examples: (2,1) gives 5·1 + 1 − 1 + 1 =
    ''' 6, (2,3) gives 5 + 3 − 1 + 0 = 7, and (6,5) gives 30. Expects pA ≠ pB.
    ''' </summary>
    Public Function Get2RTPos(pA As Integer, pB As Integer) As Integer
        Dim c As Integer = 0
        If pA < pB Then c = 0 Else c = 1
        Return (_MaxKyosoSu - 1) * (pA - 1) + pB - 1 + c
    End Function

    ''' <summary>
    ''' Gives the 1-based quinella slot for boats pA &lt; pB, counting the 15 pairs in order of pA
    ''' then pB. With six boats the pA terms reduce to pA·(11 − pA)/2 − 6, always an integer, so
    ''' (1,2) → 1, (1,6) → 5, (2,3) → 6 and (5,6) → 15. The arithmetic runs in Double because of ^
    ''' and /, and the result is converted to Integer on return. When pA ≥ pB, it shows a topmost
    ''' error box and returns 0.
    ''' </summary>
    Public Function Get2RFPos(pA As Integer, pB As Integer) As Integer
        If pA < pB Then
            Return (-1 * pA ^ 2 / 2 + (2 * _MaxKyosoSu - 1) * pA / 2 + pB - _MaxKyosoSu)
        Else
            Call TopMostBox.Show("Get2RFPos：パラメータが不正です", "メッセージ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Same formula and checks as Get2RFPos, so a wide pair gets the same slot as the matching
    ''' quinella pair; for example, (3,4) → 10.
    ''' </summary>
    Public Function GetKakuRFPos(pA As Integer, pB As Integer) As Integer
        If pA < pB Then
            Return (-1 * pA ^ 2 / 2 + (2 * _MaxKyosoSu - 1) * pA / 2 + pB - _MaxKyosoSu)
        Else
            Call TopMostBox.Show("GetKakuRFPos：パラメータが不正です", "メッセージ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Gives the 1-based trifecta slot over the 120 ordered triples. Each first boat owns
    ''' (n−1)(n−2) = 20 slots and each second boat within that block owns n−2 = 4. Examples: (1,2,3)
    ''' → 1; (1,3,2) gives 4·1 + 0 + 0 + 1 = 5; (2,1,3) gives 20 + 4·0 + 1 = 21; (6,5,4) gives 100 +
    ''' 16 + 2 + 1 + 1 = 120. Expects three distinct boats.
    ''' </summary>
    Public Function Get3RTPos(pA As Integer, pB As Integer, pC As Integer) As Integer
        Dim ca As Integer = 0
        Dim cb As Integer = 0
        Dim cc As Integer = 0
        ' Each flag closes the gap left by a boat already used: ca is 1 when the second boat is
        ' below the first, cb when the third is below the first, and cc when the third is below
        ' the second.
        If pA < pB Then ca = 0 Else ca = 1
        If pA < pC Then cb = 0 Else cb = 1
        If pB < pC Then cc = 0 Else cc = 1
        Return (_MaxKyosoSu - 1) * (_MaxKyosoSu - 2) * (pA - 1) + (_MaxKyosoSu - 2) * (pB - 2 + ca) + pC - 2 + cb + cc
    End Function

    ''' <summary>
    ''' Gives the 1-based trio slot for pA &lt; pB &lt; pC over the 20 sets, ordered by pA, pB, pC.
    ''' The polynomial in pA and pB places the block for the first two boats, and pC steps within
    ''' it. With six boats the numerator is pA³ − 15pA² + 74pA − 3pB² + 33pB − 126, so (1,2,3) gives
    ''' −12/6 + 3 = 1, (1,3,4) gives 6/6 + 4 = 5, and (4,5,6) gives 84/6 + 6 = 20.
    ''' </summary>
    Public Function Get3RFPos(pA As Integer, pB As Integer, pC As Integer) As Integer
        If pA < pB AndAlso pB < pC Then
            Return (pA ^ 3 + 3 * (1 - _MaxKyosoSu) * pA ^ 2 + (3 * _MaxKyosoSu ^ 2 - 6 * _MaxKyosoSu + 2) * pA - 3 * pB ^ 2 + 3 * (2 * _MaxKyosoSu - 1) * pB - 3 * _MaxKyosoSu ^ 2 - 3 * _MaxKyosoSu) / 6 + pC
        Else
            ' Boats that are not strictly ascending show a topmost error box, and the function
            ' falls through to return 0, a value no valid set produces.
            Call TopMostBox.Show("Get3RFPos：パラメータが不正です", "メッセージ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        Return 0
    End Function

End Class
