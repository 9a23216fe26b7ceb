Imports System.Threading

''' <summary>
''' テストの UI スレッド。Mono の WindowsFormsSynchronizationContext は、最初にコントロールを作った
''' スレッドへ Await の続きを送る。そこでどのフォームよりも先にここでコントロールを作り、
''' メッセージを回し続ける。
''' </summary>
Friend Module UiThread
    ''' <summary>
    ''' This is set once the control exists, and every public member waits on it before touching
    ''' _Control.
    ''' </summary>
    Private ReadOnly _Ready As New ManualResetEventSlim()
    Private _Control As Control
    ''' <summary>
    ''' The thread starts when the module is first used, so it runs before any test creates a form.
    ''' </summary>
    Private ReadOnly _Thread As Thread = Hajimeru()

    Private Function Hajimeru() As Thread
        Dim th As New Thread(Sub()
                                 ' The control is created and its handle made on this thread
                                 ' before the loop runs. This makes it the thread that Invoke and
                                 ' Await continuations go to.
                                 _Control = New Control()
                                 _Control.CreateControl()
                                 _Ready.Set()
                                 ' Application.Run with no form pumps messages until the process
                                 ' ends. IsBackground keeps this thread from holding the process
                                 ' open.
                                 Application.Run()
                             End Sub)
        th.IsBackground = True
        ' The apartment state can only be set before Start.
        th.SetApartmentState(ApartmentState.STA)
        th.Start()
        Return th
    End Function

    ''' <summary>WinForms を使うテストは、どのフォームより先にこれを呼ぶ</summary>
    Public Sub Ensure()
        _Ready.Wait()
    End Sub

    ''' <summary>body をテストの UI スレッドで実行し、終わるまで待つ</summary>
    Public Sub Invoke(body As Action)
        _Ready.Wait()
        ' Control.Invoke blocks until body has finished on the UI thread.
        _Control.Invoke(body)
    End Sub

    ''' <summary>
    ''' テストの UI スレッドで親フォームを出して body を呼び、そのあと 0.5 秒画面を回す。
    ''' 出たモーダルの箱(メッセージボックス)ごとに、開いている間に onBox を一度呼び(そこで出た箱も
    ''' 同じく扱う)、次の刻みで閉じる。
    ''' </summary>
    Public Sub Run(body As Action(Of Form), onBox As Action(Of Form))
        ' Failures from the UI thread are stored here and rethrown on the calling thread at the
        ' end.
        Dim err As Exception = Nothing
        Invoke(
            Sub()
                ' The first tick that sees a modal box records it and queues onBox. The next tick,
                ' 100 ms later, finds it in seen and closes it. A box opened by onBox is treated
                ' the same way.
                Dim seen As New HashSet(Of Form)
                Using owner As New Form With {.ClientSize = New Drawing.Size(900, 700)},
                      timer As New System.Windows.Forms.Timer With {.Interval = 100}
                    AddHandler timer.Tick,
                        Sub()
                            For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                                If Not seen.Add(box) Then
                                    box.Close()
                                    Continue For
                                End If
                                ' BeginInvoke runs onBox after the Tick handler returns, inside
                                ' the open box's own message loop. Its exception is kept in err
                                ' because it would otherwise be lost there.
                                owner.BeginInvoke(New Action(Sub()
                                                                 Try
                                                                     onBox(owner)
                                                                 Catch ex As Exception
                                                                     err = ex
                                                                 End Try
                                                             End Sub))
                            Next
                        End Sub
                    Try
                        owner.Show()
                        timer.Start()
                        body(owner)
                        ' Pumping for 0.5 s gives ticks time to close the boxes and lets queued
                        ' work finish before owner and timer are disposed.
                        Dim sw = Stopwatch.StartNew()
                        While sw.ElapsedMilliseconds < 500
                            Application.DoEvents()
                            Thread.Sleep(10)
                        End While
                    Catch ex As Exception
                        err = ex
                    End Try
                End Using
            End Sub)
        ' Only the last stored failure is rethrown, wrapped so the test sees it.
        If err IsNot Nothing Then Throw New Exception("UI thread failed", err)
    End Sub
End Module
