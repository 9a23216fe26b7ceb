' Shows BOATCAST live and replay video inside WebView2 frames, each either a separate window or a
' panel embedded in a parent form, and opens the system browser instead whenever a frame cannot be
' built or shown. The public open methods all go through Hiraku, which checks the input, builds a
' key and reuses any live frame under that key through the shared _Forms table. A new frame
' creates its controls in the constructor and loads the player only once shown, in EizoShow.
' EizoShow awaits the single shared environment from EnvGet, and EnvGet first runs LoaderJunbi so
' the loader DLL path is set before any environment exists.
Option Strict On
Imports Microsoft.Web.WebView2.Core

''' <summary>
''' BOATCAST（front.player.boatrace-cdn.jp の場内映像プレイヤー）を WebView2 で
''' 表示する映像の画面。
''' 表示したい映像の数だけ枠を開く運用を前提にする。
''' 枠の一意キーは 映像種別＋開催日＋場コード＋レース番号
''' （埋め込み時は＋親フォームの Handle）で決まり、連打しても同じ映像なら枠を重ねず一つに留める。
''' 右上に「音あり」「読み直し」と「ブラウザで開く」「最前面」を備える（軽量ヘッダー）。
''' WebView2 が使えない環境や起動に失敗した場合はブラウザ起動へフォールバックする。
''' </summary>
Public Class BoatCastForm
    Inherits Form

    ' ===== プレイヤーの場コード／名称（1始まり。0 は未使用） =====
    Private Shared ReadOnly STADIUM_CODE As String() = {"",
        "01kiryu", "02toda", "03edogawa", "04heiwajima", "05tamagawa",
        "06hamanako", "07gamagori", "08tokoname", "09tsu", "10mikuni",
        "11biwako", "12suminoe", "13amagasaki", "14naruto", "15marugame",
        "16kojima", "17miyajima", "18tokuyama", "19shimonoseki", "20wakamatsu",
        "21ashiya", "22fukuoka", "23karatsu", "24omura"}

    ''' <summary>場名称（1始まり。0 は未使用）</summary>
    Private Shared ReadOnly BA_NAME As String() = {"",
        "桐生", "戸田", "江戸川", "平和島", "多摩川",
        "浜名湖", "蒲郡", "常滑", "津", "三国",
        "びわこ", "住之江", "尼崎", "鳴門", "丸亀",
        "児島", "宮島", "徳山", "下関", "若松",
        "芦屋", "福岡", "唐津", "大村"}

    Private Const PLAYER As String = "https://front.player.boatrace-cdn.jp/player"

    ' ===== WebView2 ローダー（ビルドで本体フォルダに同梱。保険として展開） =====
    Private Const LOADER_RES As String = "BoatRaceCom.WebView2Loader.dll"
    ''' <summary>
    ''' Part of the extraction folder name together with the bitness, so loaders for different
    ''' versions or bitness never share a file.
    ''' </summary>
    Private Const LOADER_VER As String = "1.0.4258.31"
    ''' <summary>
    ''' Set before any work is done, so LoaderJunbi runs at most once per process even when it fails
    ''' or returns early.
    ''' </summary>
    Private Shared _LoaderJunbi As Boolean = False

    ''' <summary>
    ''' Open frames by key; Hiraku adds each new frame before showing it, and the frame's FormClosed
    ''' handler removes it.
    ''' </summary>
    Private Shared ReadOnly _Forms As New Dictionary(Of String, BoatCastForm)

    ' ===== WebView2 環境の共有 =====
    ' 環境は全ての枠で一つを共有する（_EnvTask）
    Private Const ENV_ARGS As String =
        "--autoplay-policy=no-user-gesture-required" &
        " --disable-features=CalculateNativeWinOcclusion" &
        " --disable-backgrounding-occluded-windows" &
        " --disable-background-timer-throttling" &
        " --disable-renderer-backgrounding" &
        " --disable-background-media-suspend"

    ''' <summary>
    ''' Cached environment task shared by every frame; EizoShow sets it back to Nothing after a
    ''' failure so the next frame creates it again.
    ''' </summary>
    Private Shared _EnvTask As Threading.Tasks.Task(Of CoreWebView2Environment)

    ''' <summary>WebView2 環境（CoreWebView2Environment）を取得する（全ての枠で共有）</summary>
    Private Shared Function EnvGet() As Threading.Tasks.Task(Of CoreWebView2Environment)
        ' The first caller starts creation and later callers await the same task, so all frames
        ' share one browser process and user data folder.
        If _EnvTask Is Nothing Then
            LoaderJunbi()
            Dim pUserData As String = System.IO.Path.Combine(Environment.GetFolderPath(
                Environment.SpecialFolder.LocalApplicationData), AppName(), "WebView2")
            Dim pOpt As New CoreWebView2EnvironmentOptions(ENV_ARGS)
            _EnvTask = CoreWebView2Environment.CreateAsync(Nothing, pUserData, pOpt)
        End If

        Return _EnvTask
    End Function

    ''' <summary>
    ''' Unlike EnvGet, this builds a new environment on every call and never touches _EnvTask, but
    ''' it uses the same user data folder and browser arguments.
    ''' </summary>
    Friend Shared Function FetchEnvGet() As Threading.Tasks.Task(Of CoreWebView2Environment)
        LoaderJunbi()
        Dim pUserData = System.IO.Path.Combine(Environment.GetFolderPath(
            Environment.SpecialFolder.LocalApplicationData), AppName(), "WebView2")
        Dim pOpt = New CoreWebView2EnvironmentOptions(ENV_ARGS,
                                                   Nothing,
                                                   Nothing,
                                                   False,
                                                   Nothing)
        Return CoreWebView2Environment.CreateAsync(Nothing, pUserData, pOpt)
    End Function


    ''' <summary>
    ''' Runs once per second in the page. It counts how many seconds in a row the player's error
    ''' overlay is visible and reloads when that count reaches min(5 + n*10, 60), where n is the
    ''' retry count kept in sessionStorage, which survives the reload. For example, the first wait
    ''' is 5 s, the second 15 s, and from n = 6 on (65) it is capped at 60 s. The counter is cleared
    ''' once the video plays and currentTime moves between two ticks; lastT starts at -1 so the
    ''' first tick never clears it.
    ''' </summary>
    Private Const AUTO_RELOAD_SCRIPT As String =
        "(function(){var KEY='live_retry',errSec=0,lastT=-1;" &
        "function retry(){var n=0;try{n=parseInt(sessionStorage.getItem(KEY)||'0',10);}catch(e){}return n;}" &
        "setInterval(function(){" &
        "var v=document.querySelector('video');" &
        "if(v&&!v.paused&&v.currentTime!==lastT&&lastT>=0){try{sessionStorage.removeItem(KEY);}catch(e){}}" &
        "if(v){lastT=v.currentTime;}" &
        "var el=document.querySelector('.error-wrap-on-player');" &
        "if(el&&getComputedStyle(el).display!=='none'){errSec++;}else{errSec=0;}" &
        "var n=retry();var wait=Math.min(5+n*10,60);" &
        "if(errSec>=wait){try{sessionStorage.setItem(KEY,String(n+1));}catch(e){}location.reload();}" &
        "},1000);})();"

    ' ===== 映像画面のインスタンス =====
    Private Enum Shurui As Integer
        ''' <summary>
        ''' Live frames use the key "L" plus the stadium code, while replay keys start with the
        ''' member name from ToString ("Tenji" or "Honban").
        ''' </summary>
        Live = 0     ' 実況中継（ライブ）
        Tenji = 1     ' 展示リプレイ
        Honban = 2    ' 本番リプレイ
    End Enum

    Private ReadOnly _Key As String
    Private ReadOnly _Shurui As Shurui
    Private ReadOnly _KaijyoNo As Integer
    Private ReadOnly _Kaisaibi As String
    Private ReadOnly _RaceNo As Integer

    Private ReadOnly _Web As Microsoft.Web.WebView2.WinForms.WebView2
    Private ReadOnly _Bar As Panel
    Private ReadOnly _BtnSound As Button
    Private ReadOnly _BtnReload As Button
    Private ReadOnly _BtnBrowser As Button
    Private ReadOnly _ChkTop As CheckBox
    ''' <summary>
    ''' Kept separately from the WebView so a choice made before the player is ready is applied in
    ''' EizoShow just before navigation.
    ''' </summary>
    Private _Muted As Boolean = False

    ' ===== アプリカラーと合わせた紺色・金色 =====
    Private Shared ReadOnly KON As Color = Color.FromArgb(18, 32, 64)
    Private Shared ReadOnly KON2 As Color = Color.FromArgb(36, 58, 104)
    Private Shared ReadOnly KIN As Color = Color.FromArgb(240, 196, 80)

    ''' <summary>実況中継の映像を開く（窓が一つ開いていればそれを前面に据える）</summary>
    Public Shared Sub LiveOpen(pOwner As IWin32Window, pKaijyoNo As String)
        ' Live needs no date or race, so empty strings are passed and Hiraku checks only the
        ' stadium.
        Hiraku(pOwner, Shurui.Live, "", pKaijyoNo, "", False)
    End Sub

    ''' <summary>リプレイの映像を開く（窓が一つ開いていればそれを前面に据える）</summary>
    Public Shared Sub ReplayOpen(pOwner As IWin32Window, pKaisaibi As String, pKaijyoNo As String, pRaceNo As String, pTenji As Boolean)
        Hiraku(pOwner, If(pTenji, Shurui.Tenji, Shurui.Honban), pKaisaibi, pKaijyoNo, pRaceNo, False)
    End Sub

    ''' <summary>実況中継の映像を「このフォームの上に」埋め込む（場画面のパネル代わり）</summary>
    Public Shared Sub LiveOpenNaka(pParent As Form, pKaijyoNo As String)
        Hiraku(pParent, Shurui.Live, "", pKaijyoNo, "", True)
    End Sub

    ''' <summary>リプレイの映像を「このフォームの上に」埋め込む（場画面のパネル代わり）</summary>
    Public Shared Sub ReplayOpenNaka(pParent As Form, pKaisaibi As String, pKaijyoNo As String, pRaceNo As String, pTenji As Boolean)
        Hiraku(pParent, If(pTenji, Shurui.Tenji, Shurui.Honban), pKaisaibi, pKaijyoNo, pRaceNo, True)
    End Sub

    ''' <summary> 映像の窓／パネルを開く。Webの映像が使えない場合はブラウザへ戻す。 </summary>
    Private Shared Sub Hiraku(pOwner As IWin32Window,
                              pShurui As Shurui,
                              pKaisaibi As String,
                              pKaijyoNo As String,
                              pRaceNo As String,
                              Optional pNaka As Boolean = False)
        ' A failed parse leaves 0, which the range check below treats as unknown and sends to the
        ' browser.
        Dim pNo As Integer = 0
        Dim pRace As Integer = 0
        Integer.TryParse((If(pKaijyoNo, "")).Trim(), pNo)
        ' A trailing R is dropped so both "12" and "12R" give 12.
        Integer.TryParse((If(pRaceNo, "")).Trim().TrimEnd("R"c, "r"c), pRace)
        ' Slashes and hyphens are removed, so a yyyy/mm/dd or yyyy-mm-dd date becomes the 8-digit
        ' form that the checks, keys and URLs expect.
        Dim pYmd As String = (If(pKaisaibi, "")).Replace("/", "").Replace("-", "").Trim()

        Try
            Dim pFrm As BoatCastForm = Nothing

            ' 場コードがわからないときは、すぐブラウザを立ち上げる
            ' 開催日とかレースが判らないときは再生でも、ブラウザを立ち上げる
            If pNo < 1 OrElse pNo >= STADIUM_CODE.Length OrElse
                (pShurui <> Shurui.Live AndAlso (pYmd.Length <> 8 OrElse pRace < 1 OrElse pRace > 12)) Then
                ' Live needs only a stadium from 1 to 24; a replay also needs an 8-character date
                ' and a race from 1 to 12. Otherwise the browser is opened with whatever parts are
                ' known.
                BrowserOpen(pShurui, pYmd, pNo, pRace)
                Return
            End If

            ' 同じ映像の窓は重ねず一つに留める。
            ' 埋め込む場合はキーに親フォームの Handle を入れ、親ごとに一つに留める
            Dim pOwnerForm = TryCast(pOwner, Form)
            ' Embedding needs a living Form as parent; anything else falls back to a separate
            ' window.
            If pNaka AndAlso (pOwnerForm Is Nothing OrElse pOwnerForm.IsDisposed) Then pNaka = False

            ' For example, live at stadium 4 gives "L04", and a main-race replay at stadium 12,
            ' race 7 gives "Honban" + date + "1207".
            Dim pKey As String =
                If(pShurui = Shurui.Live, "L" & pNo.ToString("00"),
                   pShurui.ToString & pYmd & pNo.ToString("00") & pRace.ToString("00"))
            ' Adding the handle lets each parent form hold its own embedded copy of the same
            ' video.
            If pNaka Then pKey &= "@" & pOwnerForm.Handle.ToString()
            ' A disposed frame still in the table is not reused; the new one below replaces its
            ' entry.
            If _Forms.TryGetValue(pKey, pFrm) AndAlso Not pFrm.IsDisposed Then
                If pFrm.WindowState = FormWindowState.Minimized Then pFrm.WindowState = FormWindowState.Normal
                If pNaka Then pFrm.BringToFront()
                pFrm.Activate()
                Return
            End If

            ' The frame is registered before Show, so a second click that arrives while it opens
            ' finds it instead of creating a duplicate.
            pFrm = New BoatCastForm(pKey, pShurui, pYmd, pNo, pRace, pOwnerForm)
            _Forms(pKey) = pFrm

            If pNaka Then
                ' 窓ではなく、もとの窓の上に埋め込む（タスクバーにも出さない）
                pFrm.TopLevel = False
                pFrm.ShowInTaskbar = False
                ' Always-on-top has no meaning for a child panel, so the checkbox is hidden.
                pFrm._ChkTop.Visible = False
                pOwnerForm.Controls.Add(pFrm)
                Dim pClient = pOwnerForm.ClientSize
                ' 窓としての大きさを保てるときは保つ。無理な大きさは親の大きさに合わせて小さくする
                Dim pWid As Integer = Math.Min(pFrm.Width, Math.Max(400, pClient.Width - 20))
                Dim pHei As Integer = Math.Min(pFrm.Height, Math.Max(300, pClient.Height - 20))
                pFrm.Size = New Size(pWid, pHei)
                ' 置き場は右下の縁
                pFrm.Location = New Point(Math.Max(0, pClient.Width - pWid - 20), Math.Max(0, pClient.Height - pHei - 20))
                ' 入ったとき、見出し帯をクリックしたときに前面へ出す
                AddHandler pFrm.Enter, Sub(s As Object, e As EventArgs) pFrm.BringToFront()
                AddHandler pFrm._Bar.MouseDown, Sub(s As Object, e As MouseEventArgs) pFrm.BringToFront()
                pFrm.Show()
                pFrm.BringToFront()
            Else
                pFrm.Show()
            End If

        Catch ex As Exception
            ' Any failure while building or showing the frame ends in the browser with the same
            ' parameters.
            MessageBox.Show("映像の窓を開けませんでした。ブラウザで開きます。" & vbCrLf & vbCrLf & ex.Message,
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            BrowserOpen(pShurui, pYmd, pNo, pRace)
        End Try
    End Sub

    ''' <summary>ブラウザで開く（WebView2 が使えない場合の保険）</summary>
    Private Shared Sub BrowserOpen(pShurui As Shurui, pYmd As String, pNo As Integer, pRaceNo As Integer)
        Dim pUrl As String

        If pShurui = Shurui.Live Then

            ' Used when the stadium is out of range; otherwise the live player URL for that
            ' stadium is opened directly.
            pUrl = "https://race.boatcast.jp/"
            If pNo >= 1 AndAlso pNo < STADIUM_CODE.Length Then pUrl = PlayerUrl(Shurui.Live, "", pNo, 0)

        Else
            pUrl = "https://race.boatcast.jp/replay"
            Dim pList As New List(Of String)
            ' Only the parts that are known become query parameters, so a replay with nothing
            ' valid opens the bare replay page.
            If pNo >= 1 Then pList.Add("jo=" & pNo.ToString("00"))
            If pYmd.Length = 8 Then pList.Add("ymd=" & pYmd)
            If pRaceNo >= 1 Then pList.Add("race=" & pRaceNo.ToString())
            If pShurui = Shurui.Tenji Then pList.Add("md=T")
            If pList.Count > 0 Then pUrl &= "?" & String.Join("&", pList)
        End If

        Try
            ' UseShellExecute lets the OS open the URL in the default browser; without it, .NET
            ' Core and later try to run the URL as a program.
            Process.Start(New ProcessStartInfo(pUrl) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show("ブラウザを開けませんでした。" & vbCrLf & pUrl,
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub


    ''' <summary>映像プレイヤーの URL（raceDate は開催日）を組む</summary>
    Private Shared Function PlayerUrl(pShurui As Shurui, pYmd As String, pNo As Integer, pRaceNo As Integer) As String
        ' STADIUM_CODE is indexed directly, so callers must pass a stadium from 1 to 24; the date
        ' and race are ignored for live.
        If pShurui = Shurui.Live Then
            Return PLAYER & "/live?service=boatcast&stadium=" & STADIUM_CODE(pNo) &
                "&sourceType=mix&dvr=1&audioMode=0&autoplay=1&volume=50&bitrate=low"
        End If

        ' Tenji requests the exhibition replay and Honban the race replay for the given 8-digit
        ' date and race number.
        Return PLAYER & "/vod?service=boatcast&stadium=" & STADIUM_CODE(pNo) &
            "&raceType=" & If(pShurui = Shurui.Tenji, "exhibition", "race") &
            "&raceDate=" & pYmd & "&raceNumber=" & pRaceNo.ToString() &
            "&autoplay=1&volume=50&bitrate=low"
    End Function


    ''' <summary>WebView2 ローダー（32bit／64bit 差し替えの dll）の置き場所を決める</summary>
    Private Shared Sub LoaderJunbi()
        If _LoaderJunbi Then Return
        _LoaderJunbi = True

        Try
            ' When the loader sits next to the executable, the default search finds it and no
            ' folder needs to be set.
            If System.IO.File.Exists(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
                                                            "WebView2Loader.dll")) Then Return   ' 同梱済み（通常ケース）

            ' A per-user folder named after the version and process bitness, so x86 and x64 copies
            ' never overwrite each other.
            Dim pDir As String = System.IO.Path.Combine(Environment.GetFolderPath(
                Environment.SpecialFolder.LocalApplicationData), "BoatRaceCom", "WebView2Loader",
                LOADER_VER & If(IntPtr.Size = 8, "_x64", "_x86"))
            Dim pDll As String = System.IO.Path.Combine(pDir, "WebView2Loader.dll")

            If Not System.IO.File.Exists(pDll) Then
                ' 埋め込みリソースから展開するのは x86 のときだけ。x64 はビルドで同梱される前提
                If IntPtr.Size = 8 Then Return
                Using pS = GetType(BoatCastForm).Assembly.GetManifestResourceStream(LOADER_RES)
                    If pS Is Nothing Then Return
                    System.IO.Directory.CreateDirectory(pDir)
                    ' The file is written under a unique temporary name and then moved into place,
                    ' so no half-written DLL ever sits at the final path.
                    Dim pTmp As String = pDll & "." & Guid.NewGuid().ToString("N") & ".tmp"
                    Using pD As New System.IO.FileStream(pTmp, System.IO.FileMode.CreateNew)
                        pS.CopyTo(pD)
                    End Using

                    Try
                        ' If the move fails, for example because another process placed the file
                        ' first, the temporary copy is deleted and the existing file is used.
                        System.IO.File.Move(pTmp, pDll)
                    Catch
                        System.IO.File.Delete(pTmp)
                    End Try
                End Using
            End If

            ' Runs inside the once-only LoaderJunbi, which EnvGet calls before creating the
            ' environment, so the loader is taken from this folder.
            CoreWebView2Environment.SetLoaderDllFolderPath(pDir)
        Catch
            '無視
        End Try
    End Sub

    ''' <summary>
    ''' Name of the user data folder under LocalApplicationData, falling back to a fixed name when
    ''' there is no entry assembly.
    ''' </summary>
    Private Shared Function AppName() As String
        Try
            Dim pAsm = Reflection.Assembly.GetEntryAssembly()
            If pAsm IsNot Nothing Then Return pAsm.GetName().Name
        Catch
            '無視
        End Try
        Return "BoatRaceCom"
    End Function

    ' ===== 生成 =====
    Private Sub New(pKey As String, pShurui As Shurui, pYmd As String, pNo As Integer, pRaceNo As Integer, pOwner As Form)
        _Key = pKey
        _Shurui = pShurui
        _Kaisaibi = pYmd
        _KaijyoNo = pNo
        _RaceNo = pRaceNo

        ' The title also appears in the taskbar, so each open frame shows which stadium and race
        ' it holds.
        Text = Midashi() & "　［" & Application.ProductName & "］"
        Try
            ' The owner form's icon is used when there is one; otherwise the icon is taken from
            ' the executable.
            Icon = If(pOwner IsNot Nothing AndAlso pOwner.Icon IsNot Nothing,
                      pOwner.Icon,
                      Icon.ExtractAssociatedIcon(Application.ExecutablePath))
        Catch
            '無視
        End Try
        StartPosition = FormStartPosition.WindowsDefaultLocation
        BackColor = Color.Black
        ClientSize = New Size(800, 490)
        MinimumSize = New Size(400, 300)
        Font = New Font("Meiryo UI", 9.0!, FontStyle.Regular)

        ' ===== 見出し帯 =====
        _Bar = New DoubleBufferPanel() With {.Dock = DockStyle.Top, .Height = 40}
        AddHandler _Bar.Paint, AddressOf Bar_Paint

        _BtnSound = BarButton("音あり", 96)
        ' Both captions trigger the same Reload; for a replay, reloading the page starts the video
        ' from the beginning.
        _BtnReload = BarButton(If(pShurui = Shurui.Live, "読み直し", "最初から"), 84)
        _BtnBrowser = BarButton("ブラウザで開く", 116)

        _ChkTop = New CheckBox() With {
            .Text = "最前面", .AutoSize = True,
            .ForeColor = Color.White, .BackColor = Color.Transparent,
            .Font = New Font("Meiryo UI", 9.0!, FontStyle.Bold),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }

        AddHandler _BtnSound.Click, Sub(s As Object, e As EventArgs) SoundSet(Not _Muted)
        AddHandler _BtnReload.Click, Sub(s As Object, e As EventArgs)
                                         Try
                                             ' Does nothing until EizoShow has created the
                                             ' CoreWebView2.
                                             If _Web.CoreWebView2 IsNot Nothing Then _Web.CoreWebView2.Reload()
                                         Catch ex As Exception
                                             '無視
                                         End Try
                                     End Sub
        ' Opens the same video outside the app without closing this frame.
        AddHandler _BtnBrowser.Click, Sub(s As Object, e As EventArgs) BrowserOpen(_Shurui, _Kaisaibi, _KaijyoNo, _RaceNo)
        AddHandler _ChkTop.CheckedChanged, Sub(s As Object, e As EventArgs) TopMost = _ChkTop.Checked

        _Bar.Controls.AddRange(New Control() {_BtnSound, _BtnReload, _BtnBrowser, _ChkTop})
        ' Keeps the right-aligned controls in place whenever the bar width changes.
        AddHandler _Bar.Resize, Sub(s As Object, e As EventArgs) BarLayout()

        ' ===== 映像 =====
        _Web = New Microsoft.Web.WebView2.WinForms.WebView2() With {
            .Dock = DockStyle.Fill,
            .DefaultBackgroundColor = Color.Black
        }

        ' Docking is processed from the top of the z-order down. Bringing the WebView to the front
        ' makes it dock last, so it fills the space left below the 40 px bar instead of sitting
        ' under it.
        Controls.Add(_Web)
        Controls.Add(_Bar)
        _Web.BringToFront()
        BarLayout()

        ' The WebView is set up only after the frame is shown, so the control already has a window
        ' handle.
        AddHandler Shown, Sub(s As Object, e As EventArgs) EizoShow()
        AddHandler FormClosed, Sub()
                                   ' Removing the key lets the next open request create a new
                                   ' frame instead of finding this closed one.
                                   _Forms.Remove(_Key)
                                   Try
                                       _Web.Dispose()
                                   Catch ex As Exception
                                       '無視
                                   End Try
                               End Sub
    End Sub

    ''' <summary>見出し（場名と種別。リプレイはレース番号と開催日も）</summary>
    Private Function Midashi() As String
        ' An out-of-range stadium gives an empty name rather than an index error.
        Dim pBA As String = If(_KaijyoNo >= 1 AndAlso _KaijyoNo < BA_NAME.Length, BA_NAME(_KaijyoNo), "")
        If _Shurui = Shurui.Live Then Return pBA & "　実況中継"
        Dim pMid As String = pBA & "　" & _RaceNo & "R　" & If(_Shurui = Shurui.Tenji, "展示リプレイ", "本番リプレイ")
        ' An 8-digit yyyymmdd date is shown as "(mm/dd)", taken from characters 4-5 and 6-7.
        If _Kaisaibi.Length = 8 Then pMid &= "（" & _Kaisaibi.Substring(4, 2) & "/" & _Kaisaibi.Substring(6, 2) & "）"
        Return pMid
    End Function

    Private Function BarButton(pText As String, pWidth As Integer) As Button
        Dim pBtn As New Button() With {
            .Text = pText, .Width = pWidth, .Height = 28,
            .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .BackColor = KON2,
            .Font = New Font("Meiryo UI", 9.0!, FontStyle.Bold),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
            .Cursor = Cursors.Hand, .TabStop = False
        }

        pBtn.FlatAppearance.BorderColor = Color.FromArgb(90, 110, 150)
        pBtn.FlatAppearance.MouseOverBackColor = Color.FromArgb(56, 84, 140)
        Return pBtn
    End Function

    ''' <summary>見出し帯の右端のコントロールを右から並べ直す</summary>
    Private Sub BarLayout()
        ' Places controls from the right edge: first the checkbox 10 px in, then the browser,
        ' reload and sound buttons leftward with 6 px gaps.
        Dim pRight As Integer = _Bar.ClientSize.Width - 10
        ' The checkbox is centred in the bar height minus 4 px, keeping it above the gold
        ' underline.
        _ChkTop.Location = New Point(pRight - _ChkTop.Width, (_Bar.Height - 4 - _ChkTop.Height) \ 2)

        pRight = _ChkTop.Left - 10
        For Each pBtn In New Button() {_BtnBrowser, _BtnReload, _BtnSound}
            pRight -= pBtn.Width
            pBtn.Location = New Point(pRight, 5)
            pRight -= 6
        Next
        ' The title in Bar_Paint is clipped at the sound button, so the bar is repainted after the
        ' buttons move.
        _Bar.Invalidate()
    End Sub


    ''' <summary>見出し帯の描画（紺色の地に金の下線。左に LIVE または 展示／本番 のバッジ）</summary>
    Private Sub Bar_Paint(sender As Object, e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim rc As Rectangle = _Bar.ClientRectangle

        ' A horizontal gradient from the lighter navy to the darker one, with a 3 px gold line
        ' along the bottom.
        Using br As New Drawing2D.LinearGradientBrush(rc, KON2, KON, Drawing2D.LinearGradientMode.Horizontal)
            g.FillRectangle(br, rc)
        End Using

        Using br As New SolidBrush(KIN)
            g.FillRectangle(br, New Rectangle(0, rc.Bottom - 3, rc.Width, 3))
        End Using

        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim pLive As Boolean = _Shurui = Shurui.Live
        Dim pBadge As New Rectangle(10, 9, 46, 20)

        Using pPath As New Drawing2D.GraphicsPath()
            ' Four 10 px arcs joined at the corners form a rounded rectangle with a 5 px radius.
            pPath.AddArc(pBadge.Left, pBadge.Top, 10, 10, 180, 90)
            pPath.AddArc(pBadge.Right - 10, pBadge.Top, 10, 10, 270, 90)
            pPath.AddArc(pBadge.Right - 10, pBadge.Bottom - 10, 10, 10, 0, 90)
            pPath.AddArc(pBadge.Left, pBadge.Bottom - 10, 10, 10, 90, 90)
            pPath.CloseFigure()
            ' The live badge is red with a white dot and the word LIVE; the replay badge is gold
            ' with navy text.
            Using br As New SolidBrush(If(pLive, Color.FromArgb(220, 30, 40), KIN))
                g.FillPath(br, pPath)
            End Using
        End Using

        If pLive Then
            Using br As New SolidBrush(Color.White)
                g.FillEllipse(br, pBadge.Left + 6, pBadge.Top + 7, 6, 6)
            End Using
            Using f As New Font("Arial", 8.25!, FontStyle.Bold)
                TextRenderer.DrawText(g, "LIVE", f,
                    New Rectangle(pBadge.Left + 12, pBadge.Top, pBadge.Width - 12, pBadge.Height),
                    Color.White, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            End Using
        Else
            Using f As New Font("Meiryo UI", 8.25!, FontStyle.Bold)
                TextRenderer.DrawText(g, If(_Shurui = Shurui.Tenji, "展示", "本番"), f, pBadge, KON,
                    TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            End Using
        End If

        ' 見出しはボタンの左まで
        Dim pMax As Integer = Math.Max(100, _BtnSound.Left - pBadge.Right - 20)
        Using f As New Font("Meiryo UI", 11.25!, FontStyle.Bold)
            TextRenderer.DrawText(g, Midashi(), f,
                New Rectangle(pBadge.Right + 10, 0, pMax, rc.Height - 3),
                Color.White, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.SingleLine)
        End Using
    End Sub

    ''' <summary>音あり／消音（Mute は映像の音を止めるだけで、受信は続く）</summary>
    Private Sub SoundSet(pMute As Boolean)
        _Muted = pMute
        _BtnSound.Text = If(pMute, "消音中", "音あり")
        _BtnSound.BackColor = If(pMute, Color.FromArgb(110, 116, 128), KON2)

        Try
            ' Before the WebView is ready only the state and button change, and EizoShow applies
            ' _Muted once the player loads.
            If _Web.CoreWebView2 IsNot Nothing Then _Web.CoreWebView2.IsMuted = pMute
        Catch ex As Exception
            '無視
        End Try
    End Sub

    ''' <summary>ダブルバッファ帯</summary>
    Private Class DoubleBufferPanel
        Inherits Panel

        Public Sub New()
            DoubleBuffered = True
            ' ResizeRedraw repaints the whole bar on resize, so the gradient is redrawn across its
            ' new width.
            ResizeRedraw = True
        End Sub
    End Class

    ' ============================================================
    '  映像の表示
    ' ============================================================
    Private Async Sub EizoShow()
        Try
            ' The frame can close while an await is pending, so IsDisposed is checked after each
            ' await before touching the WebView.
            Dim pEnv As CoreWebView2Environment = Await EnvGet()
            If IsDisposed Then Return

            Await _Web.EnsureCoreWebView2Async(pEnv)
            If IsDisposed Then Return

            ' ライブはエラー表示が続いたら自動で読み直すスクリプトを入れてから開く
            If _Shurui = Shurui.Live Then
                ' The script is added before Navigate, so it runs in the first page and again in
                ' every reloaded page.
                Await _Web.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync(AUTO_RELOAD_SCRIPT)
            End If
            If IsDisposed Then Return

            _Web.CoreWebView2.IsMuted = _Muted
            ' Mute is set before navigation so autoplay starts at the chosen sound state.
            _Web.CoreWebView2.Navigate(PlayerUrl(_Shurui, _Kaisaibi, _KaijyoNo, _RaceNo))

        Catch ex As WebView2RuntimeNotFoundException
            ' WebView2 ランタイムが無ければ入手を案内し、今回はブラウザで開く
            _EnvTask = Nothing
            ' _EnvTask is reset so that a frame opened after installing the runtime tries again.
            ' A frame closed while the browser was starting has no owner left for the message.
            If IsDisposed Then Return
            ' Owned by this frame; the browser opens with the same parameters and the frame closes
            ' itself afterwards.
            MessageBox.Show(Me, "映像の表示には Microsoft Edge WebView2 ランタイムが必要です。" & vbCrLf &
                            "Microsoft のサイトからインストールしてください。" & vbCrLf & vbCrLf &
                            "今回はブラウザで開きます。",
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            BrowserOpen(_Shurui, _Kaisaibi, _KaijyoNo, _RaceNo)
            Close()

        Catch ex As Exception
            ' 環境の作成に失敗した場合も次回作り直せるよう Nothing に戻す
            _EnvTask = Nothing
            If IsDisposed Then Return
            ' Any other failure in environment creation, WebView setup or navigation also falls
            ' back to the browser and closes the frame.
            MessageBox.Show(Me, "映像を表示できませんでした。ブラウザで開きます。" & vbCrLf & vbCrLf & ex.Message,
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            BrowserOpen(_Shurui, _Kaisaibi, _KaijyoNo, _RaceNo)
            Close()
        End Try
    End Sub

End Class
