' Test form with one button per operation, each calling TohyoShori, NyukinShori, SeisanShori or
' ZandakaShori on BoatRaceBet, or GetFantechoAsync, with fixed sample arguments. Most handlers
' pass errors to Program.ExceptionProcess, which may mail them. The NyukinShori and SeisanShori
' handlers also show the error message to the user.
Imports Kcommon

Public Class TestMainForm
    Private Sub BtnTohyo_Click(sender As Object, e As EventArgs) Handles BtnTohyo.Click
        Try
            If MessageBox.Show(Me, "舟券を購入しますか？",
                               "TEST",
                               MessageBoxButtons.YesNo,
                               MessageBoxIcon.Question) <> DialogResult.Yes Then
                ' This Exit Sub is inside the Try, so the Finally still runs and re-enables the
                ' button even though it was never disabled.
                Exit Sub
            End If

            '投票マウスは無効にする
            BtnTohyo.Enabled = False

            '================================
            'パラメータ設定
            '================================
            'ログイン情報
            Dim logininfo As New BoatRaceBet.LoginInfoStruct

            ' The four login fields are left empty; the other handlers note that empty values are
            ' accepted when login details are read automatically.
            logininfo.kn = ""
            logininfo.an = ""
            logininfo.np = ""
            logininfo.tp = ""

            '開催場名称
            Dim jyo As String
            '取得日付(yyyymmdd)
            Dim strDate As String

            '解析パラメータ設定
            Dim kaimeList(20) As KaimeCom.KaimeStruct

            ' kaimeList(20) holds 21 elements; the loop fills 1 to 20 with identical entries and
            ' leaves index 0 at its default value.
            For i As Integer = 1 To 20
                With kaimeList(i)
                    .kachishiki = 6
                    .kaime = "1-2-3"
                    .konyuKin = 100
                End With
            Next

            jyo = "24"
            strDate = "12"

            'BoatRaceBet
            Dim test As New BoatRaceBet("1")

            test.TohyoShori("TEST", "TEST", jyo, strDate, kaimeList, logininfo, 0)
        Catch ex As Exception
            Program.ExceptionProcess(ex)
        Finally
            '無効にしていた投票マウスを有効にする
            BtnTohyo.Enabled = True
        End Try
    End Sub

    Private Sub BtnNyukin_Click(sender As Object, e As EventArgs) Handles BtnNyukin.Click
        'ログイン情報(加入者番号、オートログイン時に読み込む場合空でいい)
        Dim logininfo As New BoatRaceBet.LoginInfoStruct
        logininfo.kn = ""
        logininfo.an = ""
        logininfo.np = ""
        logininfo.tp = ""

        Try
            '1,000円を入金する
            Dim br As New BoatRaceBet("1")
            br.NyukinShori("TEST", "TEST", logininfo, Me, 1)
            ' This confirmation appears only if NyukinShori returns without throwing.
            MessageBox.Show("入金を受け付けました")
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            ' ExceptionProcess runs first, so the notification mail is attempted before the
            ' message box blocks the handler.
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub BtnSeisan_Click(sender As Object, e As EventArgs) Handles BtnSeisan.Click
        'ログイン情報(加入者番号、オートログイン時に読み込む場合空でいい)
        Dim logininfo As New BoatRaceBet.LoginInfoStruct
        logininfo.kn = ""
        logininfo.an = ""
        logininfo.np = ""
        logininfo.tp = ""

        Try
            '精算する(受け付けたことは SeisanShori が知らせる)
            Dim br As New BoatRaceBet("1")
            ' No confirmation is shown here; on success the handler ends silently.
            br.SeisanShori("TEST", "TEST", logininfo, Me)
        Catch ex As Exception
            Program.ExceptionProcess(ex)
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub BtnZandaka_Click(sender As Object, e As EventArgs) Handles BtnZandaka.Click
        '================================
        'パラメータ設定
        '================================
        'ログイン情報(加入者番号、オートログイン時に読み込む場合空でいい)
        Dim logininfo As New BoatRaceBet.LoginInfoStruct
        logininfo.kn = ""
        logininfo.an = ""
        logininfo.np = ""
        logininfo.tp = ""

        '================================
        'ロジック
        '================================
        'BoatRaceBet
        Dim br As New BoatRaceBet("1")
        Dim zandakaInfo As BoatRaceBet.ZandakaInfoStruct

        '残高状況を得る
        zandakaInfo = br.ZandakaShori("TEST", "TEST", logininfo, Me)

        ' Builds six label:value lines, one per balance field, separated by CRLF.
        Dim sb As New Text.StringBuilder("")
        sb.Append("ShokiKonyuGendo:" & zandakaInfo.shokiKonyuGendo.ToString())
        sb.Append(vbCrLf)
        sb.Append("KonyuKin:" & zandakaInfo.konyuKin.ToString())
        sb.Append(vbCrLf)
        sb.Append("Haraimodoshi:" & zandakaInfo.haraimodoshi.ToString())
        sb.Append(vbCrLf)
        sb.Append("KonyuGendoKin:" & zandakaInfo.konyuGendoKin.ToString())
        sb.Append(vbCrLf)
        sb.Append("KonyuKanoBetSu:" & zandakaInfo.konyuKanoBetSu.ToString())
        sb.Append(vbCrLf)
        sb.Append("KonyuKanoKin:" & zandakaInfo.konyuKanoKin.ToString())
        MessageBox.Show(sb.ToString)

    End Sub

    Private Async Sub BtnKibetsu_Click(sender As Object, e As EventArgs) Handles BtnKibetsu.Click
        '================================
        'パラメータ設定
        '================================
        '期別(YYMM、04:前期 10:後期)
        Dim kikan As String = "2504"

        '================================
        'ロジック
        '================================
        Try
            ' The button stays disabled across the Await so a second click cannot start an
            ' overlapping fetch; the Finally re-enables it whether the fetch succeeds or fails.
            BtnKibetsu.Enabled = False
            Dim fantecho As BoatRaceDataAccess.FantechoStruct()
            ' Using disposes the data-access object once the awaited call completes or throws.
            Using da As New BoatRaceDataAccess
                fantecho = Await da.GetFantechoAsync(kikan)
            End Using
            ' In a WinForms handler, execution resumes on the UI thread after the Await, so the
            ' message box and button can be used directly here.
            MessageBox.Show("Count:" & fantecho.Length.ToString())
        Catch ex As Exception
            Program.ExceptionProcess(ex)
        Finally
            BtnKibetsu.Enabled = True
        End Try
    End Sub
End Class
