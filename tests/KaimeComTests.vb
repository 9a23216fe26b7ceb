''' <summary>
''' TohyoShori が頼る買い目の並び: 金額のある買い目を先に勝式、買い目の順、0円は後ろ。
''' </summary>
Public Class KaimeComTests
    Private Shared Function K(kachishiki As Integer, kaime As String, kin As Integer) As KaimeCom.KaimeStruct
        ' Builds one bet with kind, kaime and amount.
        Return New KaimeCom.KaimeStruct With {.kachishiki = kachishiki, .kaime = kaime, .konyuKin = kin}
    End Function

    <Fact>
    Public Sub GetSortKaime_OrdersBetsByKachishikiAndKaime_ZeroYenLast()
        ' Element 0 stays first in the result, whatever its values, as in the 1-based bet arrays.
        Dim list() As KaimeCom.KaimeStruct = {
            K(9, "x", 999), K(6, "1-3-2", 100), K(3, "2-1", 0), K(6, "1-2-3", 200),
            K(1, "4", 300), K(3, "1-2", 100), K(1, "2", 0)}

        Dim sorted = New KaimeCom().GetSortKaime(1, list)

        Assert.Equal({"x", "4", "1-2", "1-2-3", "1-3-2", "2", "2-1"},
                     sorted.Select(Function(s) s.kaime).ToArray())
        ' Paid bets sort by kind, then by kaime: 1 "4", 3 "1-2", 6 "1-2-3", 6 "1-3-2". The 0-yen
        ' bets 1 "2" and 3 "2-1" come after them.
        Assert.Equal({999, 300, 100, 200, 100, 0, 0}, sorted.Select(Function(s) s.konyuKin).ToArray())
        ' 呼び出し元の配列はそのまま
        Assert.Equal("1-3-2", list(1).kaime)
    End Sub
End Class
