' Stand-in for the betting site (https://ib.mbrace.or.jp): plain local pages with the ids, names and texts BoatRaceBet reads.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' One test account (加入者番号 12345678, 暗証番号 1234, 認証用パスワード abcd1234, 投票用パスワード 5678;
''' 10,000円 at the start). Bets take from its balance, deposits add, settlement pays all out.
''' Today venues 13 to 24 hold races, and at each the races 1 to 6 are closed, 7 to 12 on sale.
''' Listens on 127.0.0.1 (a free port) and prints its address on the first line.
''' </summary>
Module BetSite
    ''' <summary>
    ''' Only this one fixed account can log in, and its credentials are constants; the real site
    ''' checks each subscriber's own credentials.
    ''' </summary>
    Private Const KN As String = "12345678", AN As String = "1234", NP As String = "abcd1234", TP As String = "5678"
    Private ReadOnly KATI_MEI As String() = {"", "単勝", "複勝", "2連単", "2連複", "拡連複", "3連単", "3連複"}
    Private ReadOnly KATI_SU As Integer() = {0, 1, 1, 2, 2, 2, 3, 3}   '勝式ごとに選ぶ艇の数

    Private _Shoki As Integer = 10000   '初期購入限度金額
    Private _KonyuKin As Integer = 0    '本日購入金額
    ''' <summary>
    ''' Nothing in this stub ever adds to _Haraimodoshi, so it stays 0 and winning bets never raise
    ''' Gendo; on the real site, payouts on winning bets are credited back to the balance.
    ''' </summary>
    Private _Haraimodoshi As Integer = 0 '本日払戻金額
    Private _Nyukin As Integer = 0      '本日入金額
    Private _Seisan As Integer = 0      '本日精算額
    Private ReadOnly _Sessions As New HashSet(Of String)

    Private ReadOnly Property Gendo As Integer  '現在購入限度額
        Get
            Return _Shoki + _Nyukin - _KonyuKin + _Haraimodoshi - _Seisan
        End Get
    End Property

    Sub Main()
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port.ToString() & "/")
        listener.Start()
        Console.WriteLine("http://127.0.0.1:" & port.ToString())
        Console.Out.Flush()
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString())
                Try
                    Send(ctx, 500, Page("エラー", "<p class=""errorTxt"">" & H(ex.Message) & "</p>"))
                Catch
                End Try
            End Try
        Loop
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim path As String = ctx.Request.Url.AbsolutePath
        Dim q As Dictionary(Of String, String) = ReadForm(ctx)
        If path = "/" Then
            Send(ctx, 200, Page("ログイン",
                "<form method=""post"" action=""/login"" target=""ibvote"">" &
                "<p>加入者番号 <input name=""memberNo""></p><p>暗証番号 <input type=""password"" name=""pin""></p>" &
                "<p>認証用パスワード <input type=""password"" name=""authPassword""></p>" &
                "<button type=""submit"" id=""loginButton"">ログイン</button></form>"))
            Return
        End If
        If path = "/login" Then
            If F(q, "memberNo") = KN AndAlso F(q, "pin") = AN AndAlso F(q, "authPassword") = NP Then
                Dim sid As String = Guid.NewGuid().ToString("N")
                _Sessions.Add(sid)
                ctx.Response.AppendHeader("Set-Cookie", "sid=" & sid & "; Path=/")
                Redirect(ctx, "/menu")
            Else
                Send(ctx, 200, Page("ログイン", "<div id=""errorForm""><p class=""errorTxt"">加入者番号/暗証番号/認証用パスワードの入力に誤りがあります。</p></div><p><a href=""/"">戻る</a></p>"))
            End If
            Return
        End If
        Dim c As Cookie = ctx.Request.Cookies("sid")
        If c Is Nothing OrElse Not _Sessions.Contains(c.Value) Then
            If path = "/favicon.ico" Then Send(ctx, 404, "") Else Redirect(ctx, "/")
            Return
        End If

        Dim jyo As String = F(q, "jyo"), race As String = F(q, "race")
        Select Case path
            Case "/menu"
                Dim sb As New StringBuilder()
                sb.Append("<div id=""newsoverview""><p>Web投票のご案内（テスト用の投票サイトです）</p><button type=""button"" id=""newsoverviewdispCloseButton"" onclick=""document.getElementById('newsoverview').style.display='none'"">OK</button></div>")
                sb.Append("<p><a id=""gnavi01"" href=""/money"">入出金</a> | <a id=""gnavi02"" href=""/inquiry"">照会</a></p><h2>本日の開催場</h2><p>")
                For j As Integer = 1 To 24
                    Dim n As String = j.ToString("00")
                    sb.Append("<a id=""jyo" & n & """" & If(Kaisai(n), "", " class=""borderNone""") & " href=""/race?jyo=" & n & """>" & n & "場</a> ")
                Next
                Send(ctx, 200, Page("メニュー", sb.Append("</p>").ToString()))
            Case "/race"
                Dim sb As New StringBuilder("<h2>" & H(jyo) & "場 レース選択</h2><p>")
                For r As Integer = 1 To 12
                    Dim n As String = r.ToString("00")
                    sb.Append("<a id=""selRaceNo" & n & """" & If(Hanbai(jyo, n), "", " class=""end""") & " href=""/bet?jyo=" & H(jyo) & "&amp;race=" & n & """>" & r.ToString() & "R</a> ")
                Next
                Send(ctx, 200, Page("レース選択", sb.Append("</p>").ToString()))
            Case "/bet"
                If Not Hanbai(jyo, race) Then
                    Send(ctx, 200, Page("投票", "<p class=""errorTxt"">締切・欠場などの理由により、舟券の販売が行われていません。</p>"))
                Else
                    Send(ctx, 200, Page("投票", BetHtml(jyo, race)))
                End If
            Case "/entry"
                Dim bets = ParseBets(F(q, "bets"))
                If bets Is Nothing Then
                    Send(ctx, 200, Page("投票", "<p class=""errorTxt"">投票内容に誤りがあります。</p>"))
                    Return
                End If
                Send(ctx, 200, Page("投票", "<h2>" & H(jyo) & "場 " & Val(race).ToString() & "R 投票内容</h2>" & BetsTable(bets) &
                    "<form method=""post"" action=""/confirm"">" & Hidden(q, "jyo", "race", "bets") &
                    "<p>合計金額 <input name=""betAmount"">円</p><p>投票用パスワード <input type=""password"" name=""betPassword""></p>" &
                    "<button type=""submit"" id=""submitBet"">投票する</button></form>"))
            Case "/confirm"
                Dim bets = ParseBets(F(q, "bets"))
                Send(ctx, 200, Page("投票", "<div id=""voteHeadArea"">投票内容にお間違えがないかご確認ください</div>" &
                    If(bets Is Nothing, "", BetsTable(bets)) & "<p>合計金額 " & H(F(q, "betAmount")) & "円</p>" &
                    "<form method=""post"" action=""/vote"">" & Hidden(q, "jyo", "race", "bets", "betAmount", "betPassword") &
                    "<button type=""submit"" id=""ok"">OK</button></form>"))
            Case "/vote"
                Dim bets = ParseBets(F(q, "bets"))
                Dim head As String
                If bets Is Nothing Then
                    Send(ctx, 200, Page("投票", "<p class=""errorTxt"">投票内容に誤りがあります。</p>"))
                    Return
                End If
                If F(q, "betPassword") <> TP Then
                    Send(ctx, 200, Page("投票", "<p class=""errorTxt"">投票用パスワードに誤りがあります。</p>"))
                    Return
                End If
                Dim total As Integer = bets.Sum(Function(b) b.Item3)
                If Not Hanbai(jyo, race) Then
                    head = "締切・欠場などの理由により、投票を受け付けできませんでした。"
                ElseIf F(q, "betAmount") <> total.ToString() Then
                    head = "合計金額が投票内容の合計と一致しません。"
                ElseIf total > Gendo Then
                    head = "残高金額が不足しているため、投票を受け付けできませんでした。"
                Else
                    _KonyuKin += total
                    head = "ご投票ありがとうございました。"
                End If
                Send(ctx, 200, Page("投票", "<div id=""voteHeadArea"">" & head & "</div>" & BetsTable(bets)))
            Case "/money"
                Send(ctx, 200, Page("入出金", "<p><a id=""charge"" href=""/charge"">入金</a> | <a id=""account"" href=""/account"">精算</a></p>"))
            Case "/charge"
                Send(ctx, 200, Page("入金", "<form method=""post"" action=""/charge/confirm""><p>入金額 <input id=""chargeInstructAmt"" name=""amt"">,000円</p>" &
                    "<p>投票用パスワード <input type=""password"" id=""chargeBetPassword"" name=""pw""></p><button type=""submit"" id=""executeCharge"">入金する</button></form>"))
            Case "/charge/confirm"
                Send(ctx, 200, Page("入金", "<p>" & H(F(q, "amt")) & ",000円を入金します。</p><form method=""post"" action=""/charge/exec"">" &
                    Hidden(q, "amt", "pw") & "<button type=""submit"" id=""ok"">OK</button></form>"))
            Case "/charge/exec"
                Dim amt As Integer
                If F(q, "pw") <> TP Then
                    Send(ctx, 200, Page("入金", "<p class=""errorTxt"">投票用パスワードに誤りがあります。</p>"))
                ElseIf Not Integer.TryParse(F(q, "amt"), amt) OrElse amt < 1 OrElse amt > 1000 Then
                    Send(ctx, 200, Page("入金", "<p class=""errorTxt"">入金額は1～1,000（千円単位）で入力してください。</p>"))
                Else
                    _Nyukin += amt * 1000
                    Send(ctx, 200, Page("入金", "<div id=""payment"">入金指示を受け付けました。（" & (amt * 1000).ToString("#,0") & "円）</div>"))
                End If
            Case "/account"
                Send(ctx, 200, Page("精算", "<form method=""post"" action=""/account/confirm""><p>投票用パスワード <input type=""password"" id=""accountBetPassword"" name=""pw""></p>" &
                    "<button type=""submit"" id=""executeAccount"">精算する</button></form>"))
            Case "/account/confirm"
                Send(ctx, 200, Page("精算", "<p>" & Gendo.ToString("#,0") & "円を精算します。</p><form method=""post"" action=""/account/exec"">" &
                    Hidden(q, "pw") & "<button type=""submit"" id=""ok"">OK</button></form>"))
            Case "/account/exec"
                Dim amt As Integer = Gendo
                If F(q, "pw") <> TP Then
                    Send(ctx, 200, Page("精算", "<p class=""errorTxt"">投票用パスワードに誤りがあります。</p>"))
                ElseIf amt <= 0 Then
                    Send(ctx, 200, Page("精算", "<p class=""errorTxt"">精算できる残高がありません。</p>"))
                Else
                    _Seisan += amt
                    Send(ctx, 200, Page("精算", "<div id=""payment"">精算指示を受け付けました。（" & amt.ToString("#,0") & "円）</div>"))
                End If
            Case "/inquiry"
                Send(ctx, 200, Page("照会", "<p><a id=""balref"" href=""/balance"">残高照会</a></p>"))
            Case "/balance"
                Dim g As Integer = Gendo
                Send(ctx, 200, Page("残高照会", "<div id=""balance""><div class=""balanceList""><table cellspacing=""0"" cellpadding=""0""><tbody>" &
                    "<tr><th scope=""col"">初期購入限度金額</th><td scope=""col"">" & _Shoki.ToString("#,0") & "円</td></tr>" &
                    "<tr><th class=""col1"">本日購入金額</th><td class=""col3"">" & _KonyuKin.ToString("#,0") & "円</td></tr>" &
                    "<tr><th class=""col1"">本日払戻金額</th><td class=""col3"">" & _Haraimodoshi.ToString("#,0") & "円</td></tr>" &
                    "<tr class=""gray""><th class=""col1"">現在購入限度額</th><td class=""col3"">" & g.ToString("#,0") & "円</td></tr>" &
                    "<tr class=""red""><th class=""col1"">購入可能ベット数</th><td class=""col3"">" & (g \ 100).ToString("#,0") & "ベット</td></tr>" &
                    "<tr class=""red""><th class=""col1"">購入可能金額</th><td class=""col3"">" & g.ToString("#,0") & "円</td></tr>" &
                    "</tbody></table></div></div>"))
            Case Else
                Send(ctx, 404, Page("404", "<p>ページがありません</p>"))
        End Select
    End Sub

    ''' <summary>
    ''' Which venues hold races is fixed by venue number here (13 to 24 on every day), while on the
    ''' real site it follows each day's race schedule.
    ''' </summary>
    Private Function Kaisai(jyo As String) As Boolean
        Dim j As Integer
        Return Integer.TryParse(jyo, j) AndAlso j >= 13 AndAlso j <= 24
    End Function

    ''' <summary>
    ''' Whether a race is on sale is fixed by race number and ignores the clock, so races 7 to 12
    ''' never close; on the real site, sales for each race close at its deadline.
    ''' </summary>
    Private Function Hanbai(jyo As String, race As String) As Boolean
        Dim r As Integer
        Return Kaisai(jyo) AndAlso Integer.TryParse(race, r) AndAlso r >= 7 AndAlso r <= 12
    End Function

    ''' <summary>The bet screen: bet method, input way, kind, boats per place, amount (per 100円)</summary>
    Private Function BetHtml(jyo As String, race As String) As String
        Dim sb As New StringBuilder("<h2>" & H(jyo) & "場 " & Val(race).ToString() & "R</h2>")
        sb.Append("<div><a id=""betmethod1"" href=""#"" onclick=""show('way');return false;"">通常投票</a></div>")
        sb.Append("<div id=""way"" style=""display:none""><a id=""betway1"" href=""#"" onclick=""show('inp');return false;"">着順を選んで入力</a></div>")
        sb.Append("<div id=""inp"" style=""display:none""><p>")
        For k As Integer = 1 To 7
            sb.Append("<a id=""betkati" & k & """ href=""#"" onclick=""kati(" & k & ");return false;"">" & KATI_MEI(k) & "</a> ")
        Next
        sb.Append("</p><p id=""cur""></p><table>")
        For p As Integer = 1 To 3
            sb.Append("<tr><th>" & p & "着</th>")
            For b As Integer = 1 To 6
                sb.Append("<td><button type=""button"" id=""regbtn_" & b & "_" & p & """ onclick=""pick(" & b & "," & p & ")"">" & b & "</button></td>")
            Next
            sb.Append("</tr>")
        Next
        sb.Append("</table><p><input id=""amount"" size=""5"">00円 <button type=""button"" id=""regAmountBtn"" onclick=""reg()"">登録</button> <span id=""msg""></span></p><ol id=""list""></ol>")
        sb.Append("<form id=""f"" method=""post"" action=""/entry""><input type=""hidden"" name=""jyo"" value=""" & H(jyo) & """><input type=""hidden"" name=""race"" value=""" & H(race) & """><input type=""hidden"" name=""bets"" id=""bets""></form>")
        sb.Append("<p><a href=""#"" onclick=""document.getElementById('bets').value=bets.join(';');document.getElementById('f').submit();return false;"">投票入力完了</a></p></div>")
        sb.Append("<script>var k=0,s={},bets=[],su=[" & String.Join(",", KATI_SU) & "],mei=['" & String.Join("','", KATI_MEI) & "'];" &
            "function $(i){return document.getElementById(i);}function show(i){$(i).style.display='block';}" &
            "function kati(x){k=x;s={};note();}function pick(b,p){if(k&&p<=su[k]){s[p]=b;note();}}" &
            "function note(){var t=mei[k];for(var p=1;p<=su[k];p++)t+=' '+(s[p]||'-');$('cur').textContent=t;}" &
            "function reg(){var a=parseInt($('amount').value,10),c=[];for(var p=1;p<=su[k];p++){if(!s[p]||c.indexOf(s[p])>=0){$('msg').textContent='買目を選んでください';return;}c.push(s[p]);}" &
            "if(!k||!(a>0)){$('msg').textContent=k?'金額を入力してください':'勝式を選んでください';return;}" &
            "bets.push(k+':'+c.join('-')+':'+(a*100));var li=document.createElement('li');li.textContent=mei[k]+' '+c.join('-')+' '+(a*100)+'円';$('list').appendChild(li);s={};note();$('msg').textContent='';}</script>")
        Return sb.ToString()
    End Function

    ''' <summary>"勝式:買目:金額;…" (金額 in yen), or Nothing when any part is wrong</summary>
    Private Function ParseBets(s As String) As List(Of Tuple(Of Integer, String, Integer))
        Dim list As New List(Of Tuple(Of Integer, String, Integer))
        For Each one As String In s.Split(";"c)
            Dim p As String() = one.Split(":"c)
            Dim k, yen As Integer
            If p.Length <> 3 OrElse Not Integer.TryParse(p(0), k) OrElse k < 1 OrElse k > 7 OrElse Not Integer.TryParse(p(2), yen) OrElse yen <= 0 OrElse yen Mod 100 <> 0 Then Return Nothing
            If Not Text.RegularExpressions.Regex.IsMatch(p(1), "^[1-6](-[1-6]){" & (KATI_SU(k) - 1) & "}$") Then Return Nothing
            list.Add(Tuple.Create(k, p(1), yen))
        Next
        Return list
    End Function

    Private Function BetsTable(bets As List(Of Tuple(Of Integer, String, Integer))) As String
        Dim sb As New StringBuilder("<table>")
        For Each b In bets
            sb.Append("<tr><td>" & KATI_MEI(b.Item1) & "</td><td>" & b.Item2 & "</td><td>" & b.Item3.ToString("#,0") & "円</td></tr>")
        Next
        Return sb.Append("</table><p>" & bets.Count & "点</p>").ToString()
    End Function

    Private Function Hidden(q As Dictionary(Of String, String), ParamArray names As String()) As String
        Return String.Concat(names.Select(Function(n) "<input type=""hidden"" name=""" & n & """ value=""" & H(F(q, n)) & """>"))
    End Function

    Private Function F(q As Dictionary(Of String, String), name As String) As String
        Return If(q.ContainsKey(name), q(name), "")
    End Function

    Private Function H(s As String) As String
        Return WebUtility.HtmlEncode(s)
    End Function

    ''' <summary>Query string and url-encoded form fields (UTF-8)</summary>
    Private Function ReadForm(ctx As HttpListenerContext) As Dictionary(Of String, String)
        Dim q As New Dictionary(Of String, String)
        Dim body As String = ""
        If ctx.Request.HasEntityBody Then
            Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                body = r.ReadToEnd()
            End Using
        End If
        For Each part As String In (ctx.Request.Url.Query.TrimStart("?"c) & "&" & body).Split("&"c)
            Dim i As Integer = part.IndexOf("="c)
            If i > 0 Then q(WebUtility.UrlDecode(part.Substring(0, i))) = WebUtility.UrlDecode(part.Substring(i + 1))
        Next
        Return q
    End Function

    Private Function Page(title As String, body As String) As String
        Return "<!DOCTYPE html><html><head><meta charset=""utf-8""><title>" & title & "</title></head><body>" & body & "</body></html>"
    End Function

    Private Sub Redirect(ctx As HttpListenerContext, url As String)
        ctx.Response.StatusCode = 303
        ctx.Response.RedirectLocation = url
        ctx.Response.ContentLength64 = 0
        ctx.Response.Close()
    End Sub

    Private Sub Send(ctx As HttpListenerContext, status As Integer, html As String)
        Dim b As Byte() = Encoding.UTF8.GetBytes(html)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "text/html; charset=utf-8"
        ctx.Response.ContentLength64 = b.Length
        ctx.Response.OutputStream.Write(b, 0, b.Length)
        ctx.Response.Close()
    End Sub
End Module
