' Fetches pages and files from a site, first through BrowserFetch when BrowserFetch.Taisho accepts
' the URL and otherwise through the shared HttpClient from GetClient. DownloadFileAsync writes to
' a unique temp file, rejects .lzh downloads that fail LzhDesuka, and then swaps the file into
' place while holding a lock file. GetHtmlAsync runs between ConcurrencyEnterAsync and
' ConcurrencyLeave, reports outcomes through ConcurrencyOk or ConcurrencyNg, and returns an empty
' string on failure. Both methods skip requests while BrowserFetch reports a rate limit, and they
' record 429 responses so that later calls see the limit.
Imports System.IO
Imports System.Net
Imports AngleSharp
Imports System.Net.Http
Imports System.Threading
Imports System.Web.HttpUtility
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports WebDriverManager.DriverConfigs.Impl

Partial Public Class BoatRaceDataAccess
    Implements IDisposable

    ''' <summary>
    ''' Boatrace.jpのページファイルをダウンロードする
    ''' </summary>
    Public Async Function DownloadFileAsync(downloadUrl As String, savePath As String) As Task

        ' The GUID suffix gives each call its own temp file, so concurrent downloads of one path
        ' never share it; for example "a.lzh" becomes "a.lzh.<32 hex digits>.tmp".
        Dim tempPath As String = savePath & "." & Guid.NewGuid.ToString("N") & ".tmp"
        Dim lockPath As String = savePath & ".lock"

        Try
            Dim fetched As Boolean = False

            ' ============ ブラウザ経由 or HttpClient ============
            If BrowserFetch.Taisho(downloadUrl) Then
                Dim html As String = Await BrowserFetch.GetResponseAsync(downloadUrl, True).ConfigureAwait(False)
                Dim bytes As Byte() = BrowserFetch.DecodeBytes(html)
                If bytes IsNot Nothing Then
                    File.WriteAllBytes(tempPath, bytes)
                    fetched = True
                ElseIf html IsNot Nothing OrElse BrowserFetch.Tsukaeru Then
                    Return
                End If
            End If

            If Not fetched Then
                ' While the URL is rate-limited, the method returns quietly and leaves any
                ' existing file at savePath untouched.
                If BrowserFetch.IsRateLimited(downloadUrl) Then Return
                Using req As New HttpRequestMessage(HttpMethod.Get, downloadUrl)
                    Using res = Await GetClient.SendAsync(req, HttpCompletionOption.ResponseHeadersRead)
                        ' The Retry-After value is recorded before EnsureSuccessStatusCode throws,
                        ' so the limit is kept even though this call then fails.
                        If res.StatusCode = CType(429, HttpStatusCode) Then BrowserFetch.RecordRateLimit(downloadUrl, res.Headers.RetryAfter?.ToString())
                        res.EnsureSuccessStatusCode()
                        Using fileStream = New FileStream(tempPath, FileMode.Create, FileAccess.Write, FileShare.None, 81920, True)
                            Await res.Content.CopyToAsync(fileStream)
                        End Using
                    End Using
                End Using
            End If

            ' データをダウンロードしたあと、Lzhであれば解凍可能かを確かめる
            If savePath.EndsWith(".lzh", StringComparison.OrdinalIgnoreCase) AndAlso LzhDesuka(tempPath) = False Then
                ' Lzhはデータ不備のため削除する(既存のファイルがあれば削除する)
                File.Delete(tempPath)
                ' A bad archive also removes the earlier copy, so savePath never keeps an old file
                ' after a failed check.
                If File.Exists(savePath) Then File.Delete(savePath)
                Return
            End If

            ' FileShare.None means a second writer for the same path cannot open the lock and
            ' throws; the outer Catch then deletes that writer's temp file.
            Using lockStream As New FileStream(lockPath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
                ' 既存のファイルがあれば削除して置き換える
                If File.Exists(savePath) Then File.Delete(savePath)
                ' 移動をすることで置き換える
                File.Move(tempPath, savePath)
            End Using

            ' ロックファイルを削除する
            If File.Exists(lockPath) Then
                Try
                    File.Delete(lockPath)
                Catch ex As Exception
                    ' ロックファイルが削除できなくても処理を続行
                End Try
            End If

        Catch ex As Exception
            ' エラーが発生した場合、一時ファイルを削除
            If File.Exists(tempPath) Then
                ' Every exception ends here and is swallowed, so callers can only tell failure by
                ' checking whether the file exists.
                Try
                    File.Delete(tempPath)
                Catch ex2 As Exception
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' サーバーにアクセスしてデータを取得する
    ''' </summary>
    ''' <param name="siteUrl">データを取りに行く先のURL</param>
    ''' <returns>取得できたHTMLデータを返す</returns>
    Public Async Function GetHtmlAsync(siteUrl As String) As Task(Of String)
        ' The Finally block releases this slot on every path, including the early returns.
        Await ConcurrencyEnterAsync()
        Try
            ' レスポンス数を超えないために少し待機する
            Await Task.Delay(_rand.Value.Next(40, 120))

            If BrowserFetch.Taisho(siteUrl) Then
                Dim html As String = Await BrowserFetch.GetResponseAsync(siteUrl, False).ConfigureAwait(False)
                If BrowserFetch.IsSuccess(html) Then
                    ConcurrencyOk()
                    ' A successful browser response is returned without its first four characters.
                    Return html.Substring(4)
                End If
                Dim sc As Integer = BrowserFetch.StatusCode(html)
                ' A 404 returns an empty string without calling ConcurrencyNg.
                If sc = 404 Then Return ""
                If html IsNot Nothing OrElse BrowserFetch.Tsukaeru Then
                    ConcurrencyNg(If(sc = 998, "ブラウザのタイムアウト", If(sc = 999 OrElse sc = 0, "ブラウザの通信エラー", "HTTP " & sc.ToString())))
                    Return ""
                End If
            End If

            ' 再施行回数を最大1回までに制限
            Dim trycnt As Integer = 1

' The code under this label runs at most twice: trycnt is 1 on the first pass and 2 on the retry.
RETRY_1:
            If BrowserFetch.IsRateLimited(siteUrl) Then Return ""
            Dim errMsg As String = ""
            Try
                ' サーバーに情報を取りに行く
                Using response = Await GetClient.GetAsync(siteUrl).ConfigureAwait(False)
                    If response.IsSuccessStatusCode Then
                        ' データを取れたら文字列にして返す
                        Dim html As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                        ConcurrencyOk()
                        Return html
                    End If
                    Dim code As Integer = CInt(response.StatusCode)
                    If code = 404 Then Return ""
                    If code = 429 Then BrowserFetch.RecordRateLimit(siteUrl, response.Headers.RetryAfter?.ToString())
                    ' A 403 or 429 is reported once and is never retried.
                    If code = 403 OrElse code = 429 Then
                        ConcurrencyNg("HTTP " & code.ToString())
                        Return ""
                    End If
                    errMsg = "HTTP " & code.ToString()
                End Using
            Catch ex As TaskCanceledException
                errMsg = "タイムアウト"
            Catch ex As HttpRequestException
                errMsg = "通信エラー"
            End Try
            ' This point is reached only for other status codes, timeouts and request errors.
            ConcurrencyNg(errMsg)

            ' 失敗した場合は、いったん2秒待機してから再取得
            If trycnt = 1 Then
                ' The two-second pause happens only after the first failure; after the second
                ' failure trycnt becomes 3 and the method ends.
                Await Task.Delay(2000).ConfigureAwait(False)
            End If

            ' 規定の回数だけ繰り返し実施する
            trycnt += 1
            If trycnt <= 2 Then GoTo RETRY_1

            Return ""
        Catch ex As TaskCanceledException
            Return ""
        Catch ex As HttpRequestException
            Return ""
        Finally
            ConcurrencyLeave()
        End Try
    End Function

End Class
