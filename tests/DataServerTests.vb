Imports System.Collections.Generic
Imports System.Net
Imports Xunit

' Quotes from Lycos, Yahoo and MSN, served here by the quote-server stand-in that
' WebClient reaches as its web proxy.
Public Class DataServerTests

    ''' <summary>
    ''' Shared initialization runs Start once for the class, before the first test; the constructor
    ''' checks it so each test runs against a started server.
    ''' </summary>
    Private Shared ReadOnly Started As Boolean = Start()

    ' Daily bars of the first 28 days of 2024, and minute bars of 10:00 to 10:14 on 2 January.
    Private Shared Function Start() As Boolean
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        IO.Directory.CreateDirectory(Folder)
        Dim Daily As New List(Of String) From {"<DATE>,<TIME>,<OPEN>,<HIGH>,<LOW>,<CLOSE>,<VOL>"}
        For Day As Integer = 1 To 28
            ' Day d is open d, high d + 2, low d - 0.5, close d + 1 and volume 10 * d: day 3 is
            ' 20240103,000000,3,5,2.5,4,30.
            Daily.Add(String.Format("202401{0:00},000000,{0},{1},{2},{3},{4}", Day, Day + 2, Day - 0.5, Day + 1, Day * 10))
        Next
        IO.File.WriteAllLines(IO.Path.Combine(Folder, "DAILY.txt"), Daily)
        Dim Minutes As New List(Of String) From {"<DATE>,<TIME>,<OPEN>,<HIGH>,<LOW>,<CLOSE>,<VOL>"}
        For Minute As Integer = 0 To 14
            ' Minute m after 10:00 has open m, high m + 2, low m - 0.5, close m + 1 and volume 1.
            Minutes.Add(String.Format("20240102,10{0:00}00,{0},{1},{2},{3},1", Minute, Minute + 2, Minute - 0.5, Minute + 1))
        Next
        IO.File.WriteAllLines(IO.Path.Combine(Folder, "MINUTES.txt"), Minutes)
        ' Port 0 lets the OS choose a free port, which is read and released for the quote server
        ' to take.
        Dim Free As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Free.Start()
        Dim Port As Integer = CType(Free.LocalEndpoint, IPEndPoint).Port
        Free.Stop()
        QuoteServer.Program.Start(Port, Folder)
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & Port)
        Return True
    End Function

    Public Sub New()
        Assert.True(Started)
    End Sub

    ' Daily bars asked by week: Monday 1 January to Sunday 7 January is the first week.
    Private Shared Sub AssertWeeks(ByVal Bars As RecordSet)
        ' Four weeks, newest first, starting 1, 8, 15 and 22 January. Week one has open 1 from day
        ' 1, high 9 from day 7, low 0.5 from day 1, close 8 from day 7 and volume 10 + 20 + ... +
        ' 70 = 280.
        Assert.Equal(4, Bars.Count)
        Assert.Equal(New Date(2024, 1, 1), Bars(3).Time)
        Assert.Equal(New Double() {1, 9, 0.5, 8, 280},
                     New Double() {Bars(3).Open, Bars(3).High, Bars(3).Low, Bars(3).Close, Bars(3).Volume})
        Assert.Equal(New Date(2024, 1, 22), Bars(0).Time)
    End Sub

    <Fact>
    Public Sub YahooGivesTheBarsInTheAskedInterval()
        AssertWeeks(DataServer.Yahoo.QueryData("NYSE", "DAILY", TimeIntervals.Week))
        Assert.Equal(28, DataServer.Yahoo.QueryData("NYSE", "DAILY", TimeIntervals.Day).Count)
    End Sub

    <Fact>
    Public Sub MsnGivesTheBarsInTheAskedInterval()
        AssertWeeks(DataServer.Msn.QueryData("NYSE", "DAILY", TimeIntervals.Week))
        ' All 28 days make one January bar with volume 10 * (1 + 2 + ... + 28) = 4060.
        Dim Months As RecordSet = DataServer.Msn.QueryData("NYSE", "DAILY", TimeIntervals.Month)
        Assert.Equal(1, Months.Count)
        Assert.Equal(New Date(2024, 1, 1), Months(0).Time)
        Assert.Equal(4060, Months(0).Volume)
    End Sub

    <Fact>
    Public Sub LycosGivesTheBarsInTheAskedInterval()
        ' Fifteen one-minute bars make three five-minute bars; the newest, 10:10 to 10:14, has
        ' open 10, high 14 + 2 = 16, low 9.5, close 15 and volume 5.
        Dim Bars As RecordSet = DataServer.Lycos.QueryData("NYSE", "MINUTES", TimeIntervals.Minute5)
        Assert.Equal("NYSE", Bars.Market)
        Assert.Equal(3, Bars.Count)
        Assert.Equal(New Date(2024, 1, 2, 10, 10, 0), Bars(0).Time)
        Assert.Equal(New Double() {10, 16, 9.5, 15, 5},
                     New Double() {Bars(0).Open, Bars(0).High, Bars(0).Low, Bars(0).Close, Bars(0).Volume})
        AssertWeeks(DataServer.Lycos.QueryData("NYSE", "DAILY", TimeIntervals.Week))
    End Sub

    <Fact>
    Public Sub RefusedIntervalsAndUnknownTickers()
        ' Yahoo and MSN give Nothing for one-minute bars.
        Assert.Null(DataServer.Yahoo.QueryData("NYSE", "DAILY", TimeIntervals.Minute))
        Assert.Null(DataServer.Msn.QueryData("NYSE", "DAILY", TimeIntervals.Minute))
        ' A failed download gives Nothing, not an empty set.
        Assert.Null(DataServer.Yahoo.QueryData("NYSE", "NONE", TimeIntervals.Day))
        Assert.Null(DataServer.Msn.QueryData("NYSE", "NONE", TimeIntervals.Day))
        Assert.Null(DataServer.Lycos.QueryData("NYSE", "NONE", TimeIntervals.Day))
    End Sub

End Class
