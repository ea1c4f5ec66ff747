''' <summary>
''' Runs as a Windows service that scrapes stock data from remote quote pages and keeps three local
''' data sets current: a list of all listed codes, one information file for every code, and daily
''' price history per code plus averaged sector series. OnStart loads settings and starts a TCP
''' listener thread, and the timer starts a coordinator thread. The coordinator builds the code list
''' first, and only after that stage succeeds does it start the information and history threads,
''' which read their own copies of the list. The threads share public fields: completion flags,
''' start and estimated-finish times, the STOPFLG cancel flag, and VB file numbers 1 to 4.
''' </summary>
Public Class Service1

    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer 管理のコード "

    Public Sub New()
        MyBase.New()

        ' この呼び出しは、コンポーネント デザイナで必要です。
        InitializeComponent()

    End Sub

    ' サービスは、コンポーネントのクリーンアップを行うために Dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' プロセスのメイン エントリ ポイントです。
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        ' Hands a single Service1 instance to the service control manager; ServiceBase.Run blocks
        ' this thread until the service has stopped, so all real work happens in OnStart and the
        ' threads it launches.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' Windows サービス コンポーネント デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    ' メモ: 以下のプロシージャは Windows サービス コンポーネント デザイナで必要です。
    ' Windows サービス コンポーネント デザイナを使用して変更できます。  
    ' コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'Service1
        '
        Me.CanShutdown = True
        Me.ServiceName = "株エンジェル'ズ ハート"

    End Sub

#End Region

    ''' <summary>
    ''' One daily bar of a sector series built by 業種指標生成. Prices hold averaged normalised values,
    ''' and 出来高 holds summed turnover. In every 日足 array, index 0 is kept free as the swap slot for
    ''' sorting, so real days start at index 1.
    ''' </summary>
    Public Structure 日足配列
        Dim 終値 As Double
        Dim 始値 As Double
        Dim 高値 As Double
        Dim 安値 As Double
        Dim 出来高 As Long
        Dim 日付 As Date
    End Structure

    ''' <summary>
    ''' Per-sector series in 業種指標生成. Code is 10000 plus the sector's 1-based position, 銘称 and 業種
    ''' both hold the sector name, and 日足数 is the count of used entries in 日足, whose upper bound
    ''' equals 日足数.
    ''' </summary>
    Public Structure 銘柄配列
        Dim Code As Long
        Dim 銘称 As String
        Dim 市場R As String
        Dim 業種 As String
        Dim 日足() As 日足配列
        Dim 日足数 As Integer
    End Structure

    ''' <summary>
    ''' Runs parallel to 銘柄配列.日足: element n counts how many stocks added values to day n of the same
    ''' sector, and later becomes the divisor that turns sums into averages.
    ''' </summary>
    Public Structure 業種母数配列
        Dim 日足() As Integer
    End Structure

    ''' <summary>
    ''' Holds only a sector name, compared for exact equality with the sector column of the list
    ''' file to choose a sector slot.
    ''' </summary>
    Public Structure 業種配列配列
        Dim 名称 As String
    End Structure

    ''' <summary>
    ''' Drives OnTimedEvent. The first tick comes after 1 s, and from then on OnTimedEvent sets the
    ''' interval to 60 s.
    ''' </summary>
    Public Timer1 As New System.Timers.Timer()
    ''' <summary>
    ''' Set to 1 by 銘柄情報取得 when the first quote page it reads carries the market-closed notice.
    ''' THREADPROC2 then treats a same-day info file as done, and THREADPROC3 in automatic mode
    ''' skips the history stage.
    ''' </summary>
    Public お休みFLG As Integer = 0


    Public IPName As String
    ''' <summary>
    ''' Cooperative cancel flag. OnStop and OnShutdown set it to 1, and the fetch loops poll it to
    ''' leave early. 銘柄リスト取得 and 時系列取得 reset it to 0 when they start, and OnStop resets it once the
    ''' history thread has ended.
    ''' </summary>
    Public STOPFLG As Integer = 0

    ''' <summary>
    ''' Folder of the running assembly, with a trailing backslash (or empty if the path had none).
    ''' Settings, list and info paths are all built by plain concatenation onto it.
    ''' </summary>
    Public MYPATH As String
    ''' <summary>
    ''' History span selector used by 時系列取得: 1, 2 and 3 mean one, three and six months back; 4 to 7
    ''' mean one to four years. 0 is turned into 1, and ライセンス = 0 forces 1.
    ''' </summary>
    Public 読込期間CODE As Integer = 1
    ''' <summary>
    ''' Port of the listener in THREADPROC4. It is saved in and restored from the settings file,
    ''' where a leading space on its line also encodes ライセンス.
    ''' </summary>
    Public PORTNO1 As Integer = 4130
    ''' <summary>
    ''' 1 means automatic mode: the timer is enabled at startup and keeps relaunching the
    ''' coordinator. 0 means manual mode: the timer stays off until a GO command arrives, and it is
    ''' disabled again after one launch.
    ''' </summary>
    Public データ取得モード As Integer = 1
    ''' <summary>
    ''' Selects the freshness rule in THREADPROC2. Mode 0 compares the current hour with 16 and mode
    ''' 1 compares it with 9 when deciding whether the last info run still covers the latest
    ''' session.
    ''' </summary>
    Public 銘柄情報取得モード As Integer = 1
    ''' <summary>
    ''' 1 when the port line of the settings file starts with a space. When it is 0, the span is
    ''' forced to one month and old rows are always trimmed.
    ''' </summary>
    Public ライセンス As Integer = 0

    ''' <summary>
    ''' Start requests for the list, info and history stages. OnTimedEvent sets all three to 1 just
    ''' before it starts THREADPROC0, and THREADPROC0 starts a stage thread only when that stage's
    ''' value is exactly 1.
    ''' </summary>
    Public データ取得開始FLG1 As Integer
    Public データ取得開始FLG2 As Integer
    Public データ取得開始FLG3 As Integer

    ''' <summary>
    ''' Start time of the last run of each stage. Each value is written into its output file header,
    ''' read back by the freshness checks, and reported over TCP once the stage flag is 1; データ取得日時3
    ''' is also kept in the settings file.
    ''' </summary>
    Public データ取得日時1 As Date = "1959/12/18"
    Public データ取得日時2 As Date = "1977/04/13"
    Public データ取得日時3 As Date = "2000/11/30"

    ''' <summary>
    ''' Estimated finish time of a running stage, recomputed for every code from the elapsed ticks.
    ''' THREADPROC4 reports it while the matching データ取得FLG is 0.
    ''' </summary>
    Public データ取得完了日時1 As Date
    Public データ取得完了日時2 As Date
    Public データ取得完了日時3 As Date
    ''' <summary>
    ''' When 1, 時系列取得 stops reading a stored history file at the first row older than the span
    ''' start, so rows before the span are not carried into the rewritten file.
    ''' </summary>
    Public データ削除FLG As Integer = 0

    ''' <summary>
    ''' Completion flags for the list, info and history stages: 0 while the stage is pending or
    ''' running, and 1 once it has finished or its data was judged fresh. THREADPROC0 polls the
    ''' first flag, and OnTimedEvent and the TCP status reply read all three.
    ''' </summary>
    Public データ取得FLG1 As Integer = 0
    Public データ取得FLG2 As Integer = 0
    Public データ取得FLG3 As Integer = 0

    Public 監視MODE As Integer = 0

    ''' <summary>
    ''' File names relative to MYPATH. Before the info and history stages run, the list file under
    ''' system is copied to J- and T-prefixed working copies, so each stage reads its own copy and
    ''' deletes it when done.
    ''' </summary>
    Public 環境設定ファイル As String = "環境設定ファイル.txt"
    Public 全銘柄リストファイル As String = "全銘柄リスト.txt"
    Public 銘柄情報ファイル As String = "銘柄情報\銘柄情報.txt"
    ''' <summary>
    ''' Root folder of history files. 初期設定 and 初期設定2 replace an empty value with MYPATH &amp; 時系列.
    ''' Codes 1000 to 9999 live in thousand buckets below it, and longer codes sit at the root.
    ''' </summary>
    Public 時系列データフォルダ As String = ""
    ''' <summary>
    ''' Row count of the last list file, data rows plus the three fixed index rows. It is the
    ''' denominator of the info and history progress estimates and falls back to 5200 when it is 0.
    ''' </summary>
    Public 全銘柄数 As Integer

    ''' <summary>
    ''' Worker threads: 0 is the coordinator, 1 builds the list, 2 the info file, 3 the history and
    ''' 4 the TCP listener. They are created in OnStart, OnTimedEvent and THREADPROC0, and aborted
    ''' and cleared by those methods and by OnStop and OnShutdown.
    ''' </summary>
    Private THINFO0 As System.Threading.Thread = Nothing
    Private THINFO1 As System.Threading.Thread = Nothing
    Private THINFO2 As System.Threading.Thread = Nothing
    Private THINFO3 As System.Threading.Thread = Nothing
    Private THINFO4 As System.Threading.Thread = Nothing

    ''' <summary>
    ''' Rewrites the settings file in exactly the line order that 初期設定 and 初期設定2 read back: header,
    ''' port, mode, history folder, span code, delete flag, history start time, code count and info
    ''' mode. Reordering these lines breaks every later load. Write errors are caught and ignored.
    ''' </summary>
    Private Sub PARASET()
        Dim ER1 As Exception
        ' File number 1 is also used by the list, info and history code and the settings loaders,
        ' so it is closed before being reopened for output here.
        FileClose(1)

        Try
            FileOpen(1, MYPATH & "system\" & 環境設定ファイル, OpenMode.Output)
            Print(1, "株エンジェル'ズ ハート 環境設定ファイル Ver20070309 by LANBERIA Design " & Now & vbCrLf)
            ' The leading space is the only place ライセンス is stored: the loaders test the first
            ' character of this line, and Val(Trim()) still reads the port number.
            If ライセンス = 1 Then
                Print(1, " " & PORTNO1 & vbCrLf)
            Else
                Print(1, PORTNO1 & vbCrLf)
            End If
            Print(1, データ取得モード & vbCrLf)
            Print(1, 時系列データフォルダ & vbCrLf)
            Print(1, 読込期間CODE & vbCrLf)
            Print(1, データ削除FLG & vbCrLf)
            Print(1, データ取得日時3 & vbCrLf)
            Print(1, 全銘柄数 & vbCrLf)
            Print(1, 銘柄情報取得モード & vbCrLf)
        Catch ER1

        End Try

        FileClose(1)
    End Sub

    ''' <summary>
    ''' Probes every four-digit code from 1000 to 9999 on the quote site. For each code that exists,
    ''' it reads the name and then the profile page for sector, market, listing date, features,
    ''' fiscal month and interim dividend. Rows pile up in CODESTRING, and the list file is written
    ''' only when more than 400 characters were collected. A successful write stores 全銘柄数, saves the
    ''' settings and sets データ取得FLG1 to 1; otherwise THREADPROC1 calls this again.
    ''' </summary>
    Private Sub 銘柄リスト取得()
        Dim I As Integer
        Dim TT1 As Long
        Dim TT2 As Long
        Dim NN As Date
        Dim J As Integer
        Dim I3 As Integer
        Dim TT3 As Object
        Dim WORKSTRING1 As String
        Dim WORKSTRING As String
        Dim WORKSTRING2 As String
        Dim KABU1 As String = ""
        Dim CODESTRING As String = ""
        Dim WC As System.Net.WebClient
        Dim URL1 As String
        Dim MCODE As String
        Dim NAMESTRING As String
        Dim GYOSYU As String
        Dim JYOHOCODE As String
        Dim JYOHODATE As String
        Dim TOKU As String
        Dim KESSAN As String
        Dim TYUKANHAITO As String

        STOPFLG = 0
        TT2 = Environment.TickCount
        Dim I1 As Integer
        Dim I2 As Integer
        Dim ER2 As Exception = Nothing
        Dim ER4 As Exception = Nothing

        I1 = 1000
        I = I1
        I2 = 9999
        MCODE = Trim(I)

        データ取得日時1 = Now
        データ取得完了日時1 = Now
        Do

            ' Remaining seconds are elapsed × total / done − elapsed. Example: 100 s after start
            ' with I = 1999, done = 1999 − 1000 + 1 = 1000 of 9000 codes, giving 100 × 9000 / 1000
            ' − 100 = 800 s. The result is rounded by adding 0.5 and applying Int.
            TT1 = Environment.TickCount
            TT3 = (TT1 - TT2) / 1000
            TT3 = (((TT3 * (I2 - I1 + 1)) / (I - I1 + 1)) - TT3 + 0.5)
            TT3 = Int(TT3)
            データ取得完了日時1 = DateAdd(DateInterval.Second, TT3, Now)

            WORKSTRING1 = ""
            I3 = 0
            ' Retry loop allowing up to 11 attempts. Each failure increments I3, and success
            ' resets it to 0 and leaves. A nonzero I3 after the loop means every attempt failed,
            ' and the code is skipped as if not found.
            Do
                Try
                    URL1 = "http://quote.yahoo.co.jp/l?s=" & MCODE
                    WC = New System.Net.WebClient()
                    ' Every page is decoded with the same fixed code page, so the Japanese marker
                    ' strings searched below compare against correctly decoded text.
                    WC.Encoding = System.Text.Encoding.GetEncoding(51932)
                    WORKSTRING1 = WC.DownloadString(URL1)
                    WC.Dispose()
                    I3 = 0
                    Exit Do
                Catch ER2
                    I3 = I3 + 1
                End Try
            Loop While I3 > 0 And I3 < 11

            NAMESTRING = ""

            ' Empty Then branch: a not-found marker or exhausted retries leave NAMESTRING empty
            ' and move on to the next code without writing a row.
            If WORKSTRING1.IndexOf("は見つかりませんでした。") >= 0 Or I3 > 0 Then
            Else
                ' The name is the first <td> cell after the link whose target ends with the code
                ' and whose text is the code; everything before that point is cut away first.
                If WORKSTRING1.IndexOf(MCODE & """>" & MCODE & "<") >= 0 Then
                    WORKSTRING = MCODE & """>" & MCODE & "<"
                    WORKSTRING1 = WORKSTRING1.Substring(WORKSTRING1.IndexOf(WORKSTRING) + WORKSTRING.Length)

                    WORKSTRING = "<td>"
                    WORKSTRING1 = WORKSTRING1.Substring(WORKSTRING1.IndexOf(WORKSTRING) + WORKSTRING.Length)

                    WORKSTRING = "</td>"
                    NAMESTRING = WORKSTRING1.Substring(0, WORKSTRING1.IndexOf(WORKSTRING))

                    WORKSTRING1 = ""
                    I3 = 0
                    Do
                        Try
                            URL1 = "http://profile.yahoo.co.jp/biz/fundamental/" & MCODE & ".html"
                            WC = New System.Net.WebClient()
                            WC.Encoding = System.Text.Encoding.GetEncoding(51932)
                            WORKSTRING1 = WC.DownloadString(URL1)
                            WC.Dispose()
                            I3 = 0
                            Exit Do
                        Catch ER4
                            I3 = I3 + 1
                        End Try
                    Loop While I3 > 0 And I3 < 11

                    ' The profile page is parsed only when it loaded and is not the not-found
                    ' page; otherwise the code is listed under no market and gets no row.
                    If WORKSTRING1.IndexOf("<TITLE>Yahoo! Finance (not found)") >= 0 Or I3 > 0 Then
                    Else
                        ' 文字列取得 returns the text from just after each bracketed label up to the
                        ' next '<', or an empty string if the label is missing or the cut fails.
                        WORKSTRING = "【業種分類】"
                        GYOSYU = 文字列取得(WORKSTRING1, WORKSTRING)

                        WORKSTRING = "【市場名】"
                        JYOHOCODE = 文字列取得(WORKSTRING1, WORKSTRING)

                        WORKSTRING = "【上場年月日】"
                        JYOHODATE = 文字列取得(WORKSTRING1, WORKSTRING)

                        WORKSTRING = "【特色】"
                        TOKU = 文字列取得(WORKSTRING1, WORKSTRING)

                        WORKSTRING = "【決算】"
                        KESSAN = 文字列取得(WORKSTRING1, WORKSTRING)

                        WORKSTRING = "【中間配当】"
                        TYUKANHAITO = 文字列取得(WORKSTRING1, WORKSTRING)

                        ' An empty market means the profile lacked the market label, and the code
                        ' gets no row. A '-' market triggers a third download of the quote page,
                        ' which reads the market from a table cell instead.
                        If JYOHOCODE = "" Then
                        Else
                            If JYOHOCODE = "-" Then
                                WORKSTRING1 = ""
                                KABU1 = ""
                                I3 = 0
                                Do
                                    Try
                                        URL1 = "http://quote.yahoo.co.jp/q?s=" & MCODE
                                        WC = New System.Net.WebClient()
                                        WC.Encoding = System.Text.Encoding.GetEncoding(51932)
                                        WORKSTRING1 = WC.DownloadString(URL1)
                                        WC.Dispose()
                                        I3 = 0
                                        Exit Do
                                    Catch ER4
                                        I3 = I3 + 1
                                    End Try
                                Loop While I3 > 0 And I3 < 11

                                If WORKSTRING1.IndexOf("一致する銘柄はありません。") >= 0 Or I3 > 0 Then
                                Else
                                    Try
                                        ' Takes the first cell after the code. While that text
                                        ' still contains a '>' after position 0, it peels one tag
                                        ' level by keeping the text after the first '>' up to the
                                        ' next '<'. Any exception ends the parse, and JYOHOCODE
                                        ' keeps whatever value it last received.
                                        WORKSTRING = ">" & MCODE & "<"
                                        KABU1 = WORKSTRING1.Substring(WORKSTRING1.IndexOf(WORKSTRING) + WORKSTRING.Length)

                                        WORKSTRING = "<td"
                                        KABU1 = KABU1.Substring(KABU1.IndexOf(WORKSTRING) + WORKSTRING.Length)

                                        WORKSTRING = ">"
                                        KABU1 = KABU1.Substring(KABU1.IndexOf(WORKSTRING) + WORKSTRING.Length)

                                        WORKSTRING = "</td>"
                                        JYOHOCODE = KABU1.Substring(0, KABU1.IndexOf(WORKSTRING))

                                        WORKSTRING = ">"
                                        While JYOHOCODE.IndexOf(WORKSTRING) > 0
                                            JYOHOCODE = JYOHOCODE.Substring(JYOHOCODE.IndexOf(WORKSTRING) + WORKSTRING.Length)
                                            WORKSTRING = "<"
                                            JYOHOCODE = JYOHOCODE.Substring(0, JYOHOCODE.IndexOf(WORKSTRING))
                                            WORKSTRING = ">"
                                        End While
                                    Catch ER4
                                    End Try
                                End If
                            End If

                            ' Emits one row per market when the market text is comma-separated.
                            ' Example: 'A,B' adds a row for A inside the loop and a row for B
                            ' after it, so J rises by 2. Row columns are code, name, market,
                            ' sector, listing date, features, fiscal month and interim dividend.
                            While JYOHOCODE.IndexOf(",") >= 0
                                J = J + 1
                                WORKSTRING2 = JYOHOCODE.Substring(0, JYOHOCODE.IndexOf(","))
                                CODESTRING = CODESTRING & MCODE & "," & NAMESTRING & "," & WORKSTRING2 & "," & GYOSYU & "," & JYOHODATE & "," & TOKU & "," & KESSAN & "," & TYUKANHAITO & vbCrLf
                                JYOHOCODE = JYOHOCODE.Substring(JYOHOCODE.IndexOf(",") + 1)
                            End While

                            J = J + 1
                            CODESTRING = CODESTRING & MCODE & "," & NAMESTRING & "," & JYOHOCODE & "," & GYOSYU & "," & JYOHODATE & "," & TOKU & "," & KESSAN & "," & TYUKANHAITO & vbCrLf
                        End If

                    End If

                    ' Lets pending messages run between codes; this stage makes several network
                    ' calls per code.
                    System.Windows.Forms.Application.DoEvents()
                End If
            End If
            ' MCODE <= I2 compares a string with an Integer, and VB converts the text to a number
            ' for the comparison, so the loop ends after code 9999.
            I = I + 1
            MCODE = Trim(I)
        Loop While MCODE <= I2
        TT1 = Environment.TickCount
        TT3 = (TT1 - TT2) / 1000
        ' J counts the data rows, and the three extra account for the fixed index rows written
        ' ahead of them, so 全銘柄数 equals all rows after the two header lines.
        J = J + 3

        ' The 400-character threshold keeps a scan that found almost nothing, for example because
        ' every download failed, from replacing an existing list file.
        If CODESTRING.Length > 400 Then
            FileClose(1)
            I3 = 0
            ' Up to 11 attempts to write the file. Between attempts it waits about one second by
            ' looping on Now, then closes file 1 before retrying.
            Do
                Try
                    ' File layout the other stages depend on: header line, a '取得日時' line split on
                    ' spaces by THREADPROC1, three fixed index rows, then CODESTRING. 業種指標生成 skips
                    ' exactly these five leading lines.
                    FileOpen(1, MYPATH & "system\" & 全銘柄リストファイル, OpenMode.Output)
                    Print(1, "株エンジェル'ズ ハート 全銘柄リストファイル Ver20070308 by LANBERIA Design" & vbCrLf)
                    Print(1, "取得日時 " & データ取得日時1 & vbCrLf)
                    Print(1, "998407,日経平均株価,大証,-,-,-,-,-" & vbCrLf)
                    Print(1, "998405,ＴＯＰＩＸ,東証,-,-,-,-,-" & vbCrLf)
                    Print(1, "23337,ジャスダック,JASDAQ,-,-,-,-,-" & vbCrLf)
                    Print(1, CODESTRING)
                    FileClose(1)
                    全銘柄数 = J : PARASET() : データ取得完了日時1 = Now

                    PARASET()
                    データ取得FLG1 = 1
                    Exit Do
                Catch ER4
                    NN = Now
                    While Now < DateAdd(DateInterval.Second, 1, NN)
                    End While
                    I3 = I3 + 1
                End Try
                FileClose(1)
            Loop While I3 > 0 And I3 < 11
            I3 = 0
        End If

    End Sub

    ''' <summary>
    ''' Reads the J working copy of the list and maps each row's market text to a one-letter suffix.
    ''' It then fetches the detailed quote page for each code and scrapes price, previous close,
    ''' volume, ranges, bid and ask, and fundamentals. Each code becomes one line of 32 quoted
    ''' comma-separated fields. At the end the text goes to the info file under a two-line header,
    ''' or to a '.bu' file beside it if the info file stays locked for 10 s; then the J copy is
    ''' deleted and データ取得FLG2 is set to 1.
    ''' </summary>
    Private Sub 銘柄情報取得()
        Dim I As Integer
        Dim K As Integer
        Dim TT2 As Long
        Dim GG As Integer
        Dim TT1 As Long
        Dim DD(1) As String
        Dim WORKSTRING1 As String = ""
        Dim WORKSTRING As String
        Dim JD As Integer = 0
        Dim CODESTRING As String = ""
        Dim YAHOOCODE As String = ""
        Dim JYOHOCODE As String
        Dim JYOHODATE As String
        Dim GYOSYU As String
        Dim TOKU As String
        Dim KESSAN As String
        Dim TYUKANHAITO As String
        Dim WC As System.Net.WebClient
        Dim URL1 As String
        Dim JG As Integer = 0
        Dim MCODEY As String
        Dim HAKKOSUU As String
        Dim HAITORIMAWARI As String
        Dim H1HAITO As String
        Dim KABUKASYUEKIRITU As String
        Dim H1RIEKI As String
        Dim JYUNSISANBAIRITU As String
        Dim TORIHIKINE As String
        Dim H1KABUNUSISIHON As String
        Dim TORIHIKIJIKOKU As String
        Dim TYOUSEI1KABUEKI As String
        Dim KABUNUSISIHONRIEKIRITU As String
        Dim KABUNUSISIHONHIRITU As String
        Dim KESSANNENGETU As String
        Dim SOUSISANRIEKIRITU As String
        Dim JIKASOUGAKU As String
        Dim NITIJI As String
        Dim ZENJITUOWARINE As String
        Dim DEKIDAKA As String
        Dim HAJIMENE As String
        Dim TAKANE As String
        Dim YASUNE As String
        Dim URIKEHAI As String
        Dim KAIKEHAI As String
        Dim TANGENKABUSUU As String
        Dim MCODE As String
        Dim TI3 As Long
        Dim I11 As Integer

        I = 0
        K = 1
        TT2 = Environment.TickCount

        ' With no stored count the progress estimate assumes 5200 codes; the value is then kept in
        ' 全銘柄数 for later stages.
        If 全銘柄数 = 0 Then 全銘柄数 = 5200

        GG = 全銘柄数
        データ取得日時2 = Now
        データ取得完了日時2 = Now
        Try
            FileClose(2)
            ' Only the header and date lines are skipped, so the three fixed index rows that
            ' follow are fetched like ordinary codes.
            FileOpen(2, MYPATH & "system\J" & 全銘柄リストファイル, OpenMode.Input)
            WORKSTRING1 = LineInput(2)
            WORKSTRING1 = LineInput(2)

            While Not EOF(2)
                I = I + 1

                WORKSTRING1 = LineInput(2)
                DD = Split(WORKSTRING1, ",")
                ' A row with fewer than eight columns throws here. The outer Catch then ends the
                ' whole read loop, and the rows collected so far are still written below.
                MCODE = DD(0) : MCODEY = DD(1) : JYOHOCODE = DD(2) : JYOHODATE = DD(3) : GYOSYU = DD(4) : TOKU = DD(5) : KESSAN = DD(6) : TYUKANHAITO = DD(7)

                ' The first matching substring wins, so order matters: any market text containing
                ' 東 maps to 't' even if it also contains 大. When nothing matches, YAHOOCODE keeps
                ' the previous row's suffix, and it starts empty.
                If JYOHOCODE.IndexOf("福") >= 0 Then
                    YAHOOCODE = "f"
                Else
                    If JYOHOCODE.IndexOf("東") >= 0 Then
                        YAHOOCODE = "t"
                    Else
                        If JYOHOCODE.IndexOf("マザーズ") >= 0 Then
                            YAHOOCODE = "t"
                        Else
                            If JYOHOCODE.IndexOf("札") >= 0 Then
                                YAHOOCODE = "s"
                            Else
                                If JYOHOCODE.IndexOf("名") >= 0 Then
                                    YAHOOCODE = "n"
                                Else
                                    If JYOHOCODE.IndexOf("ヘラクレス") >= 0 Then
                                        YAHOOCODE = "j"
                                    Else
                                        If JYOHOCODE.IndexOf("JASDAQ") >= 0 Then
                                            YAHOOCODE = "q"
                                        Else
                                            If JYOHOCODE.IndexOf("大") >= 0 Then
                                                YAHOOCODE = "o"
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' Same remaining-time formula as the list stage, with K = 1 as the first index.
                ' Example: 50 s elapsed at I = 500 with GG = 5000 gives 50 × 5000 / 500 − 50 = 450
                ' s, and the 0.50001 offset rounds exact halves upward.
                TT1 = Environment.TickCount
                TI3 = (TT1 - TT2) / 1000
                TI3 = Int(((TI3 * (GG - K + 1)) / (I - K + 1)) - TI3 + 0.50001) : データ取得完了日時2 = DateAdd(DateInterval.Second, TI3, Now)

                WORKSTRING1 = "" : JD = 0
                ' Up to 11 download attempts. JD greater than 0 after the loop means they all
                ' failed, and the code contributes no row.
                Do
                    Try
                        URL1 = "http://quote.yahoo.co.jp/q?s=" & MCODE & "." & YAHOOCODE & "&d=t"
                        WC = New System.Net.WebClient()
                        WC.Encoding = System.Text.Encoding.GetEncoding(51932)
                        WORKSTRING1 = WC.DownloadString(URL1)
                        WC.Dispose()
                        JD = 0
                        Exit Do
                    Catch ER2 As Exception
                        JD = JD + 1
                    End Try
                Loop While JD > 0 And JD < 11

                ' '一致する銘柄は' marks an unknown code; such a code is skipped without a row.
                If WORKSTRING1.IndexOf("一致する銘柄は") >= 0 Or JD > 0 Then
                Else
                    Try
                        ' Only the first code's page is checked for the market-closed notice, and
                        ' the flag is only ever raised here, never cleared.
                        If I = 1 Then
                            If WORKSTRING1.IndexOf("日本の証券市場はお休みです。") >= 0 Then
                                お休みFLG = 1
                            End If
                        End If

                        ' Each 文字列取得2 call searches WORKSTRING1 from its start, so a field comes
                        ' from the first occurrence of its label within the current window. The
                        ' Substring cuts between calls only move the window's start past labels
                        ' already used.
                        WORKSTRING = ">現在の日時：<" : NITIJI = 文字列取得2(WORKSTRING1, WORKSTRING)
                        ' Narrows the page to the part after the date label and before the
                        ' portfolio link. If that link text is absent, the inner Catch leaves the
                        ' tail uncut.
                        WORKSTRING1 = WORKSTRING1.Substring(WORKSTRING1.IndexOf(WORKSTRING) + WORKSTRING.Length)
                        WORKSTRING = "ポートフォリオに追加"
                        Try
                            WORKSTRING1 = WORKSTRING1.Substring(0, WORKSTRING1.IndexOf(WORKSTRING))
                        Catch ER1 As Exception
                        End Try
                        WORKSTRING = ">新規デザイン作成" : WORKSTRING1 = WORKSTRING1.Substring(WORKSTRING1.IndexOf(WORKSTRING) + WORKSTRING.Length)
                        ' The trade time comes from the first value after the 取引値 label. The price
                        ' itself is the text after the second '>' following that label, up to the
                        ' next '<'.
                        WORKSTRING = ">取引値<" : TORIHIKIJIKOKU = 文字列取得2(WORKSTRING1, WORKSTRING)
                        WORKSTRING1 = WORKSTRING1.Substring(WORKSTRING1.IndexOf(WORKSTRING) + WORKSTRING.Length)
                        WORKSTRING = ">" : WORKSTRING1 = WORKSTRING1.Substring(WORKSTRING1.IndexOf(WORKSTRING) + WORKSTRING.Length)
                        WORKSTRING = ">" : WORKSTRING1 = WORKSTRING1.Substring(WORKSTRING1.IndexOf(WORKSTRING) + WORKSTRING.Length)
                        WORKSTRING = "<" : TORIHIKINE = WORKSTRING1.Substring(0, WORKSTRING1.IndexOf(WORKSTRING))
                        WORKSTRING = ">前日終値<" : ZENJITUOWARINE = 文字列取得2(WORKSTRING1, WORKSTRING)
                        WORKSTRING1 = WORKSTRING1.Substring(WORKSTRING1.IndexOf(WORKSTRING) + WORKSTRING.Length)
                        WORKSTRING = ">出来高<" : DEKIDAKA = 文字列取得2(WORKSTRING1, WORKSTRING)
                        WORKSTRING = ">時価総額<" : JIKASOUGAKU = 文字列取得2(WORKSTRING1, WORKSTRING)
                        WORKSTRING = ">始値<" : HAJIMENE = 文字列取得2(WORKSTRING1, WORKSTRING)
                        WORKSTRING = ">高値<" : TAKANE = 文字列取得2(WORKSTRING1, WORKSTRING)
                        WORKSTRING = ">安値<" : YASUNE = 文字列取得2(WORKSTRING1, WORKSTRING)
                        WORKSTRING = ">売気配<" : URIKEHAI = 文字列取得2(WORKSTRING1, WORKSTRING)
                        WORKSTRING = ">買気配<" : KAIKEHAI = 文字列取得2(WORKSTRING1, WORKSTRING)
                        ' JG is initialised to 0 and not changed in this method, so the
                        ' fundamentals block runs for every code.
                        If JG = 0 Then
                            WORKSTRING1 = WORKSTRING1.Substring(WORKSTRING1.IndexOf(WORKSTRING) + WORKSTRING.Length)
                            WORKSTRING = ">発行済株式数<" : HAKKOSUU = 文字列取得2(WORKSTRING1, WORKSTRING)
                            WORKSTRING = ">配当利回り<" : HAITORIMAWARI = 文字列取得2(WORKSTRING1, WORKSTRING)
                            WORKSTRING = ">1株配当<" : H1HAITO = 文字列取得2(WORKSTRING1, WORKSTRING)
                            WORKSTRING = ">株価収益率<" : KABUKASYUEKIRITU = 文字列取得2(WORKSTRING1, WORKSTRING)
                            WORKSTRING = ">1株利益<" : H1RIEKI = 文字列取得2(WORKSTRING1, WORKSTRING)
                            WORKSTRING1 = WORKSTRING1.Substring(WORKSTRING1.IndexOf(WORKSTRING) + WORKSTRING.Length)
                            WORKSTRING = ">純資産倍率<" : JYUNSISANBAIRITU = 文字列取得2(WORKSTRING1, WORKSTRING)
                            WORKSTRING = ">1株株主資本<" : H1KABUNUSISIHON = 文字列取得2(WORKSTRING1, WORKSTRING)
                            WORKSTRING = ">株主資本比率<" : KABUNUSISIHONHIRITU = 文字列取得2(WORKSTRING1, WORKSTRING)
                            WORKSTRING = ">株主資本利益率<" : KABUNUSISIHONRIEKIRITU = 文字列取得2(WORKSTRING1, WORKSTRING)
                            WORKSTRING = ">総資産利益率<" : SOUSISANRIEKIRITU = 文字列取得2(WORKSTRING1, WORKSTRING)
                            WORKSTRING = ">調整1株益<" : TYOUSEI1KABUEKI = 文字列取得2(WORKSTRING1, WORKSTRING)
                            WORKSTRING = ">決算年月<" : KESSANNENGETU = 文字列取得2(WORKSTRING1, WORKSTRING)
                            WORKSTRING = ">単元株数<" : TANGENKABUSUU = 文字列取得2(WORKSTRING1, WORKSTRING)
                        End If

                        ' Builds the row in a fixed order: code, name, market, list column 3,
                        ' date-time, trade time, price, previous close, volume, market value,
                        ' open, high, low, ask, bid, the eleven fundamentals, then list columns 4
                        ' to 7. Because these appends come last in the Try, any parse exception
                        ' above drops the code's entire row rather than writing part of it.
                        CODESTRING = CODESTRING & """" & MCODE & """,""" & MCODEY & """,""" & JYOHOCODE & """,""" & JYOHODATE & """,""" & NITIJI & ""","""
                        CODESTRING = CODESTRING & TORIHIKIJIKOKU & """,""" & TORIHIKINE & """,""" & ZENJITUOWARINE & """,""" & DEKIDAKA & ""","""
                        CODESTRING = CODESTRING & JIKASOUGAKU & """,""" & HAJIMENE & """,""" & TAKANE & """,""" & YASUNE & ""","""
                        CODESTRING = CODESTRING & URIKEHAI & """,""" & KAIKEHAI & """,""" & HAKKOSUU & """,""" & HAITORIMAWARI & ""","""
                        CODESTRING = CODESTRING & H1HAITO & """,""" & KABUKASYUEKIRITU & """,""" & H1RIEKI & """,""" & JYUNSISANBAIRITU & ""","""
                        CODESTRING = CODESTRING & H1KABUNUSISIHON & """,""" & KABUNUSISIHONHIRITU & """,""" & KABUNUSISIHONRIEKIRITU & """,""" & SOUSISANRIEKIRITU & ""","""
                        CODESTRING = CODESTRING & TYOUSEI1KABUEKI & """,""" & KESSANNENGETU & """,""" & TANGENKABUSUU & ""","""
                        CODESTRING = CODESTRING & GYOSYU & """,""" & TOKU & """,""" & KESSAN & """,""" & TYUKANHAITO & """" & vbCrLf
                    Catch ER4 As Exception
                    End Try
                End If
                ' Runs once per list row, whether or not the code produced a row.
                System.Windows.Forms.Application.DoEvents()
            End While
        Catch ER3 As Exception
        End Try
        FileClose(1)

        ' Retries opening the info file for up to 10 s of ticks, which covers a reader briefly
        ' holding it. I11 = 1 records success so the backup path is skipped.
        TT2 = Environment.TickCount
        I11 = 0
        Do
            Try
                FileOpen(1, MYPATH & 銘柄情報ファイル, OpenMode.Output)
                Print(1, "株エンジェル'ズ ハート 銘柄情報ファイル Ver20070308 by LANBERIA Design" & vbCrLf)
                Print(1, "取得日時 " & データ取得日時2 & vbCrLf)
                Print(1, CODESTRING)
                I11 = 1
                Exit Do
            Catch ER2 As Exception
            End Try
            TT1 = Environment.TickCount
        Loop While TT1 - TT2 < 10000

        ' Fallback when the real info file could not be opened for 10 s: the same content goes to
        ' the same path with '.bu' appended, again retried for 10 s.
        If I11 = 0 Then
            TT2 = Environment.TickCount
            Do
                Try
                    FileOpen(1, MYPATH & 銘柄情報ファイル & ".bu", OpenMode.Output)
                    Print(1, "株エンジェル'ズ ハート 銘柄情報ファイル Ver20070308 by LANBERIA Design" & vbCrLf)
                    Print(1, "取得日時 " & データ取得日時2 & vbCrLf)
                    Print(1, CODESTRING)
                    Exit Do
                Catch ER2 As Exception
                End Try
                TT1 = Environment.TickCount
            Loop While TT1 - TT2 < 10000
        End If

        FileClose(1)

        FileClose(2)
        データ取得完了日時2 = Now
        ' The J copy is deleted once the stage ends; THREADPROC2 recreates it from the list file
        ' before every attempt.
        System.IO.File.Delete(MYPATH & "system\J" & 全銘柄リストファイル)
        データ取得FLG2 = 1

    End Sub
    ''' <summary>
    ''' Brings each code's daily history file up to date for the chosen span. It reads the stored
    ''' file to find which dates are already covered, downloads only the missing date ranges from
    ''' paged quote tables, and rewrites the file newest first. Per code there are two ranges, each
    ''' running from DDM2 (start) to DDM (end): range 1 covers days after the newest stored row and
    ''' range 2 days before the oldest. A split adjustment found in new data causes older data to be
    ''' refetched instead of kept. When the whole list is done, it builds the sector series, saves
    ''' settings and sets データ取得FLG3.
    ''' </summary>
    Private Sub 時系列取得()
        Dim TT5 As Long
        Dim GG As Integer
        Dim TT1 As Long
        Dim TT3 As Object
        Dim DD(1) As String
        Dim WORKSTRING1 As String = ""
        Dim WORKSTRING As String
        Dim CODESTRING As String = ""
        Dim BASICSTRING As String = ""
        Dim YAHOOCODE2 As String = ""
        Dim JYOHOCODE As String
        Dim WC As System.Net.WebClient
        Dim URL1 As String
        Dim MCODEY As String
        Dim MCODE As String
        Dim TI2 As Date
        Dim TI3 As Date
        Dim TI5 As String
        Dim TI6 As String
        Dim TI4HK As String
        Dim TI5HK As String
        Dim TI6HK As String
        Dim DDM() As System.DateTime
        Dim GG2 As Integer = 0

        Dim DATASTRING As String = ""
        Dim HK1 As Date
        Dim HK2 As Date
        Dim HIZUKE() As Date
        Dim YAHAJIME() As Double
        Dim YASINE() As Double
        Dim YATAKANE() As Double
        Dim YATOTU() As Double
        Dim YATOTUADJ() As Double
        Dim MVOLUME() As Long
        Dim ER1 As Exception = Nothing
        Dim CODESTRING2 As String = ""
        Dim JOK As Integer = 0
        Dim DDM2() As Date
        Dim WORKSTRING4 As String = ""
        Dim MSTRING7 As String
        Dim MSTRING33 As String = ""
        Dim JI As Integer
        Dim KO As Integer
        Dim JK3 As Integer
        Dim JI4 As Integer = 0
        Dim JG2 As Integer = 0

        DDM = New Date(2) {}
        DDM2 = New Date(2) {}
        JI4 = 0 : WORKSTRING4 = "" : JOK = 0

        LOGOUT("時系列開始 " & Now)
        Dim JI2 As Date
        Dim TJ1 As Date = Today

        ' Before 15:10 today's session is not treated as complete, so the end date TJ1 steps back
        ' one day. A Sunday end date then moves back two days and a Saturday one, landing on
        ' Friday; for example Monday 10:00 becomes Sunday, then Friday.
        If Now < TJ1 & " 15:10:00" Then
            TJ1 = DateAdd(DateInterval.Day, -1, TJ1)
        End If

        If Weekday(TJ1, FirstDayOfWeek.Sunday) = vbSunday Then
            TJ1 = DateAdd(DateInterval.Day, -2, TJ1)
        Else
            If Weekday(TJ1, FirstDayOfWeek.Sunday) = vbSaturday Then
                TJ1 = DateAdd(DateInterval.Day, -1, TJ1)
            End If
        End If

        ' Turns the span code into the start date JI2 counted back from TJ1. A code above 7 leaves
        ' JI2 at the Date default.
        If 読込期間CODE = 0 Then 読込期間CODE = 1

        If 読込期間CODE = 1 Then
            JI2 = DateAdd(DateInterval.Month, -1, TJ1)
        Else
            If 読込期間CODE = 2 Then
                JI2 = DateAdd(DateInterval.Month, -3, TJ1)
            Else
                If 読込期間CODE = 3 Then
                    JI2 = DateAdd(DateInterval.Month, -6, TJ1)
                Else
                    If 読込期間CODE = 4 Then
                        JI2 = DateAdd(DateInterval.Year, -1, TJ1)
                    Else
                        If 読込期間CODE = 5 Then
                            JI2 = DateAdd(DateInterval.Year, -2, TJ1)
                        Else
                            If 読込期間CODE = 6 Then
                                JI2 = DateAdd(DateInterval.Year, -3, TJ1)
                            Else
                                If 読込期間CODE = 7 Then
                                    JI2 = DateAdd(DateInterval.Year, -4, TJ1)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        STOPFLG = 0

        ' The trailing backslash lets file names be appended directly; CreateDirectory succeeds
        ' when the folder already exists.
        Dim 時系列パス As String = 時系列データフォルダ & "\"
        System.IO.Directory.CreateDirectory(時系列パス)

        Dim GDATE As Date
        Dim GG1 As Integer = 0
        Dim GG3 As Integer = 1
        Dim TI4 As String
        Dim TI1 As Date
        Dim 分割FLG As Integer = 0

        TT5 = Environment.TickCount
        GDATE = Now
        データ取得日時3 = GDATE
        データ取得完了日時3 = GDATE

        If 全銘柄数 = 0 Then 全銘柄数 = 5200
        GG2 = 全銘柄数

        LOGOUT("JMAX " & GG2)
        Try
            FileClose(3)
            ' Skips header and date lines only, so the fixed index rows are processed too; their
            ' codes are longer than four digits and their files sit at the root of the history
            ' folder.
            FileOpen(3, MYPATH & "system\T" & 全銘柄リストファイル, OpenMode.Input)
            WORKSTRING1 = LineInput(3)
            WORKSTRING1 = LineInput(3)

            While Not EOF(3)
                LOGOUT("銘柄情報LOOP開始 " & Now)
                If STOPFLG = 1 Then Exit While
                GG1 = GG1 + 1
                WORKSTRING1 = LineInput(3)
                DD = Split(WORKSTRING1, ",")
                MCODE = DD(0) : MCODEY = DD(1) : JYOHOCODE = DD(2)

                If JYOHOCODE.IndexOf("福") >= 0 Then
                    YAHOOCODE2 = "f"
                Else
                    If JYOHOCODE.IndexOf("東") >= 0 Then
                        YAHOOCODE2 = "t"
                    Else
                        If JYOHOCODE.IndexOf("マザーズ") >= 0 Then
                            YAHOOCODE2 = "t"
                        Else
                            If JYOHOCODE.IndexOf("札") >= 0 Then
                                YAHOOCODE2 = "s"
                            Else
                                If JYOHOCODE.IndexOf("名") >= 0 Then
                                    YAHOOCODE2 = "n"
                                Else
                                    If JYOHOCODE.IndexOf("ヘラクレス") >= 0 Then
                                        YAHOOCODE2 = "j"
                                    Else
                                        If JYOHOCODE.IndexOf("JASDAQ") >= 0 Then
                                            YAHOOCODE2 = "q"
                                        Else
                                            If JYOHOCODE.IndexOf("大") >= 0 Then YAHOOCODE2 = "o"
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' Progress estimate as in the other stages, with GG1 rows done out of GG2.
                ' Example: 200 s after 400 of 5200 rows gives 200 × 5200 / 400 − 200 = 2400 s.
                TT1 = Environment.TickCount : TT3 = (TT1 - TT5) / 1000 : TT3 = Int((((TT3 * (GG2 - GG3 + 1)) / (GG1 - GG3 + 1)) - TT3 + 0.5)) : データ取得完了日時3 = DateAdd(DateInterval.Second, TT3, Now)

                CODESTRING2 = "" : JG2 = 0

                ' Default ranges for a code with no stored file: range 1 covers JI2 to TJ1, and
                ' range 2 runs from TJ1 back to JI2, so it is inverted and skipped. The whole span
                ' is fetched in one range.
                DDM2(1) = JI2 : DDM(1) = TJ1 : DDM2(2) = TJ1 : DDM(2) = JI2 : DATASTRING = ""

                HK1 = TJ1 : HK2 = JI2

                FileClose(4)
                JOK = 0

                Try
                    ' Thousand bucket of the code, e.g. 1234 goes to '1000\'. Codes above 9999 use
                    ' the root, and the file name is code plus market suffix plus '.txt', e.g.
                    ' 1000\1234t.txt.
                    WORKSTRING4 = Trim(Int(MCODE / 1000) * 1000) & "\"

                    If MCODE > 9999 Then WORKSTRING4 = ""

                    ' The first line is the newest stored row. HK1 keeps its date and BASICSTRING
                    ' keeps the line itself, because later steps either keep it or refetch that
                    ' day.
                    FileOpen(4, 時系列パス & WORKSTRING4 & MCODE & YAHOOCODE2 & ".txt", OpenMode.Input) : CODESTRING2 = LineInput(4) : DD = Split(CODESTRING2, ",")
                    HK1 = DD(0) : BASICSTRING = CODESTRING2 & vbCrLf : TI2 = DD(0)
                    ' Stored rows must be strictly newer to older. A row that is not older than
                    ' the one before it is left out of DATASTRING and sets JOK, so the file gets
                    ' rewritten without it.
                    While Not EOF(4)
                        CODESTRING2 = LineInput(4) : DD = Split(CODESTRING2, ",") : TI3 = DD(0)
                        ' With trimming on, reading stops at the first row older than JI2, and
                        ' that row and all later ones are left out of what gets kept.
                        If データ削除FLG = 1 Then
                            HK2 = DD(0)
                            If JI2 <= HK2 Then
                                If TI2 > TI3 Then
                                    DATASTRING = DATASTRING & CODESTRING2 & vbCrLf
                                Else
                                    JOK = 1
                                End If
                            Else
                                Exit While
                            End If
                        Else
                            If TI2 > TI3 Then
                                DATASTRING = DATASTRING & CODESTRING2 & vbCrLf
                            Else
                                JOK = 1
                            End If
                        End If
                        TI2 = TI3
                    End While
                    FileClose(4)
                    ' HK2 is the date of the last row read: the oldest stored date, or the first
                    ' date before JI2 when trimming stopped early.
                    HK2 = DD(0)

                    ' Stored data already reaches TJ1: range 1 would end the day before HK1 while
                    ' starting at HK1, so it is skipped, and the newest line is kept in
                    ' DATASTRING.
                    If TJ1 <= HK1 Then
                        DDM(1) = DateAdd(DateInterval.Day, -1, HK1) : DATASTRING = BASICSTRING & DATASTRING
                    End If

                    ' Stored data starts after JI2, so range 2 fetches JI2 up to the day before
                    ' the oldest stored row.
                    If JI2 < HK2 Then
                        DDM(2) = DateAdd(DateInterval.Day, -1, HK2) : DDM2(2) = JI2
                    End If

                    ' Range 1 starts at the newest stored date, so that day is downloaded again,
                    ' and its stored line is left out of DATASTRING unless the branch above kept
                    ' it. If JI2 is later than HK1, the stored line is kept instead.
                    If JI2 <= HK1 Then
                        DDM2(1) = HK1
                    Else
                        DATASTRING = BASICSTRING & DATASTRING
                    End If

                    Try
                        ' For codes above 9999 whose stored rows contain no '.', the ranges return
                        ' to the full-span defaults, forcing the whole span to be fetched again.
                        If MCODE > 9999 Then
                            If DATASTRING.IndexOf(".") < 0 Then
                                DDM(1) = TJ1 : DDM2(1) = JI2 : DDM(2) = JI2 : DDM2(2) = TJ1
                            End If
                        End If
                    Catch ER1
                    End Try
                Catch ER1
                End Try

                FileClose(4)

                ' Rewrites the file from DATASTRING when out-of-order rows were dropped, so the
                ' cleaned rows are on disk even if no download succeeds afterwards.
                If JOK = 1 Then
                    Try
                        FileOpen(4, 時系列パス & WORKSTRING4 & MCODE & YAHOOCODE2 & ".txt", OpenMode.Output)
                        Print(4, DATASTRING) : FileClose(4)
                    Catch ER1
                    End Try
                    FileClose(4)
                End If

                LOGOUT("暫定開始日(1) " & DDM(1))
                LOGOUT("暫定開始日(2) " & DDM(2))
                LOGOUT("暫定完了日(1) " & DDM2(1))
                LOGOUT("暫定完了日(2) " & DDM2(2))
                分割FLG = 0

                CODESTRING = ""
                JI4 = 0

                ' Range 1 (newer days) runs before range 2 (older days), so CODESTRING builds
                ' newest first: new rows, then stored rows, then older rows.
                For JK3 = 1 To 2

                    If STOPFLG = 1 Then Exit For
                    ' A range is fetched only when its end is not before its start; inverted
                    ' ranges mark nothing to fetch.
                    If DDM(JK3) >= DDM2(JK3) Then
                        ' Splits the start (DDM2) and end (DDM) dates into year, month and day
                        ' text for the query parameters.
                        TI4 = DatePart(DateInterval.Year, DDM2(JK3), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                        TI5 = DatePart(DateInterval.Month, DDM2(JK3), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                        TI6 = DatePart(DateInterval.Day, DDM2(JK3), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                        TI4HK = DatePart(DateInterval.Year, DDM(JK3), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                        TI5HK = DatePart(DateInterval.Month, DDM(JK3), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                        TI6HK = DatePart(DateInterval.Day, DDM(JK3), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                        GG = 0

                        Do
                            If STOPFLG = 1 Then Exit Do
                            If GG = 0 Then
                                ' Pages after the first add a row offset of 50 per page: GG = 2
                                ' asks for offset 100.
                                URL1 = "http://table.yahoo.co.jp/t?c=" & TI4 & "&a=" & TI5 & "&b=" & TI6 & "&f=" & TI4HK & "&d=" & TI5HK & "&e=" & TI6HK & "&g=d&s=" & MCODE & "." & YAHOOCODE2
                            Else
                                URL1 = "http://table.yahoo.co.jp/t?c=" & TI4 & "&a=" & TI5 & "&b=" & TI6 & "&f=" & TI4HK & "&d=" & TI5HK & "&e=" & TI6HK & "&g=d&s=" & MCODE & "." & YAHOOCODE2 & "&y=" & Trim(GG * 50)
                            End If
                            JG2 = 0
                            LOGOUT("URL " & URL1)
                            ' Up to 3 download attempts per page. MSTRING33 keeps the raw page
                            ' text, because the paging test at the loop end needs it after
                            ' CODESTRING2 has been cut down.
                            Do
                                If STOPFLG = 1 Then Exit Do
                                Try
                                    WC = New System.Net.WebClient() : WC.Encoding = System.Text.Encoding.GetEncoding(51932) : CODESTRING2 = WC.DownloadString(URL1) : LOGOUT("URL " & URL1) : LOGOUT(CODESTRING2)
                                    MSTRING33 = CODESTRING2 : WC.Dispose()
                                    Exit Do
                                Catch ER1
                                    LOGOUT("URLERROR " & ER1.ToString)
                                    JG2 = JG2 + 1
                                End Try
                            Loop While JG2 > 0 And JG2 < 3

                            JG2 = 0
                            ' The no-data marker leaves this page with no rows; the paging test
                            ' then reads MSTRING33.
                            If CODESTRING2.IndexOf("データはありません。") >= 0 Then
                            Else
                                LOGOUT("DATA取得OK " & Now) : LOGOUT("J " & GG1 & " " & Now)
                                ' The table body starts after the last header label, which is
                                ' '調整後終値*' for four-character codes and '終値' for longer ones, and
                                ' ends before the next '<table border'.
                                If MCODE.Length > 4 Then MSTRING7 = "終値" Else MSTRING7 = "調整後終値*"
                                LOGOUT("MCODE" & MCODE)
                                CODESTRING2 = CODESTRING2.Substring(CODESTRING2.IndexOf(MSTRING7) + MSTRING7.Length) : LOGOUT("1  " & Now) : LOGOUT(CODESTRING2)
                                MSTRING7 = "<table border" : LOGOUT(MSTRING7) : LOGOUT(CODESTRING2.IndexOf(MSTRING7))
                                CODESTRING2 = CODESTRING2.Substring(0, CODESTRING2.IndexOf(MSTRING7)) : LOGOUT("2  " & Now)

                                ' Shrinks every column array to index 0 only, dropping the
                                ' previous page's values; rows are stored from index 1.
                                ReDim Preserve HIZUKE(0)
                                ReDim Preserve YAHAJIME(0)
                                ReDim Preserve YATAKANE(0)
                                ReDim Preserve YASINE(0)
                                ReDim Preserve YATOTU(0)
                                ReDim Preserve MVOLUME(0)
                                ReDim Preserve YATOTUADJ(0)

                                JI = 1
                                ' Each pass consumes one table row cell by cell in a fixed order:
                                ' date, open, high, low and bold close, then for four-character
                                ' codes volume and adjusted close. A missing cell throws, and the
                                ' outer Catch at the end of the method catches it.
                                While CODESTRING2.IndexOf("<td>") >= 0

                                    LOGOUT("3 " & JI)
                                    If STOPFLG = 1 Then Exit While
                                    ReDim Preserve HIZUKE(JI)
                                    ReDim Preserve YAHAJIME(JI)
                                    ReDim Preserve YATAKANE(JI)
                                    ReDim Preserve YASINE(JI)
                                    ReDim Preserve YATOTU(JI)
                                    ReDim Preserve MVOLUME(JI)
                                    ReDim Preserve YATOTUADJ(JI)
                                    WORKSTRING = "<td><small>" : CODESTRING2 = CODESTRING2.Substring(CODESTRING2.IndexOf(WORKSTRING) + WORKSTRING.Length) : WORKSTRING = "</small></td>" : HIZUKE(JI) = CODESTRING2.Substring(0, CODESTRING2.IndexOf(WORKSTRING))
                                    WORKSTRING = "<td><small>" : CODESTRING2 = CODESTRING2.Substring(CODESTRING2.IndexOf(WORKSTRING) + WORKSTRING.Length) : WORKSTRING = "</small></td>" : YAHAJIME(JI) = CODESTRING2.Substring(0, CODESTRING2.IndexOf(WORKSTRING))
                                    WORKSTRING = "<td><small>" : CODESTRING2 = CODESTRING2.Substring(CODESTRING2.IndexOf(WORKSTRING) + WORKSTRING.Length) : WORKSTRING = "</small></td>" : YATAKANE(JI) = CODESTRING2.Substring(0, CODESTRING2.IndexOf(WORKSTRING))
                                    WORKSTRING = "<td><small>" : CODESTRING2 = CODESTRING2.Substring(CODESTRING2.IndexOf(WORKSTRING) + WORKSTRING.Length) : WORKSTRING = "</small></td>" : YASINE(JI) = CODESTRING2.Substring(0, CODESTRING2.IndexOf(WORKSTRING))
                                    WORKSTRING = "<td><small><b>" : CODESTRING2 = CODESTRING2.Substring(CODESTRING2.IndexOf(WORKSTRING) + WORKSTRING.Length) : WORKSTRING = "</b></small></td>" : YATOTU(JI) = CODESTRING2.Substring(0, CODESTRING2.IndexOf(WORKSTRING))

                                    ' Four-character codes carry volume and adjusted close, and
                                    ' prices are rounded to whole numbers with Int(x + 0.5):
                                    ' 1234.5 becomes 1235 and 1234.4 becomes 1234. Other codes
                                    ' have no volume, and the adjusted close copies the close.
                                    If MCODE.Length = 4 Then
                                        WORKSTRING = "<td><small>" : CODESTRING2 = CODESTRING2.Substring(CODESTRING2.IndexOf(WORKSTRING) + WORKSTRING.Length) : WORKSTRING = "</small></td>" : MVOLUME(JI) = CODESTRING2.Substring(0, CODESTRING2.IndexOf(WORKSTRING))
                                        WORKSTRING = "<td><small>" : CODESTRING2 = CODESTRING2.Substring(CODESTRING2.IndexOf(WORKSTRING) + WORKSTRING.Length) : WORKSTRING = "</small></td>" : YATOTUADJ(JI) = CODESTRING2.Substring(0, CODESTRING2.IndexOf(WORKSTRING))
                                        YAHAJIME(JI) = Int(YAHAJIME(JI) + 0.5) : YATOTU(JI) = Int(YATOTU(JI) + 0.5) : YATAKANE(JI) = Int(YATAKANE(JI) + 0.5) : YASINE(JI) = Int(YASINE(JI) + 0.5) : YATOTUADJ(JI) = Int(YATOTUADJ(JI) + 0.5)
                                    Else
                                        YATOTUADJ(JI) = YATOTU(JI)
                                    End If
                                    ' Only rows fetched in range 1 can raise the split flag; an
                                    ' adjusted close that differs from the close means past prices
                                    ' were rescaled.
                                    If JK3 = 1 Then
                                        If 分割FLG = 0 Then
                                            If YATOTUADJ(JI) <> YATOTU(JI) Then
                                                分割FLG = 1
                                            End If
                                        End If
                                    End If
                                    JI = JI + 1
                                End While

                                ' Appends the parsed rows as seven comma-separated columns, the
                                ' layout 業種指標生成 reads back. JI4 = 1 records that there is
                                ' something to write.
                                KO = JI - 1
                                For JI = 1 To KO
                                    JI4 = 1
                                    If STOPFLG = 1 Then Exit For
                                    CODESTRING = CODESTRING & HIZUKE(JI) & "," & YAHAJIME(JI) & "," & YATAKANE(JI) & ","
                                    CODESTRING = CODESTRING & YASINE(JI) & "," & YATOTU(JI) & "," & MVOLUME(JI) & "," & YATOTUADJ(JI) & vbCrLf
                                Next
                            End If
                            GG = GG + 1
                            If STOPFLG = 1 Then Exit Do
                        Loop While MSTRING33.IndexOf("次の") >= 0

                    End If

                    ' After a split, stored rows are discarded, and range 2 is reset to cover JI2
                    ' up to the day before range 1 started, so older prices come back from the
                    ' source already adjusted. Without a split, stored rows are appended after the
                    ' new ones.
                    If 分割FLG = 1 Then
                        DDM(2) = DateAdd(DateInterval.Day, -1, DDM2(1))
                        DDM2(2) = JI2
                        DATASTRING = ""
                    Else
                        If DATASTRING = "" Then
                        Else
                            CODESTRING = CODESTRING & DATASTRING : DATASTRING = ""
                        End If
                    End If

                    If STOPFLG = 1 Then Exit For

                Next

                分割FLG = 0 : JG2 = 0
                FileClose(4)
                ' Overwrites the file only when at least one row was downloaded. Up to 11 attempts
                ' are made, about one second apart, and STOPFLG can end the retries.
                If JI4 = 1 Then
                    Do
                        If STOPFLG = 1 Then Exit Do
                        Try
                            FileOpen(4, 時系列パス & WORKSTRING4 & MCODE & YAHOOCODE2 & ".txt", OpenMode.Output) : Print(4, CODESTRING)
                            Exit Do
                        Catch ER1
                            TI1 = Now
                            While Now < DateAdd(DateInterval.Second, 1, TI1)
                            End While
                            JG2 = JG2 + 1
                        End Try

                        FileClose(4)
                    Loop While JG2 > 0 And JG2 < 11

                    FileClose(4)
                End If

                DATASTRING = "" : System.Windows.Forms.Application.DoEvents()
                If STOPFLG = 1 Then Exit While

            End While
        Catch ER1
            ' Any exception not caught inside the loop lands here, including the list copy missing
            ' or a parse failure in a downloaded table. Files are closed, and the method returns
            ' without setting データ取得FLG3, so THREADPROC3 calls it again from the first code.
            LOGOUT("銘柄リストファイなし " & ER1.ToString())

            FileClose(3)
            FileClose(4)
            Exit Sub

        End Try

        FileClose(3)
        FileClose(4)
        ' The sector series need the T copy and the refreshed history files, so they are built
        ' before the copy is deleted and the flag is set.
        CODESTRING2 = "" : 業種指標生成()
        データ取得完了日時3 = GDATE : データ取得日時3 = GDATE : PARASET()
        System.IO.File.Delete(MYPATH & "system\T" & 全銘柄リストファイル) : データ取得FLG3 = 1 : LOGOUT("時系列END " & Now)
    End Sub

    ''' <summary>
    ''' Builds one averaged daily series per sector, 34 in all, written as codes 10001 to 10034 at
    ''' the history root. Each member stock is normalised so that the first row of its file scores
    ''' 10000. It reads the T list copy, matches each stock's sector to GI5, loads its history, sums
    ''' normalised values per date, divides by member counts, sorts newest first and writes each
    ''' series.
    ''' </summary>
    Private Sub 業種指標生成()
        Dim DD(1) As String
        Dim CODESTRING As String = ""
        Dim YAHOOCODE2 As String = ""
        Dim JYOHOCODE As String
        Dim GYOSYU As String
        Dim MCODEY As String
        Dim MCODE As String
        Dim ER1 As Exception = Nothing
        Dim HK1 As Date
        Dim JI As Integer
        Dim HG As Integer
        Dim WORKSTRING4 As String

        Dim HAJIMENE As Long
        Dim TAKANE As Long
        Dim YASUNE As Long
        Dim OWARINE As Long
        Dim DEKIDAKA As Long
        Dim CHOSEINE As Long
        Dim BAIRITU As Single

        Dim GI2() As 銘柄配列 = Nothing
        Dim GI4() As 業種母数配列 = Nothing
        Dim GI5() As 業種配列配列 = Nothing
        ' Number of sectors. GI5, GI4 and GI2 are all used from index 1 to 34, so the same index
        ' means the same sector in each.
        Dim GI7 As Integer = 34

        Dim GJ1 As Integer
        Dim GJ2 As Integer
        Dim GJ3 As Integer
        Dim GJ4 As Integer
        Dim GJ5 As Integer
        Dim GJ6 As Integer
        Dim KOKU As Integer

        ReDim Preserve GI5(GI7)

        GI5(1).名称 = "ガラス・土石製品"
        GI5(2).名称 = "ゴム製品"
        GI5(3).名称 = "サービス業"
        GI5(4).名称 = "その他金融業"
        GI5(5).名称 = "その他製品"
        GI5(6).名称 = "パルプ・紙"
        GI5(7).名称 = "医薬品"
        GI5(8).名称 = "卸売業"
        GI5(9).名称 = "化学"
        GI5(10).名称 = "海運業"
        GI5(11).名称 = "機械"
        GI5(12).名称 = "金属製品"
        GI5(13).名称 = "銀行業"
        GI5(14).名称 = "空運業"
        GI5(15).名称 = "建設業"
        GI5(16).名称 = "鉱業"
        GI5(17).名称 = "小売業"
        GI5(18).名称 = "証券業"
        GI5(19).名称 = "食料品"
        GI5(20).名称 = "水産・農林業"
        GI5(21).名称 = "精密機器"
        GI5(22).名称 = "石油・石炭製品"
        GI5(23).名称 = "繊維製品"
        GI5(24).名称 = "倉庫・運輸関連業"
        GI5(25).名称 = "情報・通信"
        GI5(26).名称 = "鉄鋼"
        GI5(27).名称 = "電気・ガス業"
        GI5(28).名称 = "電気機器"
        GI5(29).名称 = "非鉄金属"
        GI5(30).名称 = "不動産業"
        GI5(31).名称 = "保険業"
        GI5(32).名称 = "輸送用機器"
        GI5(33).名称 = "陸運業"
        GI5(34).名称 = "その他"

        GJ2 = 0

        ReDim Preserve GI4(GI7)

        Dim 時系列パス As String = 時系列データフォルダ & "\"
        System.IO.Directory.CreateDirectory(時系列パス)

        GJ2 = 0
        ' GI2 entries are created in GI5 order with Code 10000 + n, and each starts with only the
        ' empty index-0 bar.
        For GJ1 = 1 To GI7
            GJ2 = GJ2 + 1
            ReDim Preserve GI2(GJ2)
            GI2(GJ2).Code = 10000 + GJ1 : GI2(GJ2).銘称 = GI5(GJ1).名称 : GI2(GJ2).業種 = GI5(GJ1).名称 : GI2(GJ2).市場R = "全市場"
            GI2(GJ2).日足数 = 0 : ReDim GI2(GJ2).日足(GI2(GJ2).日足数)
        Next

        Try
            ' Skips five lines: the header, the date line and the three fixed index rows, so only
            ' stock rows follow.
            FileClose(3) : FileOpen(3, MYPATH & "system\T" & 全銘柄リストファイル, OpenMode.Input) : CODESTRING = LineInput(3) : CODESTRING = LineInput(3) : CODESTRING = LineInput(3) : CODESTRING = LineInput(3) : CODESTRING = LineInput(3)

            While Not EOF(3)
                If STOPFLG = 1 Then Exit While
                CODESTRING = LineInput(3) : DD = Split(CODESTRING, ",") : MCODE = DD(0) : MCODEY = DD(1) : JYOHOCODE = DD(2) : GYOSYU = DD(3)

                If JYOHOCODE.IndexOf("福") >= 0 Then
                    YAHOOCODE2 = "f"
                Else
                    If JYOHOCODE.IndexOf("東") >= 0 Then
                        YAHOOCODE2 = "t"
                    Else
                        If JYOHOCODE.IndexOf("マザーズ") >= 0 Then
                            YAHOOCODE2 = "t"
                        Else
                            If JYOHOCODE.IndexOf("札") >= 0 Then
                                YAHOOCODE2 = "s"
                            Else
                                If JYOHOCODE.IndexOf("名") >= 0 Then
                                    YAHOOCODE2 = "n"
                                Else
                                    If JYOHOCODE.IndexOf("ヘラクレス") >= 0 Then
                                        YAHOOCODE2 = "j"
                                    Else
                                        If JYOHOCODE.IndexOf("JASDAQ") >= 0 Then
                                            YAHOOCODE2 = "q"
                                        Else
                                            If JYOHOCODE.IndexOf("大") >= 0 Then YAHOOCODE2 = "o"
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                JI = 0
                ' A '-' sector is grouped under その他. Sector text matching none of the 34 names
                ' gives JI = 0, and that stock is skipped.
                If GYOSYU = "-" Then GYOSYU = "その他"

                For GJ1 = 1 To GI7
                    If GYOSYU = GI5(GJ1).名称 Then
                        JI = GJ1
                        Exit For
                    End If
                Next
                If JI = 0 Then Continue While
                FileClose(1)
                HG = 0
                Try
                    ' Same path rule as 時系列取得: thousand bucket for codes up to 9999, root for
                    ' longer ones, plus the market suffix.
                    WORKSTRING4 = Trim(Int(MCODE / 1000) * 1000) & "\" : If MCODE > 9999 Then WORKSTRING4 = ""
                    FileOpen(1, 時系列パス & WORKSTRING4 & MCODE & YAHOOCODE2 & ".txt", OpenMode.Input)
                    HG = 0

                    While Not EOF(1)

                        ' Columns are date, open, high, low, close, volume and adjusted close. The
                        ' numeric text is stored in Long variables, so fractional values become
                        ' whole numbers.
                        CODESTRING = LineInput(1) : DD = Split(CODESTRING, ",") : HK1 = DD(0) : HAJIMENE = DD(1) : TAKANE = DD(2) : YASUNE = DD(3) : OWARINE = DD(4) : DEKIDAKA = DD(5) : CHOSEINE = DD(6)

                        ' Rescales a row whose adjusted close differs from the close. Example:
                        ' close 1000 and adjusted 500 give ratio 2, so prices are halved and
                        ' volume doubled, and the results are stored back as whole numbers.
                        If CHOSEINE = OWARINE Then
                        Else
                            If CHOSEINE > 0 Then
                                BAIRITU = OWARINE / CHOSEINE
                                OWARINE = OWARINE / BAIRITU
                                HAJIMENE = HAJIMENE / BAIRITU
                                YASUNE = YASUNE / BAIRITU
                                TAKANE = TAKANE / BAIRITU
                                DEKIDAKA = DEKIDAKA * BAIRITU
                            End If
                        End If

                        ' HG is the base price of this stock: the close of its first row with a
                        ' nonzero close, which is the newest row because files are stored newest
                        ' first.
                        If HG = 0 Then HG = OWARINE

                        GJ3 = 0
                        GJ6 = 0
                        ' Linear search for a bar with the same date in this sector; when none
                        ' exists GJ3 stays 0.
                        For GJ6 = 1 To GI2(JI).日足数
                            If GI2(JI).日足(GJ6).日付 = HK1 Then
                                GJ3 = GJ6
                                Exit For
                            End If
                        Next

                        ' A new date appends a bar to the sector and grows the matching counter
                        ' array in step, so the two arrays keep equal bounds.
                        If GJ3 = 0 Then
                            GI2(JI).日足数 = GI2(JI).日足数 + 1
                            ReDim Preserve GI2(JI).日足(GI2(JI).日足数)
                            GJ3 = GI2(JI).日足数
                            GI2(JI).日足(GJ3).日付 = HK1
                            ReDim Preserve GI4(JI).日足(GJ3)
                            GI4(JI).日足(GJ3) = 0
                        End If

                        ' Adds this stock's normalised prices and its turnover to the day's sums.
                        ' Example: base 500 and close 550 add 550 / 500 × 10000 = 11000, and
                        ' volume 20000 at close 550 adds 20000 / 10000 × 550 = 1100.
                        If GJ3 > 0 Then
                            GI4(JI).日足(GJ3) = GI4(JI).日足(GJ3) + 1
                            GI2(JI).日足(GJ3).終値 = GI2(JI).日足(GJ3).終値 + OWARINE / HG * 10000
                            GI2(JI).日足(GJ3).始値 = GI2(JI).日足(GJ3).始値 + HAJIMENE / HG * 10000
                            GI2(JI).日足(GJ3).安値 = GI2(JI).日足(GJ3).安値 + YASUNE / HG * 10000
                            GI2(JI).日足(GJ3).高値 = GI2(JI).日足(GJ3).高値 + TAKANE / HG * 10000
                            GI2(JI).日足(GJ3).出来高 = GI2(JI).日足(GJ3).出来高 + DEKIDAKA / 10000 * OWARINE
                        End If

                    End While
                    FileClose(1)
                Catch ER1
                End Try
                FileClose(1)
            End While
        Catch ER1
        End Try
        FileClose(3)

        ' Divides each summed price by the day's member count and rounds to two decimals: sums of
        ' 21000 from 2 stocks give 10500.00. Turnover is only rounded, not averaged.
        For GJ1 = 1 To GI7

            For GJ3 = 1 To GI2(GJ1).日足数
                If GI4(GJ1).日足(GJ3) > 0 Then
                    GI2(GJ1).日足(GJ3).終値 = Int((GI2(GJ1).日足(GJ3).終値 / GI4(GJ1).日足(GJ3) * 100) + 0.5001) / 100
                    GI2(GJ1).日足(GJ3).始値 = Int((GI2(GJ1).日足(GJ3).始値 / GI4(GJ1).日足(GJ3) * 100) + 0.5001) / 100
                    GI2(GJ1).日足(GJ3).安値 = Int((GI2(GJ1).日足(GJ3).安値 / GI4(GJ1).日足(GJ3) * 100) + 0.5001) / 100
                    GI2(GJ1).日足(GJ3).高値 = Int((GI2(GJ1).日足(GJ3).高値 / GI4(GJ1).日足(GJ3) * 100) + 0.5001) / 100
                    GI2(GJ1).日足(GJ3).出来高 = Int((GI2(GJ1).日足(GJ3).出来高 / 1 * 100) + 0.5001) / 100
                End If
            Next
        Next

        For GJ1 = 1 To GJ2

            ' Exchange sort putting newest dates first, using index 0 as the swap slot; the cost
            ' grows with the square of the number of days.
            For GJ4 = 1 To GI2(GJ1).日足数 - 1
                For GJ5 = GJ4 + 1 To GI2(GJ1).日足数
                    If GI2(GJ1).日足(GJ4).日付 < GI2(GJ1).日足(GJ5).日付 Then
                        GI2(GJ1).日足(0) = GI2(GJ1).日足(GJ4) : GI2(GJ1).日足(GJ4) = GI2(GJ1).日足(GJ5) : GI2(GJ1).日足(GJ5) = GI2(GJ1).日足(0)
                    End If

                Next

            Next
            ' Clears the swap slot, setting its date to the Date default written as '0:00:00'.
            GI2(GJ1).日足(0).日付 = "0:00:00" : GI2(GJ1).日足(0).終値 = 0 : GI2(GJ1).日足(0).始値 = 0
            GI2(GJ1).日足(0).安値 = 0 : GI2(GJ1).日足(0).高値 = 0 : GI2(GJ1).日足(0).出来高 = 0 : KOKU = 0

            ' Counts trailing bars that still carry the default date and shortens the series by
            ' that many.
            For GJ3 = GI2(GJ1).日足数 To 1 Step -1
                If GI2(GJ1).日足(GJ3).日付 = "0:00:00" Then KOKU = KOKU + 1 Else Exit For
            Next
            GI2(GJ1).日足数 = GI2(GJ1).日足数 - KOKU
            ReDim Preserve GI2(GJ1).日足(GI2(GJ1).日足数)
        Next

        ' Writes each sector series in the seven-column stock file layout. The last column repeats
        ' the close as the adjusted close, so 業種指標生成 and other readers see no split.
        For GJ1 = 1 To GI7

            MCODE = 10000 + GJ1
            FileOpen(1, 時系列パス & Trim(MCODE) & ".txt", OpenMode.Output)

            For GJ3 = 1 To GI2(GJ1).日足数
                CODESTRING = "" : CODESTRING = CODESTRING & GI2(GJ1).日足(GJ3).日付 & ","
                CODESTRING = CODESTRING & GI2(GJ1).日足(GJ3).始値 & ","
                CODESTRING = CODESTRING & GI2(GJ1).日足(GJ3).高値 & ","
                CODESTRING = CODESTRING & GI2(GJ1).日足(GJ3).安値 & ","
                CODESTRING = CODESTRING & GI2(GJ1).日足(GJ3).終値 & ","
                CODESTRING = CODESTRING & GI2(GJ1).日足(GJ3).出来高 & ","
                CODESTRING = CODESTRING & GI2(GJ1).日足(GJ3).終値 & vbCrLf : Print(1, CODESTRING)

            Next
            FileClose(1)
        Next
    End Sub

    ''' <summary>
    ''' Reloads settings on a SET command. It uses the same line order as 初期設定 and then applies the
    ''' timer mode and license limits. If the span code grew compared with the value before the
    ''' reload, データ取得日時3 is reset to an old fixed time so THREADPROC3 finds the history stale and
    ''' fetches the longer span.
    ''' </summary>
    Private Sub 初期設定2()
        Dim DS As String
        Dim ER1 As Exception
        ' DS2 holds the span code before reloading; the comparison further down converts it back
        ' to a number.
        Dim DS2 As String = 読込期間CODE
        MYPATH = System.Reflection.Assembly.GetExecutingAssembly.Location

        ' Cuts the assembly file name off, leaving the folder with its trailing backslash.
        If InStrRev(MYPATH, "\") > 0 Then
            MYPATH = Left(MYPATH, InStrRev(MYPATH, "\"))
        Else
            MYPATH = ""
        End If

        Try
            ' Lines must come in PARASET order. A missing line throws, the Catch ends the load,
            ' and fields read before the failure keep their new values while the rest keep their
            ' old ones.
            FileOpen(1, MYPATH & "system\" & 環境設定ファイル, OpenMode.Input) : DS = LineInput(1)
            If DS.IndexOf("株エンジェル'ズ ハート 環境設定ファイル") >= 0 Then
                DS = LineInput(1)
                If DS.Substring(0, 1) = " " Then ライセンス = 1 Else ライセンス = 0
                PORTNO1 = Val(Trim(DS)) : DS = LineInput(1) : データ取得モード = Val(DS) : DS = LineInput(1) : 時系列データフォルダ = DS
                DS = LineInput(1) : 読込期間CODE = Val(DS) : DS = LineInput(1) : データ削除FLG = Val(DS)
                DS = LineInput(1) : データ取得日時3 = DS : DS = LineInput(1) : 全銘柄数 = Val(DS) : DS = LineInput(1) : 銘柄情報取得モード = Val(DS)
            End If
        Catch ER1
        End Try

        FileClose(1)

        ' Default history folder when the settings file has none or could not be read.
        If 時系列データフォルダ = "" Then 時系列データフォルダ = MYPATH & "時系列"

        If データ取得モード = 1 Then
            Timer1.Interval = 1000 : Timer1.Enabled = True
        Else
            Timer1.Enabled = False
        End If

        If ライセンス = 0 Then
            読込期間CODE = 1 : データ削除FLG = 1
        End If

        If DS2 < 読込期間CODE Then
            データ取得日時3 = "2000/11/30"
        End If

    End Sub

    ''' <summary>
    ''' Startup settings load: the same file parse as 初期設定2, then creating the system, info and
    ''' history folders and moving files into buckets. The timer is handled by OnStart, not here.
    ''' </summary>
    Private Sub 初期設定()
        Dim DS As String
        Dim ER1 As Exception
        MYPATH = System.Reflection.Assembly.GetExecutingAssembly.Location

        If InStrRev(MYPATH, "\") > 0 Then
            MYPATH = Left(MYPATH, InStrRev(MYPATH, "\"))
        Else
            MYPATH = ""
        End If

        Try
            FileOpen(1, MYPATH & "system\" & 環境設定ファイル, OpenMode.Input) : DS = LineInput(1)
            If DS.IndexOf("株エンジェル'ズ ハート 環境設定ファイル") >= 0 Then
                DS = LineInput(1)
                If DS.Substring(0, 1) = " " Then ライセンス = 1 Else ライセンス = 0
                PORTNO1 = Val(Trim(DS)) : DS = LineInput(1) : データ取得モード = Val(DS) : DS = LineInput(1) : 時系列データフォルダ = DS
                DS = LineInput(1) : 読込期間CODE = Val(DS) : DS = LineInput(1) : データ削除FLG = Val(DS)
                DS = LineInput(1) : データ取得日時3 = DS : DS = LineInput(1) : 全銘柄数 = Val(DS) : DS = LineInput(1) : 銘柄情報取得モード = Val(DS)
            End If
        Catch ER1
        End Try

        FileClose(1)

        If 時系列データフォルダ = "" Then 時系列データフォルダ = MYPATH & "時系列"

        Try
            ' Creates the system folder, the info folder, the history root and its buckets 1000 to
            ' 9000 (CreateDirectory does nothing if a folder exists), then runs VER1対策. An
            ' exception in any step skips the remaining steps.
            System.IO.Directory.CreateDirectory(MYPATH & "system") : System.IO.Directory.CreateDirectory(MYPATH & "銘柄情報") : System.IO.Directory.CreateDirectory(時系列データフォルダ) : System.IO.Directory.CreateDirectory(時系列データフォルダ & "\1000") : System.IO.Directory.CreateDirectory(時系列データフォルダ & "\2000") : System.IO.Directory.CreateDirectory(時系列データフォルダ & "\3000") : System.IO.Directory.CreateDirectory(時系列データフォルダ & "\4000") : System.IO.Directory.CreateDirectory(時系列データフォルダ & "\5000") : System.IO.Directory.CreateDirectory(時系列データフォルダ & "\6000") : System.IO.Directory.CreateDirectory(時系列データフォルダ & "\7000") : System.IO.Directory.CreateDirectory(時系列データフォルダ & "\8000") : System.IO.Directory.CreateDirectory(時系列データフォルダ & "\9000") : VER1対策()
        Catch ER1
        End Try

        If ライセンス = 0 Then
            読込期間CODE = 1 : データ削除FLG = 1
        End If

    End Sub

    ''' <summary>
    ''' Moves history files at the root of the history folder whose names start with a number from
    ''' 1000 to 9999 into the thousand bucket, unless that bucket already holds a file of the same
    ''' name. Example: Val reads '1234t.txt' as 1234, so the file goes to '1000\1234t.txt'.
    ''' Five-digit names such as the sector files stay where they are, and each file's errors are
    ''' caught on their own.
    ''' </summary>
    Private Sub VER1対策()
        Dim JBOX3() As String = System.IO.Directory.GetFiles(MYPATH & 時系列データフォルダ)
        Dim TI2 As String
        Dim TJJ As Long
        Dim RES As String : Dim FinfoCopy As System.IO.FileInfo : Dim ER1 As Exception
        Dim FileIDS As String
        Dim ZUJOU As String

        For Each TI2 In JBOX3
            Try
                FileIDS = TI2.Substring(TI2.LastIndexOf("\") + 1) : TJJ = Val(FileIDS)
                If TJJ > 9999 Then
                Else
                    If TJJ > 999 And TJJ < 10000 Then
                        ZUJOU = Trim(Int(FileIDS.Substring(0, 4) / 1000) * 1000) & "\"
                        FinfoCopy = New System.IO.FileInfo(TI2) : RES = MYPATH & 時系列データフォルダ & "\" & ZUJOU & FileIDS
                        If Not System.IO.File.Exists(RES) Then FinfoCopy.MoveTo(RES)
                    End If
                End If
            Catch ER1
            End Try

        Next
    End Sub

    ''' <summary>
    ''' Coordinator started by OnTimedEvent. It starts the list thread when requested, then checks
    ''' every 10 s until データ取得FLG1 is 1. Only then does it start the info and history threads,
    ''' because both copy the list file first. If the list never completes, this thread keeps
    ''' checking until it is aborted.
    ''' </summary>
    Sub THREADPROC0()
        If データ取得開始FLG1 = 1 Then
            データ取得FLG1 = 0
            Dim PrimeThreadStart As New System.Threading.ThreadStart(AddressOf THREADPROC1)
            THINFO1 = New System.Threading.Thread(PrimeThreadStart)
            THINFO1.Start()
        End If

        Do
            System.Threading.Thread.Sleep(10000)
        Loop While データ取得FLG1 = 0

        ' Once the list flag is 1 the list thread has nothing left to do, so it is aborted and its
        ' reference cleared.
        If Not IsNothing(THINFO1) Then
            THINFO1.Abort()
            THINFO1 = Nothing
        End If

        If データ取得FLG1 = 1 Then
            If データ取得開始FLG2 = 1 Then
                データ取得FLG2 = 0
                Dim PrimeThreadStart As New System.Threading.ThreadStart(AddressOf THREADPROC2)
                THINFO2 = New System.Threading.Thread(PrimeThreadStart)
                THINFO2.Start()
            End If

            If データ取得開始FLG3 = 1 Then
                データ取得FLG3 = 0
                Dim PrimeThreadStart As New System.Threading.ThreadStart(AddressOf THREADPROC3)
                THINFO3 = New System.Threading.Thread(PrimeThreadStart)
                THINFO3.Start()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Decides whether the existing list file can be reused, and otherwise rebuilds it. A list
    ''' dated under 8 days ago is reused. One 8 to 13 days old is reused only on weekdays between
    ''' 8:00 and 15:59; for example 10 days old on Tuesday at 10:00 is reused, while the same file
    ''' on Saturday is rebuilt.
    ''' </summary>
    Sub THREADPROC1()
        Dim DT1 As Date
        Dim DD As String
        Dim SS() As String
        Dim JG3 As Boolean
        Dim JG4 As Boolean
        データ取得FLG1 = 0

        If System.IO.File.Exists(MYPATH & "system\" & 全銘柄リストファイル) Then
            Try
                FileOpen(1, MYPATH & "system\" & 全銘柄リストファイル, OpenMode.Input) : DD = LineInput(1)
                If DD.IndexOf("株エンジェル'ズ ハート 全銘柄リストファイル") >= 0 Then
                    ' The date line is split on spaces: SS(1) and SS(2) are the date and time
                    ' written after '取得日時'.
                    DD = LineInput(1) : SS = Split(DD, " ") : データ取得日時1 = SS(1) & " " & SS(2)
                    ' DT1 drops the time of day so DateDiff counts calendar days.
                    DT1 = DateSerial(DatePart(DateInterval.Year, データ取得日時1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), DatePart(DateInterval.Month, データ取得日時1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), DatePart(DateInterval.Day, データ取得日時1, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                    JG3 = DateDiff(DateInterval.Day, DT1, Today) < 8
                    If JG3 Then
                        FileClose(1) : データ取得FLG1 = 1
                    Else
                        JG3 = DateDiff(DateInterval.Day, DT1, Today) < 14
                        If JG3 Then
                            JG4 = Weekday(Today, FirstDayOfWeek.Sunday) = vbSaturday Or Weekday(Today, FirstDayOfWeek.Sunday) = vbSunday

                            If JG4 Then
                            Else
                                JG4 = DatePart(DateInterval.Hour, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= 16 Or DatePart(DateInterval.Hour, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 8
                                If JG4 Then
                                Else
                                    FileClose(1) : データ取得FLG1 = 1
                                End If
                            End If
                        End If
                    End If
                End If
            Catch ER1 As Exception
            End Try
            FileClose(1)
        End If

        ' Repeats the full scan every 100 ms until a write succeeds; for example a scan collecting
        ' 400 characters or fewer leaves the flag at 0 and starts over.
        Do While データ取得FLG1 = 0
            銘柄リスト取得()
            System.Threading.Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()
        Loop

    End Sub

    ''' <summary>
    ''' Decides whether the info file still covers the latest trading session, and if not copies the
    ''' list to the J file and runs 銘柄情報取得 repeatedly until it sets データ取得FLG2. The check uses the
    ''' info file's header time, the day of the week and hour cutoffs. Example in mode 0: on Tuesday
    ''' at 10:00 a file taken Monday at 17:00 is fresh, but at Tuesday 17:00 it is refetched.
    ''' </summary>
    Sub THREADPROC2()
        Dim SS() As String
        Dim DS As String
        Dim TI1 As Long
        Dim TT As Long = Environment.TickCount
        Dim DT2 As Date = DateSerial(DatePart(DateInterval.Year, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), DatePart(DateInterval.Month, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), DatePart(DateInterval.Day, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))

        ' After a market-closed notice, an info run dated today counts as done. Otherwise the flag
        ' is cleared and the normal checks follow.
        If お休みFLG = 1 Then
            If DateDiff(DateInterval.Day, DT2, Today) = 0 Then データ取得FLG2 = 1 : Exit Sub
            お休みFLG = 0
        End If

        データ取得FLG2 = 0 : DS = ""
        If 銘柄情報取得モード = 0 Then
            If System.IO.File.Exists(MYPATH & 銘柄情報ファイル) Then
                Try
                    TT = Environment.TickCount
                    Dim JI As Integer = 0

                    ' Waits up to 10 s of ticks for the info file to open, since it may be locked
                    ' while being written.
                    Do
                        Try
                            FileOpen(1, MYPATH & 銘柄情報ファイル, OpenMode.Input)
                            JI = 1
                            Exit Do
                        Catch ER2 As Exception
                        End Try
                        TI1 = Environment.TickCount

                    Loop While TI1 - TT < 10000

                    ' If the file never opened, DS stays empty, the header test fails and the data
                    ' is refetched.
                    If JI = 1 Then DS = LineInput(1)
                    If DS.IndexOf("株エンジェル'ズ ハート 銘柄情報ファイル") >= 0 Then
                        DS = LineInput(1) : SS = Split(DS, " ") : データ取得日時2 = SS(1) & " " & SS(2)
                        DT2 = DateSerial(DatePart(DateInterval.Year, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), DatePart(DateInterval.Month, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), DatePart(DateInterval.Day, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                        ' On Saturday, data from today, or from Friday at 16:00 or later, counts
                        ' as fresh.
                        If Weekday(Today, FirstDayOfWeek.Sunday) = vbSaturday Then
                            If DateDiff(DateInterval.Day, DT2, Today) <= 0 Then
                                FileClose(1) : データ取得FLG2 = 1
                            Else
                                If DateDiff(DateInterval.Day, DT2, Today) = 1 Then
                                    If DatePart(DateInterval.Hour, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 16 Then
                                        データ取得FLG2 = 0
                                    Else
                                        FileClose(1) : データ取得FLG2 = 1
                                    End If
                                End If
                            End If
                        Else
                            ' On Sunday, data from today or Saturday is fresh, and Friday data
                            ' counts only if taken at 16:00 or later.
                            If Weekday(Today, FirstDayOfWeek.Sunday) = vbSunday Then
                                If DateDiff(DateInterval.Day, DT2, Today) <= 0 Then
                                    FileClose(1) : データ取得FLG2 = 1
                                Else
                                    If DateDiff(DateInterval.Day, DT2, Today) = 1 Then
                                        FileClose(1) : データ取得FLG2 = 1
                                    Else
                                        If DateDiff(DateInterval.Day, DT2, Today) = 2 Then
                                            If DatePart(DateInterval.Hour, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 16 Then
                                                データ取得FLG2 = 0
                                            Else
                                                FileClose(1) : データ取得FLG2 = 1
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' On Monday before 16:00, data from the weekend or Friday is
                                ' fresh; from 16:00 only a run today at or after 16:00 counts.
                                If Weekday(Today, FirstDayOfWeek.Sunday) = vbMonday Then
                                    If DatePart(DateInterval.Hour, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 16 Then
                                        If DateDiff(DateInterval.Day, DT2, Today) <= 0 Then
                                            FileClose(1) : データ取得FLG2 = 1
                                        Else
                                            If DateDiff(DateInterval.Day, DT2, Today) = 1 Then
                                                FileClose(1) : データ取得FLG2 = 1
                                            Else
                                                If DateDiff(DateInterval.Day, DT2, Today) = 2 Then
                                                    FileClose(1) : データ取得FLG2 = 1
                                                Else
                                                    If DateDiff(DateInterval.Day, DT2, Today) = 3 Then
                                                        If DatePart(DateInterval.Hour, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 16 Then データ取得FLG2 = 0
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        If DateDiff(DateInterval.Day, DT2, Today) <= 0 Then
                                            If DatePart(DateInterval.Hour, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= 16 Then
                                                FileClose(1) : データ取得FLG2 = 1
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Tuesday to Friday: a run today is fresh if taken at 16:00 or
                                    ' later, or if it is still before 16:00 now. Yesterday's run
                                    ' counts only if taken at 16:00 or later and it is now before
                                    ' 16:00.
                                    If DateDiff(DateInterval.Day, DT2, Today) <= 0 Then
                                        If DatePart(DateInterval.Hour, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= 16 Then
                                            FileClose(1) : データ取得FLG2 = 1
                                        Else
                                            If DatePart(DateInterval.Hour, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 16 Then
                                                FileClose(1) : データ取得FLG2 = 1
                                            End If
                                        End If
                                    Else
                                        If DateDiff(DateInterval.Day, DT2, Today) = 1 Then
                                            If DatePart(DateInterval.Hour, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 16 Then
                                                データ取得FLG2 = 0
                                            Else
                                                If DatePart(DateInterval.Hour, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 16 Then
                                                    FileClose(1) : データ取得FLG2 = 1
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    FileClose(1)
                Catch ER2 As Exception
                End Try
            End If
        Else
            ' Mode 1 applies the same rules as mode 0, except that the current-hour cutoff is 9:00
            ' instead of 16:00.
            If 銘柄情報取得モード = 1 Then
                If System.IO.File.Exists(MYPATH & 銘柄情報ファイル) Then
                    Try
                        TT = Environment.TickCount : Dim JI As Integer = 0

                        Do
                            Try
                                FileOpen(1, MYPATH & 銘柄情報ファイル, OpenMode.Input)
                                JI = 1
                                Exit Do
                            Catch ER2 As Exception
                            End Try
                            TI1 = Environment.TickCount
                        Loop While TI1 - TT < 10000
                        If JI = 1 Then DS = LineInput(1)

                        If DS.IndexOf("株エンジェル'ズ ハート 銘柄情報ファイル") >= 0 Then
                            DS = LineInput(1) : SS = Split(DS, " ") : データ取得日時2 = SS(1) & " " & SS(2)
                            DT2 = DateSerial(DatePart(DateInterval.Year, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), DatePart(DateInterval.Month, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), DatePart(DateInterval.Day, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                            If Weekday(Today, FirstDayOfWeek.Sunday) = vbSaturday Then
                                If DateDiff(DateInterval.Day, DT2, Today) <= 0 Then
                                    FileClose(1) : データ取得FLG2 = 1
                                Else
                                    If DateDiff(DateInterval.Day, DT2, Today) = 1 Then
                                        If DatePart(DateInterval.Hour, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 16 Then
                                            データ取得FLG2 = 0
                                        Else
                                            FileClose(1) : データ取得FLG2 = 1
                                        End If
                                    End If
                                End If
                            Else
                                If Weekday(Today, FirstDayOfWeek.Sunday) = vbSunday Then
                                    If DateDiff(DateInterval.Day, DT2, Today) <= 0 Then
                                        FileClose(1) : データ取得FLG2 = 1
                                    Else
                                        If DateDiff(DateInterval.Day, DT2, Today) = 1 Then
                                            FileClose(1) : データ取得FLG2 = 1
                                        Else
                                            If DateDiff(DateInterval.Day, DT2, Today) = 2 Then
                                                If DatePart(DateInterval.Hour, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 16 Then
                                                    データ取得FLG2 = 0
                                                Else
                                                    FileClose(1) : データ取得FLG2 = 1
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    If Weekday(Today, FirstDayOfWeek.Sunday) = vbMonday Then
                                        If DatePart(DateInterval.Hour, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 9 Then
                                            If DateDiff(DateInterval.Day, DT2, Today) <= 0 Then
                                                FileClose(1) : データ取得FLG2 = 1
                                            Else
                                                If DateDiff(DateInterval.Day, DT2, Today) = 1 Then
                                                    FileClose(1) : データ取得FLG2 = 1
                                                Else
                                                    If DateDiff(DateInterval.Day, DT2, Today) = 2 Then
                                                        FileClose(1) : データ取得FLG2 = 1
                                                    Else
                                                        If DateDiff(DateInterval.Day, DT2, Today) = 3 Then
                                                            If DatePart(DateInterval.Hour, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 16 Then データ取得FLG2 = 0
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Else
                                            If DateDiff(DateInterval.Day, DT2, Today) <= 0 Then
                                                If DatePart(DateInterval.Hour, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= 16 Then
                                                    FileClose(1) : データ取得FLG2 = 1
                                                End If
                                            End If
                                        End If
                                    Else
                                        If DateDiff(DateInterval.Day, DT2, Today) <= 0 Then
                                            If DatePart(DateInterval.Hour, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= 16 Then
                                                FileClose(1) : データ取得FLG2 = 1
                                            Else
                                                If DatePart(DateInterval.Hour, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 9 Then
                                                    FileClose(1) : データ取得FLG2 = 1
                                                End If
                                            End If
                                        Else
                                            If DateDiff(DateInterval.Day, DT2, Today) = 1 Then
                                                If DatePart(DateInterval.Hour, データ取得日時2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 16 Then
                                                    データ取得FLG2 = 0
                                                Else
                                                    If DatePart(DateInterval.Hour, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 9 Then
                                                        FileClose(1) : データ取得FLG2 = 1
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        FileClose(1)
                    Catch ER2 As Exception
                    End Try
                End If
            End If
        End If
        FileClose(1)

        Do While データ取得FLG2 = 0

            Try
                ' Refreshes the J working copy before each attempt, because 銘柄情報取得 deletes it on
                ' completion. If the list file is missing the copy throws, and the loop tries
                ' again after 100 ms.
                System.IO.File.Copy(MYPATH & "system\" & 全銘柄リストファイル, MYPATH & "system\J" & 全銘柄リストファイル, True)

                銘柄情報取得()
                If STOPFLG = 1 Then Exit Sub
            Catch ER3 As Exception
            End Try

            System.Threading.Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()
            If STOPFLG = 1 Then Exit Sub
        Loop

    End Sub

    ''' <summary>
    ''' Decides whether the history still covers the latest session, and if not runs 時系列取得 on a
    ''' fresh T copy of the list until it sets データ取得FLG3. A run started at 23:00 or later counts for
    ''' that day, and before 20:00 the previous session's run is still accepted. Example on
    ''' Wednesday: a run started Tuesday at 23:30 is fresh at 19:00 but is redone at 21:00.
    ''' </summary>
    Sub THREADPROC3()
        Dim ER3 As Exception
        Dim DT2 As Date

        If データ取得モード = 1 Then
            ' In automatic mode a market-closed notice skips the history stage entirely.
            If お休みFLG = 1 Then データ取得FLG3 = 1 : Exit Sub
        End If

        データ取得FLG3 = 0
        DT2 = DateSerial(DatePart(DateInterval.Year, データ取得日時3, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), DatePart(DateInterval.Month, データ取得日時3, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), DatePart(DateInterval.Day, データ取得日時3, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))

        ' Weekend rules: Saturday accepts today, or Friday if started at 23:00 or later; Sunday
        ' accepts today or Saturday, or Friday if started at 23:00 or later.
        If Weekday(Today, FirstDayOfWeek.Sunday) = vbSaturday Then
            If DateDiff(DateInterval.Day, DT2, Today) <= 0 Then
                データ取得FLG3 = 1
            Else
                If DateDiff(DateInterval.Day, DT2, Today) = 1 Then
                    If DatePart(DateInterval.Hour, データ取得日時3, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 23 Then
                        データ取得FLG3 = 0
                    Else
                        データ取得FLG3 = 1
                    End If
                End If
            End If
        Else
            If Weekday(Today, FirstDayOfWeek.Sunday) = vbSunday Then
                If DateDiff(DateInterval.Day, DT2, Today) <= 0 Then
                    データ取得FLG3 = 1
                Else
                    If DateDiff(DateInterval.Day, DT2, Today) = 1 Then
                        データ取得FLG3 = 1
                    Else
                        If DateDiff(DateInterval.Day, DT2, Today) = 2 Then
                            If DatePart(DateInterval.Hour, データ取得日時3, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 23 Then
                                データ取得FLG3 = 0
                            Else
                                データ取得FLG3 = 1
                            End If
                        End If
                    End If
                End If
            Else
                ' Monday before 20:00 accepts runs from Friday started at 23:00 or later and any
                ' run since; from 20:00 only today's run counts, if started at 23:00 or later.
                If Weekday(Today, FirstDayOfWeek.Sunday) = vbMonday Then
                    If DatePart(DateInterval.Hour, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 20 Then
                        If DateDiff(DateInterval.Day, DT2, Today) <= 0 Then
                            データ取得FLG3 = 1
                        Else
                            If DateDiff(DateInterval.Day, DT2, Today) = 1 Then
                                データ取得FLG3 = 1
                            Else
                                If DateDiff(DateInterval.Day, DT2, Today) = 2 Then
                                    データ取得FLG3 = 1
                                Else
                                    If DateDiff(DateInterval.Day, DT2, Today) = 3 Then
                                        If DatePart(DateInterval.Hour, データ取得日時3, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 23 Then
                                            データ取得FLG3 = 0
                                        Else
                                            データ取得FLG3 = 1
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        If DateDiff(DateInterval.Day, DT2, Today) <= 0 Then
                            If DatePart(DateInterval.Hour, データ取得日時3, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= 23 Then
                                データ取得FLG3 = 1
                            Else
                                If DatePart(DateInterval.Hour, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 20 Then
                                    データ取得FLG3 = 1
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Tuesday to Friday: today's run counts if started at 23:00 or later, or if it
                    ' is before 20:00 now. Yesterday's counts only if started at 23:00 or later
                    ' and it is before 20:00 now.
                    If DateDiff(DateInterval.Day, DT2, Today) <= 0 Then
                        If DatePart(DateInterval.Hour, データ取得日時3, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= 23 Then
                            データ取得FLG3 = 1
                        Else
                            If DatePart(DateInterval.Hour, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 20 Then
                                データ取得FLG3 = 1
                            End If
                        End If
                    Else
                        If DateDiff(DateInterval.Day, DT2, Today) = 1 Then
                            If DatePart(DateInterval.Hour, データ取得日時3, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 23 Then
                                データ取得FLG3 = 0
                            Else
                                If DatePart(DateInterval.Hour, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 20 Then
                                    データ取得FLG3 = 1
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' Repeats until 時系列取得 reaches its end. STOPFLG ends the loop so OnStop, which waits for
        ' this thread, can finish.
        Do While データ取得FLG3 = 0
            LOGOUT("TH3 " & Now)

            Try
                System.IO.File.Copy(MYPATH & "system\" & 全銘柄リストファイル, MYPATH & "system\T" & 全銘柄リストファイル, True)

                時系列取得()
                If STOPFLG = 1 Then Exit Do
            Catch ER3
            End Try

            System.Threading.Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()
            If STOPFLG = 1 Then Exit Do
        Loop

        LOGOUT("TH3END " & Now)
    End Sub

    ''' <summary>
    ''' Serves one client at a time on PORTNO1. It reads a single line: 'HALLO' gets a progress
    ''' reply, 'GO' reloads settings and starts a manual-mode timer run, and 'SET' reloads settings
    ''' through 初期設定2. Other input gets no reply. The listener is started before each accept and
    ''' stopped after each client.
    ''' </summary>
    Sub THREADPROC4()

        Dim TCPL1 As New System.Net.Sockets.TcpListener(PORTNO1)

        Dim IAM2 As String
        Dim tcp1 As System.Net.Sockets.TcpClient
        Dim ns2 As System.Net.Sockets.NetworkStream
        Dim sr2 As System.IO.StreamReader
        Dim data2 As String
        Dim ER2 As Exception

        While True
            Try
                TCPL1.Start()
                tcp1 = TCPL1.AcceptTcpClient()
                ns2 = tcp1.GetStream()
                sr2 = New System.IO.StreamReader(ns2)
                data2 = sr2.ReadLine()

                ' The reply is one CRLF-terminated line 'f1,t1,f2,t2,f3,t3': each t is the
                ' estimated finish while its flag is 0, or the start of the last run once the flag
                ' is 1.
                If data2 = "HALLO" Then
                    IAM2 = ""
                    If データ取得FLG1 = 0 Then
                        IAM2 = IAM2 & データ取得FLG1 & "," & データ取得完了日時1 & ","
                    Else
                        IAM2 = IAM2 & データ取得FLG1 & "," & データ取得日時1 & ","
                    End If

                    If データ取得FLG2 = 0 Then
                        IAM2 = IAM2 & データ取得FLG2 & "," & データ取得完了日時2 & ","
                    Else
                        IAM2 = IAM2 & データ取得FLG2 & "," & データ取得日時2 & ","
                    End If

                    If データ取得FLG3 = 0 Then
                        IAM2 = IAM2 & データ取得FLG3 & "," & データ取得完了日時3 & vbCrLf
                    Else
                        IAM2 = IAM2 & データ取得FLG3 & "," & データ取得日時3 & vbCrLf
                    End If

                    Dim SendBytes As [Byte]() = System.Text.Encoding.ASCII.GetBytes(IAM2)
                    ns2.Write(SendBytes, 0, SendBytes.Length)

                Else
                    ' Manual mode makes OnTimedEvent turn the timer off right after it starts the
                    ' coordinator, so each GO produces a single pass.
                    If data2 = "GO" Then
                        初期設定()
                        データ取得モード = 0
                        Timer1.Interval = 1000
                        Timer1.Enabled = True
                        Timer1.Start()
                    Else
                        If data2 = "SET" Then
                            初期設定2()
                        End If
                    End If
                End If

                TCPL1.Stop()
            Catch ER2

            Finally
                ' The client is closed even when reading or writing failed, so the next
                ' AcceptTcpClient serves a new connection.
                If Not IsNothing(tcp1) Then tcp1.Close()
            End Try

            ' STOPFLG is checked only after a client is handled, because AcceptTcpClient blocks;
            ' OnStop and OnShutdown abort this thread instead.
            If STOPFLG = 1 Then Exit While
        End While

        TCPL1.Stop()

    End Sub

    ''' <summary>
    ''' Returns the first text node after a label: it finds the first occurrence of the label, skips
    ''' to the next '&gt;', and returns the text up to the following '&lt;'. Example: in
    ''' '&gt;A&lt;/b&gt;12&lt;br&gt;', the label '&gt;A&lt;' is found, the next '&gt;' closes
    ''' '&lt;/b', and '12' is returned. Any exception yields an empty string.
    ''' </summary>
    Private Function 文字列取得2(ByVal WORKSTRING As String, ByVal 対象文字 As String)
        Try
            WORKSTRING = WORKSTRING.Substring(WORKSTRING.IndexOf(対象文字) + 対象文字.Length)

            対象文字 = ">" : WORKSTRING = WORKSTRING.Substring(WORKSTRING.IndexOf(対象文字) + 対象文字.Length)

            対象文字 = "<"
            文字列取得2 = WORKSTRING.Substring(0, WORKSTRING.IndexOf(対象文字))

        Catch ER1 As Exception
            文字列取得2 = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the text that directly follows the label, up to the next '&lt;'. For example, label
    ''' '【市場名】' in '【市場名】ABC&lt;br&gt;' gives 'ABC'; a failed cut returns an empty string.
    ''' </summary>
    Private Function 文字列取得(ByVal WORKSTRING As String, ByVal 対象文字 As String)
        Dim WORKSTRING2 As String

        Try
            WORKSTRING2 = WORKSTRING.Substring(WORKSTRING.IndexOf(対象文字) + 対象文字.Length)
            WORKSTRING2 = WORKSTRING2.Substring(0, WORKSTRING2.IndexOf("<")) : 文字列取得 = WORKSTRING2
        Catch ER1 As Exception
            文字列取得 = ""
        End Try
    End Function

    ''' <summary>
    ''' Wires the timer, clears the flags, loads settings and folders through 初期設定, enables the
    ''' timer only in automatic mode, and starts the listener thread, which runs until stop or
    ''' shutdown.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)

        Timer1.Enabled = False
        Timer1.Interval = 1000
        AddHandler Timer1.Elapsed, New System.Timers.ElapsedEventHandler(AddressOf Me.OnTimedEvent)

        STOPFLG = 0 : お休みFLG = 0 : 初期設定()

        If データ取得モード = 1 Then
            Timer1.Interval = 1000 : Timer1.Enabled = True
        Else
            If データ取得モード = 0 Then Timer1.Enabled = False
        End If

        Dim PrimeThreadStart As New System.Threading.ThreadStart(AddressOf THREADPROC4)
        THINFO4 = New System.Threading.Thread(PrimeThreadStart)
        THINFO4.Start()
    End Sub

    ''' <summary>
    ''' Raises STOPFLG and aborts the listener, coordinator, list and info threads at once. The
    ''' history thread is not aborted while it is alive: the final loop spins until it notices
    ''' STOPFLG and ends, then clears its reference. STOPFLG is reset to 0 afterwards.
    ''' </summary>
    Protected Overrides Sub OnStop()

        Timer1.Enabled = False : STOPFLG = 1

        If Not IsNothing(THINFO3) Then
            If THINFO3.IsAlive Then
            Else
                THINFO3.Abort()
                THINFO3 = Nothing
            End If
        End If

        If Not IsNothing(THINFO4) Then
            THINFO4.Abort()
            THINFO4 = Nothing
        End If

        If Not IsNothing(THINFO0) Then
            THINFO0.Abort()
            THINFO0 = Nothing
        End If

        If Not IsNothing(THINFO1) Then
            THINFO1.Abort()
            THINFO1 = Nothing
        End If

        If Not IsNothing(THINFO2) Then
            THINFO2.Abort()
            THINFO2 = Nothing
        End If

        Do Until IsNothing(THINFO3)
            If THINFO3.IsAlive Then

            Else
                THINFO3.Abort()
                THINFO3 = Nothing
            End If
        Loop

        STOPFLG = 0

    End Sub
    ''' <summary>
    ''' Same sequence as OnStop, but STOPFLG stays 1 because the process is going down with the
    ''' system.
    ''' </summary>
    Protected Overrides Sub OnShutdown()
        Timer1.Enabled = False
        STOPFLG = 1

        If Not IsNothing(THINFO3) Then
            If THINFO3.IsAlive Then
            Else
                THINFO3.Abort()
                THINFO3 = Nothing
            End If
        End If

        If Not IsNothing(THINFO4) Then
            THINFO4.Abort()
            THINFO4 = Nothing
        End If

        If Not IsNothing(THINFO0) Then
            THINFO0.Abort()
            THINFO0 = Nothing
        End If

        If Not IsNothing(THINFO1) Then
            THINFO1.Abort()
            THINFO1 = Nothing
        End If

        If Not IsNothing(THINFO2) Then
            THINFO2.Abort()
            THINFO2 = Nothing
        End If

        Do Until IsNothing(THINFO3)
            If THINFO3.IsAlive Then
            Else
                THINFO3.Abort()
                THINFO3 = Nothing
            End If
        Loop

    End Sub


    Private Sub LOGOUT(MSGSTRING As String)
    End Sub

    ''' <summary>
    ''' First tick after 1 s, then every 60 s. When all three stages are done, it aborts the
    ''' coordinator; it clears the info and history threads once their flags are 1; and whenever no
    ''' coordinator exists, it requests all three stages and starts a new THREADPROC0. In automatic
    ''' mode this repeats the freshness checks every minute. In manual mode the timer is switched
    ''' off after one launch.
    ''' </summary>
    Private Sub OnTimedEvent( _
    ByVal sender As Object, _
    ByVal e As System.Timers.ElapsedEventArgs)
        Timer1.Interval = 60000

        If データ取得FLG1 = 1 And _
            データ取得FLG2 = 1 And _
            データ取得FLG3 = 1 Then
            If Not IsNothing(THINFO0) Then
                Try
                    THINFO0.Abort()
                Catch ER1 As Exception

                End Try

                Try
                    THINFO0 = Nothing
                Catch ER1 As Exception

                End Try
            End If
        End If

        If データ取得FLG2 = 1 Then
            If Not IsNothing(THINFO2) Then
                THINFO2.Abort()
                THINFO2 = Nothing
            End If
            データ取得開始FLG1 = 2
        End If

        If データ取得FLG3 = 1 Then
            If Not IsNothing(THINFO3) Then
                THINFO3.Abort()
                THINFO3 = Nothing
            End If

            データ取得開始FLG1 = 3
        End If

        ' Also runs on the tick where the coordinator was just aborted above, so a completed cycle
        ' is followed at once by a new one whose freshness checks decide whether any fetching is
        ' needed.
        If Not IsNothing(THINFO0) Then
        Else
            データ取得開始FLG1 = 1
            データ取得開始FLG2 = 1
            データ取得開始FLG3 = 1

            Dim PrimeThreadStart As New System.Threading.ThreadStart(AddressOf THREADPROC0)
            THINFO0 = New System.Threading.Thread(PrimeThreadStart)

            THINFO0.Start()
            If データ取得モード = 0 Then Timer1.Enabled = False
        End If

    End Sub

End Class
