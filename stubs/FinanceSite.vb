' 金融サイトの代役 (stand-in): the finance web site that Service1.vb reads, played on this machine.
' It is reached through the service's http_proxy setting: each request arrives as
' "GET http://HOST/PATH?QUERY HTTP/1.1" and is answered by host and path, in EUC-JP, from the data
' file named on the command line (one row per stock, tab-separated; see data.txt beside this file).
' Start: dotnet stubs/bin/Debug/net10.0/stubs.dll PORT DATAFILE  (listens on 127.0.0.1:PORT)

Public Module FinanceSite

    Public Structure 銘柄配列
        Dim CODE As Long
        Dim 銘称 As String
        Dim 市場名 As String
        Dim 気配市場 As String
        Dim 業種 As String
        Dim 上場年月日 As String
        Dim 特色 As String
        Dim 決算 As String
        Dim 中間配当 As String
        Dim 基準値 As Double
        Dim 発行済株式数 As Double
        Dim 一株配当 As Double
        Dim 一株利益 As Double
        Dim 一株株主資本 As Double
        Dim 株主資本比率 As String
        Dim 株主資本利益率 As String
        Dim 総資産利益率 As String
        Dim 調整1株益 As String
        Dim 決算年月 As String
        Dim 単元株数 As String
        Dim 分割日 As Date
        Dim 分割比率 As Double
    End Structure

    Public Structure 日足配列
        Dim 日付 As Date
        Dim 始値 As Double
        Dim 高値 As Double
        Dim 安値 As Double
        Dim 終値 As Double
        Dim 出来高 As Long
        Dim 調整後終値 As Double
    End Structure

    Private 銘柄 As Dictionary(Of String, 銘柄配列)
    Private ReadOnly INV As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

    Sub Main(ByVal args() As String)
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        銘柄 = 銘柄読込(args(1))
        Dim TCPL1 As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, CInt(args(0)))
        TCPL1.Start()
        While True
            Dim tcp1 As System.Net.Sockets.TcpClient = TCPL1.AcceptTcpClient()
            Dim TH As New System.Threading.Thread(Sub() 応答(tcp1))
            TH.Start()
        End While
    End Sub

    Private Sub 応答(ByVal tcp1 As System.Net.Sockets.TcpClient)
        Try
            Dim ns2 As System.Net.Sockets.NetworkStream = tcp1.GetStream()
            Dim sr2 As New System.IO.StreamReader(ns2, System.Text.Encoding.ASCII)
            Dim REQ() As String = Split(sr2.ReadLine(), " ")
            Dim DS As String = sr2.ReadLine()
            While DS <> ""
                DS = sr2.ReadLine()
            End While

            Dim STATUS As String = "200 OK"
            Dim PAGE As String = Nothing
            ' Only a request line carrying an absolute URL, as a proxy receives it, is understood
            ' here: an origin-form target such as /q?s=1301 fails, and the connection is closed
            ' unanswered, where a real web server would take the host from the Host header.
            If REQ(0) = "GET" Then PAGE = ページ(New Uri(REQ(1)))
            If PAGE Is Nothing Then STATUS = "404 Not Found" : PAGE = "<html><body>Not Found</body></html>"

            Dim BODY() As Byte = System.Text.Encoding.GetEncoding(51932).GetBytes(PAGE)
            Dim HEAD() As Byte = System.Text.Encoding.ASCII.GetBytes("HTTP/1.1 " & STATUS & vbCrLf & "Content-Type: text/html; charset=EUC-JP" & vbCrLf & "Content-Length: " & BODY.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            ns2.Write(HEAD, 0, HEAD.Length)
            ns2.Write(BODY, 0, BODY.Length)
            ns2.Flush()
        Catch ER1 As Exception
        End Try
        tcp1.Close()
    End Sub

    ' Answers by host and path; Nothing (404) for a page the site doesn't have.
    Private Function ページ(ByVal URL As Uri) As String
        Dim Q As New Dictionary(Of String, String)
        For Each PART As String In URL.Query.TrimStart("?"c).Split("&"c)
            If PART.IndexOf("=") > 0 Then Q(PART.Substring(0, PART.IndexOf("="))) = PART.Substring(PART.IndexOf("=") + 1)
        Next
        Dim HOST As String = URL.Host.Substring(0, URL.Host.IndexOf("."))

        If HOST = "quote" And URL.AbsolutePath = "/l" And Q.ContainsKey("s") Then
            If Not 銘柄.ContainsKey(Q("s")) Then Return "<html><body>「" & Q("s") & "」は見つかりませんでした。</body></html>"
            Return "<html><body><table><tr><td><a href=""/q?s=" & Q("s") & """>" & Q("s") & "</a></td><td>" & 銘柄(Q("s")).銘称 & "</td></tr></table></body></html>"
        End If

        If HOST = "profile" And URL.AbsolutePath.StartsWith("/biz/fundamental/") And URL.AbsolutePath.EndsWith(".html") Then
            Dim MCODE As String = URL.AbsolutePath.Substring(17, URL.AbsolutePath.Length - 22)
            If Not 銘柄.ContainsKey(MCODE) Then Return "<HTML><HEAD><TITLE>Yahoo! Finance (not found)</TITLE></HEAD><BODY></BODY></HTML>"
            With 銘柄(MCODE)
                Return "<html><body><table>" & 項目("【業種分類】" & .業種) & 項目("【市場名】" & .市場名) & 項目("【上場年月日】" & .上場年月日) & 項目("【特色】" & .特色) & 項目("【決算】" & .決算) & 項目("【中間配当】" & .中間配当) & "</table></body></html>"
            End With
        End If

        If HOST = "quote" And URL.AbsolutePath = "/q" And Q.ContainsKey("s") And Not Q.ContainsKey("d") Then
            If Not 銘柄.ContainsKey(Q("s")) Then Return "<html><body>一致する銘柄はありません。</body></html>"
            Return "<html><body><table><tr><td><b>" & Q("s") & "</b></td><td nowrap><small>" & 銘柄(Q("s")).気配市場 & "</small></td></tr></table></body></html>"
        End If

        If HOST = "quote" And URL.AbsolutePath = "/q" And Q.ContainsKey("s") And Q.ContainsKey("d") Then
            Dim KABU As 銘柄配列 = Nothing
            If Not 市場銘柄(Q("s"), KABU) Then Return "<html><body>一致する銘柄はありません。</body></html>"
            Return 時価ページ(KABU)
        End If

        If HOST = "table" And URL.AbsolutePath = "/t" And Q.ContainsKey("s") And Q.ContainsKey("c") Then
            Dim KABU As 銘柄配列 = Nothing
            Dim DATA As New List(Of 日足配列)
            If 市場銘柄(Q("s"), KABU) Then
                Dim D1 As Date = DateSerial(Q("c"), Q("a"), Q("b"))
                Dim D2 As Date = DateSerial(Q("f"), Q("d"), Q("e"))
                While D2 >= D1
                    If 取引日(D2) Then DATA.Add(日足(KABU, D2))
                    D2 = D2.AddDays(-1)
                End While
            End If
            Dim Y As Integer = 0
            If Q.ContainsKey("y") Then Y = Val(Q("y"))
            If DATA.Count <= Y Then Return "<html><body>データはありません。</body></html>"
            Return 時系列ページ(KABU, DATA, Y, URL.Query)
        End If

        Return Nothing
    End Function

    Private Function 項目(ByVal TEXT As String) As String
        Return "<tr><td>" & TEXT & "</td></tr>" & vbCrLf
    End Function

    Private Function 値(ByVal LABEL As String, ByVal VALUE As String) As String
        Return "<tr><td><small>" & LABEL & "</small>" & VALUE & "</td></tr>" & vbCrLf
    End Function

    Private Function 時価ページ(ByVal KABU As 銘柄配列) As String
        ' The quote is always the computed close of the latest weekday, labelled 15:00 even during
        ' trading hours, unlike a live quote page whose price moves through the session.
        Dim D As Date = 直近取引日(Today)
        Dim P As 日足配列 = 日足(KABU, D)
        Dim D0 As Date = 直近取引日(D.AddDays(-1))
        Dim PAGE As String = "<html><body>" & vbCrLf
        If Not 取引日(Today) Then PAGE = PAGE & "<p>本日は日本の証券市場はお休みです。</p>" & vbCrLf
        PAGE = PAGE & "<table>" & 値("現在の日時：", Now.ToString("yyyy/MM/dd HH:mm", INV))
        PAGE = PAGE & "<tr><td><a href=""#"">新規デザイン作成</a></td></tr>" & vbCrLf
        PAGE = PAGE & 値("取引値", "15:00<b>" & 数値(P.終値) & "</b>") & 値("前日終値", 数値(日足(KABU, D0).終値))
        PAGE = PAGE & 値("出来高", P.出来高) & 値("時価総額", 数値(P.終値 * KABU.発行済株式数)) & 値("始値", 数値(P.始値)) & 値("高値", 数値(P.高値)) & 値("安値", 数値(P.安値)) & 値("売気配", "---") & 値("買気配", "---")
        PAGE = PAGE & 値("発行済株式数", 数値(KABU.発行済株式数)) & 値("配当利回り", 比率(KABU.一株配当 * 100, P.終値, "%")) & 値("1株配当", 数値(KABU.一株配当))
        PAGE = PAGE & 値("株価収益率", 比率(P.終値, KABU.一株利益, "倍")) & 値("1株利益", 数値(KABU.一株利益))
        PAGE = PAGE & 値("純資産倍率", 比率(P.終値, KABU.一株株主資本, "倍")) & 値("1株株主資本", 数値(KABU.一株株主資本)) & 値("株主資本比率", KABU.株主資本比率) & 値("株主資本利益率", KABU.株主資本利益率)
        PAGE = PAGE & 値("総資産利益率", KABU.総資産利益率) & 値("調整1株益", KABU.調整1株益) & 値("決算年月", KABU.決算年月) & 値("単元株数", KABU.単元株数)
        Return PAGE & "</table><a href=""#"">ポートフォリオに追加</a></body></html>"
    End Function

    Private Function 時系列ページ(ByVal KABU As 銘柄配列, ByVal DATA As List(Of 日足配列), ByVal Y As Integer, ByVal QUERY As String) As String
        Dim PAGE As String = "<html><body><table><tr><th>日付</th><th>始値</th><th>高値</th><th>安値</th><th>終値</th>"
        If KABU.CODE <= 9999 Then PAGE = PAGE & "<th>出来高</th><th>調整後終値*</th>"
        PAGE = PAGE & "</tr>" & vbCrLf
        Dim I As Integer
        For I = Y To Math.Min(Y + 50, DATA.Count) - 1
            With DATA(I)
                PAGE = PAGE & "<tr><td><small>" & .日付.ToString("yyyy/MM/dd", INV) & "</small></td><td><small>" & 数値(.始値) & "</small></td><td><small>" & 数値(.高値) & "</small></td><td><small>" & 数値(.安値) & "</small></td><td><small><b>" & 数値(.終値) & "</b></small></td>"
                If KABU.CODE <= 9999 Then PAGE = PAGE & "<td><small>" & .出来高 & "</small></td><td><small>" & 数値(.調整後終値) & "</small></td>"
                PAGE = PAGE & "</tr>" & vbCrLf
            End With
        Next
        PAGE = PAGE & "</table>" & vbCrLf & "<table border=""0""><tr><td>"
        If QUERY.IndexOf("&y=") >= 0 Then QUERY = QUERY.Substring(0, QUERY.IndexOf("&y="))
        If DATA.Count > Y + 50 Then PAGE = PAGE & "<a href=""/t" & QUERY & "&y=" & (Y + 50) & """>次の50件</a>"
        Return PAGE & "</td></tr></table></body></html>"
    End Function

    ''' <summary>
    ''' Only Saturdays and Sundays count as closed, so Japanese national and year-end holidays, when
    ''' the real exchanges are shut, get rows and quotes like any weekday.
    ''' </summary>
    Private Function 取引日(ByVal D As Date) As Boolean
        Return D.DayOfWeek <> DayOfWeek.Saturday And D.DayOfWeek <> DayOfWeek.Sunday
    End Function

    ' The last trading day on or before D.
    Private Function 直近取引日(ByVal D As Date) As Date
        While Not 取引日(D)
            D = D.AddDays(-1)
        End While
        Return D
    End Function

    ' A day's prices follow from the base price and the day; days before a split trade at the ratio times that.
    Private Function 日足(ByVal KABU As 銘柄配列, ByVal D As Date) As 日足配列
        Dim K As Integer = 0
        If KABU.CODE > 9999 Then K = 2
        ' Prices come from a formula of the base value and the days since 2000-01-01 rather than
        ' from trading, so asking again for a day gives the same row; that is what lets the tests
        ' compare the service's files with fresh pages.
        Dim N As Double = (D.Date - #1/1/2000#).Days
        Dim BAI As Double = 1
        If D.Date < KABU.分割日 Then BAI = KABU.分割比率
        Dim R As 日足配列
        R.日付 = D.Date
        R.終値 = Math.Round(価格(KABU, N) * BAI, K, MidpointRounding.AwayFromZero)
        R.始値 = Math.Round(価格(KABU, N - 0.5) * BAI, K, MidpointRounding.AwayFromZero)
        R.高値 = Math.Round(Math.Max(R.始値, R.終値) * 1.012, K, MidpointRounding.AwayFromZero)
        R.安値 = Math.Round(Math.Min(R.始値, R.終値) * 0.988, K, MidpointRounding.AwayFromZero)
        R.出来高 = 1000 * (10 + (N * 7 + KABU.CODE) Mod 90)
        R.調整後終値 = Math.Round(R.終値 / BAI, 2, MidpointRounding.AwayFromZero)
        Return R
    End Function

    Private Function 価格(ByVal KABU As 銘柄配列, ByVal N As Double) As Double
        Return KABU.基準値 * (1 + 0.06 * Math.Sin(N / 3 + KABU.CODE) + 0.02 * Math.Sin(N * 1.3 + KABU.CODE))
    End Function

    Private Function 比率(ByVal X As Double, ByVal Y As Double, ByVal 単位 As String) As String
        If Y = 0 Then Return "---"
        Return 数値(Math.Round(X / Y, 2)) & 単位
    End Function

    Private Function 数値(ByVal X As Double) As String
        Return X.ToString("0.##", INV)
    End Function

    ' The site's market letter, as the service maps a market name.
    Public Function 市場記号(ByVal 市場 As String) As String
        If 市場.IndexOf("福") >= 0 Then Return "f"
        If 市場.IndexOf("東") >= 0 Or 市場.IndexOf("マザーズ") >= 0 Then Return "t"
        If 市場.IndexOf("札") >= 0 Then Return "s"
        If 市場.IndexOf("名") >= 0 Then Return "n"
        If 市場.IndexOf("ヘラクレス") >= 0 Then Return "j"
        If 市場.IndexOf("JASDAQ") >= 0 Then Return "q"
        If 市場.IndexOf("大") >= 0 Then Return "o"
        Return ""
    End Function

    ' "CODE.M": the stock, when it is listed on a market of that letter.
    Private Function 市場銘柄(ByVal S As String, ByRef KABU As 銘柄配列) As Boolean
        If S.IndexOf(".") < 0 OrElse Not 銘柄.ContainsKey(S.Substring(0, S.IndexOf("."))) Then Return False
        KABU = 銘柄(S.Substring(0, S.IndexOf(".")))
        Dim 市場 As String = KABU.市場名
        If 市場 = "-" Then 市場 = KABU.気配市場
        For Each M As String In 市場.Split(","c)
            If 市場記号(M) = S.Substring(S.IndexOf(".") + 1) Then Return True
        Next
        Return False
    End Function

    Private Function 銘柄読込(ByVal データファイル As String) As Dictionary(Of String, 銘柄配列)
        Dim 銘柄 As New Dictionary(Of String, 銘柄配列)
        For Each DS As String In System.IO.File.ReadAllLines(データファイル, System.Text.Encoding.UTF8)
            If DS.Trim = "" OrElse DS.StartsWith("#") Then Continue For
            Dim DD() As String = DS.Split(vbTab)
            Dim KABU As New 銘柄配列
            KABU.CODE = DD(0) : KABU.銘称 = DD(1) : KABU.市場名 = DD(2) : KABU.気配市場 = DD(3) : KABU.業種 = DD(4)
            KABU.上場年月日 = DD(5) : KABU.特色 = DD(6) : KABU.決算 = DD(7) : KABU.中間配当 = DD(8)
            KABU.基準値 = Double.Parse(DD(9), INV) : KABU.発行済株式数 = Double.Parse(DD(10), INV) : KABU.一株配当 = Double.Parse(DD(11), INV)
            KABU.一株利益 = Double.Parse(DD(12), INV) : KABU.一株株主資本 = Double.Parse(DD(13), INV) : KABU.株主資本比率 = DD(14)
            KABU.株主資本利益率 = DD(15) : KABU.総資産利益率 = DD(16) : KABU.調整1株益 = DD(17) : KABU.決算年月 = DD(18) : KABU.単元株数 = DD(19)
            KABU.分割日 = Date.MaxValue : KABU.分割比率 = 1
            If DD.Length > 21 Then KABU.分割日 = Date.ParseExact(DD(20), "yyyy/MM/dd", INV) : KABU.分割比率 = Double.Parse(DD(21), INV)
            銘柄(DD(0)) = KABU
        Next
        Return 銘柄
    End Function

End Module
