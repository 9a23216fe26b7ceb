Imports System.Collections.Concurrent
Imports System.Reflection

''' <summary>
''' テスト中に表示されたメッセージボックスを読んで閉じる。WinForms の Timer は使わない
''' (Mono では別スレッドのメッセージループと Timer の一覧を取り合うため)。
''' </summary>
Public NotInheritable Class DialogCloser
    Implements IDisposable

    ''' <summary>閉じたメッセージボックスの本文(閉じた順)</summary>
    Public ReadOnly Texts As New ConcurrentQueue(Of String)
    ''' <summary>閉じたメッセージボックスの見出し(閉じた順)</summary>
    Public ReadOnly Captions As New ConcurrentQueue(Of String)
    ''' <summary>
    ''' Forms already queued for closing. A box stays open until its queued close runs, so this set
    ''' stops a later poll from queuing it twice.
    ''' </summary>
    Private ReadOnly _seen As New HashSet(Of Form)
    Private ReadOnly _timer As Threading.Timer

    Public Sub New()
        ' Polls every 100 ms on a thread-pool thread, starting after 100 ms.
        _timer = New Threading.Timer(AddressOf Poll, Nothing, 100, 100)
    End Sub

    Private Sub Poll(state As Object)
        Try
            For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                ' Only modal forms that have a handle are taken, since BeginInvoke needs the
                ' handle.
                If Not f.Modal OrElse Not f.IsHandleCreated OrElse Not _seen.Add(f) Then Continue For
                ' The read and the close both run on the thread that owns the form.
                f.BeginInvoke(New Action(
                    Sub()
                        ' Mono の MessageBoxForm の本文は msgbox_text
                        Captions.Enqueue(f.Text)
                        Texts.Enqueue(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(f)))
                        f.Close()
                    End Sub))
            Next
        Catch ex As InvalidOperationException
            ' 一覧が変わった途中: 次の回に見る
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops further polls. A callback already running may still finish.
        _timer.Dispose()
    End Sub
End Class
