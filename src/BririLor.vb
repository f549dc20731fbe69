' Keeps time-stamped records of six numeric values (open, high, low, close, volume, open interest)
' in a set whose record times are snapped back to the start of a chosen interval. A record whose
' snapped time is already present in the set is dropped. The shared base class gives records and
' sets an Update event that Lock and Unlock can batch into one notification. A set subscribes to
' each stored record's Update and re-raises it as its own, so editing a contained record notifies
' the set's listeners. Records entering a set are copied first, so the caller's object is never
' the one stored.
Option Explicit On
Option Strict On

''' <summary>
''' SafeUpdate raises Update only while unlocked and otherwise just remembers that something
''' changed. Unlock then raises one event covering every change made while locked. Locks do not
''' nest: a single Unlock releases the object however many times Lock was called.
''' </summary>
<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Public MustInherit Class SafeObject

    Public Delegate Sub UpdateEventHandler(ByRef Sender As Object)
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Public Event Update As UpdateEventHandler

    ''' <summary>
    ''' Changed means the object is locked and at least one SafeUpdate was suppressed since the
    ''' lock.
    ''' </summary>
    Private Enum States
        Unlocked
        Locked
        Changed
    End Enum
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_State As States = States.Unlocked

    Public Sub New()

    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Public Overridable Sub SafeUpdate()
        If m_State = States.Unlocked Then
            RaiseEvent Update(Me)
        Else
            m_State = States.Changed
        End If
    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Always)> Public Overridable Sub Lock()
        ' Locking an object that is already Changed leaves it Changed, so a pending notification
        ' survives a repeated Lock.
        If m_State = States.Unlocked Then m_State = States.Locked
    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Always)> Public Overridable Sub Unlock()
        ' The state is set to Unlocked before SafeUpdate runs, which is what lets that call raise
        ' the event. A Locked object with no pending change unlocks silently.
        If m_State = States.Changed Then
            m_State = States.Unlocked
            SafeUpdate()
        End If
        m_State = States.Unlocked
    End Sub

End Class

Public Enum TimeIntervals
    Minute
    Minute5
    Minute10
    Minute15
    Minute30
    Hour
    Hour4
    Day
    Week
    Month
    Quarter
    Year
End Enum

Public Class Record

    Inherits SafeObject

    ''' <summary>
    ''' These defaults (Date.MaxValue and -1) are what a record holds until set, and the optional
    ''' constructor arguments for volume and open interest use the same -1.
    ''' </summary>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Time As Date = Date.MaxValue
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Open As Double = -1
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_High As Double = -1
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Low As Double = -1
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Close As Double = -1
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Volume As Double = -1
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_OpenInterest As Double = -1

    ''' <summary>
    ''' Copies all seven fields straight from the private fields, so only one Update is raised or
    ''' recorded. A Nothing argument changes nothing and raises nothing.
    ''' </summary>
    Friend Sub CopyFrom(ByRef Record As Record)
        If Record Is Nothing Then
            Exit Sub
        End If
        m_Time = Record.m_Time
        m_Open = Record.m_Open
        m_High = Record.m_High
        m_Low = Record.m_Low
        m_Close = Record.m_Close
        m_Volume = Record.m_Volume
        m_OpenInterest = Record.m_OpenInterest
        SafeUpdate()
    End Sub

    ''' <summary>
    ''' Moves m_Time back to the start of its interval by subtracting the part that has elapsed
    ''' within it. The subtracted span is built from whole milliseconds and larger units. No Update
    ''' is raised. A value outside the enum matches no branch and leaves the time unchanged.
    ''' Example: Minute15 at 10:37:42.500 subtracts 7 min 42.5 s, giving 10:30:00.
    ''' </summary>
    Friend Sub Normalize(ByVal TimeInterval As TimeIntervals)
        Dim days As Integer
        Dim intMonth As Integer
        Dim start As Integer
        Dim finish As Integer
        If TimeInterval = TimeIntervals.Minute Then
            m_Time = m_Time.Subtract(New TimeSpan(0, 0, 0, m_Time.Second, m_Time.Millisecond))
        ElseIf TimeInterval = TimeIntervals.Minute5 Then
            m_Time = m_Time.Subtract(New TimeSpan(0, 0, m_Time.Minute Mod 5, m_Time.Second, m_Time.Millisecond))
        ElseIf TimeInterval = TimeIntervals.Minute10 Then
            m_Time = m_Time.Subtract(New TimeSpan(0, 0, m_Time.Minute Mod 10, m_Time.Second, m_Time.Millisecond))
        ElseIf TimeInterval = TimeIntervals.Minute15 Then
            m_Time = m_Time.Subtract(New TimeSpan(0, 0, m_Time.Minute Mod 15, m_Time.Second, m_Time.Millisecond))
        ElseIf TimeInterval = TimeIntervals.Minute30 Then
            m_Time = m_Time.Subtract(New TimeSpan(0, 0, m_Time.Minute Mod 30, m_Time.Second, m_Time.Millisecond))
        ElseIf TimeInterval = TimeIntervals.Hour Then
            m_Time = m_Time.Subtract(New TimeSpan(0, 0, m_Time.Minute, m_Time.Second, m_Time.Millisecond))
        ElseIf TimeInterval = TimeIntervals.Hour4 Then
            m_Time = m_Time.Subtract(New TimeSpan(0, m_Time.Hour Mod 4, m_Time.Minute, m_Time.Second, m_Time.Millisecond))
        ElseIf TimeInterval = TimeIntervals.Day Then
            m_Time = m_Time.Subtract(New TimeSpan(0, m_Time.Hour, m_Time.Minute, m_Time.Second, m_Time.Millisecond))
        ElseIf TimeInterval = TimeIntervals.Week Then
            ' DayOfWeek counts Sunday as 0, so (DayOfWeek + 6) Mod 7 is the number of days since
            ' Monday. For Monday it is 0, for Wednesday 2, and for Sunday 6.
            m_Time = m_Time.Subtract(New TimeSpan((m_Time.DayOfWeek + 6) Mod 7, m_Time.Hour, m_Time.Minute, m_Time.Second, m_Time.Millisecond))
        ElseIf TimeInterval = TimeIntervals.Month Then
            m_Time = m_Time.Subtract(New TimeSpan(m_Time.Day - 1, m_Time.Hour, m_Time.Minute, m_Time.Second, m_Time.Millisecond))
        ElseIf TimeInterval = TimeIntervals.Quarter Then
            days = 0
            intMonth = 0
            ' start is the zero-based first month of the quarter and finish the current month. For
            ' August, start = 7 - 1 = 6 and finish = 7, so the loop adds July's 31 days.
            ' Subtracting 31 + Day - 1 days then lands on July 1.
            start = (m_Time.Month - 1) - ((m_Time.Month - 1) Mod 3)
            finish = m_Time.Month - 1
            For intMonth = start To finish - 1
                days += DateTime.DaysInMonth(m_Time.Year, 1 + intMonth)
            Next
            m_Time = m_Time.Subtract(New TimeSpan(days + m_Time.Day - 1, m_Time.Hour, m_Time.Minute, m_Time.Second, m_Time.Millisecond))
        ElseIf TimeInterval = TimeIntervals.Year Then
            m_Time = m_Time.Subtract(New TimeSpan(m_Time.DayOfYear - 1, m_Time.Hour, m_Time.Minute, m_Time.Second, m_Time.Millisecond))
        End If
    End Sub

    ''' <summary>
    ''' Each setter stores the value and then either raises Update or marks the object changed if it
    ''' is locked.
    ''' </summary>
    Public Property Time() As Date
        Get
            Return m_Time
        End Get
        Set(ByVal Value As Date)
            m_Time = Value
            SafeUpdate()
        End Set
    End Property

    Public Property Open() As Double
        Get
            Return m_Open
        End Get
        Set(ByVal Value As Double)
            m_Open = Value
            SafeUpdate()
        End Set
    End Property

    Public Property Low() As Double
        Get
            Return m_Low
        End Get
        Set(ByVal Value As Double)
            m_Low = Value
            SafeUpdate()
        End Set
    End Property

    Public Property High() As Double
        Get
            Return m_High
        End Get
        Set(ByVal Value As Double)
            m_High = Value
            SafeUpdate()
        End Set
    End Property

    Public Property Close() As Double
        Get
            Return m_Close
        End Get
        Set(ByVal Value As Double)
            m_Close = Value
            SafeUpdate()
        End Set
    End Property

    Public Property Volume() As Double
        Get
            Return m_Volume
        End Get
        Set(ByVal Value As Double)
            m_Volume = Value
            SafeUpdate()
        End Set
    End Property

    Public Property OpenInterest() As Double
        Get
            Return m_OpenInterest
        End Get
        Set(ByVal Value As Double)
            m_OpenInterest = Value
            SafeUpdate()
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Volume and open interest may be omitted, in which case they keep the -1 default.
    ''' </summary>
    Public Sub New(ByVal Time As Date, ByVal Open As Double, ByVal High As Double, ByVal Low As Double, ByVal Close As Double, Optional ByVal Volume As Double = -1, Optional ByVal OpenInterest As Double = -1)
        MyBase.New()
        m_Time = Time
        m_Open = Open
        m_High = High
        m_Low = Low
        m_Close = Close
        m_Volume = Volume
        m_OpenInterest = OpenInterest
        SafeUpdate()
    End Sub

    ''' <summary>
    ''' CopyFrom already calls SafeUpdate, so this constructor reaches SafeUpdate twice. A Nothing
    ''' argument leaves every default in place.
    ''' </summary>
    Public Sub New(ByRef Record As Record)
        MyBase.New()
        If Record Is Nothing Then
            Exit Sub
        End If
        CopyFrom(Record)
        SafeUpdate()
    End Sub

End Class

''' <summary>
''' A list of records for one market, ticker and interval. Its Update fires when the list changes or
''' when any stored record changes.
''' </summary>
Public Class RecordSet

    Inherits SafeObject

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Market As String = String.Empty
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Ticker As String = String.Empty
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_TimeInterval As TimeIntervals = TimeIntervals.Minute
    ''' <summary>
    ''' Holds only Record instances, and each one has its Update wired to RecordUpdate while it is
    ''' stored.
    ''' </summary>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Records As New System.Collections.ArrayList

    Friend Sub SetMarket(ByVal NewMarket As String)
        m_Market = NewMarket
    End Sub

    Friend Sub SetTicker(ByVal NewTicker As String)
        m_Ticker = NewTicker
    End Sub

    Friend Sub SetTimeInterval(ByVal NewTimeInterval As TimeIntervals)
        m_TimeInterval = NewTimeInterval
    End Sub

    ''' <summary>
    ''' Attaches or detaches RecordUpdate on every stored record. Detaching before the list is
    ''' cleared stops dropped records from still raising this set's Update.
    ''' </summary>
    Private Sub UpdateHandlers(ByVal Remove As Boolean)
        Dim ix As Integer
        For ix = 0 To m_Records.Count - 1
            If Remove Then
                RemoveHandler CType(m_Records(ix), Record).Update, AddressOf RecordUpdate
            Else
                AddHandler CType(m_Records(ix), Record).Update, AddressOf RecordUpdate
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs locked so per-record changes collapse into at most one event on Unlock. The records are
    ''' sorted ascending by time, and then any record whose time equals its predecessor's is
    ''' removed. Walking from the end keeps the lower indices valid while removing.
    ''' </summary>
    Private Sub Normalize()
        Dim ix As Integer
        Lock()
        For ix = 0 To m_Records.Count - 1
            CType(m_Records(ix), Record).Normalize(m_TimeInterval)
        Next
        m_Records.Sort(New RecordComparer())
        For ix = m_Records.Count - 1 To 1 Step -1
            If CType(m_Records(ix), Record).Time = CType(m_Records(ix - 1), Record).Time Then
                m_Records.RemoveAt(ix)
            End If
        Next
        Unlock()
    End Sub

    ''' <summary>
    ''' Stores a normalized copy of the record, not the record itself. If the argument is Nothing,
    ''' the copy keeps its defaults and is still inserted. Nothing is stored if a stored record has
    ''' the same normalized time, such as 10:05 and 10:55 under Hour.
    ''' </summary>
    Friend Sub InsertRecord(ByRef Record As Record)
        Dim ixInsert As Integer
        Dim tmpRecord As New Record
        tmpRecord.CopyFrom(Record)
        tmpRecord.Normalize(TimeInterval)
        ixInsert = -1
        ' The checks against the first and last stored times skip the scan in the common cases. A
        ' later-than-first time goes to index 0, and an earlier-than-last time goes to the end.
        If m_Records.Count > 0 Then
            If CType(m_Records(0), Record).Time = tmpRecord.Time Then
                Exit Sub
            End If
            If CType(m_Records(m_Records.Count - 1), Record).Time = tmpRecord.Time Then
                Exit Sub
            End If
            If CType(m_Records(0), Record).Time < tmpRecord.Time Then
                ixInsert = 0
            End If
            If CType(m_Records(m_Records.Count - 1), Record).Time > tmpRecord.Time Then
                ixInsert = m_Records.Count
            End If
        End If
        ' The scan stops at the first stored record with an earlier time and inserts in front of
        ' it. It returns early if it meets an equal time.
        If ixInsert < 0 Then
            ixInsert = 0
            Do While ixInsert < m_Records.Count
                If CType(m_Records(ixInsert), Record).Time = tmpRecord.Time Then
                    Exit Sub
                End If
                If CType(m_Records(ixInsert), Record).Time < tmpRecord.Time Then
                    Exit Do
                End If
                ixInsert += 1
            Loop
        End If
        If ixInsert >= m_Records.Count Then
            ' ArrayList.Add returns the index it used, which the handler hookup below relies on.
            ixInsert = m_Records.Add(tmpRecord)
        Else
            m_Records.Insert(ixInsert, tmpRecord)
        End If
        AddHandler CType(m_Records(ixInsert), Record).Update, AddressOf RecordUpdate
    End Sub

    Private Sub RemoveRecord(ByVal Index As Integer)
        If Index < 0 Or Index >= m_Records.Count Then
            Exit Sub
        End If
        ' The handler is detached before removal so the removed record can no longer raise this
        ' set's Update.
        RemoveHandler CType(m_Records(Index), Record).Update, AddressOf RecordUpdate
        m_Records.RemoveAt(Index)
    End Sub

    Private Sub RecordUpdate(ByRef Sender As Object)
        SafeUpdate()
    End Sub

    ''' <summary>
    ''' Locking makes the clear and the re-insert raise at most one event on Unlock, and the
    ''' trailing SafeUpdate raises another. Records inserted through Add are normalized to the
    ''' copied interval.
    ''' </summary>
    Friend Sub CopyFrom(ByRef Records As RecordSet)
        If Records Is Nothing Then
            Exit Sub
        End If
        Lock()
        RemoveAll()
        m_Market = Records.Market
        m_Ticker = Records.Ticker
        m_TimeInterval = Records.TimeInterval
        Add(Records)
        Unlock()
        SafeUpdate()
    End Sub

    Public ReadOnly Property Market() As String
        Get
            Return m_Market
        End Get
    End Property

    Public ReadOnly Property Ticker() As String
        Get
            Return m_Ticker
        End Get
    End Property

    Public ReadOnly Property TimeInterval() As TimeIntervals
        Get
            Return m_TimeInterval
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Records.Count
        End Get
    End Property

    ''' <summary>
    ''' An out-of-range index returns Nothing instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Record
        Get
            If Index < 0 Or Index >= m_Records.Count Then
                Return Nothing
            Else
                Return CType(m_Records(Index), Record)
            End If
        End Get
    End Property

    ''' <summary>
    ''' TimeInterval is a numeric string converted by CInt and cast to the enum without a range
    ''' check, so "7" gives Day. A non-numeric string makes CInt throw.
    ''' </summary>
    Public Sub New(ByVal Market As String, ByVal Ticker As String, ByVal TimeInterval As String)
        MyBase.New()
        m_Market = Market
        m_Ticker = Ticker
        m_TimeInterval = CType(CInt(TimeInterval), TimeIntervals)
    End Sub

    Public Sub New(ByRef Records As RecordSet)
        MyBase.New()
        If Records Is Nothing Then
            Exit Sub
        End If
        CopyFrom(Records)
        SafeUpdate()
    End Sub

    Public Sub Add(ByVal Record As Record)
        InsertRecord(Record)
        SafeUpdate()
    End Sub

    ''' <summary>
    ''' A Nothing or empty array returns without raising Update. Otherwise each element is inserted,
    ''' and one Update is raised at the end.
    ''' </summary>
    Public Sub Add(ByRef Records() As Record)
        If Records Is Nothing Then
            Exit Sub
        End If
        If Records.Length < 1 Then
            Exit Sub
        End If
        For Each objRecord As Record In Records
            InsertRecord(objRecord)
        Next
        SafeUpdate()
    End Sub

    Public Sub Add(ByRef Records As RecordSet)
        If Records Is Nothing Then
            Exit Sub
        End If
        If Records.Count < 1 Then
            Exit Sub
        End If
        For Each objRecord As Record In Records.m_Records
            InsertRecord(objRecord)
        Next
        SafeUpdate()
    End Sub

    Public Sub RemoveAt(ByVal Index As Integer)
        If Index < 0 Or Index >= m_Records.Count Then
            Exit Sub
        End If
        RemoveRecord(Index)
        SafeUpdate()
    End Sub

    ''' <summary>
    ''' Normalize runs on the already emptied list, so the only visible effect beyond clearing is
    ''' the Update notification.
    ''' </summary>
    Public Sub RemoveAll()
        UpdateHandlers(True)
        m_Records.Clear()
        Normalize()
        SafeUpdate()
    End Sub

    ''' <summary>
    ''' Orders records by ascending Time and treats equal times as equal. Normalize uses it to sort
    ''' before removing duplicates.
    ''' </summary>
    Friend Class RecordComparer

        Implements System.Collections.IComparer

        Public Function Compare(ByVal X As Object, ByVal Y As Object) As Integer Implements IComparer.Compare
            If CType(X, Record).Time < CType(Y, Record).Time Then
                Return -1
            ElseIf CType(X, Record).Time > CType(Y, Record).Time Then
                Return 1
            Else
                Return 0
            End If
        End Function

    End Class

End Class
