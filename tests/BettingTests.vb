''' <summary>
''' 投票・残高照会・入金・精算 through BoatRaceBet's public calls (pAutoFlg = 1, no dialogs), with the
''' browser (stand-in msedgedriver driving Chromium) on the betting site's stand-in (stubs/BetSite).
''' One browser serves the whole class; each job logs in again, as the program does.
''' </summary>
Public Class BettingFixture
    Implements IDisposable

    ' 準備に失敗すると SetUpDriver はメッセージを出すので、それを閉じて例外で終わらせる
    Public Bet As BoatRaceBet

    ''' <summary>
    ''' UiThread.Ensure runs before BoatRaceBet is built. The constructor then runs inside
    ''' ClosingMessageBoxes, so any box it raises during setup is closed and does not block the
    ''' fixture.
    ''' </summary>
    Public Sub New()
        UiThread.Ensure()
        BettingTests.ClosingMessageBoxes(Sub() Bet = New BoatRaceBet("1"))
    End Sub

    ''' <summary>
    ''' Ends the one browser session that every BettingTests test shares through this class fixture.
    ''' xUnit calls this once, after the whole class has run.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Bet.DriverEnd()
    End Sub
End Class

Public Class BettingTests
    Implements IClassFixture(Of BettingFixture)

    Private ReadOnly _Bet As BoatRaceBet

    ''' <summary>
    ''' xUnit hands the same fixture to each test instance, so every test that uses _Bet drives one
    ''' browser. A test must not end that driver itself.
    ''' </summary>
    Public Sub New(pFixture As BettingFixture)
        _Bet = pFixture.Bet
    End Sub

    ''' <summary>The site stand-in's test account</summary>
    Private Shared Function Account(Optional kn As String = "12345678") As BoatRaceBet.LoginInfoStruct
        ' Only kn varies between calls. The refusal theory passes 99999999 to get a login error
        ' and an empty string to get a missing subscriber number.
        Return New BoatRaceBet.LoginInfoStruct With {.kn = kn, .an = "1234", .np = "abcd1234", .tp = "5678"}
    End Function

    ''' <summary>買目の配列（添字0は使われない）</summary>
    Private Shared Function Kaime(ParamArray k As Object()) As KaimeCom.KaimeStruct()
        ' Slot 0 holds a default struct, so the given bets start at index 1. This matches the k(1)
        ' and Skip(1) reads in the tests.
        Dim list As New List(Of KaimeCom.KaimeStruct) From {New KaimeCom.KaimeStruct()}
        ' Arguments come as triples of kachishiki, kaime and amount, so the count must be a
        ' multiple of three. For example, Kaime(1, "3", 100) gives a two-element array whose
        ' element 1 is a 100-yen kind-1 bet on "3".
        For i As Integer = 0 To k.Length - 1 Step 3
            list.Add(New KaimeCom.KaimeStruct With {.kachishiki = CInt(k(i)), .kaime = CStr(k(i + 1)), .konyuKin = CInt(k(i + 2))})
        Next
        Return list.ToArray()
    End Function

    Private Function Zandaka() As BoatRaceBet.ZandakaInfoStruct
        ' Asserting errFlg = 0 makes a failed balance query stop the calling test here, before any
        ' amounts are compared.
        Dim z = _Bet.ZandakaShori("TEST", "TEST", Account(), Nothing)
        Assert.Equal(0, z.errFlg)
        Return z
    End Function

    ''' <summary>Runs pJob and closes each modal box it shows; gives their captions</summary>
    Friend Shared Function ClosingMessageBoxes(pJob As Action) As List(Of String)
        ' Captions are copied to a list inside the Using block, so the list is taken before
        ' disposal stops the closer's polling.
        Using closer As New DialogCloser()
            pJob()
            Return closer.Captions.ToList()
        End Using
    End Function

    <Fact>
    Public Sub TohyoShori_BetsOfSeveralKinds_AreAcceptedAndTheBalanceFallsByTheirSum()
        ' Deposits first so the balance covers the bets. The last argument counts thousands, as
        ' the other test shows: 3 raises the balance by 3000.
        _Bet.NyukinShori("TEST", "TEST", Account(), Nothing, 1)
        Dim z0 = Zandaka()
        ' Six bets: 300 + 100 + 0 + 200 + 100 + 100 = 800 yen. The 4-5-6 bet carries 0 yen and
        ' should stay unbought.
        Dim k = Kaime(6, "1-2-3", 300, 1, "3", 100, 7, "4-5-6", 0, 3, "2-1", 200, 5, "1-6", 100, 2, "4", 100)

        ' TohyoShori reorders k in place and sets tohyoFlg on each entry, so the array is read
        ' back after the call.
        _Bet.TohyoShori("TEST", "TEST", "24", "12", k, Account(), 1)

        ' 金額のある買目が先に並び、買えたものだけ tohyoFlg = 1
        Assert.Equal({"3", "4", "2-1", "1-6", "1-2-3", "4-5-6"}, k.Skip(1).Select(Function(x) x.kaime).ToArray())
        Assert.Equal({1, 1, 1, 1, 1, 0}, k.Skip(1).Select(Function(x) x.tohyoFlg).ToArray())
        Dim z1 = Zandaka()
        ' The purchasable amount falls by exactly the 800 bought, and the purchased amount rises
        ' by the same 800.
        Assert.Equal(800, z0.konyuKanoKin - z1.konyuKanoKin)
        Assert.Equal(800, z1.konyuKin - z0.konyuKin)
        ' The reported bet count is the purchasable amount in 100-yen units, by integer division.
        Assert.Equal(z1.konyuKanoKin \ 100, z1.konyuKanoBetSu)
    End Sub

    <Fact>
    Public Sub NyukinShori_And_SeisanShori_ChangeTheAccount_AsZandakaShoriReports()
        Dim z0 = Zandaka()

        ' Here 3 means 3000 yen. Both the purchasable amount and the purchase limit rise by that
        ' sum, while the initial limit stays the same.
        _Bet.NyukinShori("TEST", "TEST", Account(), Nothing, 3)
        Dim z1 = Zandaka()
        Assert.Equal(z0.konyuKanoKin + 3000, z1.konyuKanoKin)
        Assert.Equal(z0.konyuGendoKin + 3000, z1.konyuGendoKin)
        Assert.Equal(z0.shokiKonyuGendo, z1.shokiKonyuGendo)

        ' 精算は受付をメッセージで知らせる
        Dim boxes = ClosingMessageBoxes(Sub() _Bet.SeisanShori("TEST", "TEST", Account(), Nothing))
        ' Only the box caption is checked, for the word メッセージ.
        Assert.Contains(boxes, Function(c) c.Contains("メッセージ"))
        Dim z2 = Zandaka()
        ' A settlement empties the account, so the purchasable amount and count both fall to zero.
        Assert.Equal(0, z2.konyuKanoKin)
        Assert.Equal(0, z2.konyuKanoBetSu)

        ' 残高のない精算は、サイトの断りの文言で例外になる
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() _Bet.SeisanShori("TEST", "TEST", Account(), Nothing))
        Assert.Contains("精算できる残高がありません", ex.Message)
    End Sub

    <Theory>
    <InlineData("99999999", "24", "12", 100, "LOGINERROR5", "加入者番号/暗証番号/認証用パスワードの入力に誤りがあります")>
    <InlineData("", "24", "12", 100, "ERROR", "加入者番号が設定されていません")>
    <InlineData("12345678", "24", "12", 5000000, "残高E", "残高金額が不足")>
    <InlineData("12345678", "24", "01", 100, "締切E", "該当のレース、舟券の販売が行われていません。")>
    <InlineData("12345678", "01", "12", 100, "締切E", "該当の競艇場では、現在、舟券の販売が行われていません。")>
    Public Sub TohyoShori_Refusals_EndInTheCodesExceptions(kn As String, jyo As String, race As String, kin As Integer, shortMsg As String, msg As String)
        ' Each case places one kind-1 bet on boat 1. In the balance case, the amount is 5000000.
        Dim k = Kaime(1, "1", kin)

        ' Assert.Throws needs exactly BoatRaceBetSkipException. ShortMessage gives the short code,
        ' and Message gives the full text.
        Dim ex = Assert.Throws(Of BoatRaceBetSkipException)(Sub() _Bet.TohyoShori("TEST", "TEST", jyo, race, k, Account(kn), 1))

        Assert.Equal(shortMsg, ex.ShortMessage())
        Assert.Equal(msg, ex.Message)
        ' A refused run leaves the bet unmarked.
        Assert.Equal(0, k(1).tohyoFlg)
    End Sub

    <Theory>
    <InlineData("買目なし", "Ｅ買数")>
    <InlineData("全部0円", "Ｅ購金")>
    <InlineData("点数超え", "Ｅ買目数")>
    <InlineData("金額超え", "Ｅ買目金")>
    Public Sub TohyoShori_NothingToBuyOrPastGetMaxBet_IsRefusedBeforeTheSite(kind As String, shortMsg As String)
        Dim k As KaimeCom.KaimeStruct()
        ' Each case builds bets that are refused before any request reaches the betting site.
        Select Case kind
            ' With no arguments, the array holds only the unused slot 0, so there is nothing to
            ' buy.
            Case "買目なし" : k = Kaime()
            Case "全部0円" : k = Kaime(1, "1", 0, 6, "1-2-3", 0)
            ' Builds GetMaxBetMeisaiSu() + 1 identical 100-yen bets, one more than the limit. A
            ' limit of 3 would give 4 triples.
            Case "点数超え" : k = Kaime(Enumerable.Range(0, _Bet.GetMaxBetMeisaiSu() + 1).SelectMany(Function(i) New Object() {1, "1", 100}).ToArray())
            ' A single bet 100 yen above GetMaxBetKingaku().
            Case Else : k = Kaime(1, "1", _Bet.GetMaxBetKingaku() + 100)
        End Select

        Dim ex = Assert.Throws(Of BoatRaceBetSkipException)(Sub() _Bet.TohyoShori("TEST", "TEST", "24", "12", k, Account(), 1))

        Assert.Equal(shortMsg, ex.ShortMessage())
    End Sub

    <Fact>
    Public Sub DriverInit_LoginCom_DriverEnd_LogInOnTheirOwnSession_AndEndIt()
        Dim b As BoatRaceBet = Nothing
        ' A second BoatRaceBet with its own browser, so ending it leaves the fixture's shared
        ' session running.
        ClosingMessageBoxes(Sub() b = New BoatRaceBet("1"))
        ' DriverInit starts this object's browser before the first login.
        b.DriverInit()
        b.LoginCom(Account())
        ' 同じブラウザでのログインし直し（ジョブのたびにそうする）
        b.LoginCom(Account())

        b.DriverEnd()

        ' Once DriverEnd has run, the session is gone, and a further login is expected to throw.
        Assert.ThrowsAny(Of Exception)(Sub() b.LoginCom(Account()))
    End Sub
End Class
