' The service's jobs, run for real: mono-service under Xvfb, the stand-in web site of stubs/, a temporary data folder.

' The first run: no settings file, so the service starts in mode 1 and its timer fetches everything once.
Public Class 初回
    Implements IDisposable

    ''' <summary>
    ''' Shared by every test of 業務試験; the service is stopped once done, but the stub site keeps
    ''' serving for price checks.
    ''' </summary>
    Public ReadOnly RUN As 運転

    ''' <summary>
    ''' Data rows, | turned to tabs: codes over four digits are indices, 1332 trades on two markets,
    ''' 2418's market is - so its quote market counts, and 2001 splits by 2 fourteen days back.
    ''' </summary>
    Public Shared Function 試験データ() As String()
        Dim S As String = 運転.今日().AddDays(-14).ToString("yyyy\/MM\/dd", Globalization.CultureInfo.InvariantCulture)
        Return {"998407|日経平均株価|大証|大証|-|-|-|-|-|16500|0|0|0|0|-|-|-|-|-|-",
                "998405|ＴＯＰＩＸ|東証|東証|-|-|-|-|-|1650|0|0|0|0|-|-|-|-|-|-",
                "23337|ジャスダック|JASDAQ|JASDAQ|-|-|-|-|-|85|0|0|0|0|-|-|-|-|-|-",
                "1301|北洋水産|東証1部|東証1部|水産・農林業|1949/05/16|水産物の漁獲と加工、冷凍食品も|3月|無|280|109282837|5|18.5|160.2|25.1%|11.2%|3.1%|18.1|2026年3月|1000",
                "1332|南海漁業|東証1部,大証1部|東証1部|水産・農林業|1949/05/14|遠洋漁業と水産加工の大手|3月|有|560|312430277|8|30.2|290.5|31.4%|10.4%|3.4%|29.9|2026年3月|1000",
                "2001|白峰製粉|東証1部|東証1部|食料品|1949/05/16|製粉最大手、パスタや冷凍食品も|3月|有|1180|251100000|16|62.4|900.1|58.2%|6.9%|4.0%|61.7|2026年3月|1000|" & S & "|2",
                "2418|森の小径|-|JASDAQ|サービス業|2003/02/19|訪問介護と介護施設を全国展開|9月|無|3450|8250000|40|120.5|1510.3|44.0%|8.0%|3.5%|119.8|2026年9月|100",
                "6758|星電機|名証1部|名証1部|電気機器|1958/12/01|音響映像機器と半導体、ゲーム機|3月|有|5100|1000000000|25|110.8|3100.0|29.9%|3.6%|1.1%|108.2|2026年3月|100",
                "7203|豊田自動車|東証1部|東証1部|輸送用機器|1949/05/16|自動車国内首位、世界でも大手|3月|有|6800|3600000000|120|510.3|3900.6|38.5%|13.1%|5.0%|509.9|2026年3月|100",
                "9983|早瀬商店|札証|札証|小売業|1997/04/01|低価格の衣料専門店を全国展開|8月|有|14500|106000000|130|610.5|3800.9|62.3%|16.1%|10.0%|609.0|2026年8月|100"
               }.Select(Function(R) R.Replace("|", vbTab)).ToArray()
    End Function

    ''' <summary>
    ''' A throwing constructor leaves no fixture for xUnit to dispose, so the run is disposed here,
    ''' stopping the stub and deleting its folder, before rethrowing.
    ''' </summary>
    Public Sub New()
        RUN = New 運転(Nothing, 試験データ())
        Try
            RUN.開始()
            RUN.完了待ち()
            RUN.停止()
        Catch ER1 As Exception
            RUN.Dispose()
            Throw
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RUN.Dispose()
    End Sub
End Class

''' <summary>
''' xUnit makes one 初回 for these tests, so the first fetch runs once; tests that change files start
''' their own 運転.
''' </summary>
Public Class 業務試験
    Implements IClassFixture(Of 初回)

    Private ReadOnly F As 初回
    Private Shared ReadOnly JP As New Globalization.CultureInfo("ja-JP")

    Public Sub New(ByVal FIXTURE As 初回)
        F = FIXTURE
    End Sub

    Private Shared Function 市場記号(ByVal 市場 As String) As String
        Return FinanceSiteStub.FinanceSite.市場記号(市場)
    End Function

    ''' <summary>
    ''' 1301 on 東証1部 gives 時系列\1000\1301t.txt; an index such as 998407 on 大証 gives 時系列\998407o.txt,
    ''' with no digit folder.
    ''' </summary>
    Private Shared Function 系列名(ByVal CODE As String, ByVal 市場 As String) As String
        If CODE.Length > 4 Then Return "時系列\" & CODE & 市場記号(市場) & ".txt"
        Return "時系列\" & CODE.Substring(0, 1) & "000\" & CODE & 市場記号(市場) & ".txt"
    End Function

    Private Function 一覧() As String()()
        Return F.RUN.ファイル("system\全銘柄リスト.txt").Skip(2).Select(Function(S) S.Split(","c)).ToArray()
    End Function

    ' The rows of a series file equal the stand-in's pages over the file's own dates (whole yen for 4-digit codes).
    Private Sub 系列一致(ByVal RUN As 運転, ByVal CODE As String, ByVal 市場 As String, ByVal ROWS As String())
        Dim D1 As Date = Date.Parse(ROWS.Last().Split(","c)(0), JP)
        Dim D2 As Date = Date.Parse(ROWS(0).Split(","c)(0), JP)
        ' RUN.日足 reads one page, which the stub caps at 50 rows, so a file of more than 50 trading
        ' days would fail here.
        Dim PAGE As List(Of String()) = RUN.日足(CODE, 市場記号(市場), D1, D2)
        Assert.Equal(PAGE.Count, ROWS.Length)
        For I As Integer = 0 To ROWS.Length - 1
            Dim DD() As String = ROWS(I).Split(","c)
            Assert.Equal(Date.Parse(PAGE(I)(0), JP), Date.Parse(DD(0), JP))
            For K As Integer = 1 To 6
                Dim X As Double = Double.Parse(PAGE(I)(K), Globalization.CultureInfo.InvariantCulture)
                ' Four-digit prices are whole on the stub, but its adjusted close is close over
                ' the split ratio at two decimals: 2361 / 2 = 1180.5, which rounds to 1181.
                If CODE.Length = 4 Then X = Math.Floor(X + 0.5)
                Assert.Equal(X, Double.Parse(DD(K), JP), 6)
            Next
        Next
    End Sub

    <Fact>
    Public Sub 開始で旧形式の系列を移し状態を答えSIGTERMで終わる()
        Using RUN As New 運転(Nothing, 初回.試験データ())
            RUN.書く("system\環境設定ファイル.txt", F.RUN.ファイル("system\環境設定ファイル.txt"))
            RUN.設定(3, "0")
            RUN.設定(4, ".")
            RUN.書く(".\1301t.txt", F.RUN.ファイル("時系列\1000\1301t.txt"))
            Dim DD() As String = RUN.開始().Split(","c)
            Assert.Equal(6, DD.Length)
            ' Three pairs of a 0 or 1 flag and a date; Date.Parse throwing on a non-date is the
            ' date check.
            For I As Integer = 0 To 4 Step 2
                Assert.Contains(DD(I), {"0", "1"})
                Date.Parse(DD(I + 1), JP)
            Next
            Assert.True(System.IO.File.Exists(System.IO.Path.Combine(RUN.FOLDER, ".\1000\1301t.txt")))
            Assert.False(System.IO.File.Exists(System.IO.Path.Combine(RUN.FOLDER, ".\1301t.txt")))
            Assert.True(System.IO.Directory.Exists(System.IO.Path.Combine(RUN.FOLDER, ".\9000")))
            ' True means the service ended within 30 seconds of SIGTERM; nothing listens
            ' afterwards, so 送信 gives an empty answer.
            Assert.True(RUN.停止())
            Assert.Equal("", RUN.送信("HALLO"))
        End Using
    End Sub

    <Fact>
    Public Sub 銘柄リストは銘柄と市場ごとの行と指数行を持つ()
        Dim ROWS = 一覧().Select(Function(D) D(0) & "," & D(1) & "," & D(2) & "," & D(3)).ToArray()
        ' 1332 has a row per market, and 2418, whose market is -, is listed under its quote market
        ' JASDAQ.
        Assert.Equal({"998407,日経平均株価,大証,-", "998405,ＴＯＰＩＸ,東証,-", "23337,ジャスダック,JASDAQ,-",
                      "1301,北洋水産,東証1部,水産・農林業", "1332,南海漁業,東証1部,水産・農林業", "1332,南海漁業,大証1部,水産・農林業",
                      "2001,白峰製粉,東証1部,食料品", "2418,森の小径,JASDAQ,サービス業", "6758,星電機,名証1部,電気機器",
                      "7203,豊田自動車,東証1部,輸送用機器", "9983,早瀬商店,札証,小売業"}, ROWS)
        Assert.StartsWith("取得日時 ", F.RUN.ファイル("system\全銘柄リスト.txt")(1))
        Assert.Equal(CStr(ROWS.Length), F.RUN.ファイル("system\環境設定ファイル.txt")(7))
    End Sub

    ' A quote page that can't be had, or that comes in another layout, costs its own stock's market or info row only.
    <Fact>
    Public Sub 取れない頁や崩れた頁はその銘柄の行だけに響く()
        Dim DATA() As String = 初回.試験データ().Concat({"3003|名無し商事|-|JASDAQ|卸売業|1990/04/02|事務用品の卸|3月|無|500|2000000|5|21.5|310.2|40.1%|6.9%|2.2%|21.0|2026年3月|100",
                                                           "3005|無名工業|-|JASDAQ|機械|1991/10/01|小型ポンプ|3月|無|900|3000000|9|40.5|610.7|45.3%|6.6%|2.9%|40.0|2026年3月|100"
                                                          }.Select(Function(R) R.Replace("|", vbTab))).ToArray()
        Using RUN As New 運転(Nothing, DATA)
            Const 混雑 As String = "<html><body>ただいま混み合っています。</body></html>"
            ' A key ends in the space after the URL in the request line, so q?s=3003 matches only
            ' that query, not q?s=3003.q&d=t; Nothing closes the connection unanswered.
            RUN.差替("quote.yahoo.co.jp/q?s=3003 ") = Nothing
            RUN.差替("quote.yahoo.co.jp/q?s=3005 ") = 混雑
            RUN.差替("quote.yahoo.co.jp/q?s=7203.t&d=t ") = 混雑
            RUN.開始()
            RUN.完了待ち()
            Dim LIST = RUN.ファイル("system\全銘柄リスト.txt").Skip(2).Select(Function(S) S.Split(","c)(0) & "," & S.Split(","c)(2)).ToArray()
            ' Past the three indices every stock keeps its row; 7203 stays on 東証1部 though its
            ' market page failed.
            Assert.Equal({"1301,東証1部", "1332,東証1部", "1332,大証1部", "2001,東証1部", "2418,JASDAQ", "3003,-", "3005,-", "6758,名証1部", "7203,東証1部", "9983,札証"}, LIST.Skip(3))
            ' Trimming the outer quotes and splitting on "," gives the fields: 0 is code, 2
            ' market.
            Dim INFO = RUN.ファイル("銘柄情報\銘柄情報.txt").Skip(2).Select(Function(S) S.Trim(""""c).Split(""",""")).Select(Function(D) D(0) & "," & D(2))
            Assert.Equal(LIST.Where(Function(S) Not S.EndsWith(",-") And Not S.StartsWith("7203,")), INFO.Where(Function(S) Not S.EndsWith(",-")))
        End Using
    End Sub

    <Fact>
    Public Sub 銘柄情報は一覧の行ごとに立て役の値を持つ()
        Dim INFO = F.RUN.ファイル("銘柄情報\銘柄情報.txt").Skip(2).Select(Function(S) S.Trim(""""c).Split(""",""")).ToArray()
        Dim LIST = 一覧()
        Assert.Equal(LIST.Select(Function(D) D(0) & D(2)), INFO.Select(Function(D) D(0) & D(2)))
        For Each D As String() In INFO.Where(Function(X) X(0).Length = 4)
            ' PAGE(0) is the stub's latest trading day in the week and PAGE(1) the one before;
            ' column 4 is the close, compared as text in the stub's 0.## format.
            Dim PAGE = F.RUN.日足(D(0), 市場記号(D(2)), 運転.今日().AddDays(-7), 運転.今日())
            Assert.Equal(PAGE(0)(4), D(6))
            Assert.Equal(PAGE(1)(4), D(7))
            Dim DATA() As String = 初回.試験データ().First(Function(R) R.StartsWith(D(0))).Split(vbTab)
            Assert.Equal(DATA(10), D(15))
            Assert.Equal(DATA(19), D(27))
        Next
    End Sub

    <Fact>
    Public Sub 時系列は期間の取引日を新しい順に持つ()
        For Each D As String() In 一覧()
            Dim ROWS() As String = F.RUN.ファイル(系列名(D(0), D(2)))
            Dim NEWEST As Date = Date.Parse(ROWS(0).Split(","c)(0), JP)
            Assert.InRange(NEWEST, 運転.今日().AddDays(-4), 運転.今日())
            ' The file must hold every trading day from a month before its newest row.
            Assert.Equal(F.RUN.日足(D(0), 市場記号(D(2)), NEWEST.AddMonths(-1), NEWEST).Count, ROWS.Length)
            系列一致(F.RUN, D(0), D(2), ROWS)
            ' Index pages have no volume; RUN.日足 pads it with 0, and the file must hold 0 too.
            If D(0).Length > 4 Then Assert.All(ROWS, Sub(R) Assert.Equal("0", R.Split(","c)(5)))
        Next
        Assert.NotEqual("2000/11/30", F.RUN.ファイル("system\環境設定ファイル.txt")(6).Split(" "c)(0))
    End Sub

    <Fact>
    Public Sub 業種指標は会員の調整後終値を最新で一万にした平均()
        Dim SUMS As New Dictionary(Of String, Dictionary(Of Date, List(Of Double)))
        For Each D As String() In 一覧().Skip(3)
            If Not SUMS.ContainsKey(D(3)) Then SUMS(D(3)) = New Dictionary(Of Date, List(Of Double))
            Dim ROWS = F.RUN.ファイル(系列名(D(0), D(2))).Select(Function(S) S.Split(","c)).ToArray()
            For Each R As String() In ROWS
                Dim DAY As Date = Date.Parse(R(0), JP)
                If Not SUMS(D(3)).ContainsKey(DAY) Then SUMS(D(3))(DAY) = New List(Of Double)
                ' Each member's adjusted close scaled so its newest day is 10000: with newest 560,
                ' a day at 588 adds 10500.
                SUMS(D(3))(DAY).Add(CDbl(R(6)) / CDbl(ROWS(0)(6)) * 10000)
            Next
        Next
        ' In the order of their index files: NAMES(0) is 10001.txt, NAMES(33) is 10034.txt.
        Dim NAMES() As String = {"ガラス・土石製品", "ゴム製品", "サービス業", "その他金融業", "その他製品", "パルプ・紙", "医薬品", "卸売業", "化学", "海運業", "機械", "金属製品", "銀行業", "空運業", "建設業", "鉱業", "小売業", "証券業", "食料品", "水産・農林業", "精密機器", "石油・石炭製品", "繊維製品", "倉庫・運輸関連業", "情報・通信", "鉄鋼", "電気・ガス業", "電気機器", "非鉄金属", "不動産業", "保険業", "輸送用機器", "陸運業", "その他"}
        For I As Integer = 0 To 33
            Dim ROWS = F.RUN.ファイル("時系列\" & (10001 + I) & ".txt").Select(Function(S) S.Split(","c)).ToArray()
            If Not SUMS.ContainsKey(NAMES(I)) Then Assert.Empty(ROWS) : Continue For
            Dim EXPECT = SUMS(NAMES(I)).OrderByDescending(Function(P) P.Key).ToArray()
            Assert.Equal(EXPECT.Select(Function(P) P.Key), ROWS.Select(Function(R) Date.Parse(R(0), JP)))
            For K As Integer = 0 To ROWS.Length - 1
                ' Index close is the members' mean within 0.0051; its adjusted close is the same
                ' text.
                Assert.Equal(EXPECT(K).Value.Average(), CDbl(ROWS(K)(4)), 0.0051)
                Assert.Equal(ROWS(K)(4), ROWS(K)(6))
            Next
        Next
        ' 1301 plus 1332 on two markets: each list row counts, so three values a day.
        Assert.True(SUMS("水産・農林業").Values.All(Function(L) L.Count = 3))
    End Sub

    <Fact>
    Public Sub GOは欠けた日を取り戻し古い日を捨て分割した銘柄を全部取り直す()
        ' 7203 splits on its newest stored date: the stub now doubles its raw prices on every
        ' earlier day, adjusted close unchanged, so the copied file is stale but for its newest
        ' row.
        Dim SPLIT As String = F.RUN.ファイル("時系列\7000\7203t.txt")(0).Split(","c)(0)
        Dim DATA() As String = 初回.試験データ().Select(Function(R) If(R.StartsWith("7203"), R & vbTab & Date.Parse(SPLIT, JP).ToString("yyyy\/MM\/dd") & vbTab & "2", R)).ToArray()
        Using RUN As New 運転(F.RUN.FOLDER, DATA)
            Dim OLD() As String = RUN.ファイル("時系列\1000\1301t.txt")
            Dim LAST() As String = OLD(OLD.Length - 2).Split(","c)
            LAST(5) = "1"
            Dim STALE As String = Date.Parse(OLD(0).Split(","c)(0), JP).AddMonths(-2).ToString("d", JP) & ",300,300,300,300,1000,300"
            ' 1301 loses its two newest rows, has its second oldest marked with volume 1, and
            ' gains a row two months older; of 22 rows it keeps 2 to 19, marked 20, 21 and the
            ' stale row.
            RUN.書く("時系列\1000\1301t.txt", OLD.Skip(2).Take(OLD.Length - 4).Append(String.Join(",", LAST)).Append(OLD.Last()).Append(STALE))
            Dim SPLITOLD() As String = RUN.ファイル("時系列\7000\7203t.txt")
            RUN.書く("時系列\7000\7203t.txt", SPLITOLD.Skip(1))
            RUN.設定(3, "0")
            RUN.設定(7, "2000/11/30")
            RUN.開始()
            RUN.送信("GO")
            RUN.完了待ち()

            Dim NOW1() As String = RUN.ファイル("時系列\1000\1301t.txt")
            ' The missing days come back, the marked row stays as written rather than fetched
            ' again, and the two-month-old row is dropped.
            Assert.Contains(OLD(0), NOW1)
            Assert.Contains(OLD(1), NOW1)
            Assert.Contains(String.Join(",", LAST), NOW1)
            Assert.DoesNotContain(STALE, NOW1)
            Dim NOW2() As String = RUN.ファイル("時系列\7000\7203t.txt")
            系列一致(RUN, "7203", "東証1部", NOW2)
            Assert.NotEqual(SPLITOLD.Last(), NOW2.Last())
            Assert.Equal("0", RUN.ファイル("system\環境設定ファイル.txt")(2))
        End Using
    End Sub

    <Fact>
    Public Sub SETで時計が入り古い時系列だけを取り直す()
        Using RUN As New 運転(F.RUN.FOLDER, 初回.試験データ())
            Dim OLD() As String = RUN.ファイル("時系列\1000\1301t.txt")
            RUN.書く("時系列\1000\1301t.txt", OLD.Skip(2))
            RUN.設定(3, "0")
            RUN.設定(7, "2000/11/30")
            RUN.開始()
            Threading.Thread.Sleep(3000)
            Assert.Equal(OLD.Length - 2, RUN.ファイル("時系列\1000\1301t.txt").Length)
            RUN.設定(3, "1")
            RUN.送信("SET")
            RUN.完了待ち()
            Assert.Contains(OLD(0), RUN.ファイル("時系列\1000\1301t.txt"))
            Assert.Contains(OLD(1), RUN.ファイル("時系列\1000\1301t.txt"))
            Assert.Equal(F.RUN.ファイル("system\全銘柄リスト.txt")(1), RUN.ファイル("system\全銘柄リスト.txt")(1))
            Assert.NotEqual("2000/11/30", RUN.ファイル("system\環境設定ファイル.txt")(6))
        End Using
    End Sub

End Class
