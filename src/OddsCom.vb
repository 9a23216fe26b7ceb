' Sorts arrays of OddsStruct records into one of five orders. GetSortOdds clones the caller's
' array and fills in the sort-key fields that some orders need. It then hands the copy, with a
' work array of the same size, to one of five recursive merge sorts, OddsMergeSort1 to
' OddsMergeSort5, which differ only in their comparison. Apart from the first, which compares
' kaime alone, each sort breaks ties by kaime ascending. Arrays are treated as 1-based: every sort
' runs from index 1 to UBound, so element 0 is never examined or moved.
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Net.Http

''' <summary>
''' ｵｯｽﾞ関連の処理を行うためのクラス
''' </summary>
Public Class OddsCom
#Region "構造体定義"
    ''' <summary>
    ''' ｵｯｽﾞ情報を保持する構造体
    ''' </summary>
    Public Structure OddsStruct
        ''' <summary>
        ''' 買い目
        ''' </summary>
        Dim kaime As String

        ''' <summary>
        ''' 的中オッズ
        ''' </summary>
        Dim konyuOdds As Decimal

        ''' <summary>
        ''' 的中オッズのソート順位計算用オッズ
        ''' </summary>
        Dim konyuSortOdds As Decimal

        ''' <summary>
        ''' 的中オッズの人気
        ''' </summary>
        Dim konyuNinki As Integer

        ''' <summary>
        ''' オッズ
        ''' </summary>
        Dim odds As Decimal

        ''' <summary>
        ''' オッズのソート順位計算用オッズ
        ''' </summary>
        Dim sortOdds As Decimal

        ''' <summary>
        ''' 人気
        ''' </summary>
        Dim ninki As Integer

        ''' <summary>
        ''' 払戻単位（払戻倍率）
        ''' </summary>
        Dim haraimodoshiUnit As Integer

        ''' <summary>
        ''' 返還とラベル
        ''' </summary>
        Dim henkan As String

        ''' <summary>
        ''' 特払とラベル
        ''' </summary>
        Dim tokubarai As String

        ''' <summary>
        ''' 選択中フラグ
        ''' </summary>
        Dim selectFlg As Integer

        ''' <summary>
        ''' 想定オッズ
        ''' </summary>
        Dim soteiOdds As Decimal

        ''' <summary>
        ''' 想定的中率
        ''' </summary>
        Dim soteiTekichuRitsu As Decimal

        ''' <summary>
        ''' 期待値
        ''' </summary>
        Dim kitaichi As Decimal

        ''' <summary>
        ''' 予想判定結果
        ''' </summary>
        Dim hantei As Integer

        ''' <summary>
        ''' マーク
        ''' </summary>
        Dim mark As String
    End Structure
#End Region

    ''' <summary>
    ''' オッズのソート順位を設定する場合に設定する最大値
    ''' </summary>
    ''' <remarks></remarks>
    Private SORT_MAX_ODDS As Decimal = 9999.9D

    ''' <summary>
    ''' ｵｯｽﾞのソートされた配列構造体を返す
    ''' </summary>
    ''' <param name="pSort">ソートタイプ
    ''' 1:買い目の小さい順(買い目取得の場合)
    ''' 2:的中オッズの小さい順
    ''' 3:オッズの小さい順
    ''' 4:払戻し単位(払戻倍率)の大きい順(投票結果取得の場合)
    ''' 5:選択され払戻しのある買い目を先頭</param>
    ''' <param name="pOdds">ソートを行うオッズ情報</param>
    ''' <returns>ｵｯｽﾞのソートされた配列</returns>
    ''' <remarks></remarks>
    Public Function GetSortOdds(ByVal pSort As Integer, ByVal pOdds() As OddsStruct) As OddsStruct()
        ' Array.Clone copies the elements, and because OddsStruct is a structure each element is a
        ' copy, so the key filling and reordering below leave the caller's array untouched.
        Dim Odds() As OddsStruct = pOdds.Clone()

        Try
            'ｿ｡ｰ?ｵｯｽﾞﾜｰｸ配列を作成する
            Dim Work(UBound(Odds)) As OddsStruct

            ' A pSort outside 1 to 5 matches no case, so the clone comes back in its original
            ' order.
            Select Case pSort
                Case 1
                    ' Case 1 needs no key preparation because OddsMergeSort1 compares kaime
                    ' directly.
                    OddsMergeSort1(Odds, Work, 1, UBound(Odds))
                Case 2
                    '2018.10.31 konyuSortOddsをkonyuOddsと同じ値に設定するように変更
                    For i As Integer = 1 To UBound(Odds)
                        '購入オッズが0の場合、konyuSortOddsをSORT_MAX_ODDSと設定
                        If Odds(i).konyuOdds = 0 Then
                            ' A zero odds gets the largest key so such rows sink to the end; for
                            ' example konyuOdds values 0, 3.5 and 1.2 get keys 9999.9, 3.5 and 1.2
                            ' and come out as 1.2, 3.5, then the zero row.
                            Odds(i).konyuSortOdds = SORT_MAX_ODDS
                        Else
                            Odds(i).konyuSortOdds = Odds(i).konyuOdds
                        End If
                    Next
                    ' The keys written above stay in the returned records, so callers receive
                    ' konyuSortOdds filled in as well as the new order.
                    OddsMergeSort2(Odds, Work, 1, UBound(Odds))
                Case 3
                    For i As Integer = 1 To UBound(Odds)
                        'オッズが0の場合、sortOddsをSORT_MAX_ODDSと設定
                        If Odds(i).odds = 0 Then
                            ' Same treatment as case 2 but for odds; a real odds of exactly 9999.9
                            ' ties with the zero rows and is then ordered among them by kaime.
                            Odds(i).sortOdds = SORT_MAX_ODDS
                        Else
                            Odds(i).sortOdds = Odds(i).odds
                        End If
                    Next
                    OddsMergeSort3(Odds, Work, 1, UBound(Odds))
                Case 4
                    ' Cases 4 and 5 compare haraimodoshiUnit and selectFlg directly, so no key
                    ' preparation is needed.
                    OddsMergeSort4(Odds, Work, 1, UBound(Odds))
                Case 5 '選択され払戻しのある買い目を先頭
                    ' Ordering uses only selectFlg, largest first, then kaime; the payout fields
                    ' are not consulted.
                    OddsMergeSort5(Odds, Work, 1, UBound(Odds))
            End Select
            Return Odds
        Catch ex As Exception
            ' Throw without an argument rethrows the same exception and keeps its original stack
            ' trace.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' 再帰的に呼ぶ｛真ん中から分割］のメインルーチン(買い目小さい順)  
    ''' </summary>
    ''' <param name="pData">データ</param>
    ''' <param name="pTmp">テンポラリーエリア</param>
    ''' <param name="pStart">スタート位置</param>
    ''' <param name="pEnd">エンド位置</param>
    ''' <remarks></remarks>
    Public Sub OddsMergeSort1(ByRef pData() As OddsStruct, ByRef pTmp() As OddsStruct, ByVal pStart As Integer, ByVal pEnd As Integer)
        Try
            '終了条件
            If pStart >= pEnd Then
                ' A one-element range is already sorted, and so is the empty range that appears
                ' when the array has nothing past index 0 (pEnd 0, pStart 1).
                Exit Sub
            End If
            ' Integer division gives the left half the extra element: pStart 1 and pEnd 5 split
            ' into 1 to 3 and 4 to 5.
            Dim sHalf As Integer = (pStart + pEnd) \ 2
            '再帰的に呼ぶ
            OddsMergeSort1(pData, pTmp, pStart, sHalf)
            ' Both halves must be fully sorted before the merge below, which relies on each being
            ' in order.
            OddsMergeSort1(pData, pTmp, sHalf + 1, pEnd)
            'マージした配列を生成（２分木のため昇順に配列を生成するとは限らないから）
            Dim NO0 As Integer = pStart
            ' NO0 walks the left half pStart to sHalf and NO1 walks the right half sHalf+1 to
            ' pEnd; each pass of the loop writes exactly one element into pTmp at position i.
            Dim NO1 As Integer = sHalf + 1
            Dim i As Integer
            For i = pStart To pEnd
                ' The left element is taken when the right half is used up (NO1 past pEnd) or when
                ' the left half still has items and its kaime is smaller; otherwise the right one
                ' is taken. Because the test is strict, on equal kaime the right-half element goes
                ' first. kaime is compared as a string, so "10-2" sorts before "2-1".
                If NO1 = pEnd + 1 OrElse (NO0 < (sHalf + 1) AndAlso pData(NO0).kaime < pData(NO1).kaime) Then
                    pTmp(i) = pData(NO0)
                    NO0 += 1
                Else
                    pTmp(i) = pData(NO1)
                    NO1 += 1
                End If
            Next
            'マージした結果を再び元に戻す
            For NO0 = pStart To pEnd
                ' pTmp is indexed by the same positions as pData, so it must be at least as long;
                ' copying back makes this merged range sorted for the merge one level up.
                pData(NO0) = pTmp(NO0)
            Next
        Catch ex As Exception
            '呼び出し元へthrow
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' 再帰的に呼ぶ｛真ん中から分割］のメインルーチン(的中オッズ小さい順)  
    ''' </summary>
    ''' <param name="pData">データ</param>
    ''' <param name="pTmp">テンポラリーエリア</param>
    ''' <param name="pStart">スタート位置</param>
    ''' <param name="pEnd">エンド位置</param>
    ''' <remarks></remarks>
    Public Sub OddsMergeSort2(ByRef pData() As OddsStruct, ByRef pTmp() As OddsStruct, ByVal pStart As Integer, ByVal pEnd As Integer)
        Try
            '終了条件()
            If pStart >= pEnd Then
                Exit Sub
            End If
            Dim sHalf As Integer = (pStart + pEnd) \ 2
            '再帰的に呼ぶ
            OddsMergeSort2(pData, pTmp, pStart, sHalf)
            OddsMergeSort2(pData, pTmp, sHalf + 1, pEnd)
            'マージした配列を生成（２分木のため昇順に配列を生成するとは限らないから）
            Dim NO0 As Integer = pStart
            Dim NO1 As Integer = sHalf + 1
            Dim i As Integer
            For i = pStart To pEnd
                ' Order is konyuSortOdds ascending, then kaime on a tie; for example two rows
                ' keyed 2.0 with kaime "1-3" and "1-2" merge as "1-2" first. Zero-odds rows land
                ' last only because GetSortOdds sets their key first; if this is called directly,
                ' unset keys compare as 0 and come first.
                If NO1 = pEnd + 1 OrElse (NO0 < (sHalf + 1) AndAlso (pData(NO0).konyuSortOdds < pData(NO1).konyuSortOdds OrElse (pData(NO0).konyuSortOdds = pData(NO1).konyuSortOdds AndAlso pData(NO0).kaime < pData(NO1).kaime))) Then
                    pTmp(i) = pData(NO0)
                    NO0 += 1
                Else
                    pTmp(i) = pData(NO1)
                    NO1 += 1
                End If
            Next
            'マージした結果を再び元に戻す
            For NO0 = pStart To pEnd
                ' Copy-back is required for the same reason as in OddsMergeSort1.
                pData(NO0) = pTmp(NO0)
            Next
        Catch ex As Exception
            '呼び出し元へthrow
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' 再帰的に呼ぶ｛真ん中から分割］のメインルーチン(オッズ小さい順)  
    ''' </summary>
    ''' <param name="pData">データ</param>
    ''' <param name="pTmp">テンポラリーエリア</param>
    ''' <param name="pStart">スタート位置</param>
    ''' <param name="pEnd">エンド位置</param>
    ''' <remarks></remarks>
    Public Sub OddsMergeSort3(ByRef pData() As OddsStruct, ByRef pTmp() As OddsStruct, ByVal pStart As Integer, ByVal pEnd As Integer)
        Try
            '終了条件
            If pStart >= pEnd Then
                Exit Sub
            End If
            Dim sHalf As Integer = (pStart + pEnd) \ 2
            '再帰的に呼ぶ
            OddsMergeSort3(pData, pTmp, pStart, sHalf)
            OddsMergeSort3(pData, pTmp, sHalf + 1, pEnd)
            'マージした配列を生成（２分木のため昇順に配列を生成するとは限らないから）
            Dim NO0 As Integer = pStart
            Dim NO1 As Integer = sHalf + 1
            Dim i As Integer
            For i = pStart To pEnd
                ' Same merge as OddsMergeSort2 but keyed on sortOdds, which GetSortOdds case 3
                ' fills from odds before calling.
                If NO1 = pEnd + 1 OrElse (NO0 < (sHalf + 1) AndAlso (pData(NO0).sortOdds < pData(NO1).sortOdds OrElse (pData(NO0).sortOdds = pData(NO1).sortOdds AndAlso pData(NO0).kaime < pData(NO1).kaime))) Then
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
        Catch ex As Exception
            '呼び出し元へthrow
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' 再帰的に呼ぶ｛真ん中から分割］のメインルーチン(払戻倍率大きい順)  
    ''' </summary>
    ''' <param name="pData">データ</param>
    ''' <param name="pTmp">テンポラリーエリア</param>
    ''' <param name="pStart">スタート位置</param>
    ''' <param name="pEnd">エンド位置</param>
    ''' <remarks></remarks>
    Public Sub OddsMergeSort4(ByRef pData() As OddsStruct, ByRef pTmp() As OddsStruct, ByVal pStart As Integer, ByVal pEnd As Integer)
        Try
            '終了条件
            If pStart >= pEnd Then
                Exit Sub
            End If
            Dim sHalf As Integer = (pStart + pEnd) \ 2
            '再帰的に呼ぶ
            OddsMergeSort4(pData, pTmp, pStart, sHalf)
            OddsMergeSort4(pData, pTmp, sHalf + 1, pEnd)
            'マージした配列を生成（２分木のため昇順に配列を生成するとは限らないから）
            Dim NO0 As Integer = pStart
            Dim NO1 As Integer = sHalf + 1
            Dim i As Integer
            For i = pStart To pEnd
                ' The > comparison makes this order descending: units 10, 1 and 5 come out as 10,
                ' 5, 1, and equal units are ordered by kaime ascending.
                If NO1 = pEnd + 1 OrElse (NO0 < (sHalf + 1) AndAlso (pData(NO0).haraimodoshiUnit > pData(NO1).haraimodoshiUnit OrElse (pData(NO0).haraimodoshiUnit = pData(NO1).haraimodoshiUnit AndAlso pData(NO0).kaime < pData(NO1).kaime))) Then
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
        Catch ex As Exception
            '呼び出し元へthrow
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' 再帰的に呼ぶ｛真ん中から分割］のメインルーチン(選択され払戻しのある買い目を先頭)  
    ''' </summary>
    ''' <param name="pData">データ</param>
    ''' <param name="pTmp">テンポラリーエリア</param>
    ''' <param name="pStart">スタート位置</param>
    ''' <param name="pEnd">エンド位置</param>
    ''' <remarks></remarks>
    Public Sub OddsMergeSort5(ByRef pData() As OddsStruct, ByRef pTmp() As OddsStruct, ByVal pStart As Integer, ByVal pEnd As Integer)
        Try
            '終了条件
            If pStart >= pEnd Then
                Exit Sub
            End If
            Dim sHalf As Integer = (pStart + pEnd) \ 2
            '再帰的に呼ぶ
            OddsMergeSort5(pData, pTmp, pStart, sHalf)
            OddsMergeSort5(pData, pTmp, sHalf + 1, pEnd)
            'マージした配列を生成（２分木のため昇順に配列を生成するとは限らないから）
            Dim NO0 As Integer = pStart
            Dim NO1 As Integer = sHalf + 1
            Dim i As Integer
            For i = pStart To pEnd
                ' selectFlg is compared with >, so larger flag values come first; with flags 0 and
                ' 1 the rows flagged 1 lead, and each group is ordered by kaime.
                If NO1 = pEnd + 1 OrElse (NO0 < (sHalf + 1) AndAlso (pData(NO0).selectFlg > pData(NO1).selectFlg OrElse (pData(NO0).selectFlg = pData(NO1).selectFlg AndAlso pData(NO0).kaime < pData(NO1).kaime))) Then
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
        Catch ex As Exception
            '呼び出し元へthrow
            Throw
        End Try
    End Sub
End Class
