' Stand-in for the quote servers of Lycos, Yahoo and MSN, which can't be reached from here. It
' listens on a loopback port and answers, as a web proxy receives them, the three URLs that
' DataServer builds: it reads the asked ticker's bars from the CnC ASCII file TICKER.txt in its
' folder, keeps those within the asked dates, groups them into the asked interval and writes them
' in the layout that each caller parses. A ticker with no file answers 404.
' Usage: QuoteServer PORT FOLDER, then point WebClient at it with http_proxy=http://127.0.0.1:PORT.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports BririLor

Public Module Program

    Public Sub Main(ByVal Args() As String)
        Start(CInt(Args(0)), Args(1))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ' Listens at once; each connection is answered on a pool thread.
    Public Sub Start(ByVal Port As Integer, ByVal Folder As String)
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Dim Acceptor As New Thread(
            Sub()
                Do
                    Dim Client As TcpClient = Listener.AcceptTcpClient()
                    ThreadPool.QueueUserWorkItem(Sub(State) Answer(Client, Folder))
                Loop
            End Sub)
        Acceptor.IsBackground = True
        Acceptor.Start()
    End Sub

    Private Sub Answer(ByVal Client As TcpClient, ByVal Folder As String)
        Using Client
            Dim Stream As NetworkStream = Client.GetStream()
            Dim Reader As New StreamReader(Stream, Encoding.ASCII)
            ' A proxy's request line carries the whole URL.
            Dim Url As New Uri(Reader.ReadLine().Split(" "c)(1))
            Do While Not String.IsNullOrEmpty(Reader.ReadLine())
            Loop
            Dim Body As String = Reply(Url, Folder)
            Dim Status As String = If(Body Is Nothing, "404 Not Found", "200 OK")
            If Body Is Nothing Then Body = String.Empty
            Dim Bytes() As Byte = Encoding.ASCII.GetBytes(String.Format("HTTP/1.0 {0}" & vbCrLf & "Content-Type: text/plain" & vbCrLf & "Content-Length: {1}" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "{2}", Status, Body.Length, Body))
            Stream.Write(Bytes, 0, Bytes.Length)
        End Using
    End Sub

    Private Function Query(ByVal Url As Uri) As Dictionary(Of String, String)
        Dim Result As New Dictionary(Of String, String)
        For Each Pair As String In Url.Query.TrimStart("?"c).Split("&"c)
            Dim Parts() As String = Pair.Split(New Char() {"="c}, 2)
            Result(Uri.UnescapeDataString(Parts(0))) = If(Parts.Length > 1, Uri.UnescapeDataString(Parts(1)), String.Empty)
        Next
        Return Result
    End Function

    ' The body for a URL, or Nothing when its ticker has no file.
    Private Function Reply(ByVal Url As Uri, ByVal Folder As String) As String
        Dim Values As Dictionary(Of String, String) = Query(Url)
        Dim Ticker, Interval, DateFormat As String
        Dim From As Date = Date.MinValue
        Dim Until As Date = Date.MaxValue
        Dim Text As New StringBuilder()
        If Url.Host = "charts-d.quote.com" Then
            Ticker = Values("Symbol").Split(":"c)(1)
            Interval = Values("Interval")
            DateFormat = "yyMMdd,HHmm"
            Text.AppendLine("Date,Time,Open,High,Low,Close,Volume")
        ElseIf Url.Host = "chart.yahoo.com" Then
            Ticker = Values("s")
            Interval = Values("g").ToUpper()
            DateFormat = "d-MMM-yy"
            From = New Date(CInt(Values("c")), CInt(Values("a")), CInt(Values("b")))
            Until = New Date(CInt(Values("f")), CInt(Values("d")), CInt(Values("e"))).AddDays(1)
            Text.AppendLine("Date,Open,High,Low,Close,Volume")
        Else
            Ticker = Values("Symbol")
            Interval = New String() {"D", "W", "M", "Y"}(CInt(Values("C9")))
            DateFormat = New String() {"M/d/yyyy", "M/d/yyyy", "MMM-yyyy", "yyyy"}(CInt(Values("C9")))
            From = New Date(CInt(Values("C6")), CInt(Values("C5")), 1)
            Until = New Date(CInt(Values("C8")), CInt(Values("C7")), 1).AddMonths(1)
            For Line As Integer = 1 To 5
                Text.AppendLine(Ticker)
            Next
            Text.AppendLine("Date,Open,High,Low,Close,Volume")
        End If
        Dim Source As RecordSet = DataImporter.ASCII.Import(Path.Combine(Folder, Ticker & ".txt"), String.Empty, Ticker, TimeIntervals.Minute)
        If Source Is Nothing Then Return Nothing
        For Each Bar As Record In Group(Source, Interval, From, Until)
            Text.AppendLine(String.Format(CultureInfo.InvariantCulture, "{0:" & DateFormat & "},{1},{2},{3},{4},{5}", Bar.Time, Bar.Open, Bar.High, Bar.Low, Bar.Close, Bar.Volume))
        Next
        Return Text.ToString()
    End Function

    ' Bars from From up to Until, oldest first, grouped into the interval: open of the first,
    ' highest high, lowest low, close of the last, volumes summed.
    Private Function Group(ByVal Source As RecordSet, ByVal Interval As String, ByVal From As Date, ByVal Until As Date) As List(Of Record)
        Dim Bars As New List(Of Record)
        For Index As Integer = Source.Count - 1 To 0 Step -1
            Dim Bar As Record = Source(Index)
            If Bar.Time < From Or Bar.Time >= Until Then Continue For
            Dim Start As Date = Bucket(Bar.Time, Interval)
            If Bars.Count > 0 AndAlso Bars(Bars.Count - 1).Time = Start Then
                Dim Last As Record = Bars(Bars.Count - 1)
                Last.High = Math.Max(Last.High, Bar.High)
                Last.Low = Math.Min(Last.Low, Bar.Low)
                Last.Close = Bar.Close
                Last.Volume += Bar.Volume
            Else
                Bars.Add(New Record(Start, Bar.Open, Bar.High, Bar.Low, Bar.Close, Bar.Volume))
            End If
        Next
        Return Bars
    End Function

    ' The start of the interval that holds Time; a number is minutes, weeks start on Monday.
    Private Function Bucket(ByVal Time As Date, ByVal Interval As String) As Date
        Select Case Interval
            Case "D" : Return Time.Date
            Case "W" : Return Time.Date.AddDays(-((Time.DayOfWeek + 6) Mod 7))
            Case "M" : Return New Date(Time.Year, Time.Month, 1)
            Case "Q" : Return New Date(Time.Year, Time.Month - (Time.Month - 1) Mod 3, 1)
            Case "Y" : Return New Date(Time.Year, 1, 1)
        End Select
        Dim Minutes As Integer = CInt(Interval)
        Return Time.Date.AddMinutes(((Time.Hour * 60 + Time.Minute) \ Minutes) * Minutes)
    End Function

End Module
