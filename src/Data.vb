''' <summary>
''' Keeps its own record set plus a window over it: Offset is the first shown record, RecordNumber
''' is how many follow it, and Item maps a window index to Offset plus that index. ComputeRanges
''' walks that window to fill the minimal, maximal, left and right records, then pads the four price
''' ranges so an unchanged value still gives a nonzero span. SetRecords swaps the set under Lock and
''' moves the Update handler to the new set, whose events reach SafeUpdate. Records, Offset and
''' RecordNumber must be set before ComputeRanges, which reads all three.
''' </summary>
<System.ComponentModel.EditorBrowsableAttribute(ComponentModel.EditorBrowsableState.Never)> _
Friend NotInheritable Class Data

    Inherits SafeObject

    ' Records.
    <System.ComponentModel.EditorBrowsableAttribute(ComponentModel.EditorBrowsableState.Never)> _
    Private m_Records As RecordSet
    ' The "left" record ID.
    <System.ComponentModel.EditorBrowsableAttribute(ComponentModel.EditorBrowsableState.Never)> _
    Private m_Offset As Integer
    ' The record number.
    <System.ComponentModel.EditorBrowsableAttribute(ComponentModel.EditorBrowsableState.Never)> _
    Private m_RecordNumber As Integer
    ' The current minimal record value.
    <System.ComponentModel.EditorBrowsableAttribute(ComponentModel.EditorBrowsableState.Never)> _
    Private m_RecordMinimal As Record
    ' The current maximal record value.
    <System.ComponentModel.EditorBrowsableAttribute(ComponentModel.EditorBrowsableState.Never)> _
    Private m_RecordMaximal As Record
    ' The left record.
    <System.ComponentModel.EditorBrowsableAttribute(ComponentModel.EditorBrowsableState.Never)> _
    Private m_RecordLeft As Record
    ' The right record.
    <System.ComponentModel.EditorBrowsableAttribute(ComponentModel.EditorBrowsableState.Never)> _
    Private m_RecordRight As Record

    ' Return the record at the certain index.
    Default Friend ReadOnly Property Item(ByVal Index As Integer) As Record
        Get

            If m_Records Is Nothing Then Return Nothing
            ' Window index 0 is set index Offset, so with Offset 5, Item(2) reads set index 7; no
            ' bound check is done here, so out-of-range handling rests with the set's own indexer.
            Return m_Records(Offset + Index)

        End Get
    End Property

    ' Minimal record.
    Friend ReadOnly Property RecordMinimal() As Record
        Get

            Return m_RecordMinimal

        End Get
    End Property

    ' Maximal record.
    Friend ReadOnly Property RecordMaximal() As Record
        Get

            Return m_RecordMaximal

        End Get
    End Property

    ' Left record.
    Friend ReadOnly Property RecordLeft() As Record
        Get

            Return m_RecordLeft

        End Get
    End Property

    ' Right record.
    Friend ReadOnly Property RecordRight() As Record
        Get

            Return m_RecordRight

        End Get
    End Property

    ' Record number.
    Friend Property RecordNumber() As Integer
        Get

            Return m_RecordNumber

        End Get
        Set(ByVal Value As Integer)

            m_RecordNumber = Value

        End Set
    End Property

    ' Records collection.
    Friend Property Records() As RecordSet
        Get

            Return m_Records

        End Get
        Set(ByVal Value As RecordSet)

            ' Copy the records and listen to the copy.
            SetRecords(Value)

        End Set
    End Property

    ' Constructor.
    Friend Sub New()

        ' The placeholder set created below is assigned directly, without AddHandler, so its
        ' Update events reach no handler here; it keeps m_Records non-null for Item and for the
        ' Offset setter, which reads Count.
        m_Records = Nothing
        m_Offset = 0
        m_RecordNumber = 0
        ' The four summary records are created once and later overwritten in place by CopyFrom in
        ' ComputeRanges, so the objects returned by the properties stay the same instances.
        m_RecordMinimal = New Record()
        m_RecordMaximal = New Record()
        m_RecordLeft = New Record()
        m_RecordRight = New Record()

        ' Create a fictive records list.
        m_Records = New RecordSet(String.Empty, String.Empty, CStr(TimeIntervals.Day))

    End Sub

    ' Necessary range expanding.
    Private Sub ExpandRange(ByRef MinValue As Double, ByRef MaxValue As Double)

        Dim Expanding As Double
        Dim RealMin As Double
        Dim RealMax As Double

        RealMin = MinValue
        RealMax = MaxValue
        ' Arguments may arrive in either order and the smaller becomes RealMin; equal values skip
        ' both branches and keep the initial copy.
        If MaxValue < MinValue Then
            RealMin = MaxValue
            RealMax = MinValue
        ElseIf MaxValue > MinValue Then
            RealMin = MinValue
            RealMax = MaxValue
        End If

        ' The span has a floor of 0.00001 so equal values still widen: 5 and 5 become 4.999999 and
        ' 5.000001, while 10 and 20 (or 20 and 10) become 9 and 21, ten percent of the span on
        ' each side, always written back in min, max order.
        Expanding = System.Math.Max(0.00001, RealMax - RealMin)
        MinValue = RealMin - 0.1 * Expanding
        MaxValue = RealMax + 0.1 * Expanding

    End Sub

    ' Find the minimal and maximal values.
    Friend Sub ComputeRanges()

        Dim Index As Integer

        ' Reset values.
        RecordMaximal.CopyFrom(Item(0))
        ' Both extremes start from the first window record, so the loop compares against real
        ' values instead of a new Record's defaults.
        RecordMinimal.CopyFrom(Item(0))
        RecordRight.CopyFrom(Item(0))
        ' RecordRight is seeded from window index 0 and RecordLeft from the last window index,
        ' RecordNumber - 1; the loop never changes either.
        RecordLeft.CopyFrom(Item(RecordNumber - 1))

        For Index = 0 To RecordNumber - 1
            ' Each field is folded on its own, so RecordMaximal may combine the High of one record
            ' with the Volume of another; Time goes through Ticks because Math.Max has no Date
            ' overload.
            RecordMaximal.Time = New Date(System.Math.Max(RecordMaximal.Time.Ticks, Item(Index).Time.Ticks))
            RecordMaximal.Open = System.Math.Max(RecordMaximal.Open, Item(Index).Open)
            RecordMaximal.High = System.Math.Max(RecordMaximal.High, Item(Index).High)
            RecordMaximal.Low = System.Math.Max(RecordMaximal.Low, Item(Index).Low)
            RecordMaximal.Close = System.Math.Max(RecordMaximal.Close, Item(Index).Close)
            RecordMaximal.Volume = System.Math.Max(RecordMaximal.Volume, Item(Index).Volume)
            RecordMaximal.OpenInterest = System.Math.Max(RecordMaximal.OpenInterest, Item(Index).OpenInterest)

            RecordMinimal.Time = New Date(System.Math.Min(RecordMinimal.Time.Ticks, Item(Index).Time.Ticks))
            RecordMinimal.Open = System.Math.Min(RecordMinimal.Open, Item(Index).Open)
            RecordMinimal.High = System.Math.Min(RecordMinimal.High, Item(Index).High)
            RecordMinimal.Low = System.Math.Min(RecordMinimal.Low, Item(Index).Low)
            RecordMinimal.Close = System.Math.Min(RecordMinimal.Close, Item(Index).Close)
            RecordMinimal.Volume = System.Math.Min(RecordMinimal.Volume, Item(Index).Volume)
            RecordMinimal.OpenInterest = System.Math.Min(RecordMinimal.OpenInterest, Item(Index).OpenInterest)
        Next Index

        ' Only the four price ranges are padded; Time, Volume and OpenInterest keep their exact
        ' extremes.
        ExpandRange(RecordMinimal.Open, RecordMaximal.Open)
        ExpandRange(RecordMinimal.High, RecordMaximal.High)
        ExpandRange(RecordMinimal.Low, RecordMaximal.Low)
        ExpandRange(RecordMinimal.Close, RecordMaximal.Close)

    End Sub

    ' This event is fired when the records are updated.
    Private Sub RecordsUpdate(ByRef Sender As Object)

        ' Redraw.
        SafeUpdate()

    End Sub

    ' Record offset.
    Public Property Offset() As Integer
        Get

            ' The setter clamps to 0 through Count - 1: with 10 records, 15 becomes 9 and -3
            ' becomes 0, and an empty set gives Min(Value, -1) then Max(0, -1), which is 0.
            Return m_Offset

        End Get
        Set(ByVal Value As Integer)

            ' Get the necessary offset.
            m_Offset = System.Math.Max(0, System.Math.Min(Value, m_Records.Count - 1))

        End Set
    End Property

    ' Set the record set.
    Public Sub SetRecords(ByVal Records As RecordSet)

        ' Lock is held from before the old handler is detached until after the new one is
        ' attached, so the handler change and the new m_Records happen as one step.
        Lock()

        ' Unhook the old event handler.
        If m_Records IsNot Nothing Then RemoveHandler m_Records.Update, AddressOf RecordsUpdate

        ' Hook the new event handler.
        m_Records = New RecordSet(Records)
        ' RecordsUpdate is attached only to the set built here, never to the argument passed in.
        AddHandler m_Records.Update, AddressOf RecordsUpdate

        Unlock()

    End Sub

End Class
