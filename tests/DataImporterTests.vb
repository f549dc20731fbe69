Imports Xunit

' Import of a CnC ASCII file.
Public Class DataImporterTests

    ''' <summary>
    ''' Writes the lines to a new temp file and returns its path; the files are left behind.
    ''' </summary>
    Private Shared Function WriteFile(ByVal ParamArray Lines() As String) As String
        Dim Path As String = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(Path, Lines)
        Return Path
    End Function

    <Fact>
    Public Sub ReadsADateAndTimeHeader()
        ' Angle-bracket names in the first line give the columns, here with <TICKER> and <PER>
        ' before the date and an HHmmss time.
        Dim Path As String = WriteFile("<TICKER>,<PER>,<DATE>,<TIME>,<OPEN>,<HIGH>,<LOW>,<CLOSE>,<VOL>",
                                       "ABC,1,20240102,093000,10.5,11.25,10,11,1200",
                                       "ABC,1,20240102,093100,11,12,10.75,11.5,800")
        Dim Bars As RecordSet = DataImporter.ASCII.Import(Path, "M", "ABC", TimeIntervals.Minute)
        ' The later 09:31 line comes first in the set, the first line's values sit at index 1, and
        ' with no column for it OpenInterest is -1.
        Assert.Equal(2, Bars.Count)
        Assert.Equal("ABC", Bars.Ticker)
        Assert.Equal(New Date(2024, 1, 2, 9, 31, 0), Bars(0).Time)
        Assert.Equal(New Double() {10.5, 11.25, 10, 11, 1200, -1},
                     New Double() {Bars(1).Open, Bars(1).High, Bars(1).Low, Bars(1).Close, Bars(1).Volume, Bars(1).OpenInterest})
    End Sub

    <Fact>
    Public Sub ReadsADateLayoutHeader()
        ' A single <DTYYYYMMDD> column carries the date, the volume column is named <VOLUME>, and
        ' a trailing empty line is accepted.
        Dim Path As String = WriteFile("<DTYYYYMMDD>,<OPEN>,<HIGH>,<LOW>,<CLOSE>,<VOLUME>",
                                       "20240105,1,2,0.5,1.5,300",
                                       "20240104,1,2,0.5,1.25,200",
                                       "")
        Dim Bars As RecordSet = DataImporter.ASCII.Import(Path, "M", "T", TimeIntervals.Day)
        Assert.Equal(New Date(2024, 1, 5), Bars(0).Time)
        Assert.Equal(New Date(2024, 1, 4), Bars(1).Time)
        Assert.Equal(200, Bars(1).Volume)
        Assert.Equal(-1, Bars(1).OpenInterest)
    End Sub

    <Fact>
    Public Sub GivesNothingForAMissingFileOrOneWithoutAHeader()
        ' A path that does not exist and a file whose first line is data both give Nothing.
        Assert.Null(DataImporter.ASCII.Import(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString()), "M", "T", TimeIntervals.Day))
        Dim Path As String = WriteFile("20240105,1,2,0.5,1.5,300")
        Assert.Null(DataImporter.ASCII.Import(Path, "M", "T", TimeIntervals.Day))
        ' The file is closed again: it can be opened for writing with no sharing.
        Call New IO.FileStream(Path, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Dispose()
    End Sub

End Class
