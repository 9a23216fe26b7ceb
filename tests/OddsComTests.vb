''' <summary>
''' OddsCom.GetSortOdds: 5種類の並び、同順位は買い目順、0オッズは 9999.9 のキーで最後、
''' 要素0は並べ替えない、呼び出し元の配列は変わらない。
''' </summary>
Public Class OddsComTests
    ''' <summary>
    ''' Both sort-key fields are pre-filled with staleKey. The tests can then see whether
    ''' GetSortOdds recomputes the keys or keeps what the caller passed.
    ''' </summary>
    Private Shared Function O(kaime As String, konyuOdds As Decimal, odds As Decimal, unit As Integer, flg As Integer,
                              Optional staleKey As Decimal = 0D) As OddsCom.OddsStruct
        Return New OddsCom.OddsStruct With {.kaime = kaime, .konyuOdds = konyuOdds, .odds = odds, .haraimodoshiUnit = unit,
                                            .selectFlg = flg, .konyuSortOdds = staleKey, .sortOdds = staleKey}
    End Function

    ' 要素0は並べ替えの対象外: どの並びでも先頭へも末尾へも動けば分かる値にしておく
    Private Shared Function Sample() As OddsCom.OddsStruct()
        ' The zero-odds rows "3-1" and "2-3" carry a stale key of 0.1. If that key were reused
        ' they would sort first instead of last.
        Return {O("9-9", 0.5D, 0D, 9, 9),
                O("3-1", 2.5D, 0D, 1, 0, staleKey:=0.1D),
                O("1-2", 0D, 4D, 3, 1),
                O("2-1", 1.8D, 4D, 1, 0),
                O("1-3", 2.5D, 0D, 3, 1),
                O("2-3", 0D, 1.2D, 0, 1, staleKey:=0.1D),
                O("1-4", 30D, 15D, 2, 0)}
    End Function

    <Fact>
    Public Sub GetSortOdds_SortsEachKind_TiesByKaime_ElementZeroAndCallerArrayKept()
        ' The key is the sort kind, and the value is the expected kaime order of elements 1 to 6.
        ' With this data, 1 is kaime order and 2 is konyuOdds ascending. For 2: 2-1 at 1.8, then
        ' the 2.5 tie as 1-3 before 3-1, then 1-4 at 30, then 1-2 and 2-3 at 9999.9. Kind 3 is
        ' odds ascending, 4 is haraimodoshiUnit descending and 5 is selectFlg descending. Kind 9
        ' keeps the input order.
        Dim cases = New Dictionary(Of Integer, String()) From {
            {1, {"1-2", "1-3", "1-4", "2-1", "2-3", "3-1"}},
            {2, {"2-1", "1-3", "3-1", "1-4", "1-2", "2-3"}},
            {3, {"2-3", "1-2", "2-1", "1-4", "1-3", "3-1"}},
            {4, {"1-2", "1-3", "1-4", "2-1", "3-1", "2-3"}},
            {5, {"1-2", "1-3", "2-3", "1-4", "2-1", "3-1"}},
            {9, {"3-1", "1-2", "2-1", "1-3", "2-3", "1-4"}}}
        Dim input = Sample()
        Dim com As New OddsCom()

        For Each c In cases
            Dim sorted = com.GetSortOdds(c.Key, input)
            ' Element 0 must come back exactly as passed, whichever kind is used.
            Assert.Equal(input(0), sorted(0))
            Assert.Equal(c.Value, sorted.Skip(1).Select(Function(s) s.kaime).ToArray())
        Next
        ' A fresh Sample() gives the untouched values to compare against.
        Assert.Equal(Sample(), input)

        ' 0オッズのキーは 9999.9、入力に残っていた古いキーは作り直される
        Assert.Equal({1.8D, 2.5D, 2.5D, 30D, 9999.9D, 9999.9D}, com.GetSortOdds(2, input).Skip(1).Select(Function(s) s.konyuSortOdds))
        Assert.Equal({1.2D, 4D, 4D, 15D, 9999.9D, 9999.9D}, com.GetSortOdds(3, input).Skip(1).Select(Function(s) s.sortOdds))
    End Sub
End Class
