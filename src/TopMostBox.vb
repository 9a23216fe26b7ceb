' Shows a MessageBox above other windows by giving it a hidden top-most form as its owner, and
' prefixes the caption with the program name.
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' 最前面にある MessageBox を表示する
''' </summary>
Module TopMostBox

    Function Show(text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult

        ' プログラム名付きにしたほうが親切…だと思う
        caption = AddProgramName(caption)

        ' 最前面にする特別な Form の作成
        Dim form As New Form
        ' The 1x1 form is placed far off screen and kept out of the taskbar, so the user never
        ' sees it; it exists only as a top-most owner.
        form.StartPosition = FormStartPosition.Manual
        form.Location = New Drawing.Point(-10000, -10000)
        form.Size = New Drawing.Size(1, 1)
        form.TopMost = True
        form.ShowInTaskbar = False

        ' Using disposes the helper form after MessageBox.Show returns, even though the Return is
        ' inside the block.
        Using form
            ' フォームを表示することで TopMost の状態にする
            form.Show()

            ' 通常通り MessageBox.Show を呼び出す
            Return MessageBox.Show(form, text, caption, buttons, icon)

        End Using

    End Function

    ''' <summary>
    ''' キャプションの頭にプログラム名を付ける
    ''' </summary>
    ''' <param name="caption">入力のキャプション</param>
    ''' <returns>プログラム名を付けたキャプション</returns>
    Private Function AddProgramName(caption As String) As String

        Dim name = ""

        ' 実行アセンブリから名前を得る
        Dim assembly = Reflection.Assembly.GetEntryAssembly()
        ' GetEntryAssembly can return Nothing, as when the process was started from unmanaged
        ' code, so the process name is used instead.
        If assembly IsNot Nothing Then
            ' アセンブリ名 = プログラム名
            name = assembly.GetName().Name
        Else
            ' アセンブリが取れない場合は、プロセス名とする
            name = Diagnostics.Process.GetCurrentProcess().ProcessName
        End If

        ' Example: name "App" with caption "Error" gives "App - Error"; a caption already
        ' containing "App" is kept as it is, and an empty caption becomes just "App".
        If String.IsNullOrEmpty(caption) Then
            Return name
        ElseIf String.IsNullOrEmpty(name) OrElse caption.Contains(name) Then
            Return caption
        Else
            Return name & " - " & caption
        End If

    End Function

End Module
