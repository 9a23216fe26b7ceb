''' <summary>
''' 入金・精算・残高照会の処理中フォームを表示する
''' </summary>
Module ShoriChuKawari

    ''' <summary>
    ''' 処理中フォームを呼び出し元フォームの上に最前面で表示する
    ''' </summary>
    ''' <param name="pForm">処理中フォーム</param>
    ''' <param name="pOwner">呼び出し元フォーム(Nothing可)</param>
    Public Sub Dasu(pForm As Form, pOwner As Form)
        If pOwner IsNot Nothing Then
            pForm.StartPosition = FormStartPosition.CenterParent
            pForm.Owner = pOwner
        End If
        pForm.TopMost = True
        pForm.Show()
        pForm.Refresh()
    End Sub
End Module
