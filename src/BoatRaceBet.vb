' Drives Edge through Selenium to log into the web voting site and then place bets, deposit money,
' settle the account or read the balance, while showing a small borderless progress window and
' writing a step-by-step log. Each public operation first takes the process-wide lock in
' SousaMachi, runs its private body, and releases the lock in Finally, so only one browser
' operation runs at a time across all instances. Every body follows the same path: LgKaishi opens
' a log entry, DriverInit creates or reuses the browser, LoginCom signs in, the operation's own
' pages are clicked through with WebDriverWait polling, and LgOwari closes the log entry. The
' browser, its window handles and the Lg* log fields are instance state shared by these calls, so
' they rely on that serial order. Page problems are turned into BoatRaceBetSkipException or
' BoatRaceBetStopException in the betting path and into plain exceptions in the other three.
Imports System.Collections.ObjectModel
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Edge
Imports OpenQA.Selenium.Support.UI

Imports WebDriverManager
Imports WebDriverManager.DriverConfigs.Impl
Imports WebDriverManager.Helpers

''' <summary>
''' One instance owns one browser session and one set of log state; the shared lock and log counter
''' below are the only state common to all instances.
''' </summary>
Public Class BoatRaceBet

    ''' <summary>
    ''' _WindowHandle0 is the first handle listed after login and _WindowHandle1 the second; both
    ''' stay empty until LoginCom finds two windows, and DriverInit empties them when it discards a
    ''' failed browser, so the next login captures a fresh pair.
    ''' </summary>
    Private _WindowHandle0 As String = ""
    Private _WindowHandle1 As String = ""
    ''' <summary>
    ''' Chooses the progress window's background image: "1", "2" and "3" each map to a resource, and
    ''' any other value leaves the label with its black back color only. The constructor overwrites
    ''' this default.
    ''' </summary>
    Private _CompanyNo As String = "1"

    ''' <summary>
    ''' Set to 1 by the progress window's cancel button; the betting body reads it only at fixed
    ''' checkpoints and only in manual mode, and puts it back to 0 when the user declines to cancel.
    ''' </summary>
    Private _CancelFlg As Integer = 0 'キャンセルボタン

    ''' <summary>
    ''' Credentials passed to LoginCom: kn is typed into the memberNo box, an into the pin box, np
    ''' into the authPassword box, and tp later into the bet, charge and account password boxes.
    ''' LoginCom rejects any of the four that is empty, and LgKaishi adds each one of four or more
    ''' characters to the log masking list.
    ''' </summary>
    Public Structure LoginInfoStruct
        Public kn As String     '加入者番号
        Public an As String     '暗証番号
        Public np As String     '認証用パスワード
        Public tp As String     '投票用パスワード
    End Structure

    ''' <summary>
    ''' Result of ZandakaShori; each amount is read from one row of the balance table and converted
    ''' with CInt after commas are stripped, so a figure shown as 12,300 arrives here as 12300.
    ''' </summary>
    Public Structure ZandakaInfoStruct '残高
        ''' <summary>
        ''' ZandakaShoriHontai starts it at 1 and sets 0 only after the table matched; because a
        ''' failed match throws instead of returning, a value that is actually returned carries 0.
        ''' </summary>
        Public errFlg As Integer                         '0:正常終了　0以外：異常終了
        Public shokiKonyuGendo As Integer          '初期購入限度額
        Public konyuKin As Integer                         '購入金額
        Public haraimodoshi As Integer              '払戻金額
        Public konyuGendoKin As Integer          '購入限度額
        Public konyuKanoBetSu As Integer       '購入可能ベット数
        Public konyuKanoKin As Integer             '購入可能金額
    End Structure

    ' Selenium WebDriver
    Private _Debug As Integer = 0
    ''' <summary>
    ''' When _Debug (above) is 0, DriverInit starts Edge headless; any other value shows the
    ''' browser. _Service and _Driver live across operations: DriverInit creates them once and
    ''' reuses them, DriverEnd quits and disposes them.
    ''' </summary>
    Private _Service As EdgeDriverService
    Private _Driver As IWebDriver
    ''' <summary>
    ''' Every Until call in this class uses this 10-second limit; a condition that never returns
    ''' True ends in a timeout exception, which the retry loops count as one failed attempt and the
    ''' unguarded waits pass straight to the caller's Catch.
    ''' </summary>
    Private _DriverWait As WebDriverWait
    ''' <summary>
    ''' Counts failed browser starts inside DriverInit; it is reset at each call, so the attempt
    ''' limit applies per call and not over the object's life.
    ''' </summary>
    Private _ErrTryCount As Integer

    'Form関連
    Private FONT_FAMILY As String = "游ゴシック"
    ''' <summary>
    ''' Font settings shared by the progress labels of all four operations.
    ''' </summary>
    Private FONT_SIZE As Single = 12.0F
    Private FONT_STYLE As System.Drawing.FontStyle = System.Drawing.FontStyle.Bold

    ''' <summary>
    ''' Gate for all Lg* logging: only the value 1 opens log entries, and Lg writes nothing
    ''' otherwise. It also decides whether TohyoShoriHontai records _TohyoKaishi and builds the bet
    ''' summary.
    ''' </summary>
    Private _LogRecordFlg As Integer = 1            '処理記録 0:何もしない　1:ログに記録する
    ''' <summary>
    ''' Pixel layout of the progress window: a 500 x 150 form with the step bar at y 20 and the
    ''' per-bet bar at y 40, both 460 wide and inset 20 from the left, which leaves the cancel
    ''' button room at y 100.
    ''' </summary>
    Private HEIGHT_FORM As Integer = 150
    Private WIDTH_FORM As Integer = 500
    Private HEIGHT_PROGRESSBAR1 As Integer = 15
    Private WIDTH_PROGRESSBAR1 As Integer = 460
    Private TOP_PROGRESSBAR1 As Integer = 20
    Private LEFT_PROGRESSBAR1 As Integer = 20
    Private HEIGHT_PROGRESSBAR2 As Integer = 15
    Private WIDTH_PROGRESSBAR2 As Integer = 460
    Private TOP_PROGRESSBAR2 As Integer = 40
    Private LEFT_PROGRESSBAR2 As Integer = 20

    'ビジネスロジック
    Private _MaxBetMeisaiSu As Integer = 999                'Web投票の最大件数
    ''' <summary>
    ''' _MaxBetMeisaiSu (above) caps the number of entries in the bet array, zero-amount ones
    ''' included, and _MaxBetKingaku caps one bet's yen amount; both are checked in TohyoShoriHontai
    ''' before the browser starts, and the getters below hand them to callers.
    ''' </summary>
    Private _MaxBetKingaku As Integer = 9999900         'Web投票の最大金額
    ''' <summary>
    ''' Start page for every login; LoginCom navigates here on each call, even when the browser is
    ''' being reused.
    ''' </summary>
    Private _UrlMBRace As String = "https://ib.mbrace.or.jp"
    ''' <summary>
    ''' Start time read by TohyoKeika; it is reset when a bet begins with logging enabled, otherwise
    ''' it keeps the construction time.
    ''' </summary>
    Private _TohyoKaishi As DateTime = Now '投票開始時刻


    'ログ関連（"Lg"始まり）
    '  いま書いているログの情報…投票1件・入金1件・精算1件ごとに1件書く
    Private _LgAppID As String = ""     '空でなければログを書く
    ''' <summary>
    ''' These log fields, with _LgAppID above, describe the single operation in progress: LgKaishi
    ''' fills them, Lg and its helpers read them, LgOwari clears the app id and the masking list.
    ''' While _LgAppID is empty Lg drops every message, so calls made outside an operation leave no
    ''' trace. _LgMei is the bracketed prefix of each line, such as 投票#3.
    ''' </summary>
    Private _LgMei As String = ""       'ログの名前 #999（ログファイルを跨いで一意の名前）
    ''' <summary>
    ''' Chooses which step-name table LgTejunMei uses; it must be 投票, 入金, 精算 or 照会, otherwise step
    ''' names come back empty.
    ''' </summary>
    Private _LgShurui As String = ""    '入金か、投票か、精算か（画面表示用）
    Private _LgKaishi As DateTime = Now '書く前の処理が終わった時刻
    ''' <summary>
    ''' Time the last step passed; LgTejun prints the seconds since it and then resets it, so each
    ''' step line shows its own duration.
    ''' </summary>
    Private _LgTejunKaishi As DateTime = Now       '現在の手順の行を書く前に処理が終わった時刻
    ''' <summary>
    ''' Number of the last step that passed; LgShippai reports a failure at this number plus one.
    ''' </summary>
    Private _LgTejunNo As Integer = 0   '現在の手順の行の手順no
    ''' <summary>
    ''' Counts every LgSaishi call in the current operation, from any step, and is printed in the
    ''' closing line.
    ''' </summary>
    Private _LgSaishiKai As Integer = 0    '再試行した回数
    ''' <summary>
    ''' Last result text set by LgKekka; LgOwari prints it, or a fixed unknown-result text when
    ''' nothing was recorded.
    ''' </summary>
    Private _LgKekka As String = ""     '空でなければ暫定の結果
    ''' <summary>
    ''' Set by LgTohyoNaiyo to the count and yen total of bets with a positive amount; LgShippai and
    ''' LgTohyoSeiko compare against the count, and LgOwari resets both.
    ''' </summary>
    Private _LgKaimeSu As Integer = 0   '購入しようとした買目数
    Private _LgKaimeKin As Integer = 0  '購入しようとした金額
    ''' <summary>
    ''' Credential strings replaced with **** in every log line, ordered longest first; emptied in
    ''' LgOwari.
    ''' </summary>
    Private _LgKakusuAtai() As String = {}  '隠すべき値の一覧（空の場合あり）

    '  発行をまたいで保持するもの
    Private Shared _LgBango As Integer = 0               'ログ番号 呼ばれるたび+1してから名前に使う
    ''' <summary>
    ''' _LgBango (above) and this lock are Shared, so numbering and mutual exclusion span all
    ''' instances in the process. SousaMachi takes the lock and the public wrappers release it in
    ''' Finally; Monitor is reentrant for the owning thread, and the release must happen on the
    ''' thread that took it.
    ''' </summary>
    Private Shared ReadOnly _SousaLock As New Object    '操作中ロック

    ''' <summary>
    ''' Venue names indexed by venue number; index 0 is empty so the number can be used directly.
    ''' LgBaMei accepts 1 through 24 and falls back to a generic label otherwise.
    ''' </summary>
    Private Shared ReadOnly LG_BA_MEI As String() = {"", "桐生", "戸田", "江戸川", "平和島", "多摩川", "浜名湖", "蒲郡", "常滑", "津", "三国", "びわこ", "住之江", "尼崎", "鳴門", "丸亀", "児島", "宮島", "徳山", "下関", "若松", "芦屋", "福岡", "唐津", "大村"}

    '勝式名（1始まり）
    Private Shared ReadOnly LG_SHIKI_MEI As String() = {
        "", "単勝", "複勝", "2連単", "2連複", "拡連複", "3連単", "3連複"}

    '投票指示の場合の手順名（1始まり）
    Private Shared ReadOnly LG_TEJUN_TOHYO As String() = {
        "",
        "画面の準備",
        "買目の上限確認",
        "ブラウザ起動",
        "ログイン",
        "場を選択",
        "レースを選択",
        "投票方法を選択",
        "入力方式を選択",
        "買目の入力",
        "投票入力完了",
        "合計金額の入力",
        "投票用パスワードの入力",
        "投票ボタン",
        "確認のOK",
        "投票の受付を確認"
    }

    ''' <summary>
    ''' Step names for a deposit, indexed by progress-bar value, like the betting table above whose
    ''' 15 names match prb.Maximum = 15. The deposit bar starts at 1 and LgTejun is called for 2
    ''' through 10; the last entry is never passed to LgTejun, but LgShippai names it when the
    ''' acceptance check fails after step 10.
    ''' </summary>
    Private Shared ReadOnly LG_TEJUN_NYUKIN As String() = {
        "",
        "開始",
        "小窓を出す",
        "ブラウザ起動",
        "ログイン",
        "入出金メニュー",
        "入金画面",
        "入金額の入力",
        "投票用パスワードの入力",
        "入金ボタン",
        "確認のOK",
        "入金の受付を確認"
    }

    ''' <summary>
    ''' Settlement step names; the bar reaches 9, and a failed acceptance check is reported as step
    ''' 10, the last entry.
    ''' </summary>
    Private Shared ReadOnly LG_TEJUN_SEISAN As String() = {
        "",
        "開始",
        "小窓を出す",
        "ブラウザ起動",
        "ログイン",
        "入出金メニュー",
        "精算画面",
        "投票用パスワードの入力",
        "精算ボタン",
        "確認のOK",
        "精算の受付を確認"
    }

    ''' <summary>
    ''' Balance step names; the bar reaches 8, the last entry, right after the table is parsed, so
    ''' on success every step is logged as passed.
    ''' </summary>
    Private Shared ReadOnly LG_TEJUN_ZANDAKA As String() = {
        "",
        "開始",
        "小窓を出す",
        "ブラウザ起動",
        "ログイン",
        "照会メニュー",
        "残高照会",
        "残高の表示",
        "残高の読み取り"
    }

    ''' <summary>
    ''' Sets ServicePointManager options, which are process-wide and affect every connection made
    ''' through that class, not only this object's, then makes sure a matching Edge driver is
    ''' present. The browser itself is not started here; DriverInit does that on the first
    ''' operation.
    ''' </summary>
    Public Sub New(pCompanyNo As String)
        _CompanyNo = pCompanyNo

        ' Turns off the 100-continue handshake, Nagle batching and revocation-list checks, allows
        ' up to 100 connections per host, and lets the operating system pick the TLS versions.
        System.Net.ServicePointManager.Expect100Continue = False
        System.Net.ServicePointManager.UseNagleAlgorithm = False
        System.Net.ServicePointManager.CheckCertificateRevocationList = False
        System.Net.ServicePointManager.DefaultConnectionLimit = 100
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.SystemDefault
        '' プロキシ無効化を環境変数でも指示（子プロセス判定器にも効く）
        Environment.SetEnvironmentVariable("no_proxy", "localhost")

        ' Throws if the driver setup fails after its retries, so construction itself fails and no
        ' object is handed back.
        SetUpDriver()
    End Sub

    ''' <summary>
    ''' Asks WebDriverManager for the Edge driver matching the installed browser, trying up to five
    ''' times with a one-second pause. A message containing the object-reference phrase stops at
    ''' once with a message box asking for a current Edge; any other error is retried and, on the
    ''' fifth failure, shown and rethrown. Each failure before the fifth either sleeps or throws, so
    ''' the loop condition only backs that up.
    ''' </summary>
    Public Sub SetUpDriver()
        Dim retryCount As Integer = 0
        Do
            retryCount += 1
            Try
                '' Microsoft Edge のインストールバージョンに応じた Driver を自動的にダウンロードし互換性を保つ
                Dim driverPath As String = New DriverManager().SetUpDriver(New EdgeConfig(), "MatchingBrowser", Architecture.Auto)
                Console.WriteLine($"EdgeDriver Path: {driverPath}")
                Exit Sub
            Catch ex As Exception
                Console.WriteLine($"ドライバ設定エラー({retryCount}回目): {ex.Message}")
                If ex.Message.Contains("オブジェクト参照が") Then
                    TopMostBox.Show("最新のMicrosoft Edgeがインストールされているかご確認ください。", "DRIVERのダウンロード", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Throw New Exception("最新のMicrosoft Edgeがインストールされているかご確認ください。")
                End If
                If retryCount >= 5 Then
                    TopMostBox.Show(ex.Message, "DRIVERのダウンロード", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Throw
                End If
                Threading.Thread.Sleep(1000) ' 少し待機して再試行
            End Try
        Loop While retryCount < 5
    End Sub

    ''' <summary>
    ''' Ensures _Driver points at a running Edge session. Without a driver it sets up the driver
    ''' files, starts a hidden-console EdgeDriverService and a new EdgeDriver with the options
    ''' below, and builds the 10-second wait; with an existing driver it only resets the failure
    ''' count. A failure disposes what was half-built, clears both window handles and tries again,
    ''' four attempts in all, the fourth failure being rethrown; BoatRaceBetStopException passes
    ''' through at once.
    ''' </summary>
    Public Sub DriverInit()
        _ErrTryCount = 0
        Do
            Try
                If _Driver Is Nothing Then
                    '' Microsoft Edge のインストールバージョンに応じた Driver を自動的にダウンロードし互換性を保つ
                    SetUpDriver()
                    _Service = EdgeDriverService.CreateDefaultService()
                    '' WebDriverがコマンドを受けた時、コマンドプロンプトのWindowがActiveにならない為
                    _Service.HideCommandPromptWindow = True
                    Dim opt As New EdgeOptions()
                    ' Headless unless _Debug is non-zero. The proxy argument keeps the browser
                    ' itself off any proxy, matching the no_proxy variable set in the constructor.
                    If _Debug = 0 Then
                        opt.AddArgument("--headless")
                    End If
                    opt.AddArgument("no-sandbox")
                    opt.AddArgument("--no-proxy-server")
                    _Driver = New EdgeDriver(_Service, opt)
                    ' The wait object is bound to this driver instance, so it is rebuilt whenever
                    ' a new driver is created.
                    _DriverWait = New WebDriverWait(_Driver, New TimeSpan(0, 0, 10))
                Else
                    If _Driver.Url <> "" Then
                    End If
                    _ErrTryCount = 0
                End If
                Exit Do
            Catch stopEx As BoatRaceBetStopException
                Throw
            Catch ex As Exception
                Try
                    ' _Driver may still be Nothing here when creation itself failed; that
                    ' exception is swallowed together with any from an already-dead browser.
                    _Driver.Quit()
                    _Driver.Dispose()
                Catch ex2 As Exception
                End Try
                ' Clearing the handles makes the next LoginCom wait for and record a fresh pair of
                ' windows.
                _Driver = Nothing
                _WindowHandle0 = ""
                _WindowHandle1 = ""
                _ErrTryCount += 1
                ' Lg writes only while an operation's log entry is open, which is the case when
                ' DriverInit is called from the four operation bodies.
                Lg("ブラウザ起動 失敗" & _ErrTryCount.ToString() & "回目 理由=" & LgRiyu(ex))
                If _ErrTryCount > 3 Then
                    Throw
                End If
            End Try
        Loop While _ErrTryCount <= 3
    End Sub

    ''' <summary>
    ''' Logs in on the current browser: checks the four credentials, opens the start page, types
    ''' member number, PIN and authentication password, clicks the login button, then handles the
    ''' second window the site opens, checks for a credential error and closes the news dialog. Each
    ''' field step waits up to 10 s per attempt and retries after 1 s three times, four attempts in
    ''' all, before a BoatRaceBetSkipException. A field that is displayed but disabled ends the
    ''' login at once without a retry. DriverInit must have set _Driver and _DriverWait first.
    ''' </summary>
    Public Sub LoginCom(pLoginInfo As LoginInfoStruct)
        Try
            Dim memberNoElement As IWebElement = Nothing
            Dim pinElement As IWebElement = Nothing
            Dim authPasswordElement As IWebElement = Nothing
            Dim loginButtonElement As IWebElement = Nothing
            Dim errMsg As String = ""

            ' Empty credentials fail before the browser is touched; these plain exceptions reach
            ' the operation body's general Catch.
            If pLoginInfo.kn = "" Then
                errMsg = "加入者番号が設定されていません"
                Throw New Exception(errMsg)
            End If
            If pLoginInfo.an = "" Then
                errMsg = "暗証番号が設定されていません"
                Throw New Exception(errMsg)
            End If
            If pLoginInfo.np = "" Then
                errMsg = "認証用パスワードが設定されていません"
                Throw New Exception(errMsg)
            End If
            If pLoginInfo.tp = "" Then
                errMsg = "投票用パスワードが設定されていません"
                Throw New Exception(errMsg)
            End If

            ' Navigating on every call means the steps below always expect the login form; if it
            ' never appears, each step's retries run out.
            _Driver.Navigate().GoToUrl(_UrlMBRace)

            Dim tryCount As Integer = 0

            tryCount = 0
            ' Until calls the lambda repeatedly, about every half second by Selenium's default,
            ' until it returns True; a stale or missing element returns False to keep polling,
            ' while a disabled field throws a skip exception that the outer Catch rethrows without
            ' counting an attempt.
            Do
                Try
                    _DriverWait.Until(Function(condition As IWebDriver)
                                          Try
                                              memberNoElement = _Driver.FindElement(By.Name("memberNo"))
                                              If memberNoElement.Displayed Then
                                                  If memberNoElement.Enabled Then
                                                      ' SendKeys runs inside the condition, so it fires on
                                                      ' the first poll that finds the field visible and
                                                      ' enabled, and the True result ends the wait.
                                                      memberNoElement.SendKeys(pLoginInfo.kn)
                                                  Else
                                                      Throw New BoatRaceBetSkipException("LOGINERROR1", "現在、ログインできません")
                                                  End If
                                                  Return True
                                              End If
                                              Return False
                                          Catch ex As BoatRaceBetSkipException
                                              Throw
                                          Catch ex As StaleElementReferenceException
                                              Return False
                                          Catch ex As NoSuchElementException
                                              Return False
                                          End Try
                                      End Function)
                    ' Exit Do is reached only after Until returned True, that is, after the value
                    ' was typed.
                    Exit Do
                Catch skipEx As BoatRaceBetSkipException
                    Throw
                Catch ex As Exception
                    ' tryCount < 3 allows three retries: failures 1 to 3 log a retry and wait a
                    ' second, and the fourth becomes Login例外1 carrying the Selenium message.
                    If tryCount < 3 Then
                        tryCount += 1
                        LgSaishi("ログイン(加入者番号の欄)", tryCount, ex)
                        WaitTime(1.0)
                    Else
                        Throw New BoatRaceBetSkipException("Login例外1", "Login例外1:" & ex.Message)
                    End If
                End Try
            Loop
            ' The PIN, password and button steps repeat the member-number pattern with their own
            ' element, action and error codes 2 to 4.
            tryCount = 0
            Do
                Try
                    _DriverWait.Until(Function(condition As IWebDriver)
                                          Try
                                              pinElement = _Driver.FindElement(By.Name("pin"))
                                              If pinElement.Displayed Then
                                                  If pinElement.Enabled Then
                                                      pinElement.SendKeys(pLoginInfo.an)
                                                  Else
                                                      Throw New BoatRaceBetSkipException("LOGINERROR2", "現在、ログインできません")
                                                  End If
                                                  Return True
                                              End If
                                              Return False
                                          Catch ex As BoatRaceBetSkipException
                                              Throw
                                          Catch ex As StaleElementReferenceException
                                              Return False
                                          Catch ex As NoSuchElementException
                                              Return False
                                          End Try
                                      End Function)
                    Exit Do
                Catch skipEx As BoatRaceBetSkipException
                    Throw
                Catch ex As Exception
                    If tryCount < 3 Then
                        tryCount += 1
                        LgSaishi("ログイン(暗証番号の欄)", tryCount, ex)
                        WaitTime(1.0)
                    Else
                        Throw New BoatRaceBetSkipException("Login例外2", "Login例外2:" & ex.Message)
                    End If
                End Try
            Loop
            tryCount = 0
            Do
                Try
                    _DriverWait.Until(Function(condition As IWebDriver)
                                          Try
                                              authPasswordElement = _Driver.FindElement(By.Name("authPassword"))
                                              If authPasswordElement.Displayed Then
                                                  If authPasswordElement.Enabled Then
                                                      authPasswordElement.SendKeys(pLoginInfo.np)
                                                  Else
                                                      Throw New BoatRaceBetSkipException("LOGINERROR3", "現在、ログインできません")
                                                  End If
                                                  Return True
                                              End If
                                              Return False
                                          Catch ex As BoatRaceBetSkipException
                                              Throw
                                          Catch ex As StaleElementReferenceException
                                              Return False
                                          Catch ex As NoSuchElementException
                                              Return False
                                          End Try
                                      End Function)
                    Exit Do
                Catch skipEx As BoatRaceBetSkipException
                    Throw
                Catch ex As Exception
                    If tryCount < 3 Then
                        tryCount += 1
                        LgSaishi("ログイン(認証用パスワードの欄)", tryCount, ex)
                        WaitTime(1.0)
                    Else
                        Throw New BoatRaceBetSkipException("Login例外3", "Login例外3:" & ex.Message)
                    End If
                End Try
            Loop
            tryCount = 0
            Do
                Try
                    _DriverWait.Until(Function(condition As IWebDriver)
                                          Try
                                              loginButtonElement = _Driver.FindElement(By.Id("loginButton"))
                                              If loginButtonElement.Displayed Then
                                                  If loginButtonElement.Enabled Then
                                                      loginButtonElement.Click()
                                                  Else
                                                      Throw New BoatRaceBetSkipException("LOGINERROR4", "現在、ログインできません")
                                                  End If
                                                  Return True
                                              End If
                                              Return False
                                          Catch ex As BoatRaceBetSkipException
                                              Throw
                                          Catch ex As StaleElementReferenceException
                                              Return False
                                          Catch ex As NoSuchElementException
                                              Return False
                                          End Try
                                      End Function)
                    Exit Do
                Catch skipEx As BoatRaceBetSkipException
                    Throw
                Catch ex As Exception
                    If tryCount < 3 Then
                        tryCount += 1
                        LgSaishi("ログインボタン", tryCount, ex)
                        WaitTime(1.0)
                    Else
                        Throw New BoatRaceBetSkipException("Login例外4", "Login例外4:" & ex.Message)
                    End If
                End Try
            Loop
            ' The page must finish loading after the login click before the second window is
            ' looked for.
            _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))
            ' Handles are captured only when both are empty, that is on the first login after
            ' DriverInit created or reset the browser. The loop polls every 10 ms for up to 10 s
            ' until two windows exist, then stores the first and second listed handles.
            If _WindowHandle0 = "" AndAlso _WindowHandle1 = "" Then
                Dim dt As DateTime = Now.AddMilliseconds(10000)
                Do While _Driver.WindowHandles.Count < 2
                    If Now > dt Then
                        errMsg = "タイムアウトになりました。"
                        Throw New Exception(errMsg)
                    End If
                    Threading.Thread.Sleep(10) ' 短い間隔で待機
                Loop
                _WindowHandle0 = _Driver.WindowHandles(0)
                _WindowHandle1 = _Driver.WindowHandles(1)
            End If
            ' Every later step, here and in the operation bodies, runs in the second window.
            If _Driver.CurrentWindowHandle <> _WindowHandle1 Then
                _Driver.SwitchTo().Window(_WindowHandle1)
            End If
            WaitTime(1.0)
            ' A fixed one-second pause and a second load wait come before the error check reads
            ' the page.
            _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

            ' ログイン情報の入力誤りを確認
            _DriverWait.Until(Function(condition As IWebDriver)
                                  Try
                                      ' This check never waits: a missing error form or text, or
                                      ' text without the credential error message, returns True at
                                      ' once. Only a matching message ends the login with
                                      ' LOGINERROR5.
                                      Dim errorFormElement As IWebElement = _Driver.FindElement(By.Id("errorForm"))
                                      Dim errorTxtElement As IWebElement = errorFormElement.FindElement(By.ClassName("errorTxt"))
                                      errMsg = "加入者番号/暗証番号/認証用パスワードの入力に誤りがあります"
                                      If InStr(errorTxtElement.Text, errMsg) <> 0 Then
                                          Throw New BoatRaceBetSkipException("LOGINERROR5", errMsg)
                                      End If
                                      Return True
                                  Catch ex As BoatRaceBetSkipException
                                      Throw
                                  Catch ex As StaleElementReferenceException
                                      Return True
                                  Catch ex As NoSuchElementException
                                      Return True
                                  End Try
                              End Function)
            WaitTime(1.0)
            _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

            ' Web投票案内のOKボタンをクリック
            _DriverWait.Until(Function(condition As IWebDriver)
                                  Try
                                      ' Clicks the news dialog's close button when present; its
                                      ' absence also returns True, so the step costs nothing when
                                      ' no dialog is shown.
                                      _Driver.FindElement(By.Id("newsoverviewdispCloseButton")).Click()
                                      Return True
                                  Catch ex As StaleElementReferenceException
                                      Return True
                                  Catch ex As NoSuchElementException
                                      Return True
                                  End Try
                              End Function)
            _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

            ' With exactly two windows left, the first is closed and focus returns to the working
            ' window. _WindowHandle0 keeps its value, so later logins on this browser skip the
            ' capture step above.
            If _Driver.WindowHandles.Count = 2 Then
                _Driver.SwitchTo().Window(_WindowHandle0)
                _Driver.Close()
                _Driver.SwitchTo().Window(_WindowHandle1)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Quits and disposes the browser, then disposes the driver service, each in its own Try so an
    ''' error in the first does not stop the second.
    ''' </summary>
    Public Sub DriverEnd()
        Try
            If _Driver IsNot Nothing Then
                _Driver.Quit()
                _Driver.Dispose()
            End If
        Catch ex As Exception
            ' すでに終了している場合、何もしない
        End Try
        Try
            If _Service IsNot Nothing Then
                _Service.Dispose()
            End If
        Catch ex As Exception
            ' すでに終了している場合、何もしない
        End Try
    End Sub

    Public Function GetVersion() As String
        Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Return assembly.GetName().Version.ToString()
    End Function

    ''' <summary>
    ''' Version.MinorRevision is the low 16 bits of the revision number, so a revision of 5 yields
    ''' "5".
    ''' </summary>
    Public Function GetMinorRevision() As String
        Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Return assembly.GetName().Version.MinorRevision.ToString()
    End Function

    ''' <summary>
    ''' Lets callers check a bet list against the limits before calling TohyoShori, which enforces
    ''' the same limits itself.
    ''' </summary>
    Public Function GetMaxBetMeisaiSu() As Integer
        Return _MaxBetMeisaiSu
    End Function

    Public Function GetMaxBetKingaku() As Integer
        Return _MaxBetKingaku
    End Function

    ''' <summary>
    ''' Wired to the cancel button in TohyoShoriHontai; it only raises the flag, and the body
    ''' decides at its checkpoints whether to ask the user.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs)
        _CancelFlg = 1
    End Sub

    ''' <summary>
    ''' Betting entry point: waits for the shared operation lock, runs the body and always releases
    ''' the lock. pKaime is ByRef because the body replaces it with the sorted array and sets each
    ''' entry's tohyoFlg, so the caller sees which bets were marked bought. pAutoFlg 0 reports
    ''' problems in message boxes, 1 by exceptions.
    ''' </summary>
    Public Sub TohyoShori(pAppTitle As String, pAppID As String, pKaijyoNo As String, pRaceNo As String, ByRef pKaime() As KaimeCom.KaimeStruct, pLoginInfo As LoginInfoStruct, pAutoFlg As Integer)
        ' SousaMachi returns only once the lock is held; the Finally releases it even when the
        ' body throws.
        SousaMachi(pAppID, "TohyoShori")

        Try
            TohyoShoriHontai(pAppTitle, pAppID, pKaijyoNo, pRaceNo, pKaime, pLoginInfo, pAutoFlg)
        Finally
            Threading.Monitor.Exit(_SousaLock)
        End Try
    End Sub

    ''' <summary>
    ''' Places one batch of bets for one venue and race: opens the log, sorts and resets flags,
    ''' validates, shows the progress form, checks limits, starts the browser, logs in, selects
    ''' venue, race, bet method and input mode, registers each bet, completes input, enters total
    ''' and bet password, submits, confirms and reads the result. The progress value doubles as the
    ''' step number for LgTejun, so each increment must stay paired with its entry in
    ''' LG_TEJUN_TOHYO. Only a confirmed result sets tohyoFlg to 1, and then for every
    ''' positive-amount bet.
    ''' </summary>
    Private Sub TohyoShoriHontai(pAppTitle As String, pAppID As String, pKaijyoNo As String, pRaceNo As String, ByRef pKaime() As KaimeCom.KaimeStruct, pLoginInfo As LoginInfoStruct, pAutoFlg As Integer)
        Dim objLogCom As New Kcommon.LogCom(pAppID)
        Try
            _CancelFlg = 0
            If _LogRecordFlg = 1 Then
                ' The summary is built from the caller's unsorted array and also stores the
                ' positive-bet count and total used later by LgShippai and LgTohyoSeiko; with
                ' logging off those stay 0.
                LgKaishi(pAppID, "投票", pLoginInfo, 0, LgTohyoNaiyo(pKaijyoNo, pRaceNo, pKaime, pAutoFlg))
                _TohyoKaishi = Now
            End If

            Dim objKaimeCom As New KaimeCom

            '購入金額０円はソート後の配列の後ろにつめる
            pKaime = objKaimeCom.GetSortKaime(1, pKaime)
            ' Arrays are 1-based here: index 0 is never read, and UBound equal to 0 means no bets.
            ' Every flag starts at 0, so a failure anywhere below leaves all bets marked unbought.
            For i = 1 To UBound(pKaime)
                pKaime(i).tohyoFlg = 0  '購入完了フラグ 0:未購入
            Next

            '購入点数チェック
            Dim errMsg As String = ""

            ' An invalid pAutoFlg is shown in a message box whatever its value, and the method
            ' returns without throwing.
            If pAutoFlg <> 0 AndAlso pAutoFlg <> 1 Then '0:エラー時にMsgBox表示(有人) 1:エラー時にExceptionスロー（無人）
                errMsg = "パラメータが不正です"
                If _LogRecordFlg = 1 Then
                    LgKekka("見送り " & errMsg)
                End If
                TopMostBox.Show(errMsg, pAppTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            ' Two early exits: an empty array, and an array whose every amount is 0 or less. In
            ' auto mode each throws a skip exception that the Catch below logs with LgShippai,
            ' which replaces the 見送り result, and rethrows; in manual mode a message box appears
            ' and Exit Sub still runs the Finally that closes the log.
            If UBound(pKaime) = 0 Then
                '購入点数０
                errMsg = "購入する買目がありません。"
                If _LogRecordFlg = 1 Then
                    LgKekka("見送り " & errMsg)
                End If
                If pAutoFlg = 0 Then '0:エラー時にMsgBox表示(有人) 1:エラー時にExceptionスロー（無人）
                    '自動実行は、メッセージボックスは表示しない
                    TopMostBox.Show(errMsg, pAppTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    Throw New BoatRaceBetSkipException("Ｅ買数", errMsg)
                End If
                Exit Sub
            Else
                ' Counts bets with a positive amount; a negative amount is treated like zero here
                ' and in the registration loop.
                Dim kaishiBetKaimeSu As Integer = 0
                For i = 1 To UBound(pKaime)
                    If pKaime(i).konyuKin > 0 Then kaishiBetKaimeSu += 1
                Next
                If kaishiBetKaimeSu = 0 Then
                    '購入点数０
                    errMsg = "買目の購入金額が全て０円です"
                    If _LogRecordFlg = 1 Then
                        LgKekka("見送り " & errMsg)
                    End If

                    If pAutoFlg = 0 Then '0:エラー時にMsgBox表示(有人) 1:エラー時にExceptionスロー（無人）
                        '自動実行は、メッセージボックスは表示しない
                        TopMostBox.Show(errMsg, pAppTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Else
                        Throw New BoatRaceBetSkipException("Ｅ購金", errMsg)
                    End If
                    Exit Sub
                End If
            End If

            ' The progress form is disposed at End Using on every path, including exceptions
            ' thrown inside it.
            Using objForm As New Form
                objForm.StartPosition = FormStartPosition.CenterScreen
                objForm.ShowIcon = False                    'アイコンを表示しない
                objForm.ControlBox = False                  'コントロールボックスを表示しない
                objForm.MinimizeBox = False
                objForm.MaximizeBox = False
                objForm.FormBorderStyle = FormBorderStyle.None 'タイトルバーが消える
                objForm.ShowInTaskbar = False               'フォーム表示中、タスクバーにアイコンを表示しない
                objForm.BackgroundImageLayout = ImageLayout.None
                objForm.Size = New Size(WIDTH_FORM, HEIGHT_FORM)
                Dim objLabel As New Label()
                objForm.Controls.Add(objLabel)
                objLabel.Dock = DockStyle.Fill
                If _CompanyNo = "1" Then
                    objLabel.BackgroundImage = My.Resources.back1
                ElseIf _CompanyNo = "2" Then
                    objLabel.BackgroundImage = My.Resources.back2
                ElseIf _CompanyNo = "3" Then
                    objLabel.BackgroundImage = My.Resources.back3
                End If
                objLabel.ForeColor = Color.White
                objLabel.BackColor = Color.Black
                objLabel.Text = "投票処理中・・・"
                objLabel.TextAlign = ContentAlignment.MiddleCenter
                objLabel.Font = New Font(FONT_FAMILY, FONT_SIZE, FONT_STYLE)
                Dim prb As New ProgressBar()
                objLabel.Controls.Add(prb)
                prb.Location = New Point(LEFT_PROGRESSBAR1, TOP_PROGRESSBAR1)
                prb.Size = New Size(WIDTH_PROGRESSBAR1, HEIGHT_PROGRESSBAR1)
                ' Maximum 15 equals the number of betting steps; each increment below is one step,
                ' so a new step needs both an increment here and a name in LG_TEJUN_TOHYO.
                prb.Maximum = 15
                prb.Minimum = 0
                ' The value goes from 0 to 1, logging step 1 as done once the form is built.
                prb.Value += 1
                LgTejun(prb.Value)

                Dim prb2 As New ProgressBar()
                objLabel.Controls.Add(prb2)
                prb2.Location = New Point(LEFT_PROGRESSBAR2, TOP_PROGRESSBAR2)
                prb2.Size = New Size(WIDTH_PROGRESSBAR2, HEIGHT_PROGRESSBAR2)
                ' The second bar counts array positions, zero-amount ones included, so it reaches
                ' UBound(pKaime) when the registration loop ends.
                prb2.Maximum = UBound(pKaime)
                prb2.Minimum = 0
                prb2.Value = 0
                prb2.Visible = False

                'キャンセルボタン   ☆キャンセルボタンを表示する
                Dim btnCancel As New Button()
                objLabel.Controls.Add(btnCancel)
                btnCancel.Size = New Size(100, 30)
                btnCancel.Top = 100
                btnCancel.Left = 200
                btnCancel.Text = "キャンセル"
                btnCancel.ForeColor = SystemColors.ControlText
                btnCancel.BackColor = SystemColors.Control
                ' A click only sets _CancelFlg; nothing stops until the next checkpoint.
                AddHandler btnCancel.Click, AddressOf BtnCancel_Click

                objForm.TopMost = True
                ' Show is modeless: the method keeps running on the calling thread while the form
                ' stays up.
                objForm.Show()

                Dim i As Integer = 0
                Dim j As Integer = 0
                Dim soNum As Integer
                Dim soKin As Integer
                Dim tmpKin As Integer
                Dim sentakuKachishiki As Integer
                Dim betbtnFrom As String
                Dim betbtnTo As String
                Dim betbtnTo2 As String

                ' Limits are checked after the form appears but before the browser starts. The
                ' count test uses UBound, so zero-amount entries count toward the 999 limit; the
                ' amount test looks at each konyuKin, so a 10,000,000 yen bet exceeds 9,999,900
                ' and skips the whole batch.
                If UBound(pKaime) > _MaxBetMeisaiSu Then
                    'Web投票登録できる限度数を超えています
                    Dim errMsg1 As String = "１度に投票する買目の数が限界数を超えています"
                    If _LogRecordFlg = 1 Then
                        LgKekka("見送り " & errMsg1)
                    End If
                    Throw New BoatRaceBetSkipException("Ｅ買目数", errMsg1)
                End If
                For i = 1 To UBound(pKaime)
                    If pKaime(i).konyuKin > _MaxBetKingaku Then
                        'Web投票登録できる限度金額を超えています
                        Dim errMsg1 As String = "１つの買目の購入金額が限界金額を超えています"
                        If _LogRecordFlg = 1 Then
                            LgKekka("見送り " & errMsg1)
                        End If
                        Throw New BoatRaceBetSkipException("Ｅ買目金", errMsg1)
                    End If
                Next
                ' Cancel checkpoint, manual mode only and only after a click: OK throws a skip
                ' exception that the Catch below logs and shows, Cancel clears the flag and
                ' carries on. The same block recurs after login, after registration and before
                ' submitting.
                If pAutoFlg = 0 AndAlso _CancelFlg = 1 Then
                    If TopMostBox.Show("キャンセルしますか？", "投票処理", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.OK Then
                        Throw New BoatRaceBetSkipException("キャンセル", "キャンセルしました。")
                    Else
                        _CancelFlg = 0
                    End If
                End If

                ' Step 2 is done; DriverInit may retry the browser start up to four times and
                ' throws when all attempts fail.
                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()
                DriverInit()

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()
                ' LoginCom leaves focus on the second window, where every step below runs.
                LoginCom(pLoginInfo)

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                If pAutoFlg = 0 AndAlso _CancelFlg = 1 Then
                    If TopMostBox.Show("キャンセルしますか？", "投票処理", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.OK Then
                        Throw New BoatRaceBetSkipException("キャンセル", "キャンセルしました。")
                    Else
                        _CancelFlg = 0
                    End If
                End If

                Dim tryCount As Integer = 0
                Dim jyoElement As IWebElement = Nothing
                Dim typeElement As IWebElement = Nothing
                Dim betwayElement As IWebElement
                Dim kachishikiElement As IWebElement
                Dim betbtnFromElement As IWebElement
                Dim betbtnToElement As IWebElement
                Dim betbtnTo2Element As IWebElement
                Dim amountElement As IWebElement
                Dim regAmountElement As IWebElement
                Dim nyuryokuKanryoElement As IWebElement
                Dim betAmountElement As IWebElement
                Dim betPasswordElement As IWebElement
                Dim submitBetElement As IWebElement
                Dim okElement As IWebElement
                Dim voteHeadElement As IWebElement
                Dim errorTxtElement As IWebElement

                ' Venue selection: the id is jyo plus the venue string as given, so "12" looks for
                ' jyo12. A class containing borderNone means sales are closed and ends with 締切E
                ' without a retry. The element is scrolled into view first, and while an overlay
                ' is displayed the condition returns False so polling continues until it is gone.
                Do
                    Try
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  jyoElement = _Driver.FindElement(By.Id("jyo" & pKaijyoNo))
                                                  If jyoElement.Displayed AndAlso jyoElement.Enabled Then
                                                      If InStr(jyoElement.GetAttribute("Class"), "borderNone") <> 0 Then
                                                          errMsg = "該当の競艇場では、現在、舟券の販売が行われていません。"
                                                          Throw New BoatRaceBetSkipException("締切E", errMsg)
                                                      End If
                                                      Dim js As IJavaScriptExecutor = TryCast(_Driver, IJavaScriptExecutor)
                                                      js.ExecuteScript("arguments[0].scrollIntoView(false);", jyoElement)
                                                      If OverlayAri() Then
                                                          Return False
                                                      End If
                                                      jyoElement.Click()
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As BoatRaceBetSkipException
                                                  Throw
                                              Catch ex As StaleElementReferenceException
                                                  Return False
                                              Catch ex As NoSuchElementException
                                                  Return False
                                              End Try
                                          End Function)
                        Exit Do
                    Catch skipEx As BoatRaceBetSkipException
                        Throw
                    Catch ex As Exception
                        If tryCount < 3 Then
                            tryCount += 1
                            LgSaishi("場を選択", tryCount, ex)
                            WaitTime(1.0)
                        Else
                            Throw New BoatRaceBetSkipException("例外1", "例外1:" & ex.Message)
                        End If
                    End Try
                Loop

                ' Each click that changes the page is followed by a readyState wait before the
                ' next step's element is looked for.
                _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                tryCount = 0
                Dim raceNoElement As IWebElement = Nothing
                Do
                    Try
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  ' Race selection mirrors the venue step: id
                                                  ' selRaceNo plus pRaceNo, a class containing end
                                                  ' means the race is closed, and an overlay delays
                                                  ' the click. InStr matches any class text that
                                                  ' contains those letters.
                                                  raceNoElement = _Driver.FindElement(By.Id("selRaceNo" & pRaceNo))
                                                  If raceNoElement.Displayed AndAlso raceNoElement.Enabled Then
                                                      If InStr(raceNoElement.GetAttribute("Class"), "end") <> 0 Then
                                                          errMsg = "該当のレース、舟券の販売が行われていません。"
                                                          Throw New BoatRaceBetSkipException("締切E", errMsg)
                                                      End If
                                                      If OverlayAri() Then
                                                          Return False
                                                      End If
                                                      raceNoElement.Click()
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As BoatRaceBetSkipException
                                                  Throw
                                              Catch ex As StaleElementReferenceException
                                                  Return False
                                              Catch ex As NoSuchElementException
                                                  Return False
                                              End Try
                                          End Function)
                        Exit Do
                    Catch skipEx As BoatRaceBetSkipException
                        Throw
                    Catch ex As Exception
                        If tryCount < 3 Then
                            tryCount += 1
                            LgSaishi("レースを選択", tryCount, ex)
                            WaitTime(1.0)
                        Else
                            Throw New BoatRaceBetSkipException("例外2", "例外2:" & ex.Message)
                        End If
                    End Try
                Loop

                _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                ' The bet-method and input-mode steps click the fixed ids betmethod1 and betway1.
                ' These loops have no separate skip catch, so every exception, timeouts included,
                ' counts as a retry until 例外3 or 例外4.
                tryCount = 0
                Do
                    Try
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  typeElement = _Driver.FindElement(By.Id("betmethod1"))
                                                  If typeElement.Displayed AndAlso typeElement.Enabled Then
                                                      typeElement.Click()
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As StaleElementReferenceException
                                                  Return False
                                              Catch ex As NoSuchElementException
                                                  Return False
                                              End Try
                                          End Function)
                        Exit Do
                    Catch ex As Exception
                        If tryCount < 3 Then
                            tryCount += 1
                            LgSaishi("投票方法を選択", tryCount, ex)
                            WaitTime(1.0)
                        Else
                            Throw New BoatRaceBetSkipException("例外3", "例外3:" & ex.Message)
                        End If
                    End Try
                Loop

                _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                tryCount = 0
                Do
                    Try
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  betwayElement = _Driver.FindElement(By.Id("betway1"))
                                                  If betwayElement.Displayed AndAlso betwayElement.Enabled Then
                                                      betwayElement.Click()
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As StaleElementReferenceException
                                                  Return False
                                              Catch ex As NoSuchElementException
                                                  Return False
                                              End Try
                                          End Function)
                        Exit Do
                    Catch ex As Exception
                        If tryCount < 3 Then
                            tryCount += 1
                            LgSaishi("入力方式を選択", tryCount, ex)
                            WaitTime(1.0)
                        Else
                            Throw New BoatRaceBetSkipException("例外4", "例外4:" & ex.Message)
                        End If
                    End Try
                Loop

                _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                ' soKin accumulates the yen total typed into betAmount later; sentakuKachishiki
                ' remembers the bet type currently selected on the page and starts at 0, so the
                ' first positive bet always clicks its type.
                soKin = 0
                sentakuKachishiki = 0
                betbtnFrom = ""
                betbtnTo = ""
                betbtnTo2 = ""

                prb2.Visible = True
                prb2.Refresh()

                ' Registers each positive bet in array order; zero or negative amounts only
                ' advance the second bar. The waits in this loop have no retry loop, so a
                ' 10-second timeout here goes straight to the general Catch.
                For i = 1 To UBound(pKaime)
                    Dim kachishiki As Integer = pKaime(i).kachishiki
                    tmpKin = pKaime(i).konyuKin
                    If tmpKin <= 0 Then
                        prb2.Value = i
                        prb2.Refresh()
                        Continue For
                    End If

                    soKin += tmpKin

                    ' The type button is clicked only when it differs from the previously
                    ' registered bet, so a run of bets of the same type clicks it once; the id is
                    ' betkati plus the type number.
                    If sentakuKachishiki <> kachishiki Then
                        '勝式を選択
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  kachishikiElement = _Driver.FindElement(By.Id("betkati" & kachishiki.ToString()))
                                                  If kachishikiElement.Displayed AndAlso kachishikiElement.Enabled Then
                                                      kachishikiElement.Click()
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As StaleElementReferenceException
                                                  Return False
                                              Catch ex As NoSuchElementException
                                                  Return False
                                              End Try
                                          End Function)
                        sentakuKachishiki = pKaime(i).kachishiki
                        '画面更新待ち
                        _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))
                    End If

                    ' The kaime string is read by position: characters 1, 3 and 5 are the first,
                    ' second and third picks, and the characters between them are skipped. A 3連単
                    ' bet "1-2-3" clicks regbtn_1_1, regbtn_2_2 and regbtn_3_3; a 単勝 bet "4"
                    ' clicks only regbtn_4_1.
                    If pKaime(i).kachishiki = 1 OrElse pKaime(i).kachishiki = 2 Then
                        '単勝,複勝のとき1場から順に選択される買目
                        betbtnFrom = "regbtn_" & Mid(pKaime(i).kaime, 1, 1) & "_1"
                        'betbtnFrom要素をクリック
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  betbtnFromElement = _Driver.FindElement(By.Id(betbtnFrom))
                                                  If betbtnFromElement.Displayed AndAlso betbtnFromElement.Enabled Then
                                                      betbtnFromElement.Click()
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As StaleElementReferenceException
                                                  Return False
                                              Catch ex As NoSuchElementException
                                                  Return False
                                              End Try
                                          End Function)
                        _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))
                    ElseIf pKaime(i).kachishiki = 3 OrElse pKaime(i).kachishiki = 4 OrElse pKaime(i).kachishiki = 5 Then
                        '２連単,２連複,拡連複のとき1場から順に選択される買目
                        betbtnFrom = "regbtn_" & Mid(pKaime(i).kaime, 1, 1) & "_1"
                        betbtnTo = "regbtn_" & Mid(pKaime(i).kaime, 3, 1) & "_2"
                        'betbtnFrom要素をクリック
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  betbtnFromElement = _Driver.FindElement(By.Id(betbtnFrom))
                                                  If betbtnFromElement.Displayed AndAlso betbtnFromElement.Enabled Then
                                                      betbtnFromElement.Click()
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As StaleElementReferenceException
                                                  Return False
                                              Catch ex As NoSuchElementException
                                                  Return False
                                              End Try
                                          End Function)
                        'betbtnTo要素をクリック
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  betbtnToElement = _Driver.FindElement(By.Id(betbtnTo))
                                                  If betbtnToElement.Displayed AndAlso betbtnToElement.Enabled Then
                                                      betbtnToElement.Click()
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As StaleElementReferenceException
                                                  Return False
                                              Catch ex As NoSuchElementException
                                                  Return False
                                              End Try
                                          End Function)
                        _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))
                    ElseIf pKaime(i).kachishiki = 6 OrElse pKaime(i).kachishiki = 7 Then
                        '３連単,３連複のとき1場から順に選択される買目
                        betbtnFrom = "regbtn_" & Mid(pKaime(i).kaime, 1, 1) & "_1"
                        betbtnTo = "regbtn_" & Mid(pKaime(i).kaime, 3, 1) & "_2"
                        betbtnTo2 = "regbtn_" & Mid(pKaime(i).kaime, 5, 1) & "_3"
                        'betbtnFrom要素をクリック
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  betbtnFromElement = _Driver.FindElement(By.Id(betbtnFrom))
                                                  If betbtnFromElement.Displayed AndAlso betbtnFromElement.Enabled Then
                                                      betbtnFromElement.Click()
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As StaleElementReferenceException
                                                  Return False
                                              Catch ex As NoSuchElementException
                                                  Return False
                                              End Try
                                          End Function)
                        'betbtnTo要素をクリック
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  betbtnToElement = _Driver.FindElement(By.Id(betbtnTo))
                                                  If betbtnToElement.Displayed AndAlso betbtnToElement.Enabled Then
                                                      betbtnToElement.Click()
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As StaleElementReferenceException
                                                  Return False
                                              Catch ex As NoSuchElementException
                                                  Return False
                                              End Try
                                          End Function)
                        'betbtnTo2要素をクリック
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  betbtnTo2Element = _Driver.FindElement(By.Id(betbtnTo2))
                                                  If betbtnTo2Element.Displayed AndAlso betbtnTo2Element.Enabled Then
                                                      betbtnTo2Element.Click()
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As StaleElementReferenceException
                                                  Return False
                                              Catch ex As NoSuchElementException
                                                  Return False
                                              End Try
                                          End Function)
                        _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))
                    End If

                    '金額（100円単位）の入力
                    _DriverWait.Until(Function(condition As IWebDriver)
                                          Try
                                              amountElement = _Driver.FindElement(By.Id("amount"))
                                              If amountElement.Displayed AndAlso amountElement.Enabled Then
                                                  ' The box takes units of 100 yen, so a 1,500 yen bet
                                                  ' is typed as 15; Clear runs first so the previous
                                                  ' bet's number is replaced.
                                                  soNum = CInt(tmpKin / 100)
                                                  amountElement.Clear()
                                                  amountElement.SendKeys(soNum.ToString())
                                                  Return True
                                              End If
                                              Return False
                                          Catch ex As StaleElementReferenceException
                                              Return False
                                          Catch ex As NoSuchElementException
                                              Return False
                                          End Try
                                      End Function)

                    '買目の登録
                    _DriverWait.Until(Function(condition As IWebDriver)
                                          Try
                                              ' Clicking regAmountBtn registers the current
                                              ' selection and amount; the load wait after it must
                                              ' finish before the next bet picks its type.
                                              regAmountElement = _Driver.FindElement(By.Id("regAmountBtn"))
                                              If regAmountElement.Displayed AndAlso regAmountElement.Enabled Then
                                                  regAmountElement.Click()
                                                  Return True
                                              End If
                                              Return False
                                          Catch ex As StaleElementReferenceException
                                              Return False
                                          Catch ex As NoSuchElementException
                                              Return False
                                          End Try
                                      End Function)

                    _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                    prb2.Value = i
                    prb2.Refresh()
                Next

                prb.Value += 1
                ' Step 9 notes the total, such as 合計3,500円 for bets of 1,500 and 2,000 yen.
                LgTejun(prb.Value, "合計" & soKin.ToString("#,0") & "円")
                prb.Refresh()

                If pAutoFlg = 0 AndAlso _CancelFlg = 1 Then
                    If TopMostBox.Show("キャンセルしますか？", "投票処理", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.OK Then
                        Throw New BoatRaceBetSkipException("キャンセル", "キャンセルしました。")
                    Else
                        _CancelFlg = 0
                    End If
                End If

                tryCount = 0
                Do
                    Try
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  ' LinkText matches the link's visible text exactly.
                                                  nyuryokuKanryoElement = _Driver.FindElement(By.LinkText("投票入力完了"))
                                                  If nyuryokuKanryoElement.Displayed AndAlso nyuryokuKanryoElement.Enabled Then
                                                      nyuryokuKanryoElement.Click()
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As StaleElementReferenceException
                                                  Return False
                                              Catch ex As NoSuchElementException
                                                  Return False
                                              End Try
                                          End Function)
                        Exit Do
                    Catch ex As Exception
                        If tryCount < 3 Then
                            tryCount += 1
                            LgSaishi("投票入力完了", tryCount, ex)
                            WaitTime(1.0)
                        Else
                            Throw New BoatRaceBetSkipException("例外5", "例外5:" & ex.Message)
                        End If
                    End Try
                Loop

                _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                ' A half-second pause after the input-complete page loads, before the total box is
                ' looked for.
                WaitTime(0.5)

                tryCount = 0
                Do
                    Try
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  betAmountElement = _Driver.FindElement(By.Name("betAmount"))
                                                  If betAmountElement.Displayed AndAlso betAmountElement.Enabled Then
                                                      betAmountElement.Clear()
                                                      ' The total is typed in yen, the sum of all positive
                                                      ' amounts, not in the 100-yen units of the per-bet
                                                      ' box.
                                                      betAmountElement.SendKeys(soKin.ToString())
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As StaleElementReferenceException
                                                  Return False
                                              Catch ex As NoSuchElementException
                                                  Return False
                                              End Try
                                          End Function)
                        Exit Do
                    Catch ex As Exception
                        If tryCount < 3 Then
                            tryCount += 1
                            LgSaishi("合計金額の入力", tryCount, ex)
                            WaitTime(1.0)
                        Else
                            Throw New BoatRaceBetSkipException("例外6", "例外6:" & ex.Message)
                        End If
                    End Try
                Loop

                prb.Value += 1
                LgTejun(prb.Value, "合計" & soKin.ToString("#,0") & "円")
                prb.Refresh()

                tryCount = 0
                Do
                    Try
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  betPasswordElement = _Driver.FindElement(By.Name("betPassword"))
                                                  If betPasswordElement.Displayed AndAlso betPasswordElement.Enabled Then
                                                      betPasswordElement.Clear()
                                                      betPasswordElement.SendKeys(pLoginInfo.tp)
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As StaleElementReferenceException
                                                  Return False
                                              Catch ex As NoSuchElementException
                                                  Return False
                                              End Try
                                          End Function)
                        Exit Do
                    Catch ex As Exception
                        If tryCount < 3 Then
                            tryCount += 1
                            LgSaishi("投票用パスワードの欄", tryCount, ex)
                            WaitTime(1.0)
                        Else
                            Throw New BoatRaceBetSkipException("例外7", "例外7:" & ex.Message)
                        End If
                    End Try
                Loop

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                If pAutoFlg = 0 AndAlso _CancelFlg = 1 Then
                    If TopMostBox.Show("キャンセルしますか？", "投票処理", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.OK Then
                        Throw New BoatRaceBetSkipException("キャンセル", "キャンセルしました。")
                    Else
                        _CancelFlg = 0
                    End If
                End If

                ' Submitting gets a shorter retry: tryCount < 2 allows three attempts with
                ' half-second pauses before 例外8.
                tryCount = 0
                Do
                    Try
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  submitBetElement = _Driver.FindElement(By.Id("submitBet"))
                                                  If submitBetElement.Displayed AndAlso submitBetElement.Enabled Then
                                                      submitBetElement.Click()
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As StaleElementReferenceException
                                                  Return False
                                              Catch ex As NoSuchElementException
                                                  Return False
                                              End Try
                                          End Function)
                        Exit Do
                    Catch ex As Exception
                        If tryCount < 2 Then
                            tryCount += 1
                            LgSaishi("投票ボタン", tryCount, ex)
                            WaitTime(0.5)
                        Else
                            Throw New BoatRaceBetSkipException("例外8", "例外8:" & ex.Message)
                        End If
                    End Try
                Loop

                _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                tryCount = 0
                Do
                    Try
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  ' The confirmation OK has the id ok, the same id
                                                  ' clicked in the deposit and settlement flows.
                                                  okElement = _Driver.FindElement(By.Id("ok"))
                                                  If okElement.Displayed AndAlso okElement.Enabled Then
                                                      okElement.Click()
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As StaleElementReferenceException
                                                  Return False
                                              Catch ex As NoSuchElementException
                                                  Return False
                                              End Try
                                          End Function)
                        Exit Do
                    Catch ex As Exception
                        If tryCount < 3 Then
                            tryCount += 1
                            LgSaishi("確認のOK", tryCount, ex)
                            WaitTime(1.0)
                        Else
                            Throw New BoatRaceBetSkipException("例外9", "例外9:" & ex.Message)
                        End If
                    End Try
                Loop

                _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                ' One second passes before the result is read the first time.
                WaitTime(1.0)

                tryCount = 0
                Dim kekkaMiHyoji As Integer = 0  '結果の画面がまだ出ていない場合 1
                Dim errorMiHyoji As Integer = 0  'エラーの文言も出ていない場合 1
                ' Result loop: each pass first reads voteHeadArea; if it is absent, errorTxt is
                ' checked, and if that is absent too the pass counts as a retry. Five one-second
                ' retries are allowed, so the result is read six times at most before 例外10.
                Do
                    kekkaMiHyoji = 0

                    Try
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  voteHeadElement = _Driver.FindElement(By.Id("voteHeadArea"))
                                                  If voteHeadElement.Displayed AndAlso voteHeadElement.Enabled Then
                                                      ' Text without the thanks message is classified: the
                                                      ' confirmation text keeps polling, known failure
                                                      ' texts throw skip exceptions coded 残高E, 締切E or
                                                      ' PASSE, and any other text throws a stop exception
                                                      ' coded 確認E carrying that text.
                                                      If InStr(voteHeadElement.Text, "ご投票ありがとうございました") = 0 Then
                                                          If InStr(voteHeadElement.Text, "投票内容にお間違えがないかご確認ください") <> 0 Then
                                                              Return False
                                                          End If
                                                          If InStr(voteHeadElement.Text, "残高金額が不足") <> 0 Then
                                                              Throw New BoatRaceBetSkipException("残高E", "残高金額が不足")
                                                          End If
                                                          If InStr(voteHeadElement.Text, "購入可能な金額") <> 0 Then
                                                              Throw New BoatRaceBetSkipException("残高E", "購入可能な金額")
                                                          End If
                                                          If InStr(voteHeadElement.Text, "締切") <> 0 Then
                                                              Throw New BoatRaceBetSkipException("締切E", "締切")
                                                          End If
                                                          If InStr(voteHeadElement.Text, "販売が行われていません") <> 0 Then
                                                              Throw New BoatRaceBetSkipException("締切E", "締切")
                                                          End If
                                                          If InStr(voteHeadElement.Text, "認証用パスワード") <> 0 Then
                                                              Throw New BoatRaceBetSkipException("PASSE", "認証用パスワード")
                                                          End If
                                                          ' The stop exception is not one of the types caught
                                                          ' inside the condition, so it leaves Until directly
                                                          ' and reaches the body's stop handler.
                                                          Throw New BoatRaceBetStopException("確認E", "該当のレース、舟券の投票結果を確認できませんでした。" & voteHeadElement.Text)
                                                      End If
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As BoatRaceBetSkipException
                                                  Throw
                                              Catch ex As StaleElementReferenceException
                                                  ' A stale or missing result area counts as not shown
                                                  ' yet; returning True ends the wait so the error
                                                  ' check below runs.
                                                  kekkaMiHyoji = 1
                                                  Return True
                                              Catch ex As NoSuchElementException
                                                  kekkaMiHyoji = 1
                                                  Return True
                                              End Try
                                          End Function)
                    Catch skipEx As BoatRaceBetSkipException
                        Throw
                    Catch ex As Exception
                        Throw
                    End Try
                    ' A displayed errorTxt throws its text as a skip exception coded Error; a
                    ' missing one sets errorMiHyoji, which leads to the retry count and the
                    ' one-second wait.
                    If kekkaMiHyoji = 1 Then
                        errorMiHyoji = 0
                        Try
                            _DriverWait.Until(Function(condition As IWebDriver)
                                                  Try
                                                      errorTxtElement = _Driver.FindElement(By.ClassName("errorTxt"))
                                                      If errorTxtElement.Displayed AndAlso errorTxtElement.Enabled Then
                                                          Throw New BoatRaceBetSkipException("Error", errorTxtElement.Text)
                                                      End If
                                                      Return False
                                                  Catch ex As BoatRaceBetSkipException
                                                      Throw
                                                  Catch ex As StaleElementReferenceException
                                                      errorMiHyoji = 1
                                                      Return True
                                                  Catch ex As NoSuchElementException
                                                      errorMiHyoji = 1
                                                      Return True
                                                  End Try
                                              End Function)
                        Catch skipEx As BoatRaceBetSkipException
                            Throw
                        Catch ex As Exception
                            Throw
                        End Try
                        If errorMiHyoji = 1 Then
                            If tryCount < 5 Then
                                tryCount += 1
                                LgSaishi("投票の受付確認", tryCount, "結果の画面がまだ出ない")
                                WaitTime(1.0)
                            Else
                                Throw New BoatRaceBetSkipException("例外10", "例外10:投票の成否を確認できませんでした")
                            End If
                        Else
                            Exit Sub
                        End If
                    Else
                        Exit Do
                    End If
                Loop

                ' Reached after the result area showed the thanks message: every positive-amount
                ' bet is marked bought, and zero-amount entries stay 0.
                For j = 1 To UBound(pKaime)
                    If pKaime(j).konyuKin > 0 Then
                        pKaime(j).tohyoFlg = 1  '購入完了フラグ 1:購入
                    End If
                Next

                prb.Value += 1
                LgTejun(prb.Value)
                ' All positive bets were just flagged, so the count normally equals _LgKaimeSu and
                ' the log reads 成功; it reads 一部成功 only when the counts differ.
                LgTohyoSeiko(pKaime)

                prb.Refresh()

                ' Auto mode returns silently, leaving the flags in pKaime as its report.
                If pAutoFlg = 0 Then
                    TopMostBox.Show("舟券を購入しました。", "メッセージ", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Using
        Catch pEx As BoatRaceBetSkipException
            ' Skip failures: LgShippai records the failed step, Program.ExceptionProcess receives
            ' the exception, and auto mode rethrows a new skip exception with the same short code
            ' and message while manual mode shows the message. Stop exceptions follow the same
            ' shape with a new stop exception.
            LgShippai(pEx)
            Program.ExceptionProcess(pEx)
            If pAutoFlg = 1 Then
                Throw New BoatRaceBetSkipException(pEx.ShortMessage, pEx.Message)
            Else
                TopMostBox.Show(pEx.Message, "メッセージ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch pEx As BoatRaceBetStopException
            LgShippai(pEx)
            Program.ExceptionProcess(pEx)
            If pAutoFlg = 1 Then
                Throw New BoatRaceBetStopException(pEx.ShortMessage, pEx.Message)
            Else
                TopMostBox.Show(pEx.Message, "メッセージ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch pEx As Exception
            ' Any other exception is logged the same way and, in auto mode, rethrown as a skip
            ' exception coded ERROR with the original message.
            LgShippai(pEx)
            Program.ExceptionProcess(pEx)
            If pAutoFlg = 1 Then
                Throw New BoatRaceBetSkipException("ERROR", pEx.Message)
            Else
                TopMostBox.Show(pEx.Message, "メッセージ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Finally
            ' Runs on every exit, the early Exit Sub paths included, so each opened log entry gets
            ' a closing line and its masking list is cleared.
            If _LogRecordFlg = 1 Then
                LgOwari()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deposit entry with the same lock wrapping as TohyoShori. pMoneyIndex is the number typed
    ''' into the deposit box, and the log shows it times 1,000 yen; pOrnerForm is handed to
    ''' ShoriChuKawari.Dasu with the progress form.
    ''' </summary>
    Public Sub NyukinShori(pAppTitle As String, pAppID As String, pLoginInfo As LoginInfoStruct, ByRef pOrnerForm As Form, pMoneyIndex As Integer)
        SousaMachi(pAppID, "NyukinShori")

        Try
            NyukinShoriHontai(pAppTitle, pAppID, pLoginInfo, pOrnerForm, pMoneyIndex)
        Finally
            Threading.Monitor.Exit(_SousaLock)
        End Try
    End Sub

    ''' <summary>
    ''' Deposits through the 入出金 menu: starts or reuses the browser, logs in, opens gnavi01, then
    ''' charge, types the amount and bet password, presses executeCharge, confirms with ok and reads
    ''' the payment area. None of the page steps has a retry loop; any timeout or error is logged by
    ''' LgShippai and rethrown unchanged. Success goes to the log only, and nothing is returned.
    ''' </summary>
    Private Sub NyukinShoriHontai(pAppTitle As String, pAppID As String, pLoginInfo As LoginInfoStruct, ByRef pOrnerForm As Form, pMoneyIndex As Integer)
        Dim objLogCom As New Kcommon.LogCom(pAppID)
        Try
            If _LogRecordFlg = 1 Then
                ' 1000L keeps the multiplication in Long, so a large index cannot overflow
                ' Integer; 5 is logged as 入金指示5（5,000円）.
                LgKaishi(pAppID, "入金", pLoginInfo, 1, "入金指示" & pMoneyIndex.ToString & "（" & (pMoneyIndex * 1000L).ToString("#,0") & "円）")
            End If

            Dim errMsg As String = ""
            Using objForm As New Form
                objForm.StartPosition = FormStartPosition.CenterScreen
                objForm.ShowIcon = False                    'アイコンを表示しない
                objForm.ControlBox = False                  'コントロールボックスを表示しない
                objForm.MinimizeBox = False
                objForm.MaximizeBox = False
                objForm.FormBorderStyle = FormBorderStyle.None 'タイトルバーが消える
                objForm.ShowInTaskbar = False               'フォーム表示中、タスクバーにアイコンを表示しない
                objForm.BackgroundImageLayout = ImageLayout.None
                objForm.Size = New Size(WIDTH_FORM, HEIGHT_FORM)
                Dim objLabel As New Label()
                objForm.Controls.Add(objLabel)
                objLabel.Dock = DockStyle.Fill
                If _CompanyNo = "1" Then
                    objLabel.BackgroundImage = My.Resources.back1
                ElseIf _CompanyNo = "2" Then
                    objLabel.BackgroundImage = My.Resources.back2
                ElseIf _CompanyNo = "3" Then
                    objLabel.BackgroundImage = My.Resources.back3
                End If
                objLabel.ForeColor = Color.White
                objLabel.BackColor = Color.Black
                objLabel.Text = "入金処理中・・・"
                objLabel.TextAlign = ContentAlignment.MiddleCenter
                objLabel.Font = New Font(FONT_FAMILY, FONT_SIZE, FONT_STYLE)
                Dim prb As New ProgressBar()
                objLabel.Controls.Add(prb)
                prb.Location = New Point(LEFT_PROGRESSBAR1, TOP_PROGRESSBAR1)
                prb.Size = New Size(WIDTH_PROGRESSBAR1, HEIGHT_PROGRESSBAR1)
                ' Maximum 10 with the bar starting at 1: LgKaishi already set step 1, and the nine
                ' increments below log steps 2 to 10.
                prb.Maximum = 10
                prb.Minimum = 0
                prb.Value = 1

                ShoriChuKawari.Dasu(objForm, pOrnerForm)

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()
                DriverInit()

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()
                LoginCom(pLoginInfo)

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                Dim menuElement As IWebElement
                Dim chargeElement As IWebElement
                Dim chargeAmtElement As IWebElement
                Dim chargePasswordElement As IWebElement
                Dim executeChargeElement As IWebElement
                Dim okElement As IWebElement
                Dim paymentElement As IWebElement
                Dim errorTxtElement As IWebElement

                '' 入出金メニュー
                _DriverWait.Until(Function(condition As IWebDriver)
                                      Try
                                          menuElement = _Driver.FindElement(By.Id("gnavi01"))
                                          If menuElement.Displayed AndAlso menuElement.Enabled Then
                                              menuElement.Click()
                                          Else
                                              ' A menu that is present but hidden or disabled
                                              ' throws a plain exception; the Catch below rethrows
                                              ' it out of the condition, and Until passes
                                              ' exceptions it does not ignore to the caller, so
                                              ' the deposit stops instead of polling.
                                              Throw New Exception("現在、入金できません。")
                                          End If
                                          Return True
                                      Catch ex As StaleElementReferenceException
                                          Return False
                                      Catch ex As NoSuchElementException
                                          Return False
                                      Catch ex As Exception
                                          Throw
                                      End Try
                                  End Function)
                _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                '' 入金画面
                _DriverWait.Until(Function(condition As IWebDriver)
                                      Try
                                          chargeElement = _Driver.FindElement(By.Id("charge"))
                                          If chargeElement.Displayed AndAlso chargeElement.Enabled Then
                                              chargeElement.Click()
                                          Else
                                              Throw New Exception("現在、入金できません。")
                                          End If
                                          Return True
                                      Catch ex As StaleElementReferenceException
                                          Return False
                                      Catch ex As NoSuchElementException
                                          Return False
                                      Catch ex As Exception
                                          Throw
                                      End Try
                                  End Function)
                _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                '' 入金額の入力
                _DriverWait.Until(Function(condition As IWebDriver)
                                      Try
                                          chargeAmtElement = _Driver.FindElement(By.Id("chargeInstructAmt"))
                                          If chargeAmtElement.Displayed AndAlso chargeAmtElement.Enabled Then
                                              chargeAmtElement.Clear()
                                              ' The index is typed as is, such as 5, the same
                                              ' number the log multiplies by 1,000.
                                              chargeAmtElement.SendKeys(pMoneyIndex.ToString())
                                              Return True
                                          End If
                                          Return False
                                      Catch ex As StaleElementReferenceException
                                          Return False
                                      Catch ex As NoSuchElementException
                                          Return False
                                      End Try
                                  End Function)

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                '' 投票用パスワードの入力
                _DriverWait.Until(Function(condition As IWebDriver)
                                      Try
                                          chargePasswordElement = _Driver.FindElement(By.Id("chargeBetPassword"))
                                          If chargePasswordElement.Displayed AndAlso chargePasswordElement.Enabled Then
                                              chargePasswordElement.Clear()
                                              chargePasswordElement.SendKeys(pLoginInfo.tp)
                                              Return True
                                          End If
                                          Return False
                                      Catch ex As StaleElementReferenceException
                                          Return False
                                      Catch ex As NoSuchElementException
                                          Return False
                                      End Try
                                  End Function)

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                '' 入金ボタン
                _DriverWait.Until(Function(condition As IWebDriver)
                                      Try
                                          executeChargeElement = _Driver.FindElement(By.Id("executeCharge"))
                                          If executeChargeElement.Displayed AndAlso executeChargeElement.Enabled Then
                                              executeChargeElement.Click()
                                              Return True
                                          End If
                                          Return False
                                      Catch ex As StaleElementReferenceException
                                          Return False
                                      Catch ex As NoSuchElementException
                                          Return False
                                      End Try
                                  End Function)
                _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                '' 確認のOK
                _DriverWait.Until(Function(condition As IWebDriver)
                                      Try
                                          okElement = _Driver.FindElement(By.Id("ok"))
                                          If okElement.Displayed AndAlso okElement.Enabled Then
                                              okElement.Click()
                                              Return True
                                          End If
                                          Return False
                                      Catch ex As StaleElementReferenceException
                                          Return False
                                      Catch ex As NoSuchElementException
                                          Return False
                                      End Try
                                  End Function)
                _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                WaitTime(1.0)

                Dim uketsukeMiHyoji As Integer = 0  '受付の文言がまだ出ていない場合 1
                Dim errorMiHyoji As Integer = 0  'エラーの文言も出ていない場合 1

                Dim tryCount As Integer = 0
                ' Acceptance loop: a displayed payment area containing 受け付けました ends it; otherwise,
                ' or when the area is missing, errorTxt is checked. A displayed error throws its
                ' text, and no error allows five one-second retries, six reads in all, before the
                ' final exception.
                Do
                    uketsukeMiHyoji = 0

                    Try
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  paymentElement = _Driver.FindElement(By.Id("payment"))
                                                  If paymentElement.Displayed AndAlso paymentElement.Enabled Then
                                                      If InStr(paymentElement.Text, "受け付けました") = 0 Then
                                                          uketsukeMiHyoji = 1
                                                      End If
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As StaleElementReferenceException
                                                  uketsukeMiHyoji = 1
                                                  Return True
                                              Catch ex As NoSuchElementException
                                                  uketsukeMiHyoji = 1
                                                  Return True
                                              End Try
                                          End Function)
                    Catch ex As Exception
                        Throw
                    End Try
                    If uketsukeMiHyoji = 1 Then
                        errorMiHyoji = 0
                        Try
                            _DriverWait.Until(Function(condition As IWebDriver)
                                                  Try
                                                      errorTxtElement = _Driver.FindElement(By.ClassName("errorTxt"))
                                                      If errorTxtElement.Displayed AndAlso errorTxtElement.Enabled Then
                                                          Throw New Exception(errorTxtElement.Text)
                                                      End If
                                                      Return False
                                                  Catch ex As StaleElementReferenceException
                                                      errorMiHyoji = 1
                                                      Return True
                                                  Catch ex As NoSuchElementException
                                                      errorMiHyoji = 1
                                                      Return True
                                                  Catch ex As Exception
                                                      Throw
                                                  End Try
                                              End Function)
                        Catch ex As Exception
                            Throw
                        End Try
                        If errorMiHyoji = 1 Then
                            If tryCount < 5 Then
                                tryCount += 1
                                LgSaishi("入金の受付確認", tryCount, "受付の文言がまだ出ない")
                                WaitTime(1.0)
                            Else
                                Throw New Exception("例外1:入金の受け付けを確認できませんでした")
                            End If
                        Else
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Loop

                ' Success is written to the log without a message box; the settlement flow shows
                ' one instead.
                LgKekka("成功 入金を受け付けました")
            End Using
        Catch ex As Exception
            ' LgShippai names the step after the last logged one, so a timeout on the charge link
            ' after step 5 is reported as step 6 入金画面.
            LgShippai(ex)
            Throw
        Finally
            If _LogRecordFlg = 1 Then
                LgOwari()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Settlement entry with the same lock wrapping as TohyoShori.
    ''' </summary>
    Public Sub SeisanShori(pAppTitle As String, pAppID As String, pLoginInfo As LoginInfoStruct, ByRef pOrnerForm As Form)
        SousaMachi(pAppID, "SeisanShori")

        Try
            SeisanShoriHontai(pAppTitle, pAppID, pLoginInfo, pOrnerForm)
        Finally
            Threading.Monitor.Exit(_SousaLock)
        End Try
    End Sub

    ''' <summary>
    ''' Settles through the same menu: logs in, opens gnavi01, then account, types the bet password,
    ''' presses executeAccount, confirms with ok and reads the payment area. Structure and error
    ''' handling match the deposit body, except that acceptance is announced with a message box
    ''' shown from inside the wait condition.
    ''' </summary>
    Private Sub SeisanShoriHontai(pAppTitle As String, pAppID As String, pLoginInfo As LoginInfoStruct, ByRef pOrnerForm As Form)
        Dim objLogCom As New Kcommon.LogCom(pAppID)
        Try
            If _LogRecordFlg = 1 Then
                LgKaishi(pAppID, "精算", pLoginInfo, 1, "精算")
            End If

            Dim errMsg As String = ""
            Using objForm As New Form
                objForm.StartPosition = FormStartPosition.CenterScreen
                objForm.ShowIcon = False                    'アイコンを表示しない
                objForm.ControlBox = False                  'コントロールボックスを表示しない
                objForm.MinimizeBox = False
                objForm.MaximizeBox = False
                objForm.FormBorderStyle = FormBorderStyle.None 'タイトルバーが消える
                objForm.ShowInTaskbar = False               'フォーム表示中、タスクバーにアイコンを表示しない
                objForm.BackgroundImageLayout = ImageLayout.None
                objForm.Size = New Size(WIDTH_FORM, HEIGHT_FORM)
                Dim objLabel As New Label()
                objForm.Controls.Add(objLabel)
                objLabel.Dock = DockStyle.Fill
                If _CompanyNo = "1" Then
                    objLabel.BackgroundImage = My.Resources.back1
                ElseIf _CompanyNo = "2" Then
                    objLabel.BackgroundImage = My.Resources.back2
                ElseIf _CompanyNo = "3" Then
                    objLabel.BackgroundImage = My.Resources.back3
                End If
                objLabel.ForeColor = Color.White
                objLabel.BackColor = Color.Black
                objLabel.Text = "精算処理中・・・"
                objLabel.TextAlign = ContentAlignment.MiddleCenter
                objLabel.Font = New Font(FONT_FAMILY, FONT_SIZE, FONT_STYLE)
                Dim prb As New ProgressBar()
                objLabel.Controls.Add(prb)
                prb.Location = New Point(LEFT_PROGRESSBAR1, TOP_PROGRESSBAR1)
                prb.Size = New Size(WIDTH_PROGRESSBAR1, HEIGHT_PROGRESSBAR1)
                ' Starts at 1 and reaches 9 after eight increments, matching steps 2 to 9 of
                ' LG_TEJUN_SEISAN.
                prb.Maximum = 9
                prb.Minimum = 0
                prb.Value = 1

                ShoriChuKawari.Dasu(objForm, pOrnerForm)

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()
                DriverInit()

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()
                LoginCom(pLoginInfo)

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                Dim menuElement As IWebElement
                Dim accountElement As IWebElement
                Dim accountPasswordElement As IWebElement
                Dim executeAccountElement As IWebElement
                Dim okElement As IWebElement
                Dim paymentElement As IWebElement
                Dim errorTxtElement As IWebElement

                Dim tryCount As Integer = 0
                '' 入出金メニュー
                _DriverWait.Until(Function(condition As IWebDriver)
                                      Try
                                          menuElement = _Driver.FindElement(By.Id("gnavi01"))
                                          If menuElement.Displayed AndAlso menuElement.Enabled Then
                                              menuElement.Click()
                                          Else
                                              Throw New Exception("現在、精算できません。")
                                          End If
                                          Return True
                                      Catch ex As StaleElementReferenceException
                                          Return False
                                      Catch ex As NoSuchElementException
                                          Return False
                                      Catch ex As Exception
                                          Throw
                                      End Try
                                  End Function)
                _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                tryCount = 0
                '' 精算画面
                _DriverWait.Until(Function(condition As IWebDriver)
                                      Try
                                          accountElement = _Driver.FindElement(By.Id("account"))
                                          If accountElement.Displayed AndAlso accountElement.Enabled Then
                                              accountElement.Click()
                                          Else
                                              ' This condition has no general Catch, yet the plain
                                              ' exception still leaves Until, because only stale
                                              ' and missing-element exceptions are handled inside
                                              ' it.
                                              Throw New Exception("現在、精算できません。")
                                          End If
                                          Return True
                                      Catch ex As StaleElementReferenceException
                                          Return False
                                      Catch ex As NoSuchElementException
                                          Return False
                                      End Try
                                  End Function)
                _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                '' 投票用パスワードの入力
                _DriverWait.Until(Function(condition As IWebDriver)
                                      Try
                                          accountPasswordElement = _Driver.FindElement(By.Id("accountBetPassword"))
                                          If accountPasswordElement.Displayed AndAlso accountPasswordElement.Enabled Then
                                              accountPasswordElement.Clear()
                                              accountPasswordElement.SendKeys(pLoginInfo.tp)
                                              Return True
                                          End If
                                          Return False
                                      Catch ex As StaleElementReferenceException
                                          Return False
                                      Catch ex As NoSuchElementException
                                          Return False
                                      End Try
                                  End Function)

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                '' 精算ボタン
                _DriverWait.Until(Function(condition As IWebDriver)
                                      Try
                                          executeAccountElement = _Driver.FindElement(By.Id("executeAccount"))
                                          If executeAccountElement.Displayed AndAlso executeAccountElement.Enabled Then
                                              executeAccountElement.Click()
                                              Return True
                                          End If
                                          Return False
                                      Catch ex As StaleElementReferenceException
                                          Return False
                                      Catch ex As NoSuchElementException
                                          Return False
                                      End Try
                                  End Function)
                _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                '' 確認のOK
                _DriverWait.Until(Function(condition As IWebDriver)
                                      Try
                                          okElement = _Driver.FindElement(By.Id("ok"))
                                          If okElement.Displayed AndAlso okElement.Enabled Then
                                              okElement.Click()
                                              Return True
                                          End If
                                          Return False
                                      Catch ex As StaleElementReferenceException
                                          Return False
                                      Catch ex As NoSuchElementException
                                          Return False
                                      End Try
                                  End Function)
                _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                WaitTime(1.0)

                tryCount = 0
                Dim uketsukeMiHyoji As Integer = 0  '受付の文言がまだ出ていない場合 1
                Dim errorMiHyoji As Integer = 0  'エラーの文言も出ていない場合 1
                Do
                    uketsukeMiHyoji = 0

                    Try
                        _DriverWait.Until(Function(condition As IWebDriver)
                                              Try
                                                  paymentElement = _Driver.FindElement(By.Id("payment"))
                                                  If paymentElement.Displayed AndAlso paymentElement.Enabled Then
                                                      ' The box is modal and appears from inside the
                                                      ' condition; once it is closed the condition returns
                                                      ' True and the wait ends.
                                                      If InStr(paymentElement.Text, "受け付けました") <> 0 Then
                                                          TopMostBox.Show("精算を受け付けました", "メッセージ", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                      Else
                                                          uketsukeMiHyoji = 1
                                                      End If
                                                      Return True
                                                  End If
                                                  Return False
                                              Catch ex As StaleElementReferenceException
                                                  uketsukeMiHyoji = 1
                                                  Return True
                                              Catch ex As NoSuchElementException
                                                  uketsukeMiHyoji = 1
                                                  Return True
                                              End Try
                                          End Function)
                    Catch ex As Exception
                        Throw
                    End Try
                    If uketsukeMiHyoji = 1 Then
                        errorMiHyoji = 0
                        Try
                            _DriverWait.Until(Function(condition As IWebDriver)
                                                  Try
                                                      errorTxtElement = _Driver.FindElement(By.ClassName("errorTxt"))
                                                      If errorTxtElement.Displayed AndAlso errorTxtElement.Enabled Then
                                                          Throw New Exception(errorTxtElement.Text)
                                                      End If
                                                      Return False
                                                  Catch ex As StaleElementReferenceException
                                                      errorMiHyoji = 1
                                                      Return True
                                                  Catch ex As NoSuchElementException
                                                      errorMiHyoji = 1
                                                      Return True
                                                  Catch ex As Exception
                                                      Throw
                                                  End Try
                                              End Function)
                        Catch ex As Exception
                            Throw
                        End Try
                        If errorMiHyoji = 1 Then
                            If tryCount < 5 Then
                                tryCount += 1
                                LgSaishi("精算の受付確認", tryCount, "受付の文言がまだ出ない")
                                WaitTime(1.0)
                            Else
                                Throw New Exception("例外1:精算の受け付けを確認できませんでした")
                            End If
                        Else
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Loop

                ' The user has already seen the acceptance box; this only records the result.
                LgKekka("成功 精算を受け付けました")
            End Using
        Catch ex As Exception
            LgShippai(ex)
            Throw
        Finally
            If _LogRecordFlg = 1 Then
                LgOwari()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Balance entry with the same lock wrapping; returns the parsed figures or throws.
    ''' </summary>
    Public Function ZandakaShori(pAppTitle As String, pAppID As String, pLoginInfo As LoginInfoStruct, ByRef pOrnerForm As Form) As ZandakaInfoStruct
        SousaMachi(pAppID, "ZandakaShori")

        Try
            Return ZandakaShoriHontai(pAppTitle, pAppID, pLoginInfo, pOrnerForm)
        Finally
            Threading.Monitor.Exit(_SousaLock)
        End Try
    End Function

    ''' <summary>
    ''' Reads the balance through the 照会 menu: logs in, opens gnavi02, clicks balref, waits for the
    ''' balance element, takes its innerHTML and matches it against a regex of the expected table.
    ''' Unlike the other bodies it returns a value, and any failure is logged and rethrown.
    ''' </summary>
    Private Function ZandakaShoriHontai(pAppTitle As String, pAppID As String, pLoginInfo As LoginInfoStruct, ByRef pOrnerForm As Form) As ZandakaInfoStruct
        Dim objLogCom As New Kcommon.LogCom(pAppID)
        Dim resStr As String = ""
        Dim rtnZandakaInfo As New ZandakaInfoStruct
        ' Every amount starts at 0 and the flag at 1; only the successful path below returns the
        ' structure.
        rtnZandakaInfo.errFlg = 1
        rtnZandakaInfo.shokiKonyuGendo = 0             '初期購入限度額
        rtnZandakaInfo.konyuKin = 0                            '購入金額
        rtnZandakaInfo.haraimodoshi = 0                 '払戻金額
        rtnZandakaInfo.konyuGendoKin = 0        '購入限度額
        rtnZandakaInfo.konyuKanoBetSu = 0       '購入可能ベット数
        rtnZandakaInfo.konyuKanoKin = 0           '購入可能金額
        Try
            If _LogRecordFlg = 1 Then
                LgKaishi(pAppID, "照会", pLoginInfo, 1, "残高照会")
            End If
            Using objForm As New Form
                Dim menuElement As IWebElement
                Dim balrefElement As IWebElement
                Dim balanceElement As IWebElement
                objForm.StartPosition = FormStartPosition.CenterScreen
                objForm.ShowIcon = False                    'アイコンを表示しない
                objForm.ControlBox = False                  'コントロールボックスを表示しない
                objForm.MinimizeBox = False
                objForm.MaximizeBox = False
                objForm.FormBorderStyle = FormBorderStyle.None 'タイトルバーが消える
                objForm.ShowInTaskbar = False               'フォーム表示中、タスクバーにアイコンを表示しない
                objForm.BackgroundImageLayout = ImageLayout.None
                objForm.Size = New Size(WIDTH_FORM, HEIGHT_FORM)
                Dim objLabel As New Label()
                objForm.Controls.Add(objLabel)
                objLabel.Dock = DockStyle.Fill
                If _CompanyNo = "1" Then
                    objLabel.BackgroundImage = My.Resources.back1
                ElseIf _CompanyNo = "2" Then
                    objLabel.BackgroundImage = My.Resources.back2
                ElseIf _CompanyNo = "3" Then
                    objLabel.BackgroundImage = My.Resources.back3
                End If
                objLabel.ForeColor = Color.White
                objLabel.BackColor = Color.Black
                objLabel.Text = "残高照会処理中・・・"
                objLabel.TextAlign = ContentAlignment.MiddleCenter
                objLabel.Font = New Font(FONT_FAMILY, FONT_SIZE, FONT_STYLE)
                Dim prb As New ProgressBar()
                objLabel.Controls.Add(prb)
                prb.Location = New Point(LEFT_PROGRESSBAR1, TOP_PROGRESSBAR1)
                prb.Size = New Size(WIDTH_PROGRESSBAR1, HEIGHT_PROGRESSBAR1)
                ' Starts at 1 and reaches 8 after seven increments, the last one after parsing,
                ' matching LG_TEJUN_ZANDAKA.
                prb.Maximum = 8
                prb.Minimum = 0
                prb.Value = 1

                ShoriChuKawari.Dasu(objForm, pOrnerForm)

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()
                DriverInit()

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()
                LoginCom(pLoginInfo)

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                '' 照会メニュー
                _DriverWait.Until(Function(condition As IWebDriver)
                                      Try
                                          menuElement = _Driver.FindElement(By.Id("gnavi02"))
                                          If menuElement.Displayed AndAlso menuElement.Enabled Then
                                              menuElement.Click()
                                          Else
                                              Throw New Exception("現在、残高照会ができません。")
                                          End If
                                          Return True
                                      Catch ex As StaleElementReferenceException
                                          Return False
                                      Catch ex As NoSuchElementException
                                          Return False
                                      Catch ex As Exception
                                          Throw
                                      End Try
                                  End Function)
                _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                '' 残高照会
                _DriverWait.Until(Function(condition As IWebDriver)
                                      Try
                                          balrefElement = _Driver.FindElement(By.Id("balref"))
                                          If balrefElement.Displayed AndAlso balrefElement.Enabled Then
                                              balrefElement.Click()
                                          Else
                                              Throw New Exception("現在、残高照会ができません。")
                                          End If
                                          Return True
                                      Catch ex As StaleElementReferenceException
                                          Return False
                                      Catch ex As NoSuchElementException
                                          Return False
                                      End Try
                                  End Function)
                _DriverWait.Until(Function(d) CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState").Equals("complete"))

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                '' 残高の表示
                _DriverWait.Until(Function(condition As IWebDriver)
                                      Try
                                          balanceElement = _Driver.FindElement(By.Id("balance"))
                                          If balanceElement.Displayed Then
                                              Return True
                                          End If
                                          Return False
                                      Catch ex As StaleElementReferenceException
                                          Return False
                                      Catch ex As NoSuchElementException
                                          Return False
                                      End Try
                                  End Function)

                '残高データ取得
                resStr = _Driver.FindElement(By.Id("balance")).GetAttribute("innerHTML")
                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                ' Normalizes the HTML so the pattern can be written without whitespace between
                ' tags: line breaks, backslashes and commas go, and each pair of spaces is
                ' removed. Dropping commas turns 12,300 into 12300, which CInt below reads.
                resStr = resStr.Replace(vbCr, "").Replace(vbLf, "").Replace("\", "").Replace(",", "").Replace("  ", "") 'カンマは取り除く
                ' Built in pieces for readability; \x22 is the regex escape for a double quote,
                ' standing for the attribute quotes in the HTML. Each named group lazily captures
                ' the text between a row's cell tag and its unit, so a cell of 1500円 gives 1500.
                Dim pattern As New System.Text.StringBuilder("") '文字列リテラルの連結による検索文字列の作成
                pattern.Clear()
                pattern _
                        .Append("<div class=\x22balanceList\x22>").Append("<table cellspacing=\x220\x22 cellpadding=\x220\x22>").Append("<tbody>") _
                        .Append("<tr>").Append("<th scope=\x22col\x22>初期購入限度金額</th>").Append("<td scope=\x22col\x22>(?<shokiKonyuGendo>.*?)円</td>").Append("</tr>") _
                        .Append("<tr>").Append("<th class=\x22col1\x22>本日購入金額</th>").Append("<td class=\x22col3\x22>(?<konyuKin>.*?)円</td>").Append("</tr>") _
                        .Append("<tr>").Append("<th class=\x22col1\x22>本日払戻金額</th>").Append("<td class=\x22col3\x22>(?<haraimodoshi>.*?)円</td>").Append("</tr>") _
                        .Append("<tr class=\x22gray\x22>").Append("<th class=\x22col1\x22>現在購入限度額</th>").Append("<td class=\x22col3\x22>(?<konyuGendoKin>.*?)円</td>").Append("</tr>") _
                        .Append("<tr class=\x22red\x22>").Append("<th class=\x22col1\x22>購入可能ベット数</th>").Append("<td class=\x22col3\x22>(?<konyuKanoBetSu>.*?)ベット</td>").Append("</tr>") _
                        .Append("<tr class=\x22red\x22>").Append("<th class=\x22col1\x22>購入可能金額</th>").Append("<td class=\x22col3\x22>(?<konyuKanoKin>.*?)円</td>").Append("</tr>") _
                        .Append("</tbody>").Append("</table>").Append("</div>")

                ' IgnoreCase lets tag and attribute names match whatever their case.
                Dim regObj As New System.Text.RegularExpressions.Regex(pattern.ToString, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                Dim mcObj As System.Text.RegularExpressions.Match = regObj.Match(resStr)
                ' A match needs all six rows in this exact order and markup; CInt then converts
                ' each group, and text that is not a number throws, which the Catch logs as a
                ' failure in step 8.
                If mcObj.Success = True Then
                    'エラーなし
                    rtnZandakaInfo.errFlg = 0  'エラーフラグ
                    rtnZandakaInfo.shokiKonyuGendo = CInt(mcObj.Groups("shokiKonyuGendo").Value)
                    rtnZandakaInfo.konyuKin = CInt(mcObj.Groups("konyuKin").Value)
                    rtnZandakaInfo.haraimodoshi = CInt(mcObj.Groups("haraimodoshi").Value)
                    rtnZandakaInfo.konyuGendoKin = CInt(mcObj.Groups("konyuGendoKin").Value)
                    rtnZandakaInfo.konyuKanoBetSu = CInt(mcObj.Groups("konyuKanoBetSu").Value)
                    rtnZandakaInfo.konyuKanoKin = CInt(mcObj.Groups("konyuKanoKin").Value)
                Else
                    ' Only the length of the HTML is logged, so no amounts reach the log on
                    ' failure.
                    Lg("残高の表を読めない 受け取った長さ=" & resStr.Length.ToString & "文字")
                    Throw New Exception("残高照会の解析に失敗しました。")
                End If

                prb.Value += 1
                LgTejun(prb.Value)
                prb.Refresh()

                LgZandaka(rtnZandakaInfo)

                ' Returning inside Using and Try still disposes the form and runs the Finally that
                ' closes the log.
                Return rtnZandakaInfo
            End Using
        Catch ex As Exception
            LgShippai(ex)
            Throw
        Finally
            If _LogRecordFlg = 1 Then
                LgOwari()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Takes _SousaLock for the calling thread. TryEnter without a timeout returns at once, so a
    ''' free lock is taken without any log line; otherwise a waiting line is written, Enter blocks
    ''' until the other operation releases it, and the wait is logged in seconds, such as 待ち終わり
    ''' 3.2秒. Each public operation calls this once and releases the lock in its Finally.
    ''' </summary>
    Private Sub SousaMachi(pAppID As String, pName As String)
        If Threading.Monitor.TryEnter(_SousaLock) Then
            Return
        End If
        Dim tStart As DateTime = Now
        Dim objLogCom As New Kcommon.LogCom(pAppID)
        ' Written through LogCom directly rather than Lg, since the operation's own log entry is
        ' opened later, inside the body.
        objLogCom.LogFileWrite(pName & ":ほかの処理（投票・残高照会など）が終わるのを待ちます")
        Threading.Monitor.Enter(_SousaLock)
        objLogCom.LogFileWrite(pName & ":待ち終わり " & (Now - tStart).TotalSeconds.ToString("0.0") & "秒")
    End Sub

    ''' <summary>
    ''' True when any element with id overlay is displayed. FindElements returns an empty collection
    ''' when none exist, and any error while checking, such as a stale element, is swallowed and
    ''' read as no overlay. The venue and race conditions return False while this is True.
    ''' </summary>
    Private Function OverlayAri() As Boolean

        Try
            Dim overlayElements As ReadOnlyCollection(Of IWebElement) = _Driver.FindElements(By.Id("overlay"))
            For Each overlayElement As IWebElement In overlayElements
                If overlayElement.Displayed = True Then
                    Return True
                End If
            Next

        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Seconds since _TohyoKaishi with one decimal, such as 12.0秒.
    ''' </summary>
    Private Function TohyoKeika() As String
        Return (Now - _TohyoKaishi).TotalSeconds.ToString("0.0") & "秒"
    End Function

    ''' <summary>
    ''' Sleeps in 100 ms slices until the target time has passed, so it always sleeps at least once
    ''' and can overshoot by up to about 100 ms. It blocks the calling thread, which is also the
    ''' thread that created the progress form.
    ''' </summary>
    Private Sub WaitTime(pTime As Double)
        Dim t1 As DateTime = DateAdd(DateInterval.Second, pTime, Now)
        Do
            Threading.Thread.Sleep(100)

            If t1 < Now Then Exit Do
        Loop
    End Sub

#Region "処理ログ"

    ''' <summary>
    ''' Opens a log entry for one operation: draws the next number from the shared counter with
    ''' Interlocked.Increment, so names stay unique across instances, such as 入金#3 for the third
    ''' entry in the process. Resets step, retry and result state, sets the starting step to
    ''' pTejunHajime (0 for betting, 1 for the others) and collects credentials for masking. Any
    ''' error is swallowed, so logging cannot stop an operation.
    ''' </summary>
    Private Sub LgKaishi(pAppID As String, pShurui As String, pLoginInfo As LoginInfoStruct, pTejunHajime As Integer, pNaiyo As String)
        'pShurui	"投票"・"入金"・"精算"・"照会"
        'pNaiyo		内容 一覧（投票の場合 開催N 第R 単勝 買目合計 x点 3,000円）

        Try
            '（番号付きで）ログの名前を作る
            Dim g As Integer = Threading.Interlocked.Increment(_LgBango)
            ' Setting _LgAppID is what enables Lg; before this, and again after LgOwari, Lg writes
            ' nothing.
            _LgAppID = If(pAppID, "")
            _LgShurui = pShurui
            _LgMei = pShurui & "#" & g.ToString()
            _LgKaishi = Now
            _LgTejunKaishi = Now
            _LgTejunNo = pTejunHajime
            _LgSaishiKai = 0
            _LgKekka = ""
            Dim atai As New List(Of String)
            Dim parts As String() = {pLoginInfo.kn, pLoginInfo.an, pLoginInfo.np, pLoginInfo.tp}
            For Each se As String In parts
                ' Values shorter than four characters after trimming are left out, so a very short
                ' credential is masked only by the keyword and 8-digit rules in LgKakusu.
                If se IsNot Nothing AndAlso se.Trim().Length >= 4 Then
                    atai.Add(se.Trim())
                End If
            Next
            ' 長い値から先に伏せる
            atai.Sort(Function(a As String, b As String) b.Length.CompareTo(a.Length))
            ' Longest-first order matters when one value contains another: with 12345678 and 1234,
            ' replacing 1234 first would leave ****5678 in the line, while the longer value first
            ' removes it whole.
            _LgKakusuAtai = atai.ToArray()

            ' The opening line records the summary and the assembly version.
            Lg("開始 " & pNaiyo & " (DLL " & GetVersion() & ")")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Every log line passes through here: nothing is written unless logging is on and an entry is
    ''' open; the message is made single-line and cut at 200 characters, masked by LgKakusu, then
    ''' written as [name] text through a new LogCom for the entry's app id. Errors are swallowed.
    ''' </summary>
    Private Sub Lg(pMsg As String)
        Try
            If _LogRecordFlg <> 1 OrElse _LgAppID = "" Then Return

            Dim h As String = LgKakusu(LgMijikaku(pMsg, 200))
            Dim k As New Kcommon.LogCom(_LgAppID)
            k.LogFileWrite("[" & _LgMei & "] " & h)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Marks step pNo as passed, such as 手順4 ログイン OK 3.2秒 (計6.0秒) for a bet, with the time since
    ''' the previous step and since the start, then makes pNo the last passed step and restarts the
    ''' step clock. pHosoku appends a note such as the total.
    ''' </summary>
    Private Sub LgTejun(pNo As Integer, Optional pHosoku As String = "")
        Try
            Lg("手順" & pNo.ToString & " " & LgTejunMei(pNo) & " OK " & LgByo(_LgTejunKaishi) & If(pHosoku = "", "", " " & pHosoku) & " (計" & LgByo(_LgKaishi) & ")")
            _LgTejunNo = pNo
            _LgTejunKaishi = Now
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Exception overload: turns the exception into a one-line reason with LgRiyu.
    ''' </summary>
    Private Sub LgSaishi(pBasho As String, pKai As Integer, pEx As Exception)
        Try
            LgSaishi(pBasho, pKai, LgRiyu(pEx))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Logs a retry as 再試行 place N回目 理由=reason and adds one to the operation's retry total.
    ''' </summary>
    Private Sub LgSaishi(pBasho As String, pKai As Integer, pRiyu As String)
        Try
            _LgSaishiKai += 1
            Lg("再試行 " & pBasho & " " & pKai.ToString & "回目 理由=" & pRiyu)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the latest result for LgOwari and logs it at once; a later call overwrites an earlier
    ''' one, as when a 見送り line is followed by LgShippai's 失敗 line.
    ''' </summary>
    Private Sub LgKekka(pKekka As String)
        Try
            _LgKekka = pKekka
            Lg(pKekka)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds the failure result from the step after the last passed one, the exception category
    ''' and the reason; a timeout while choosing the race after step 5 reads 失敗(SKIP:…) 手順6
    ''' レースを選択の途中 理由=…. For bets it adds 買えた0/N点, since no bet is flagged bought before the result
    ''' is confirmed.
    ''' </summary>
    Private Sub LgShippai(pEx As Exception)
        Try
            Dim b As Integer = _LgTejunNo + 1
            Dim k As String = "失敗(" & LgShubetsu(pEx) & ") 手順" & b.ToString & " " & LgTejunMei(b) & "の途中 理由=" & LgRiyu(pEx)
            If _LgShurui = "投票" Then k &= " 買えた0/" & _LgKaimeSu.ToString & "点"
            LgKekka(k)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes the closing line with the result cut to 60 characters, the retry count and total
    ''' seconds, then, in Finally so it happens even if writing failed, clears the masking list, the
    ''' app id that keeps the entry open, and the bet count and total.
    ''' </summary>
    Private Sub LgOwari()
        Try
            Dim k As String = _LgKekka
            If k = "" Then k = "不明（途中で終わった）"
            Lg("終了 結果=" & LgMijikaku(k, 60) & " 再試行" & _LgSaishiKai.ToString & "回 計" & LgByo(_LgKaishi))
        Catch
        Finally
            _LgKakusuAtai = {}
            _LgAppID = ""
            _LgKaimeSu = 0
            _LgKaimeKin = 0
        End Try
    End Sub

    ''' <summary>
    ''' Summarizes a bet request for the opening line: venue and race, 自動 or 手動, count and total of
    ''' positive bets, how many zero ones were left out, and up to ten bets in detail. For 13
    ''' entries with 12 positive it reads 買目12点 合計…円（0円の1点は除く） followed by ten details and …ほか2点. It
    ''' also stores the count and total; any error falls back to the raw venue and race.
    ''' </summary>
    Private Function LgTohyoNaiyo(pKaijyoNo As String, pRaceNo As String, pKaime As KaimeCom.KaimeStruct(), pAutoFlg As Integer) As String
        Try
            Dim z As New System.Text.StringBuilder()
            ' Val reads the leading number of the race string, so "07" prints as 7R.
            z.Append(LgBaMei(pKaijyoNo)).Append(" ").Append(Val(pRaceNo).ToString()).Append("R ")
            z.Append(If(pAutoFlg = 1, "自動", "手動"))
            Dim zenbu As Integer = 0
            Dim katteru As Integer = 0
            Dim gokeiKin As Integer = 0
            Dim meisai As New System.Text.StringBuilder()
            If pKaime IsNot Nothing Then
                zenbu = UBound(pKaime)
                For i As Integer = 1 To UBound(pKaime)
                    If pKaime(i).konyuKin > 0 Then
                        katteru += 1
                        gokeiKin += pKaime(i).konyuKin
                        If katteru <= 10 Then
                            meisai.Append(" ").Append(LgShikiMei(pKaime(i).kachishiki)).Append(" ").Append(If(pKaime(i).kaime, "")) _
                                .Append("/").Append(pKaime(i).konyuKin.ToString("#,0")).Append("円")
                        End If
                    End If
                Next
            End If
            _LgKaimeSu = katteru
            _LgKaimeKin = gokeiKin
            z.Append(" 買目").Append(katteru).Append("点 合計").Append(gokeiKin.ToString("#,0")).Append("円")

            If zenbu - katteru > 0 Then
                z.Append("（0円の").Append(zenbu - katteru).Append("点は除く）")
            End If

            z.Append(" ").Append(meisai.ToString().Trim())
            If katteru > 10 Then
                z.Append(" …ほか").Append(katteru - 10).Append("点")
            End If
            Return z.ToString()
        Catch
            Return pKaijyoNo & " " & pRaceNo & "R"
        End Try
    End Function

    ''' <summary>
    ''' Counts bets whose tohyoFlg is 1 and their total, and records 成功 when the count equals the
    ''' positive count from the opening summary, else 一部成功, such as 成功 買えた3/3点 4,500円.
    ''' </summary>
    Private Sub LgTohyoSeiko(pKaime As KaimeCom.KaimeStruct())
        Try
            Dim katteru As Integer = 0
            Dim gokeiKin As Integer = 0
            For i As Integer = 1 To UBound(pKaime)
                If pKaime(i).tohyoFlg = 1 Then
                    katteru += 1
                    gokeiKin += pKaime(i).konyuKin
                End If
            Next
            Dim l As String = If(katteru = _LgKaimeSu, "成功", "一部成功") & " 買えた" & katteru.ToString() & "/" & _LgKaimeSu.ToString() & "点 " & gokeiKin.ToString("#,0") & "円"
            LgKekka(l)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Logs every balance figure in one result line, with thousands separators.
    ''' </summary>
    Private Sub LgZandaka(pZ As ZandakaInfoStruct)
        Try
            LgKekka("成功 購入可能" & pZ.konyuKanoKin.ToString("#,0") & "円(" & pZ.konyuKanoBetSu.ToString() & "ベット) 本日購入" & pZ.konyuKin.ToString("#,0") & "円 本日払戻" & pZ.haraimodoshi.ToString("#,0") & "円 現在限度" & pZ.konyuGendoKin.ToString("#,0") & "円 初期限度" & pZ.shokiKonyuGendo.ToString("#,0") & "円")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a step name in the table for the current operation kind; unknown kinds, numbers
    ''' outside the table and errors all give an empty name.
    ''' </summary>
    Private Function LgTejunMei(pNo As Integer) As String
        Try
            Dim tejunMei As String()
            Select Case _LgShurui
                Case "投票"
                    tejunMei = LG_TEJUN_TOHYO
                Case "入金"
                    tejunMei = LG_TEJUN_NYUKIN
                Case "精算"
                    tejunMei = LG_TEJUN_SEISAN
                Case "照会"
                    tejunMei = LG_TEJUN_ZANDAKA
                Case Else
                    Return ""
            End Select
            ' Index 0 holds an empty string, so step 0 prints no name.
            If pNo >= 0 AndAlso pNo < tejunMei.Length Then Return tejunMei(pNo)
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Turns a venue string into name plus two-digit code, so "5" gives the fifth entry followed by
    ''' (05); a number outside 1 to 24, such as "30", gives 場30 with the original text.
    ''' </summary>
    Private Function LgBaMei(pKaijyoNo As String) As String
        Try
            Dim kaijyoNo As Integer = CInt(Val(pKaijyoNo))
            If kaijyoNo >= 1 AndAlso kaijyoNo < LG_BA_MEI.Length Then
                Return LG_BA_MEI(kaijyoNo) & "(" & kaijyoNo.ToString("00") & ")"
            End If
        Catch
        End Try
        Return "場" & pKaijyoNo
    End Function

    ''' <summary>
    ''' Bet type name from the 1-based table, so 6 gives 3連単; anything else, such as 9, gives 式9.
    ''' </summary>
    Private Function LgShikiMei(pShiki As Integer) As String
        If pShiki >= 1 AndAlso pShiki < LG_SHIKI_MEI.Length Then Return LG_SHIKI_MEI(pShiki)
        Return "式" & pShiki.ToString()
    End Function

    ''' <summary>
    ''' Seconds elapsed since pKara with one decimal and 秒, such as 2.5秒; an error gives an empty
    ''' string.
    ''' </summary>
    Private Function LgByo(pKara As DateTime) As String
        Try
            Return (Now - pKara).TotalSeconds.ToString("0.0") & "秒"
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Classifies a failure for LgShippai: SKIP: or STOP: plus the short message for the two custom
    ''' types, the type name for any other exception, and ? for Nothing.
    ''' </summary>
    Private Function LgShubetsu(pEx As Exception) As String
        Try
            If TypeOf pEx Is BoatRaceBetSkipException Then Return "SKIP:" & CType(pEx, BoatRaceBetSkipException).ShortMessage()
            If TypeOf pEx Is BoatRaceBetStopException Then Return "STOP:" & CType(pEx, BoatRaceBetStopException).ShortMessage()
            If pEx IsNot Nothing Then Return pEx.GetType().Name
        Catch
        End Try
        Return "?"
    End Function

    ''' <summary>
    ''' Keeps only the text before the first line break, then cuts it to 100 characters; custom
    ''' exceptions give the message alone, others are prefixed with the type name, such as
    ''' WebDriverTimeoutException:…. A message that starts with a line break (p = 0) is kept whole
    ''' and made single-line by LgMijikaku instead.
    ''' </summary>
    Private Function LgRiyu(pEx As Exception) As String
        Try
            If pEx Is Nothing Then Return ""
            Dim m As String = If(pEx.Message, "")
            ' Seleniumの長々しいメッセージの先頭の一文ほどにする
            Dim p As Integer = m.IndexOfAny(New Char() {ChrW(13), ChrW(10)})
            If p > 0 Then m = m.Substring(0, p)
            If TypeOf pEx Is BoatRaceBetSkipException OrElse TypeOf pEx Is BoatRaceBetStopException Then
                Return LgMijikaku(m, 100)
            End If
            Return pEx.GetType().Name & ":" & LgMijikaku(m, 100)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Makes text single-line and bounded: runs of CR, LF and tab become one space, runs of spaces
    ''' collapse, the ends are trimmed, and text longer than pMax is cut with … appended, so the
    ''' result can be pMax + 1 characters long. Nothing gives an empty string.
    ''' </summary>
    Private Function LgMijikaku(s As String, pMax As Integer) As String
        Try
            If s Is Nothing Then Return ""
            Dim x As String = System.Text.RegularExpressions.Regex.Replace(s, "[\r\n\t]+", " ")
            x = System.Text.RegularExpressions.Regex.Replace(x, " {2,}", " ").Trim()
            If x.Length > pMax Then x = x.Substring(0, pMax) & "…"
            Return x
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Masks text in three passes: each listed credential, then any run of eight or more digits,
    ''' then any value after a keyword and a colon or equals sign, up to a space or punctuation. So
    ''' 暗証番号：1234 becomes 暗証番号：****, and a 10-digit number anywhere becomes ****.
    ''' </summary>
    Private Function LgKakusu(s As String) As String
        Try
            If s Is Nothing Then Return ""
            Dim x As String = s
            For Each atai As String In _LgKakusuAtai
                If atai <> "" Then x = x.Replace(atai, "****")
            Next
            '  8桁以上の連続（暗証番号 等）
            x = System.Text.RegularExpressions.Regex.Replace(x, "\d{8,}", "****")
            '  「加入者番号…：1234」のようにまわりにキーワードがある場合
            x = System.Text.RegularExpressions.Regex.Replace(x, "(加入者番号|暗証番号|パスワード|P-?ARS|password|passwd|pass|pin)(\s*[:：=＝]\s*)[^\s,、。;&]+", "$1$2****", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return x
        Catch
            ' If masking fails, a fixed notice is written in place of the line, so the unmasked
            ' text is not logged.
            Return "（ログの文を伏せられなかったので出しません）"
        End Try
    End Function

#End Region

End Class
