' One run of the stand-in web site and the service, started as the README starts them, in a data folder of its own.
Public Class 運転
    Implements IDisposable

    Public Shared ReadOnly ROOT As String = 根()
    Public ReadOnly FOLDER As String
    Private ReadOnly LOCKFILE As String
    Private ReadOnly PORT As Integer
    Private ReadOnly PROXY As Integer
    Private ReadOnly RELAY As System.Net.Sockets.TcpListener
    Private STUB As Process
    Private SERVICE As Process

    Shared Sub New()
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
    End Sub

    ' Pages that the service gets in place of the stand-in's: a request holding a key gets its value as the page,
    ' or, for Nothing, its connection closed unanswered (a failed download).
    Public ReadOnly 差替 As New Dictionary(Of String, String)

    ' FROM: a data folder to copy (Nothing for an empty one); DATA: the stand-in's rows.
    Public Sub New(ByVal FROM As String, ByVal DATA As String())
        FOLDER = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "kabu-" & Guid.NewGuid().ToString("N"))
        LOCKFILE = FOLDER & ".lock"
        System.IO.Directory.CreateDirectory(FOLDER)
        If FROM IsNot Nothing Then
            For Each D As String In System.IO.Directory.GetDirectories(FROM)
                System.IO.Directory.CreateDirectory(System.IO.Path.Combine(FOLDER, System.IO.Path.GetFileName(D)))
            Next
            For Each F As String In System.IO.Directory.GetFiles(FROM)
                System.IO.File.Copy(F, System.IO.Path.Combine(FOLDER, System.IO.Path.GetFileName(F)))
            Next
        End If
        System.IO.File.WriteAllLines(FOLDER & ".data.txt", DATA)

        Dim L As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        L.Start() : PORT = CType(L.LocalEndpoint, System.Net.IPEndPoint).Port : L.Stop()
        Dim PSI As New ProcessStartInfo("dotnet", """" & System.IO.Path.Combine(ROOT, "stubs", "bin", "Debug", "net10.0", "stubs.dll") & """ " & PORT & " """ & FOLDER & ".data.txt""")
        PSI.Environment("TZ") = "Asia/Tokyo"
        STUB = Process.Start(PSI)
        待つ(Function() 接続(PORT), 30)
        RELAY = New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        RELAY.Start() : PROXY = CType(RELAY.LocalEndpoint, System.Net.IPEndPoint).Port
        Dim TH As New Threading.Thread(AddressOf 中継)
        TH.IsBackground = True
        TH.Start()
    End Sub

    ' The service's proxy: passes each request to the stand-in, but those of 差替. It ends when Dispose stops it.
    Private Sub 中継()
        While True
            Dim C As System.Net.Sockets.TcpClient
            Try
                C = RELAY.AcceptTcpClient()
            Catch ER1 As Exception
                Return
            End Try
            Try
                Dim S As System.Net.Sockets.NetworkStream = C.GetStream()
                Dim R As New System.IO.StreamReader(S, System.Text.Encoding.ASCII)
                Dim REQ As String = R.ReadLine()
                While R.ReadLine() <> ""
                End While
                Dim KEY As String = 差替.Keys.FirstOrDefault(Function(K) REQ.Contains(K))
                Dim ANSWER() As Byte = Nothing
                If KEY Is Nothing Then
                    ANSWER = 応答(REQ.Split(" "c)(1))
                ElseIf 差替(KEY) IsNot Nothing Then
                    Dim BODY() As Byte = System.Text.Encoding.GetEncoding(51932).GetBytes(差替(KEY))
                    ANSWER = System.Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: " & BODY.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf).Concat(BODY).ToArray()
                End If
                If ANSWER IsNot Nothing Then S.Write(ANSWER, 0, ANSWER.Length)
            Catch ER1 As Exception
            End Try
            C.Close()
        End While
    End Sub

    ' Starts the service; its first answer to HALLO.
    Public Function 開始() As String
        Dim PSI As New ProcessStartInfo("xvfb-run", "-a mono-service --no-daemon -l:" & LOCKFILE & " -d:" & FOLDER & " """ & System.IO.Path.Combine(ROOT, "src", "bin", "Debug", "net48", "part.exe") & """")
        PSI.Environment("LANG") = "ja_JP.UTF-8"
        PSI.Environment("TZ") = "Asia/Tokyo"
        PSI.Environment("http_proxy") = "http://127.0.0.1:" & PROXY
        SERVICE = Process.Start(PSI)
        Dim A As String = ""
        待つ(Function()
                 A = 送信("HALLO")
                 Return A <> ""
             End Function, 60)
        Return A
    End Function

    ' One command on the control port; the answer, or "" when nothing listens. The service closes its
    ' listener after each command, which refuses or resets a connection made meanwhile: that one is tried again.
    Public Function 送信(ByVal CMD As String) As String
        Dim T As Date = Now.AddSeconds(5)
        While Now < T
            Try
                Using C As New System.Net.Sockets.TcpClient("127.0.0.1", 4130)
                    Dim S As System.Net.Sockets.NetworkStream = C.GetStream()
                    Dim B() As Byte = System.Text.Encoding.ASCII.GetBytes(CMD & vbCrLf)
                    S.Write(B, 0, B.Length)
                    S.ReadTimeout = 10000
                    Return New System.IO.StreamReader(S).ReadToEnd().Trim()
                End Using
            Catch ER1 As Exception
                Threading.Thread.Sleep(100)
            End Try
        End While
        Return ""
    End Function

    ' Waits until HALLO tells that the list, the info and the series are all done.
    Public Sub 完了待ち()
        待つ(Function()
                 Dim DD() As String = 送信("HALLO").Split(","c)
                 Return DD.Length = 6 AndAlso DD(0) = "1" AndAlso DD(2) = "1" AndAlso DD(4) = "1"
             End Function, 180)
    End Sub

    ' SIGTERM to the mono process; True when the service has ended.
    Public Function 停止() As Boolean
        If SERVICE Is Nothing Then Return True
        Process.Start("pkill", "-TERM -f -- ""mono-service.exe -l:" & LOCKFILE & """").WaitForExit()
        Dim R As Boolean = SERVICE.WaitForExit(30000)
        If Not R Then Process.Start("pkill", "-KILL -f -- ""mono-service.exe -l:" & LOCKFILE & """").WaitForExit() : SERVICE.WaitForExit(10000)
        SERVICE = Nothing
        Return R
    End Function

    ' A page of the stand-in.
    Public Function ページ(ByVal URL As String) As String
        Dim T As String = System.Text.Encoding.GetEncoding(51932).GetString(応答(URL))
        Return T.Substring(T.IndexOf(vbCrLf & vbCrLf) + 4)
    End Function

    ' The stand-in's whole answer, status line and headers too, asked as the service asks it (through the proxy).
    Private Function 応答(ByVal URL As String) As Byte()
        Using C As New System.Net.Sockets.TcpClient("127.0.0.1", PORT)
            Dim S As System.Net.Sockets.NetworkStream = C.GetStream()
            Dim B() As Byte = System.Text.Encoding.ASCII.GetBytes("GET " & URL & " HTTP/1.1" & vbCrLf & "Host: " & New Uri(URL).Host & vbCrLf & vbCrLf)
            S.Write(B, 0, B.Length)
            Dim M As New System.IO.MemoryStream()
            S.CopyTo(M)
            Return M.ToArray()
        End Using
    End Function

    ' The stand-in's daily rows for CODE.M from D1 to D2, newest first: date, open, high, low, close, volume, adjusted close.
    Public Function 日足(ByVal CODE As String, ByVal M As String, ByVal D1 As Date, ByVal D2 As Date) As List(Of String())
        Dim R As New List(Of String())
        Dim PAGE As String = ページ("http://table.yahoo.co.jp/t?c=" & D1.Year & "&a=" & D1.Month & "&b=" & D1.Day & "&f=" & D2.Year & "&d=" & D2.Month & "&e=" & D2.Day & "&g=d&s=" & CODE & "." & M)
        For Each ROW As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(PAGE, "<tr>(<td>.*?)</tr>")
            Dim CELLS As New List(Of String)
            For Each CELL As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(ROW.Groups(1).Value, "<td><small>(?:<b>)?([^<]*)")
                CELLS.Add(CELL.Groups(1).Value)
            Next
            If CELLS.Count = 5 Then CELLS.Add("0") : CELLS.Add(CELLS(4))
            If CELLS.Count = 7 Then R.Add(CELLS.ToArray())
        Next
        Return R
    End Function

    Public Function ファイル(ByVal NAME As String) As String()
        Return System.IO.File.ReadAllLines(System.IO.Path.Combine(FOLDER, NAME)).Where(Function(S) S <> "").ToArray()
    End Function

    Public Sub 書く(ByVal NAME As String, ByVal LINES As IEnumerable(Of String))
        System.IO.File.WriteAllText(System.IO.Path.Combine(FOLDER, NAME), String.Join(vbCrLf, LINES) & vbCrLf)
    End Sub

    ' Changes line N (2 to 9) of the settings file that the service wrote.
    Public Sub 設定(ByVal N As Integer, ByVal VALUE As String)
        If N < 2 Or N > 9 Or VALUE.StartsWith(" ") Then Throw New ArgumentException("settings line " & N)
        Dim LINES() As String = ファイル("system\環境設定ファイル.txt")
        LINES(N - 1) = VALUE
        書く("system\環境設定ファイル.txt", LINES)
    End Sub

    ' Today on the market's clock, as the stand-in and the service see it.
    Public Shared Function 今日() As Date
        Return TimeZoneInfo.ConvertTimeBySystemTimeZoneId(DateTime.UtcNow, "Asia/Tokyo").Date
    End Function

    Public Shared Sub 待つ(ByVal COND As Func(Of Boolean), ByVal SECONDS As Integer)
        Dim T As Date = Now.AddSeconds(SECONDS)
        While Not COND()
            If Now > T Then Throw New TimeoutException("waited " & SECONDS & " s")
            Threading.Thread.Sleep(500)
        End While
    End Sub

    Private Shared Function 接続(ByVal P As Integer) As Boolean
        Try
            Using C As New System.Net.Sockets.TcpClient("127.0.0.1", P)
                Return True
            End Using
        Catch ER1 As Exception
            Return False
        End Try
    End Function

    Private Shared Function 根() As String
        Dim D As String = AppContext.BaseDirectory
        While Not System.IO.File.Exists(System.IO.Path.Combine(D, "src", "part.vbproj"))
            D = System.IO.Path.GetDirectoryName(D.TrimEnd("/"c))
        End While
        Return D
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        停止()
        RELAY.Stop()
        If Not STUB.HasExited Then STUB.Kill()
        STUB.WaitForExit()
        System.IO.Directory.Delete(FOLDER, True)
        System.IO.File.Delete(FOLDER & ".data.txt")
    End Sub

End Class
