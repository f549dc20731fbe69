Imports System.Data.OleDb
Imports Xunit

' Bars kept in an Access file and on SQL Server, here through the OLE DB stand-in.
Public Class DataStorageTests

    ''' <summary>
    ''' A fresh path in the temp folder; with an empty extension it serves as a server folder.
    ''' </summary>
    Private Shared Function TempPath(ByVal Extension As String) As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & Extension)
    End Function

    ''' <summary>
    ''' Bar d is at 10:Minute on d January with close d + 0.25, volume 100 * d and 7 as its last
    ''' value, which comes back as OpenInterest: Bar(3) closes 3.25 with volume 300.
    ''' </summary>
    Private Shared Function Bar(ByVal Day As Integer, Optional ByVal Minute As Integer = 0) As BririLor.Record
        Return New BririLor.Record(New Date(2024, 1, Day, 10, Minute, 0), 1, 2, 0.5, Day + 0.25, 100 * Day, 7)
    End Function

    Private Shared Function Count(ByVal Storage As DataStorage, ByVal Market As String, ByVal Ticker As String, ByVal Interval As TimeIntervals) As Integer
        Dim Bars As RecordSet = Storage.QueryData(Market, Ticker, Interval)
        ' -1 tells a series that QueryData does not find apart from one with no bars.
        If Bars Is Nothing Then Return -1
        Return Bars.Count
    End Function

    <Fact>
    Public Sub AnAccessFileIsMadeOnlyWhenAsked()
        Dim Path As String = TempPath(".mdb")
        Dim Storage As New DataStorage()
        ' Without the create flag a missing file is not made and Connect fails.
        Assert.False(Storage.Connect(Path, False))
        Assert.False(IO.File.Exists(Path))
        Assert.True(Storage.Connect(Path, True))
        Assert.True(IO.File.Exists(Path))
        Assert.True(Storage.Disconnect())
        ' Disconnect is False for a storage that never connected.
        Assert.False(New DataStorage().Disconnect())
    End Sub

    <Fact>
    Public Sub StoresBarsAndListsWhatIsStored()
        Dim Storage As New DataStorage()
        Assert.True(Storage.Connect(TempPath(".mdb"), True))
        Dim Bars As New RecordSet("nyse", "ibm", "7")
        ' Added out of order, the bars come back newest first below.
        Bars.Add(New BririLor.Record() {Bar(2), Bar(1), Bar(3)})
        Assert.True(Storage.Add(Bars))
        Assert.True(Storage.Add("nyse", "ge", TimeIntervals.Day, Bar(1)))
        ' Market NYSE in upper case adds a Week series to the same market and ticker as nyse and
        ' ibm.
        Assert.True(Storage.Add("NYSE", "ibm", TimeIntervals.Week, Bar(1)))
        Assert.True(Storage.Add("lse", "bp", TimeIntervals.Minute, Bar(1)))
        ' A second bar of the same series and minute is refused.
        Assert.False(Storage.Add("nyse", "ge", TimeIntervals.Day, Bar(1)))
        ' Names compare ignoring case, as in Jet: the series is found as GetTickers lists it.
        Assert.False(Storage.Add("NYSE", "IBM", TimeIntervals.Day, Bar(1)))

        ' Names come back in upper case whatever case they were added in.
        Assert.Equal(New String() {"NYSE", "LSE"}, Storage.GetMarkets())
        Assert.Equal(New String() {"IBM", "GE"}, Storage.GetTickers("nyse"))
        Assert.Equal(New TimeIntervals() {TimeIntervals.Day, TimeIntervals.Week}, Storage.GetTimeIntervals("nyse", "ibm"))

        Dim Stored As RecordSet = Storage.QueryData("NYSE", "IBM", TimeIntervals.Day)
        Assert.Equal(TimeIntervals.Day, Stored.TimeInterval)
        ' Though Bar is at 10:00, the Day bars come back at midnight of their date.
        Assert.Equal(New Date(2024, 1, 3), Stored(0).Time)
        Assert.Equal(New Double() {1, 2, 0.5, 3.25, 300, 7},
                     New Double() {Stored(0).Open, Stored(0).High, Stored(0).Low, Stored(0).Close, Stored(0).Volume, Stored(0).OpenInterest})
        Assert.Equal(New Date(2024, 1, 1), Stored(2).Time)
        Assert.Null(Storage.QueryData("nyse", "xyz", TimeIntervals.Day))
        ' Removing LSE's only series also takes LSE out of GetMarkets.
        Assert.True(Storage.Remove("LSE", "BP", TimeIntervals.Minute))
        Assert.Equal(New String() {"NYSE"}, Storage.GetMarkets())
    End Sub

    <Fact>
    Public Sub EachRemoveTakesJustItsPart()
        Dim Storage As New DataStorage()
        Assert.True(Storage.Connect(TempPath(".mdb"), True))
        For Minute As Integer = 0 To 5
            Storage.Add("a", "x", TimeIntervals.Minute, Bar(1, Minute))
        Next
        Storage.Add("a", "x", TimeIntervals.Day, Bar(1))
        Storage.Add("a", "y", TimeIntervals.Day, Bar(1))
        Storage.Add("b", "z", TimeIntervals.Day, Bar(1))
        Storage.Add("c", "w", TimeIntervals.Day, Bar(1))

        ' Removing one bar leaves minutes 0 to 4; the range 10:01 to 10:03 takes minutes 1, 2 and
        ' 3, both ends included, leaving 0 and 4.
        Assert.True(Storage.Remove("a", "x", TimeIntervals.Minute, Bar(1, 5)))
        Assert.Equal(5, Count(Storage, "a", "x", TimeIntervals.Minute))
        Assert.True(Storage.Remove("a", "x", TimeIntervals.Minute, New Date(2024, 1, 1, 10, 1, 0), New Date(2024, 1, 1, 10, 3, 0)))
        Assert.Equal(2, Count(Storage, "a", "x", TimeIntervals.Minute))
        ' Removing a whole interval leaves the same ticker's Day series.
        Assert.True(Storage.Remove("a", "x", TimeIntervals.Minute))
        Assert.Equal(-1, Count(Storage, "a", "x", TimeIntervals.Minute))
        Assert.Equal(1, Count(Storage, "a", "x", TimeIntervals.Day))
        Assert.True(Storage.Remove("a", "x"))
        Assert.Equal(New String() {"Y"}, Storage.GetTickers("a"))
        Assert.True(Storage.Remove("a"))
        Assert.Equal(New String() {"B", "C"}, Storage.GetMarkets())
        ' After everything is removed, GetMarkets gives Nothing, not an empty array.
        Assert.True(Storage.Remove())
        Assert.Null(Storage.GetMarkets())
        Assert.Equal(-1, Count(Storage, "b", "z", TimeIntervals.Day))
    End Sub

    <Fact>
    Public Sub ConnectsThroughTheHostsConnection()
        Dim Path As String = TempPath(".mdb")
        Dim First As New DataStorage()
        Assert.True(First.Connect(Path, True))
        Assert.True(First.Add("m", "t", TimeIntervals.Day, Bar(1)))
        Dim Storage As New DataStorage()
        ' The second storage uses a connection the caller built and did not open, on the same
        ' file, and sees the first storage's bar.
        Assert.True(Storage.Connect(New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Path)))
        Assert.Equal(1, Count(Storage, "m", "t", TimeIntervals.Day))
    End Sub

    <Fact>
    Public Sub ACatalogIsMadeOnTheServer()
        Dim Server As String = TempPath(String.Empty)
        IO.Directory.CreateDirectory(Server)
        Dim Storage As New DataStorage()
        ' Without the create flag a missing catalog fails; with it the catalog is made in the
        ' server folder and kept for later connections.
        Assert.False(Storage.Connect(Server, "Quotes", False, "quotes.mdf"))
        Assert.True(Storage.Connect(Server, "Quotes", True, "quotes.mdf"))
        Assert.True(Storage.Add("m", "t", TimeIntervals.Day, Bar(1)))
        Assert.True(Storage.Add("m", "t", TimeIntervals.Day, Bar(2)))
        ' Upper-case names find the lower-case series, and the newest bar, 2 January, comes first.
        Assert.Equal(New Date(2024, 1, 2), Storage.QueryData("M", "T", TimeIntervals.Day)(0).Time)
        ' A new storage now connects without the create flag, since the catalog exists.
        Assert.True(New DataStorage().Connect(Server, "Quotes", False, "quotes.mdf"))
    End Sub

End Class
