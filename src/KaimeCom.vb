''' <summary>
''' 買い目関連の処理を行うためのクラス
''' </summary>
Public Class KaimeCom
#Region "構造体定義"
    ''' <summary>
    ''' 買い目情報を保持する構造体
    ''' </summary>
    Public Structure KaimeStruct
        ''' <summary>
        ''' 勝式 1:単勝 2:複勝 3:2連単 4:2連複 5:拡連複 6:3連単 7:3連複
        ''' </summary>
        Dim kachishiki As Integer

        ''' <summary>
        ''' 買い目
        ''' </summary>
        Dim kaime As String

        ''' <summary>
        ''' 購入金額
        ''' </summary>
        Dim konyuKin As Integer

        ''' <summary>
        ''' 購入完了フラグ 0:未購入 1:購入済
        ''' </summary>
        Dim tohyoFlg As Integer
    End Structure
#End Region

    ''' <summary>
    ''' 買い目のソートされた配列構造体を返す
    ''' </summary>
    ''' <param name="pSort">ソートタイプ
    ''' 1:購入金額のある買い目を先頭に勝式、買い目の小さい順(購入金額０円は後ろ)</param>
    ''' <param name="pKaime">ソートを行う買い目情報</param>
    ''' <returns>買い目のソートされた配列</returns>
    Public Function GetSortKaime(ByVal pSort As Integer, ByVal pKaime() As KaimeStruct) As KaimeStruct()
        Dim Kaime() As KaimeStruct = pKaime.Clone()
        Dim Work(UBound(Kaime)) As KaimeStruct

        Select Case pSort
            Case 1
                KaimeMergeSort1(Kaime, Work, 1, UBound(Kaime))
        End Select
        Return Kaime
    End Function

    ''' <summary>
    ''' 再帰的に呼ぶ｛真ん中から分割］のメインルーチン(購入金額あり、勝式、買い目の小さい順)
    ''' </summary>
    ''' <param name="pData">データ</param>
    ''' <param name="pTmp">テンポラリーエリア</param>
    ''' <param name="pStart">スタート位置</param>
    ''' <param name="pEnd">エンド位置</param>
    Public Sub KaimeMergeSort1(ByRef pData() As KaimeStruct, ByRef pTmp() As KaimeStruct, ByVal pStart As Integer, ByVal pEnd As Integer)
        '終了条件
        If pStart >= pEnd Then
            Exit Sub
        End If
        Dim sHalf As Integer = (pStart + pEnd) \ 2
        '再帰的に呼ぶ
        KaimeMergeSort1(pData, pTmp, pStart, sHalf)
        KaimeMergeSort1(pData, pTmp, sHalf + 1, pEnd)
        'マージした配列を生成
        Dim NO0 As Integer = pStart
        Dim NO1 As Integer = sHalf + 1
        For i As Integer = pStart To pEnd
            If NO1 = pEnd + 1 OrElse (NO0 < (sHalf + 1) AndAlso Not KaimeMae(pData(NO1), pData(NO0))) Then
                pTmp(i) = pData(NO0)
                NO0 += 1
            Else
                pTmp(i) = pData(NO1)
                NO1 += 1
            End If
        Next
        'マージした結果を再び元に戻す
        For NO0 = pStart To pEnd
            pData(NO0) = pTmp(NO0)
        Next
    End Sub

    ''' <summary>
    ''' pAがpBより前に並ぶか(購入金額０円は後ろ、次に勝式、買い目の小さい順)
    ''' </summary>
    Private Function KaimeMae(pA As KaimeStruct, pB As KaimeStruct) As Boolean
        If (pA.konyuKin > 0) <> (pB.konyuKin > 0) Then
            Return pA.konyuKin > 0
        End If
        If pA.kachishiki <> pB.kachishiki Then
            Return pA.kachishiki < pB.kachishiki
        End If
        Return String.CompareOrdinal(pA.kaime, pB.kaime) < 0
    End Function
End Class
