Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Price bars.
Public Class RecordSetTests

    ''' <summary>
    ''' Builds a midnight bar on the given day of January 2024 with fixed other values; tests pass
    ''' the day as the close, so a surviving bar shows which add it came from.
    ''' </summary>
    Private Shared Function Bar(ByVal Day As Integer, Optional ByVal Close As Double = 1.5) As BririLor.Record
        Return New BririLor.Record(New Date(2024, 1, Day), 1, 2, 0.5, Close, 100)
    End Function

    ''' <summary>
    ''' Lists each bar's day of month in index order, so one array assertion checks both membership
    ''' and newest-first order.
    ''' </summary>
    Private Shared Function Times(ByVal Bars As RecordSet) As Integer()
        Dim Result(Bars.Count - 1) As Integer
        For Index As Integer = 0 To Bars.Count - 1
            Result(Index) = Bars(Index).Time.Day
        Next
        Return Result
    End Function

    <Fact>
    Public Sub KeepsNewestFirstAndDropsASecondBarOfTheSameTime()
        Dim Bars As New RecordSet("M", "T", "7")
        ' Day 5 comes twice and days arrive out of order, so the result must be sorted and free of
        ' the duplicate.
        For Each Day As Integer In New Integer() {5, 1, 9, 3, 7, 5}
            Bars.Add(Bar(Day, Day))
        Next
        Bars.Add(Bar(3, 99))
        Assert.Equal(New Integer() {9, 7, 5, 3, 1}, Times(Bars))
        ' Index 3 is day 3 in the order 9, 7, 5, 3, 1; its close of 3 rather than 99 shows the bar
        ' added first is kept.
        Assert.Equal(3, Bars(3).Close)
        ' The constructor's third argument "7" is expected to select a daily interval.
        Assert.Equal(TimeIntervals.Day, Bars.TimeInterval)
    End Sub

    <Fact>
    Public Sub AddOfAnArrayOrASetRaisesUpdateOnce()
        Dim Bars As New RecordSet("M", "T", "7")
        Dim Updates As Integer = 0
        AddHandler Bars.Update, Sub(ByRef Sender As Object) Updates += 1
        Bars.Add(New BririLor.Record() {Bar(1), Bar(2), Bar(3)})
        Assert.Equal(1, Updates)
        Dim Other As New RecordSet("M", "T", "7")
        Other.Add(New BririLor.Record() {Bar(3), Bar(4), Bar(5)})
        ' Day 3 is in both sets, so the merge yields five distinct days and still raises one
        ' Update.
        Bars.Add(Other)
        Assert.Equal(2, Updates)
        Assert.Equal(New Integer() {5, 4, 3, 2, 1}, Times(Bars))
        ' The set holds copies: the other set's bars are not shared.
        Other(0).Close = 42
        Assert.Equal(2, Updates)
        ' Bars(0) is day 5, which keeps the default close.
        Assert.Equal(1.5, Bars(0).Close)
    End Sub

    <Fact>
    Public Sub RemoveAtAndItemOutOfRangeChangeNothing()
        Dim Bars As New RecordSet("M", "T", "7")
        Bars.Add(New BririLor.Record() {Bar(1), Bar(2), Bar(3)})
        Dim Updates As Integer = 0
        AddHandler Bars.Update, Sub(ByRef Sender As Object) Updates += 1
        ' Index 3 equals Count and -1 is below zero; both removals are ignored without Update, and
        ' the indexer returns Nothing instead of throwing.
        Bars.RemoveAt(3)
        Bars.RemoveAt(-1)
        Assert.Equal(0, Updates)
        Assert.Null(Bars(3))
        Assert.Null(Bars(-1))
        Bars.RemoveAt(0)
        Assert.Equal(New Integer() {2, 1}, Times(Bars))
        Bars.RemoveAll()
        Assert.Equal(0, Bars.Count)
        Assert.Equal(2, Updates)
    End Sub

    <Fact>
    Public Sub LockAndUnlockCollapseChangesIntoOneUpdate()
        Dim Bars As New RecordSet("M", "T", "7")
        Bars.Add(Bar(1))
        Dim Updates As Integer = 0
        AddHandler Bars.Update, Sub(ByRef Sender As Object) Updates += 1
        Bars.Lock()
        Bars.Add(Bar(2))
        Bars(0).Close = 7
        ' After the add the order is day 2, day 1, so index 1 removes the original bar.
        Bars.RemoveAt(1)
        Assert.Equal(0, Updates)
        Bars.Unlock()
        Assert.Equal(1, Updates)
        ' Unlocked, an edit of a stored bar raises the set's Update.
        Bars(0).High = 9
        Assert.Equal(2, Updates)
        ' Unlock with nothing held back raises nothing.
        Bars.Lock()
        Bars.Unlock()
        Assert.Equal(2, Updates)
    End Sub

    <Fact>
    Public Sub ABarIsStampedWithTheStartOfItsInterval()
        ' Wednesday 15 May 2024, 10:37:42; weeks start on Monday.
        Dim Intervals() As TimeIntervals = {TimeIntervals.Minute5, TimeIntervals.Day, TimeIntervals.Week, TimeIntervals.Month, TimeIntervals.Quarter, TimeIntervals.Year}
        ' Expected starts in matching order: 10:35, midnight, Monday the 13th, 1 May, 1 April and
        ' 1 January.
        Dim Starts() As Date = {New Date(2024, 5, 15, 10, 35, 0), New Date(2024, 5, 15), New Date(2024, 5, 13), New Date(2024, 5, 1), New Date(2024, 4, 1), New Date(2024, 1, 1)}
        For Index As Integer = 0 To Intervals.Length - 1
            ' The interval's numeric value is passed as text, as with "7" above.
            Dim Bars As New RecordSet("M", "T", CStr(CInt(Intervals(Index))))
            Bars.Add(New BririLor.Record(New Date(2024, 5, 15, 10, 37, 42), 1, 2, 0.5, 1.5))
            Assert.Equal(Starts(Index), Bars(0).Time)
        Next
    End Sub

End Class
