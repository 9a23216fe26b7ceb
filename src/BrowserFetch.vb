' Runs GET requests for a fixed set of origins through JavaScript fetch() inside WebView2
' controls, and returns each result as one string made of a three-digit status, a space and the
' body. A request goes through Kaku, which checks any 429 wait, starts the hidden STA host window
' once through Kidou, gets or creates the origin's view through ViewOf and Tsukuru, waits for a
' concurrency slot and a send slot, and then calls Okuru. Okuru injects a script whose postMessage
' reply reaches Uketoru, which completes the waiting TaskCompletionSource found by request id in
' _Wait. Any startup failure sets _Dame, and from then on callers get Nothing.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Threading
Imports System.Threading.Tasks
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

'''<summary>
''' 固定 URL への GET 要求を、WebView2(Chromium)上の JavaScript の fetch() で実行します。
''' オリジンごとに WebView2 を 1 つ作り、画面外・不透明度 0 の隠し窓にホストします。
''' 起動に失敗した場合は例外を送出せず、本機能を使わない状態になります(呼び出し側は Nothing を受け取ります)。
'''</summary>
Public NotInheritable Class BrowserFetch

    '''<summary>最上位の安全弁。既定値は True。</summary>
    Public Shared Property Enabled As Boolean = True
    ''' <summary>
    ''' The private constructor stops instances from being made, because every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    '''<summary>1 件の要求の上限時間(秒)。</summary>
    Private Const TIMEOUT_SEC As Integer = 60

    '''<summary>オリジンごとの始発ページ。WebView2 を作るとき最初に読み込みます。
    '''ここに登録されたオリジンだけが取得対象です。</summary>
    Private Shared ReadOnly START_PAGE As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"https://www.boatrace.jp", "https://www.boatrace.jp/owpc/pc/race/index"},
        {"https://www1.mbrace.or.jp", "https://www1.mbrace.or.jp/od2/B/dindex.html"}}

    '''<summary>WebView2 を担う UI スレッド。</summary>
    Private Shared _Thread As Thread
    '''<summary>WebView2 を収容する隠し窓。</summary>
    Private Shared _Host As Form
    '''<summary>起動の直列化用のロック。</summary>
    Private Shared ReadOnly _StartLock As New Object
    '''<summary>隠し窓の準備が終わったことを示す通知(UI スレッドが Set する)。</summary>
    Private Shared _Ready As New ManualResetEventSlim(False)
    '''<summary>起動に失敗した旨を記録し、以降を本機能で行わないようにする。</summary>
    Private Shared _Dame As Boolean = False

    '''<summary>WebView2 の環境。初回に BoatCastForm.FetchEnvGet で取得し、すべての WebView2 で共有します。</summary>
    Private Shared _Env As CoreWebView2Environment

    '''<summary>オリジン(スキーム + "://" + ホスト)ごとの WebView2。</summary>
    Private Shared ReadOnly _Views As New Dictionary(Of String, Task(Of WebView2))(StringComparer.OrdinalIgnoreCase)

    '''<summary>応答待ちの要求。キーは要求 ID。</summary>
    Private Shared ReadOnly _Wait As New ConcurrentDictionary(Of Long, TaskCompletionSource(Of String))
    ''' <summary>
    ''' Okuru increases this with Interlocked.Increment, so the first request id is 1 and ids stay
    ''' unique across threads.
    ''' </summary>
    Private Shared _Seq As Long = 0

    '''<summary>429 を受けたオリジンごとの、要求を再開してよい時刻。</summary>
    Private Shared ReadOnly _RetryAfter As New ConcurrentDictionary(Of String, DateTimeOffset)(StringComparer.OrdinalIgnoreCase)

    '''<summary>同時に実行する要求の上限。</summary>
    Private Const DOUJI As Integer = 32
    '''<summary>送出の最小間隔(ミリ秒)。</summary>
    Private Const KANKAKU_MS As Integer = 150
    ''' <summary>
    ''' Kaku acquires this semaphore before Matsu and releases it in Finally, so at most DOUJI calls
    ''' to Okuru run at the same time.
    ''' </summary>
    Private Shared ReadOnly _Gate As New SemaphoreSlim(DOUJI, DOUJI)
    '''<summary>送出時刻の予約を排他制御するロック。</summary>
    Private Shared ReadOnly _MatsuLock As New Object
    '''<summary>次に送出してよい時刻(Ticks)。</summary>
    Private Shared _TsugiTicks As Long = 0

    '''<summary>現在、要求をブラウザ経由で送れる状態かどうか。</summary>
    Public Shared ReadOnly Property Tsukaeru As Boolean
        Get
            ' True only after Kidou has created the host window, whereas Taisho below does not
            ' need the window to exist yet.
            Return Enabled AndAlso Not _Dame AndAlso _Host IsNot Nothing
        End Get
    End Property

    '''<summary>URL がブラウザの取得対象かどうかを返す。機能が有効で、URL のオリジンが
    '''始発ページに登録されていれば True。</summary>
    Public Shared Function Taisho(pUrl As String) As Boolean
        ' A URL that cannot be parsed gives an empty origin, which is not a START_PAGE key, so the
        ' result is False.
        Return Enabled AndAlso
               Not _Dame AndAlso
               START_PAGE.ContainsKey(Origin(pUrl))
    End Function

    ''' <summary>
    ''' Keeps only the scheme, "://" and the host, so the port, path and query are dropped and URLs
    ''' that differ only in those map to the same view.
    ''' </summary>
    Private Shared Function Origin(pUrl As String) As String
        ' Any exception from the Uri constructor, such as a relative or malformed URL, ends up as
        ' an empty string.
        Try
            Dim u As New Uri(pUrl)
            Return u.Scheme & "://" & u.Host
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>成功応答の本文を Base64 として復号する。失敗時は Nothing。</summary>
    Friend Shared Function DecodeBytes(response As String) As Byte()
        ' IsSuccess needs at least four characters, so Substring(4) can always skip the "NNN "
        ' prefix.
        If Not IsSuccess(response) Then Return Nothing
        Try
            Return Convert.FromBase64String(response.Substring(4))
        Catch ex As FormatException
            Return Nothing
        End Try
    End Function
    '''<summary>応答の先頭 3 桁のコードを返す。取得に失敗した場合 (応答なし) は 0 を返す。</summary>
    Friend Shared Function StatusCode(response As String) As Integer
        Dim n As Integer
        ' A response shorter than four characters, or Nothing, leaves n at 0, and a non-numeric
        ' prefix also leaves it at 0 because TryParse fails; "429 " with an empty body still
        ' parses as 429.
        If response IsNot Nothing AndAlso response.Length >= 4 Then
            Integer.TryParse(response.Substring(0, 3), n)
        End If
        Return n
    End Function
    '''<summary>応答が成功 (2xx) かどうか。</summary>
    Friend Shared Function IsSuccess(response As String) As Boolean
        Dim n As Integer = StatusCode(response)
        ' For example, "204 " gives True, while the internal "998 " and "999 " codes and a Nothing
        ' response (0) give False.
        Return n >= 200 AndAlso
               n < 300
    End Function

    '''<summary>URL のオリジンが 429 による待ち時間中かどうか。</summary>
    Friend Shared Function IsRateLimited(url As String) As Boolean
        Dim d As DateTimeOffset
        ' A missing entry and an expired time both give False; expired entries stay in the
        ' dictionary and are overwritten by the next RecordRateLimit.
        Return _RetryAfter.TryGetValue(Origin(url), d) AndAlso
               DateTimeOffset.UtcNow < d
    End Function
    '''<summary>429 を受けたオリジンの待ち時間を登録する。retryAfter には Retry-After の値
    '''(秒数または日時)を渡す。解釈できなければ 1 分待つ。</summary>
    Friend Shared Sub RecordRateLimit(url As String, retryAfter As String)
        Dim nowAt As DateTimeOffset = DateTimeOffset.UtcNow
        Dim at As DateTimeOffset
        Dim seconds As Long
        ' NumberStyles.None accepts only plain digits, so a sign, spaces or a decimal point fall
        ' through to the date parse.
        If Long.TryParse(retryAfter, NumberStyles.None, CultureInfo.InvariantCulture, seconds) Then
            ' Limiting the seconds to what remains before DateTimeOffset.MaxValue stops AddSeconds
            ' from throwing on a very large value; for example, "120" gives now plus 120 seconds.
            Dim maxSeconds As Long =
                CLng(Math.Floor((DateTimeOffset.MaxValue - nowAt).TotalSeconds))
            at = nowAt.AddSeconds(Math.Min(seconds, maxSeconds))
        ElseIf Not DateTimeOffset.TryParse _
                  (retryAfter, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, at) Then
            ' This branch also covers an empty header, because the JavaScript sends '' when
            ' Retry-After is missing.
            at = nowAt.AddMinutes(1)
        End If
        ' When requests overlap, the later release time wins, so a shorter Retry-After never cuts
        ' an existing wait short.
        _RetryAfter.AddOrUpdate(
            Origin(url), at, Function(key As String, existing As DateTimeOffset) _
                                 If(existing > at,
                                 existing,
                                 at))
    End Sub

    ''' <summary>
    ''' Backslashes must be escaped before quotes; otherwise the backslash added for a quote would
    ''' be doubled. For example, a'b becomes 'a\'b' and CR/LF are removed.
    ''' </summary>
    Private Shared Function JsMoji(s As String) As String
        ' url の埋め込みで壊れる危険を防ぐ。
        Return "'" &
               s.Replace("\",
                         "\\").
               Replace("'",
                         "\'").
               Replace(vbCr,
                         "").
               Replace(vbLf,
                         "") & "'"
    End Function

    ''' <summary>
    ''' 初回のみ STA スレッドを起動し、隠し窓を作ってメッセージループを回す。
    ''' 起動に成功していれば True、失敗していれば False を返す。
    ''' </summary>
    Private Shared Function Kidou() As Boolean
        ' The lock makes sure only one thread is ever created, even when many requests arrive at
        ' the same moment.
        SyncLock _StartLock
            If _Dame Then Return False
            If _Thread Is Nothing Then
                _Thread = New Thread(Sub()
                                         Try
                                             ' The window sits far off screen with opacity 0 and
                                             ' no taskbar entry, so it gives WebView2 a parent
                                             ' without being visible.
                                             _Host = New Form With {.ShowInTaskbar = False,
                                                                      .FormBorderStyle = FormBorderStyle.None,
                                                                      .StartPosition = FormStartPosition.Manual,
                                                                      .Location = New Point(-32000, -32000),
                                                                      .Size = New Size(1280, 900),
                                                                      .Opacity = 0.0R}
                                             ' Reading Handle forces the window handle to be
                                             ' created, which BeginInvoke needs in ViewOf and
                                             ' Okuru before any message loop is running.
                                             Dim h As IntPtr = _Host.Handle
                                             _Ready.Set()
                                             ' Application.Run with no form keeps a message loop
                                             ' running on this thread without showing the window.
                                             Application.Run()
                                         Catch ex As Exception
                                             _Dame = True
                                             _Ready.Set()
                                         End Try
                                     End Sub)
                ' WinForms and WebView2 need an STA thread, and the thread must be configured
                ' before Start.
                _Thread.SetApartmentState(ApartmentState.STA)
                ' As a background thread it does not keep the process alive at shutdown.
                _Thread.IsBackground = True
                _Thread.Name = "BoatRaceCom.BrowserFetch"
                _Thread.Start()
            End If
        End SyncLock
        ' The wait is outside the lock, so callers waiting on the event do not hold up one
        ' another. After 30 seconds without a signal, _Host may still be Nothing, and the call
        ' then returns False.
        _Ready.Wait(30000)
        Return (Not _Dame) AndAlso
               (_Host IsNot Nothing)
    End Function

    '''<summary>オリジンの WebView2。初回のみ UI スレッドで作成し、二回目からは作成済みのものを返す。</summary>
    Private Shared Function ViewOf(pOrigin As String) As Task(Of WebView2)
        ' One Task per origin is cached, so concurrent first requests share a single view
        ' creation.
        SyncLock _Views
            Dim t As Task(Of WebView2) = Nothing
            If _Views.TryGetValue(pOrigin, t) AndAlso
                (Not t.IsCompleted OrElse t.Result IsNot Nothing) Then Return t
            ' RunContinuationsAsynchronously keeps awaiters from continuing on the UI thread
            ' inside TrySetResult.
            Dim tcs As New TaskCompletionSource(Of WebView2)(TaskCreationOptions.RunContinuationsAsynchronously)
            _Views(pOrigin) = tcs.Task
            ' Tsukuru runs on the host's UI thread because WebView2 controls must be created and
            ' used there.
            _Host.BeginInvoke(New Action(Async Sub()
                                             Try
                                                 tcs.TrySetResult(Await Tsukuru(pOrigin))
                                             Catch ex As Exception
                                                 ' A failure is reported as a Nothing result instead
                                                 ' of a faulted task, and Kaku checks for Nothing.
                                                 tcs.TrySetResult(Nothing)
                                             End Try
                                         End Sub))
            Return tcs.Task
        End SyncLock
    End Function

    '''<summary>UI スレッドで WebView2 を作成し、始発ページを読み込む。失敗時は Nothing。</summary>
    Private Shared Async Function Tsukuru(pOrigin As String) As Task(Of WebView2)
        Try
            If _Env Is Nothing Then
                ' The environment is created once and then shared by every view created after it.
                _Env = Await BoatCastForm.FetchEnvGet()
            End If
            Dim wv As New WebView2 With {.Dock = DockStyle.Fill}
            _Host.Controls.Add(wv)
            Await wv.EnsureCoreWebView2Async(_Env)
            wv.CoreWebView2.Settings.AreDefaultScriptDialogsEnabled = False
            wv.CoreWebView2.Settings.IsStatusBarEnabled = False
            AddHandler wv.CoreWebView2.WebMessageReceived, AddressOf Uketoru
            ' 画像・メディア・フォントは読み込まず、空の 204 で応答する。
            wv.CoreWebView2.AddWebResourceRequestedFilter("*",
                                                          CoreWebView2WebResourceContext.Image)
            wv.CoreWebView2.AddWebResourceRequestedFilter("*",
                                                          CoreWebView2WebResourceContext.Media)
            wv.CoreWebView2.AddWebResourceRequestedFilter("*",
                                                          CoreWebView2WebResourceContext.Font)
            ' Only requests that match the three filters above reach this handler, and each gets
            ' an empty 204 without touching the network.
            AddHandler wv.CoreWebView2.WebResourceRequested,
                       Sub(s As Object, e As CoreWebView2WebResourceRequestedEventArgs)
                           e.Response =
                               _Env.CreateWebResourceResponse(Nothing,
                                                              204,
                                                              "No Content",
                                                              "")
                       End Sub
            ' 始発ページを読み込み、完了を最長 30 秒待つ。
            Dim arrivedTcs As New TaskCompletionSource(Of Boolean)
            Dim arrived As EventHandler(Of CoreWebView2NavigationCompletedEventArgs) =
                  Sub(s As Object, e As CoreWebView2NavigationCompletedEventArgs)
                      arrivedTcs.TrySetResult(e.IsSuccess)
                  End Sub
            AddHandler wv.CoreWebView2.NavigationCompleted,
                       arrived
            ' The origin comes from Kaku only after Taisho has passed, so the START_PAGE lookup
            ' finds the key.
            wv.CoreWebView2.Navigate(START_PAGE(pOrigin))
            ' The navigation result is not checked: after success, failure or the 30-second limit,
            ' the view is still returned.
            Await Task.WhenAny(arrivedTcs.Task,
                               Task.Delay(30000))
            RemoveHandler wv.CoreWebView2.NavigationCompleted,
                          arrived
            ' The fixed 2.5-second pause delays the first fetch of each new view.
            Await Task.Delay(2500)
            Return wv
        Catch ex As Exception
            ' Setting _Dame here makes Taisho and Kidou refuse all later requests, not only the
            ' ones for this origin.
            _Dame = True
            Return Nothing
        End Try
    End Function

    '''<summary>JavaScript からの postMessage を、待っている要求に渡す。
    ''' 受け取る文字列は id + "|" + ステータスコード + " " + 本文。</summary>
    Private Shared Sub Uketoru(sender As Object,
                               e As CoreWebView2WebMessageReceivedEventArgs)
        Try
            Dim s As String = e.TryGetWebMessageAsString()
            Dim i As Integer = s.IndexOf("|"c)
            ' i <= 0 rejects both a missing "|" and an empty id before the number is parsed.
            If i <= 0 Then Exit Sub
            Dim id As Long
            ' For example, "17|200 hello" gives id 17, and the waiting request receives "200
            ' hello".
            If Not Long.TryParse(s.Substring(0, i), id) Then Exit Sub
            Dim tcs As TaskCompletionSource(Of String) = Nothing
            ' An id no longer in _Wait, because Okuru timed out and removed it, is ignored, and
            ' TrySetResult makes a duplicate reply harmless.
            If _Wait.TryGetValue(id, tcs) Then
                tcs.TrySetResult(s.Substring(i + 1))
            End If
        Catch
        End Try
    End Sub

    '''<summary>
    ''' 非同期で GET を実行し、本文の文字列を返す。
    ''' 失敗・時間切れ・未対応・起動失敗の場合は Nothing を返す。
    '''</summary>
    Public Shared Async Function GetTextAsync(pUrl As String) As Task(Of String)
        Dim response As String = Await GetResponseAsync(pUrl,
                                                        False).ConfigureAwait(False)
        ' Substring(4) removes the "NNN " prefix, and non-2xx results, including 998/999, become
        ' Nothing.
        Return If(IsSuccess(response),
                  response.Substring(4),
                  Nothing)
    End Function

    '''<summary>
    ''' GetTextAsync のバイナリ版(画像用)。同じ経路で通信し、Base64 で受けた本文を
    ''' 復号してバイト列で返す。失敗時は Nothing。
    '''</summary>
    Public Shared Async Function GetBytesAsync(pUrl As String) As Task(Of Byte())
        Dim response As String = Await GetResponseAsync(pUrl,
                                                        True).ConfigureAwait(False)
        Return DecodeBytes(response)
    End Function

    ''' <summary>GetTextAsync/GetBytesAsync が共用する核。応答は "NNN " + 本文の 1 本の文字列で返す。</summary>
    Friend Shared Async Function GetResponseAsync(url As String,
                                                  binary As Boolean) As Task(Of String)
        ' Only the first attempt is checked: the retry's result is returned as it is, even if it
        ' is another 5xx.
        Dim response As String = Await Kaku(url, binary).ConfigureAwait(False)
        ' 5xx は 3 秒待って 1 回だけ再試行する。
        Dim code As Integer = StatusCode(response)
        ' 998 and 999 are outside this range, so timeouts and script failures are not retried, and
        ' neither is 429.
        If code >= 500 AndAlso code < 600 Then
            Await Task.Delay(3000).ConfigureAwait(False)
            Return Await Kaku(url, binary).ConfigureAwait(False)
        End If
        Return response
    End Function

    ''' <summary>1 件の要求を実行する。429 の待ち時間中は "429 "、対象外・起動失敗・例外の場合は Nothing。
    ''' 同時実行数と送出間隔を守り、429 を受けたら待ち時間を登録する。</summary>
    Private Shared Async Function Kaku(pUrl As String,
                                       pBinary As Boolean) As Task(Of String)
        ' The first check returns at once, without starting the host or taking a slot, while the
        ' origin is still waiting after a 429.
        If IsRateLimited(pUrl) Then Return "429 "
        If Not Taisho(pUrl) Then Return Nothing
        Try
            If Not Kidou() Then Return Nothing
            ' The view is awaited before the gate, so creating a view does not use up a
            ' concurrency slot.
            Dim wv As WebView2 = Await ViewOf(Origin(pUrl)).ConfigureAwait(False)
            If wv Is Nothing Then Return Nothing
            Await _Gate.WaitAsync().ConfigureAwait(False)
            Try
                Await Matsu().ConfigureAwait(False)
                ' Checked again after waiting, because another request may have recorded a 429 for
                ' this origin during the wait.
                If IsRateLimited(pUrl) Then Return "429 "
                Dim response As String = Await Okuru(wv, pUrl, pBinary).ConfigureAwait(False)
                ' For a 429, the body after "NNN " is the Retry-After header value that the script
                ' posted.
                If StatusCode(response) = 429 Then RecordRateLimit(pUrl, response.Substring(4))
                Return response
            Finally
                ' The slot is released even when Okuru throws or the 429 early return is taken.
                _Gate.Release()
            End Try
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>送出の間隔を KANKAKU_MS 以上に保つよう、次の送出時刻を予約して必要な時間だけ待つ。</summary>
    Private Shared Async Function Matsu() As Task
        Dim waitMs As Integer
        SyncLock _MatsuLock
            ' Each caller reserves the next slot under the lock. For example, three callers at the
            ' same instant wait 0, 150 and 300 ms, and _TsugiTicks moves 150 ms ahead each time.
            Dim nowTicks As Long = DateTime.UtcNow.Ticks
            Dim slotTicks As Long = Math.Max(nowTicks, _TsugiTicks)
            _TsugiTicks = slotTicks + TimeSpan.FromMilliseconds(KANKAKU_MS).Ticks
            ' slotTicks is never earlier than nowTicks, so waitMs is zero or more, and an idle
            ' period leaves no debt.
            waitMs = CInt((slotTicks - nowTicks) \ TimeSpan.TicksPerMillisecond)
        End SyncLock
        If waitMs > 0 Then Await Task.Delay(waitMs).ConfigureAwait(False)
    End Function

    '''<summary>
    ''' WebView2 で fetch() を実行し、postMessage で返る応答を待つ。
    ''' 時間切れは "998 "、スクリプト実行の失敗は "999 " を返す。
    '''</summary>
    Private Shared Async Function Okuru(wv As WebView2,
                                        pUrl As String,
                                        pBinary As Boolean) As Task(Of String)
        Dim id As Long = Interlocked.Increment(_Seq)
        Dim tcs As New TaskCompletionSource(Of String)(TaskCreationOptions.RunContinuationsAsynchronously)
        ' The completion source is registered before the script is scheduled, so a reply can never
        ' arrive before its id is in _Wait.
        _Wait(id) = tcs

        Try
            ' credentials:'include' sends the view's cookies, which the start page may have set.
            ' The AbortController stops the fetch after TIMEOUT_SEC and reports AbortError as 998;
            ' any other JavaScript error reports 999.
            Dim js As String =
                "(async()=>{" &
                "const id=" & id.ToString(CultureInfo.InvariantCulture) & ";" &
                "const c=new AbortController();" &
                "const timer=setTimeout(()=>c.abort()," & (TIMEOUT_SEC * 1000).ToString(CultureInfo.InvariantCulture) & ");" &
                "const post=(status,body)=>chrome.webview.postMessage(" &
                "id+'|'+String(status).padStart(3,'0')+' '+body);" &
                "try{" &
                "const r=await fetch(" & JsMoji(pUrl) & "," &
                "{credentials:'include',cache:'no-store',signal:c.signal});" &
                "if(!r.ok){" &
                "if(r.body)r.body.cancel().catch(()=>{});" &
                "post(r.status,r.status===429?(r.headers.get('Retry-After')||''):'');return;}" &
                If(pBinary,
                   "const a=new Uint8Array(await r.arrayBuffer());let s='';" &
                   "for(let i=0;i<a.length;i+=32768){s+=String.fromCharCode.apply(null,a.subarray(i,i+32768));}" &
                   "const b=btoa(s);",
                   "const b=await r.text();") &
                "post(r.status,b);" &
                "}catch(e){post(e.name==='AbortError'?998:999,'');}" &
                "finally{clearTimeout(timer);}})();"
            ' ExecuteScriptAsync has to be called on the UI thread, so it is marshalled through
            ' the host window.
            _Host.BeginInvoke(New Action(Async Sub()
                                             Try
                                                 ' If the request has already ended and been removed
                                                 ' from _Wait, the script is not run.
                                                 If _Wait.ContainsKey(id) Then
                                                     Await wv.ExecuteScriptAsync(js)
                                                 End If
                                             Catch ex As Exception
                                                 tcs.TrySetResult("999 ")
                                             End Try
                                         End Sub))
            Using cts As New CancellationTokenSource
                ' The extra 2 seconds lets the script's own 60-second abort post 998 before this
                ' local timeout fires.
                Dim timeoutTask As Task = Task.Delay(TIMEOUT_SEC * 1000 + 2000,
                                                     cts.Token)
                Dim winner As Task = Await Task.WhenAny(tcs.Task,
                                                        timeoutTask).ConfigureAwait(False)
                If winner IsNot tcs.Task Then _
                    Return "998 "

                ' Cancelling the token ends the pending delay once the reply has won.
                cts.Cancel()
                Return Await tcs.Task.ConfigureAwait(False)
            End Using
        Catch ex As Exception
            Return "999 "
        Finally
            ' Removing the id in every outcome keeps _Wait from growing and makes a late
            ' postMessage a no-op in Uketoru.
            Dim gai As TaskCompletionSource(Of String) = Nothing
            _Wait.TryRemove(id,
                            gai)
        End Try
    End Function

End Class
