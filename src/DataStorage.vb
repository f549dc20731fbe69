' Stores price bars (open, high, low, close, volume, open interest) through OLE DB, either in a
' Jet MDB file or in a SQL database. It uses two tables. System maps each market, ticker and
' interval-name triple to an integer key, and Data holds the bars, keyed by xKey and a 12-digit
' xTime. The Connect overloads set the connection, and most public calls then run IsValid, which
' creates any missing table. Private helpers resolve keys through GetKey and GetKeys and format
' SQL text from the Sql* properties, which branch on the provider name. Most failures are caught
' and returned as False or Nothing instead of being thrown.
#Region " Imports "

Imports System.ComponentModel
Imports System.Drawing
Imports System.Data
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Math
Imports System.Resources
Imports System.Convert
Imports System.IO

#End Region

''' <summary>
''' Public entry points are Connect, Disconnect, Add, Remove, QueryData and the GetMarkets,
''' GetTickers and GetTimeIntervals listings. Each public call works on the single connection held
''' in m_Connection.
''' </summary>
Public Class DataStorage
    Inherits SafeObject

#Region " Variables "

    ''' <summary>
    ''' Holds the connection that every query uses. Connect(OleDbConnection) writes this field
    ''' directly, so the property setter and its SafeUpdate call are skipped there.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Never)> _
    Private m_Connection As OleDbConnection
    ''' <summary>
    ''' The Sql* properties test whether Connection.Provider begins with this prefix. For example,
    ''' "Microsoft.Jet.OLEDB.4.0" gives IndexOf 0 and selects the Jet branch, while "SQLOLEDB" gives
    ''' -1 and selects the SQL branch.
    ''' </summary>
    <EditorBrowsableAttribute(EditorBrowsableState.Never)> _
    Private s_ProviderJet As String = "Microsoft.Jet.OLEDB" ' Provider of MDB/ACCDB

#End Region

#Region " Properties "

    Private Property Connection() As OleDbConnection
        Get
            Return m_Connection
        End Get
        Set(ByVal value As OleDbConnection)
            m_Connection = value
            ' Assigning through this setter calls SafeUpdate, as the file and SQL Connect
            ' overloads do when they store a new connection.
            SafeUpdate()
        End Set
    End Property

    ''' <summary>
    ''' xTime is text in the fixed 12-digit yyyyMMddHHmm form, so text order equals time order.
    ''' ORDER BY xTime and the &gt;= / &lt;= range delete depend on that width and layout.
    ''' </summary>
    Private ReadOnly Property SqlCreateTable(ByVal System As Boolean) As String
        Get
            ' In the System table, xTime holds an interval name such as "5 Minutes" from
            ' TimeIntToString, not a timestamp. Only Data.xTime uses the 12-digit time form.
            If Connection.Provider.IndexOf(s_ProviderJet) = 0 Then
                ' MDB/ACCDB database
                If System Then
                    Return "CREATE TABLE System([xKey] INT, [xMarket] TEXT, [xTicker] TEXT, [xTime] TEXT)"
                Else
                    Return "CREATE TABLE Data([xKey] INT, [xTime] TEXT, [xOpen] FLOAT, [xHigh] FLOAT, [xLow] FLOAT, [xClose] FLOAT, [xVolume] FLOAT, [xOpenInterest] FLOAT)"
                End If
            Else
                ' SQL database: VARCHAR, since SQL Server neither sorts, compares nor indexes TEXT
                If System Then
                    Return "CREATE TABLE System([xKey] INT, [xMarket] VARCHAR(255), [xTicker] VARCHAR(255), [xTime] VARCHAR(255))"
                Else
                    Return "CREATE TABLE Data([xKey] INT, [xTime] VARCHAR(255), [xOpen] FLOAT, [xHigh] FLOAT, [xLow] FLOAT, [xClose] FLOAT, [xVolume] FLOAT, [xOpenInterest] FLOAT)"
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Time=True selects the non-unique xKey index and Time=False selects the unique (xKey, xTime)
    ''' index. The unique index makes a second bar with the same key and time fail on insert.
    ''' </summary>
    Private ReadOnly Property SqlCreateIndex(ByVal System As Boolean, ByVal Time As Boolean) As String
        Get
            If Connection.Provider.IndexOf(s_ProviderJet) = 0 Then
                ' MDB/ACCDB database
                If System Then
                    Return "CREATE UNIQUE INDEX xKeySystem ON System(xKey)"
                Else
                    If Time Then
                        Return "CREATE INDEX xKeyData ON Data(xKey)"
                    Else
                        Return "CREATE UNIQUE INDEX xKeyTimeData ON Data(xKey, xTime)"
                    End If
                End If
            Else
                ' SQL database
                If System Then
                    Return "CREATE UNIQUE INDEX xKeySystem ON System.xKey"
                Else
                    If Time Then
                        Return "CREATE INDEX xKeyData ON Data(xKey)"
                    Else
                        Return "CREATE UNIQUE INDEX xKeyTimeData ON Data(xKey, xTime)"
                    End If
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Both the System and Data variants are filled with String.Format. The Data variant takes {0}
    ''' as the numeric key and {1} as the TimeToString text.
    ''' </summary>
    Private ReadOnly Property SqlRecordExist(ByVal System As Boolean) As String
        Get
            If Connection.Provider.IndexOf(s_ProviderJet) = 0 Then
                ' MDB/ACCDB database
                If System Then
                    Return "SELECT * FROM System WHERE (xMarket = '{0}') AND (xTicker = '{1}') AND (xTime = '{2}')"
                Else
                    Return "SELECT * FROM Data WHERE (xKey = {0}) AND (xTime = '{1}')"
                End If
            Else
                ' SQL database
                If System Then
                    Return "SELECT * FROM System WHERE (xMarket LIKE '{0}') AND (xTicker LIKE '{1}') AND (xTime LIKE '{2}')"
                Else
                    Return "SELECT * FROM Data WHERE (xKey = {0}) AND (xTime LIKE '{1}')"
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' The positional VALUES lists depend on the column order in SqlCreateTable. System takes key,
    ''' market, ticker and interval name, and Data takes key, time and the six numeric fields in
    ''' that order.
    ''' </summary>
    Private ReadOnly Property SqlInsertRecord(ByVal System As Boolean) As String
        Get
            If Connection.Provider.IndexOf(s_ProviderJet) = 0 Then
                ' MDB/ACCDB database
                If System Then
                    Return "INSERT INTO System VALUES ({0}, '{1}', '{2}', '{3}')"
                Else
                    Return "INSERT INTO Data VALUES ({0}, '{1}', {2}, {3}, {4}, {5}, {6}, {7})"
                End If
            Else
                ' SQL database
                If System Then
                    Return "INSERT INTO System VALUES ({0}, '{1}', '{2}', '{3}')"
                Else
                    Return "INSERT INTO Data VALUES ('{0}', '{1}', {2}, {3}, {4}, {5}, {6}, {7})"
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' DESC on the fixed-width xTime text returns bars newest first, so QueryData receives rows in
    ''' that order.
    ''' </summary>
    Private ReadOnly Property SqlQuery(ByVal Key As Integer) As String
        Get
            If Connection.Provider.IndexOf(s_ProviderJet) = 0 Then
                ' MDB/ACCDB database
                Return "SELECT * FROM Data WHERE xKey = " & Key.ToString("G", CultureInfo.InvariantCulture) & " ORDER BY xTime DESC"
            Else
                ' SQL database
                Return "SELECT * FROM Data WHERE xKey = " & Key.ToString("G", CultureInfo.InvariantCulture) & " ORDER BY xTime DESC"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Matches one bar exactly. The time is rendered through TimeToString, so seconds and smaller
    ''' parts of Time are dropped before the comparison.
    ''' </summary>
    Private ReadOnly Property SqlRemoveRecord(ByVal Key As Integer, ByVal Time As Date) As String
        Get
            If Connection.Provider.IndexOf(s_ProviderJet) = 0 Then
                ' MDB/ACCDB database
                Return "DELETE FROM Data WHERE (xKey = " & Key.ToString("G", CultureInfo.InvariantCulture) & ") AND (xTime = '" & TimeToString(Time) & "')"
            Else
                ' SQL database
                Return "DELETE FROM Data WHERE (xKey = " & Key.ToString("G", CultureInfo.InvariantCulture) & ") AND (xTime LIKE '" & TimeToString(Time) & "')"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Both bounds are inclusive. For example, a range from 09:00 to 10:00 on one day deletes the
    ''' bars stored with times ending in 0900 and 1000 and everything in between.
    ''' </summary>
    Private ReadOnly Property SqlRemoveRecords(ByVal Key As Integer, ByVal TimeStart As Date, ByVal TimeEnd As Date) As String
        Get
            If Connection.Provider.IndexOf(s_ProviderJet) = 0 Then
                ' MDB/ACCDB database
                Return "DELETE FROM Data WHERE (xKey = " & Key.ToString("G", CultureInfo.InvariantCulture) & ") AND (xTime >= '" & TimeToString(TimeStart) & "') AND (xTime <= '" & TimeToString(TimeEnd) & "')"
            Else
                ' SQL database
                Return "DELETE FROM Data WHERE (xKey = " & Key.ToString("G", CultureInfo.InvariantCulture) & ") AND (xTime >= '" & TimeToString(TimeStart) & "') AND (xTime <= '" & TimeToString(TimeEnd) & "')"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The filters are cumulative. An empty Market returns every System row, and Ticker is applied
    ''' only when Market is set, so a Ticker passed with an empty Market is ignored. Time is
    ''' likewise applied only when Ticker is set.
    ''' </summary>
    Private ReadOnly Property SqlSelect(Optional ByVal Market As String = "", Optional ByVal Ticker As String = "", Optional ByVal Time As String = "") As String
        Get
            ' Doubling single quotes keeps a value such as O'Neil inside the string literal as
            ' O''Neil.
            Market = Replace(Market, "'", "''")
            Ticker = Replace(Ticker, "'", "''")
            Time = Replace(Time, "'", "''")
            If Connection.Provider.IndexOf(s_ProviderJet) = 0 Then
                ' MDB/ACCDB database
                If Market = "" Then Return "SELECT * FROM System"
                If Ticker = "" Then Return "SELECT * FROM System WHERE (xMarket = '" & Market & "')"
                If Time = "" Then Return "SELECT * FROM System WHERE (xMarket = '" & Market & "') AND (xTicker = '" & Ticker & "')"
                Return "SELECT * FROM System WHERE (xMarket = '" & Market & "') AND (xTicker = '" & Ticker & "') AND (xTime = '" & Time & "')"
            Else
                ' SQL database
                If Market = "" Then Return "SELECT * FROM System"
                If Ticker = "" Then Return "SELECT * FROM System WHERE (xMarket LIKE '" & Market & "')"
                If Time = "" Then Return "SELECT * FROM System WHERE (xMarket LIKE '" & Market & "') AND (xTicker LIKE '" & Ticker & "')"
                Return "SELECT * FROM System WHERE (xMarket LIKE '" & Market & "') AND (xTicker LIKE '" & Ticker & "') AND (xTime LIKE '" & Time & "')"
            End If
        End Get
    End Property
    ''' <summary>
    ''' System=True deletes the key's row from System, and System=False deletes all of that key's
    ''' bars from Data. RemoveRecords runs both for each key.
    ''' </summary>
    Private ReadOnly Property SqlDelete(ByVal System As Boolean, ByVal Key As Integer) As String
        Get
            If Connection.Provider.IndexOf(s_ProviderJet) = 0 Then
                ' MDB/ACCDB database
                If System Then
                    Return "DELETE FROM System WHERE (xKey = " & Key.ToString("G", CultureInfo.InvariantCulture) & ")"
                Else
                    Return "DELETE FROM Data WHERE (xKey = " & Key.ToString("G", CultureInfo.InvariantCulture) & ")"
                End If
            Else
                ' SQL database
                If System Then
                    Return "DELETE FROM System WHERE (xKey = " & Key.ToString("G", CultureInfo.InvariantCulture) & ")"
                Else
                    Return "DELETE FROM Data WHERE (xKey = " & Key.ToString("G", CultureInfo.InvariantCulture) & ")"
                End If
            End If
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Matching is case-insensitive through ToUpper, so GetTimeIntervals can pass upper-cased text
    ''' such as "4 HOURS". On an unknown string it returns False and leaves TimeInterval unchanged.
    ''' </summary>
    Private Function StringToTimeInt(ByVal TimeString As String, ByRef TimeInterval As TimeIntervals) As Boolean
        If TimeString.ToUpper = "MINUTE" Then
            TimeInterval = TimeIntervals.Minute
            Return True
        ElseIf TimeString.ToUpper = "5 MINUTES" Then
            TimeInterval = TimeIntervals.Minute5
            Return True
        ElseIf TimeString.ToUpper = "10 MINUTES" Then
            TimeInterval = TimeIntervals.Minute10
            Return True
        ElseIf TimeString.ToUpper = "15 MINUTES" Then
            TimeInterval = TimeIntervals.Minute15
            Return True
        ElseIf TimeString.ToUpper = "30 MINUTES" Then
            TimeInterval = TimeIntervals.Minute30
            Return True
        ElseIf TimeString.ToUpper = "HOUR" Then
            TimeInterval = TimeIntervals.Hour
            Return True
        ElseIf TimeString.ToUpper = "4 HOURS" Then
            TimeInterval = TimeIntervals.Hour4
            Return True
        ElseIf TimeString.ToUpper = "DAY" Then
            TimeInterval = TimeIntervals.Day
            Return True
        ElseIf TimeString.ToUpper = "WEEK" Then
            TimeInterval = TimeIntervals.Week
            Return True
        ElseIf TimeString.ToUpper = "MONTH" Then
            TimeInterval = TimeIntervals.Month
            Return True
        ElseIf TimeString.ToUpper = "QUARTER" Then
            TimeInterval = TimeIntervals.Quarter
            Return True
        ElseIf TimeString.ToUpper = "YEAR" Then
            TimeInterval = TimeIntervals.Year
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Produces the interval name stored in System.xTime and used for every key lookup. Its text
    ''' must stay in step with StringToTimeInt, or stored series could no longer be found or listed.
    ''' </summary>
    Private Function TimeIntToString(ByVal TimeInterval As TimeIntervals) As String
        If TimeInterval = TimeIntervals.Minute Then Return "Minute"
        If TimeInterval = TimeIntervals.Minute5 Then Return "5 Minutes"
        If TimeInterval = TimeIntervals.Minute10 Then Return "10 Minutes"
        If TimeInterval = TimeIntervals.Minute15 Then Return "15 Minutes"
        If TimeInterval = TimeIntervals.Minute30 Then Return "30 Minutes"
        If TimeInterval = TimeIntervals.Hour Then Return "Hour"
        If TimeInterval = TimeIntervals.Hour4 Then Return "4 Hours"
        If TimeInterval = TimeIntervals.Day Then Return "Day"
        If TimeInterval = TimeIntervals.Week Then Return "Week"
        If TimeInterval = TimeIntervals.Month Then Return "Month"
        If TimeInterval = TimeIntervals.Quarter Then Return "Quarter"
        If TimeInterval = TimeIntervals.Year Then Return "Year"
        Return 0
    End Function

    ''' <summary>
    ''' ParseExact accepts only exactly 12 digits in this layout and throws otherwise. QueryData's
    ''' catch turns such a throw into Nothing.
    ''' </summary>
    Private Function StringToTime(ByVal TimeString As String) As Date
        Return Date.ParseExact(TimeString, "yyyyMMddHHmm", CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Uses the invariant culture so the digits never depend on the user's calendar settings. For
    ''' example, hour 9 and minute 5 always end the string with 0905.
    ''' </summary>
    Private Function TimeToString(ByVal Time As Date) As String
        Return Time.ToString("yyyyMMddHHmm", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns Nothing, never an empty array, when no System row matches or the query fails.
    ''' Callers therefore test for Nothing before reading Length.
    ''' </summary>
    Private Function GetKeys(Optional ByVal Market As String = "", Optional ByVal Ticker As String = "", Optional ByVal Time As String = "") As Integer()
        ' Records the entry state so the Finally block closes the connection only if this call
        ' opened it. A caller that already holds it open, such as RemoveRecords, keeps it open.
        Dim ConnectionState As ConnectionState = Connection.State
        Dim Adapter As OleDbDataAdapter = Nothing
        Dim DataSet As New DataSet
        Try
            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If

            Adapter = New OleDbDataAdapter(SqlSelect(Market, Ticker, Time), Connection)
            Adapter.Fill(DataSet, "System")

            If DataSet Is Nothing Then Return Nothing
            If DataSet.Tables.IndexOf("System") < 0 Then Return Nothing
            If DataSet.Tables("System").Rows.Count = 0 Then Return Nothing

            Dim Counter As Integer
            ' VB array bounds are upper indexes, so Rows.Count - 1 gives exactly one slot per row.
            Dim Result(DataSet.Tables("System").Rows.Count - 1) As Integer
            For Counter = 0 To Result.Length - 1
                ' The xKey value is converted implicitly to Integer.
                Result(Counter) = DataSet.Tables("System").Rows(Counter).Item("xKey")
            Next
            Return Result
        Catch exc As Exception
            Return Nothing
        Finally
            If DataSet IsNot Nothing Then DataSet.Dispose()
            If Adapter IsNot Nothing Then Adapter.Dispose()
            If Connection.State = ConnectionState.Open Then
                If ConnectionState = ConnectionState.Closed Then
                    Connection.Close()
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' Picks one more than the largest key in System, or 0 when System is empty. For example, keys
    ''' 0, 3 and 1 give Max(1, 4, 2) = 4.
    ''' </summary>
    Private Function GetFreeKey() As Integer
        Dim Keys() As Integer = GetKeys()
        If Keys Is Nothing Then Return 0
        If Keys.Length < 1 Then Return 0

        Dim Result As Integer = 0
        For Each Key As Integer In Keys
            Result = Max(Result, 1 + Key)
        Next
        Return Result
    End Function
    ''' <summary>
    ''' Returns the first matching key, or -1 when none exists and CreateIfNew is False. Key 0 is a
    ''' valid key, so callers test Key &lt; 0, not Key = 0.
    ''' </summary>
    Private Function GetKey(ByVal Market As String, ByVal Ticker As String, ByVal Time As String, Optional ByVal CreateIfNew As Boolean = False) As Integer
        Dim ConnectionState As ConnectionState = Connection.State

        ' Try to find key
        Dim Keys() As Integer = GetKeys(Market, Ticker, Time)
        If Keys IsNot Nothing Then
            If Keys.Length > 0 Then
                Return Keys(0)
            End If
        End If
        ' Key does not exists

        ' Exit if not need to create
        If Not CreateIfNew Then
            Return -1
        End If

        ' Create key
        Dim Command As OleDbCommand = Nothing
        ' The free key is taken before the connection opens because GetFreeKey runs its own query.
        ' That query restores the connection to the state it had on entry.
        Dim Key As Integer = GetFreeKey()
        Try
            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If

            Command = New OleDbCommand _
                (String.Format(SqlInsertRecord(True), Key, Replace(Market, "'", "''"), Replace(Ticker, "'", "''"), Replace(Time, "'", "''")), Connection)
            Command.ExecuteNonQuery()
            Return Key
        Catch exc As Exception 'Failed
            ' Creation failure also returns -1, the same value as "not found".
            Return -1
        Finally
            If Command IsNot Nothing Then Command.Dispose()
            If Connection.State = ConnectionState.Open Then
                If ConnectionState = ConnectionState.Closed Then
                    Connection.Close()
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' A negative key never matches, so it returns False without touching the database.
    ''' </summary>
    Private Function IsRecordExists(ByVal Key As Integer, ByVal RecordTime As Date) As Boolean
        If Key < 0 Then Return False

        Dim ConnectionState As ConnectionState = Connection.State
        Dim Adapter As OleDbDataAdapter = Nothing
        Dim DataSet As New DataSet
        Try
            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If

            Adapter = New OleDbDataAdapter(String.Format(SqlRecordExist(False), Key, TimeToString(RecordTime)), Connection)
            Adapter.Fill(DataSet, "Data")

            If DataSet Is Nothing Then Return False
            If DataSet.Tables.IndexOf("Data") < 0 Then Return False
            If DataSet.Tables("Data").Rows.Count = 0 Then Return False

            ' Record exists
            Return True
        Catch exc As Exception
            Return False
        Finally
            If DataSet IsNot Nothing Then DataSet.Dispose()
            If Adapter IsNot Nothing Then Adapter.Dispose()
            If Connection.State = ConnectionState.Open Then
                If ConnectionState = ConnectionState.Closed Then
                    Connection.Close()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gets or creates the series key, then inserts one Data row. A repeated (key, time) pair
    ''' violates the unique index, and the resulting exception comes back as False.
    ''' </summary>
    Private Function InsertRecord(ByVal Market As String, ByVal Ticker As String, ByVal Time As String, ByVal Record As Record) As Boolean
        Dim ConnectionState As ConnectionState = Connection.State
        Dim Command As OleDbCommand = Nothing
        Try
            Dim Key As Integer = GetKey(Market, Ticker, Time, True)
            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If

            ' The numbers are formatted with the invariant culture so they always use a decimal
            ' point. Under a comma-decimal culture, 1234.5 would otherwise become 1234,5 and split
            ' into two VALUES items.
            Command = New OleDbCommand _
                (String.Format(SqlInsertRecord(False), New Object() _
                {
                    Key, _
                    TimeToString(Record.Time), _
                    Record.Open.ToString(CultureInfo.InvariantCulture), _
                    Record.High.ToString(CultureInfo.InvariantCulture), _
                    Record.Low.ToString(CultureInfo.InvariantCulture), _
                    Record.Close.ToString(CultureInfo.InvariantCulture), _
                    Record.Volume.ToString(CultureInfo.InvariantCulture), _
                    Record.OpenInterest.ToString(CultureInfo.InvariantCulture)
                }), Connection)
            Command.ExecuteNonQuery()
            Return True
        Catch exc As Exception
            Return False
        Finally
            If Command IsNot Nothing Then Command.Dispose()
            If Connection.State = ConnectionState.Open Then
                If ConnectionState = ConnectionState.Closed Then
                    Connection.Close()
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' Resolves or creates the key once, from the set's own market, ticker and interval, and then
    ''' inserts the records one by one. The records are written as given, without the Normalize step
    ''' that the single-record Add applies.
    ''' </summary>
    Private Function InsertRecords(ByVal Records As RecordSet) As Boolean
        Dim ConnectionState As ConnectionState = Connection.State
        Dim Command As OleDbCommand = Nothing
        Try
            Dim Counter As Integer
            Dim Key As Integer = GetKey(Records.Market, Records.Ticker, TimeIntToString(Records.TimeInterval), True)
            Dim ThisRecord As Record
            For Counter = 0 To Records.Count - 1
                ThisRecord = Records.Item(Counter)
                ' Each insert has its own Try. A failing row, such as a duplicate time, is skipped
                ' and the loop goes on, so the method still returns True.
                Try
                    If Connection.State <> ConnectionState.Open Then
                        Connection.Open()
                    End If

                    ' Disposes the previous iteration's command before replacing it, so only the
                    ' last command is left for the Finally block.
                    If Command IsNot Nothing Then Command.Dispose()
                    Command = New OleDbCommand _
                        (String.Format(SqlInsertRecord(False), New Object() _
                        {
                            Key, _
                            TimeToString(ThisRecord.Time), _
                            ThisRecord.Open.ToString(CultureInfo.InvariantCulture), _
                            ThisRecord.High.ToString(CultureInfo.InvariantCulture), _
                            ThisRecord.Low.ToString(CultureInfo.InvariantCulture), _
                            ThisRecord.Close.ToString(CultureInfo.InvariantCulture), _
                            ThisRecord.Volume.ToString(CultureInfo.InvariantCulture), _
                            ThisRecord.OpenInterest.ToString(CultureInfo.InvariantCulture)
                        }), Connection)
                    Command.ExecuteNonQuery()
                Catch exc As Exception
                End Try
            Next
            Return True
        Catch exc As Exception
            Return False
        Finally
            If Command IsNot Nothing Then Command.Dispose()
            If Connection.State = ConnectionState.Open Then
                If ConnectionState = ConnectionState.Closed Then
                    Connection.Close()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Treats "nothing to remove" as success. An unknown series or a missing bar returns True
    ''' without deleting anything.
    ''' </summary>
    Private Function RemoveRecord(ByVal Market As String, ByVal Ticker As String, ByVal Time As String, ByVal Record As Record) As Boolean
        Dim ConnectionState As ConnectionState = Connection.State
        Dim Command As OleDbCommand = Nothing

        Try
            ' Get key
            Dim Key As Integer = GetKey(Market, Ticker, Time, False)
            If Key < 0 Then Return True

            ' Does record exist?
            If Not IsRecordExists(Key, Record.Time) Then Return True

            ' Remove record
            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If

            Command = New OleDbCommand(SqlRemoveRecord(Key, Record.Time), Connection)
            Command.ExecuteNonQuery()
            Return True
        Catch exc As Exception
            Return False
        Finally
            If Command IsNot Nothing Then Command.Dispose()
            If Connection.State = ConnectionState.Open Then
                If ConnectionState = ConnectionState.Closed Then
                    Connection.Close()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes every bar of one series inside an inclusive time range. An unknown series returns
    ''' True because there is nothing to delete.
    ''' </summary>
    Private Function RemoveRecords(ByVal Market As String, ByVal Ticker As String, ByVal Time As String, ByVal TimeStart As Date, ByVal TimeEnd As Date) As Boolean
        Dim ConnectionState As ConnectionState = Connection.State
        Dim Command As OleDbCommand = Nothing

        Try
            ' Get a key
            Dim Key As Integer = GetKey(Market, Ticker, Time, False)
            If Key < 0 Then Return True

            ' Remove records
            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If

            Command = New OleDbCommand(SqlRemoveRecords(Key, TimeStart, TimeEnd), Connection)
            Command.ExecuteNonQuery()
            Return True
        Catch exc As Exception
            Return False
        Finally
            If Command IsNot Nothing Then Command.Dispose()
            If Connection.State = ConnectionState.Open Then
                If ConnectionState = ConnectionState.Closed Then
                    Connection.Close()
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' With no arguments it matches every System row, which deletes every series. Each extra
    ''' argument narrows the match as described for SqlSelect.
    ''' </summary>
    Private Function RemoveRecords(Optional ByVal Market As String = "", Optional ByVal Ticker As String = "", Optional ByVal Time As String = "") As Boolean
        Dim ConnectionState As ConnectionState = Connection.State
        Dim Command As OleDbCommand = Nothing
        Try
            Dim Key As Integer
            Dim Keys() As Integer = GetKeys(Market, Ticker, Time)
            If Keys Is Nothing Then Return True
            If Keys.Length < 1 Then Return True

            ' Remove records
            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If
            ' For each key, the System row is deleted first and then all of its Data rows. A
            ' failure partway through leaves the earlier keys already removed and returns False.
            For Each Key In Keys
                If Command IsNot Nothing Then Command.Dispose()
                Command = New OleDbCommand(SqlDelete(True, Key), Connection)
                Command.ExecuteNonQuery()
                Command.Dispose()
                Command = New OleDbCommand(SqlDelete(False, Key), Connection)
                Command.ExecuteNonQuery()
            Next
            Return True
        Catch exc As Exception
            Return False
        Finally
            If Command IsNot Nothing Then Command.Dispose()
            If Connection.State = ConnectionState.Open Then
                If ConnectionState = ConnectionState.Closed Then
                    Connection.Close()
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' Used as a guard by most public methods. It returns False with no connection and otherwise
    ''' creates whichever table is missing. Each call runs probe queries and leaves the connection
    ''' closed afterwards.
    ''' </summary>
    Private Function IsValid() As Boolean
        If Connection Is Nothing Then Return False
        If Not CreateTable(True) Then Return False
        If Not CreateTable(False) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Returns one "market,ticker,interval" string per System row, or Nothing when there are none.
    ''' The Get* listings split these strings on commas, so none of the three fields should contain
    ''' a comma.
    ''' </summary>
    Friend Function GetAvailableCodes() As String()
        If Not IsValid() Then Return Nothing

        Dim Adapter As OleDbDataAdapter = Nothing
        Dim DataSet As New DataSet
        Dim CodeList As New ArrayList
        Try
            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If

            Adapter = New OleDbDataAdapter(SqlSelect(), Connection)
            Adapter.Fill(DataSet, "System")

            Dim Row As DataRow
            Dim Code As String
            For Each Row In DataSet.Tables("System").Rows
                Code = Row.Item("xMarket") & "," & Row.Item("xTicker") & "," & Row.Item("xTime")
                CodeList.Add(Code)
            Next
        Catch exc As Exception
            Return Nothing
        Finally
            If DataSet IsNot Nothing Then DataSet.Dispose()
            If Adapter IsNot Nothing Then Adapter.Dispose()
            ' Unlike the key helpers, this closes any open connection regardless of its state on
            ' entry.
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try

        If CodeList.Count > 0 Then
            Dim Result(CodeList.Count - 1) As String
            CodeList.CopyTo(Result)
            Return Result
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Probes the table with a one-row select. An empty but existing table still returns True
    ''' because Fill succeeds with zero rows, and any exception, such as a missing table, returns
    ''' False.
    ''' </summary>
    Private Function IsTableExists(ByVal System As Boolean) As Boolean
        Dim Adapter As OleDbDataAdapter = Nothing
        Dim DataSet As New DataSet
        Try
            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If

            Dim TableName As String = IIf(System, "System", "Data")
            Adapter = New OleDbDataAdapter("SELECT TOP 1 xKey FROM " & TableName, Connection)
            Adapter.Fill(DataSet, TableName)
        Catch exc As Exception
            Return False
        Finally
            If DataSet IsNot Nothing Then DataSet.Dispose()
            If Adapter IsNot Nothing Then Adapter.Dispose()
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Creates the Data table together with its unique and non-unique indexes, but only the table
    ''' for System. If any statement throws, it returns False, and IsValid then reports the storage
    ''' as unusable.
    ''' </summary>
    Private Function CreateTable(ByVal System As Boolean) As Boolean
        If IsTableExists(System) Then Return True

        Dim Command As OleDbCommand = Nothing
        Try
            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If

            Command = New OleDbCommand(SqlCreateTable(System), Connection)
            Command.ExecuteNonQuery()

            If System Then

            Else
                Command = New OleDbCommand(SqlCreateIndex(False, False), Connection)
                Command.ExecuteNonQuery()

                Command = New OleDbCommand(SqlCreateIndex(False, True), Connection)
                Command.ExecuteNonQuery()
            End If

        Catch exc As Exception
            Return False
        Finally
            If Command IsNot Nothing Then Command.Dispose()
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Opens and disposes a throwaway connection only to check that the file can be opened with the
    ''' Jet 4.0 provider.
    ''' </summary>
    Private Function TestMdbDatabase(ByVal Path As String) As Boolean
        Dim TestConnection As OleDbConnection = Nothing
        Try
            TestConnection = New OleDbConnection _
            ( _
                String.Format _
                ("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0}", Path) _
            )
            TestConnection.Open()
        Catch exc As Exception
            Return False
        Finally
            If TestConnection IsNot Nothing Then TestConnection.Dispose()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Writes a blank database image, stored as base64 text in the "MdbBlank" resource of this
    ''' type, to Path. File.Create replaces any file that already exists there.
    ''' </summary>
    Private Function CreateMdbDatabase(ByVal Path As String) As Boolean
        Dim Resources As ResourceManager = Nothing
        Dim Blank As FileStream = Nothing
        Try
            Resources = New ResourceManager(Me.GetType())
            Dim Data As Byte() = System.Convert.FromBase64String(Resources.GetObject("MdbBlank"))
            Blank = System.IO.File.Create(Path)
            Blank.Write(Data, 0, Data.Length)
        Catch exc As Exception
            Return False
        Finally
            If Resources IsNot Nothing Then Resources.ReleaseAllResources()
            If Blank IsNot Nothing Then Blank.Close()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Checks that the catalog can be opened with Windows integrated security, using a separate
    ''' connection that is disposed at once.
    ''' </summary>
    Private Function TestSQLDatabase(ByVal DataSource As String, ByVal InitialCatalog As String) As Boolean
        Dim TestConnection As OleDbConnection = Nothing
        Try
            TestConnection = New OleDbConnection _
            ( _
                String.Format _
                ("Provider=SQLOLEDB;Data Source={0};Initial Catalog={1};Integrated Security=SSPI", DataSource, InitialCatalog) _
            )
            TestConnection.Open()
        Catch exc As Exception
            Return False
        Finally
            If TestConnection IsNot Nothing Then TestConnection.Dispose()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Connects to master and creates the catalog at FileName. Closing brackets in the name are
    ''' doubled to stay inside the [ ] identifier, so a]b becomes [a]]b], and single quotes in the
    ''' file name are doubled.
    ''' </summary>
    Private Function CreateSQLDatabase(ByVal DataSource As String, ByVal InitialCatalog As String, ByVal FileName As String) As Boolean
        Dim TestConnection As OleDbConnection = Nothing
        Dim TestCommand As OleDbCommand = Nothing
        Try
            TestConnection = New OleDbConnection _
            ( _
                String.Format _
                ("Provider=SQLOLEDB;Data Source={0};Initial Catalog=master;Integrated Security=SSPI", DataSource) _
            )
            TestConnection.Open()
            TestCommand = New OleDbCommand _
            ( _
                String.Format("USE master CREATE DATABASE [{0}] ON (NAME = [{0}], FILENAME = '{1}')", Replace(InitialCatalog, "]", "]]"), Replace(FileName, "'", "''")), _
                TestConnection _
            )
            TestCommand.ExecuteNonQuery()
        Catch exc As Exception
            Return False
        Finally
            If TestConnection IsNot Nothing Then TestConnection.Dispose()
            If TestCommand IsNot Nothing Then TestCommand.Dispose()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Adopts a connection supplied by the caller and returns whether its tables exist or could be
    ''' created. SafeUpdate is called only when that check succeeds.
    ''' </summary>
    Public Function Connect(ByVal Connection As OleDbConnection) As Boolean
        Try
            Me.m_Connection = Connection
            Connect = IsValid()
            If Connect Then SafeUpdate()
        Catch exc As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The second TestMdbDatabase call runs whether or not creation was attempted, so the result
    ''' depends only on whether the file can actually be opened afterwards.
    ''' </summary>
    Public Function Connect(ByVal Path As String, ByVal CreateIfNew As Boolean) As Boolean
        Try
            Connect = TestMdbDatabase(Path)
            If Not Connect And CreateIfNew Then Connect = CreateMdbDatabase(Path)
            Connect = TestMdbDatabase(Path)
            If Connect Then
                Me.Connection = New OleDbConnection _
                    (String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};", Path))
                Connect = IsValid()
                If Connect Then SafeUpdate()
                Return Connect
            End If
        Catch exc As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Follows the same test, optional create and re-test order as the file overload, then builds a
    ''' connection with integrated security. SafeUpdate runs through the setter, explicitly on the
    ''' next line, and again after IsValid succeeds.
    ''' </summary>
    Public Function Connect(ByVal DataSource As String, ByVal InitialCatalog As String, ByVal CreateIfNew As Boolean, ByVal FileName As String) As Boolean
        Try
            Connect = TestSQLDatabase(DataSource, InitialCatalog)
            If Not Connect And CreateIfNew Then Connect = CreateSQLDatabase(DataSource, InitialCatalog, FileName)
            Connect = TestSQLDatabase(DataSource, InitialCatalog)
            If Connect Then
                Me.Connection = New OleDbConnection _
                    (String.Format("Provider=SQLOLEDB;Data Source={0};Initial Catalog={1};Integrated Security=SSPI", DataSource, InitialCatalog))
                SafeUpdate()
                Connect = IsValid()
                If Connect Then SafeUpdate()
                Return Connect
            End If
        Catch exc As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' IsValid runs first, so a connection whose tables cannot be checked or created returns False
    ''' here.
    ''' </summary>
    Public Function Disconnect() As Boolean
        Try
            If Not IsValid() Then Return False
            If Connection.State = ConnectionState.Open Then Connection.Close()
            Return True
        Catch exc As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Normalize runs on a fresh Record filled by CopyFrom, not on the caller's object, and the
    ''' normalized copy is what gets stored.
    ''' </summary>
    Public Function Add(ByVal Market As String, ByVal Ticker As String, ByVal TimeInterval As TimeIntervals, ByVal Record As Record) As Boolean
        Try
            If Not IsValid() Then Return False
            Dim Result As Boolean

            Dim NormalizedRecord As New Record
            NormalizedRecord.CopyFrom(Record)
            NormalizedRecord.Normalize(TimeInterval)

            Result = InsertRecord(Market, Ticker, TimeIntToString(TimeInterval), NormalizedRecord)
            If Result Then SafeUpdate()
            Return Result
        Catch exc As Exception
            Return False
        End Try
    End Function
    Public Function Add(ByVal Records As RecordSet) As Boolean
        Try
            If Not IsValid() Then Return False
            Dim Result As Boolean

            Result = InsertRecords(Records)
            If Result Then SafeUpdate()
            Return Result
        Catch exc As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every series and all of its bars, because RemoveRecords with no filters matches
    ''' every System row.
    ''' </summary>
    Public Function Remove() As Boolean
        Try
            If Not IsValid() Then Return False
            Dim Result As Boolean

            Result = RemoveRecords()
            If Result Then SafeUpdate()
            Return Result
        Catch exc As Exception
            Return False
        End Try
    End Function
    Public Function Remove(ByVal Market As String) As Boolean
        Try
            If Not IsValid() Then Return False
            Dim Result As Boolean

            Result = RemoveRecords(Market)
            If Result Then SafeUpdate()
            Return Result
        Catch exc As Exception
            Return False
        End Try
    End Function
    Public Function Remove(ByVal Market As String, ByVal Ticker As String) As Boolean
        Try
            If Not IsValid() Then Return False
            Dim Result As Boolean

            Result = RemoveRecords(Market, Ticker)
            If Result Then SafeUpdate()
            Return Result
        Catch exc As Exception
            Return False
        End Try
    End Function
    Public Function Remove(ByVal Market As String, ByVal Ticker As String, ByVal TimeInterval As TimeIntervals) As Boolean
        Try
            If Not IsValid() Then Return False
            Dim Result As Boolean

            Result = RemoveRecords(Market, Ticker, TimeIntToString(TimeInterval))
            If Result Then SafeUpdate()
            Return Result
        Catch exc As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes the single bar whose time matches Record.Time after formatting to minutes. It
    ''' returns True when that bar or its series does not exist.
    ''' </summary>
    Public Function Remove(ByVal Market As String, ByVal Ticker As String, ByVal TimeInterval As TimeIntervals, Record As Record) As Boolean
        Try
            If Not IsValid() Then Return False
            Dim Result As Boolean

            Result = RemoveRecord(Market, Ticker, TimeIntToString(TimeInterval), Record)
            If Result Then SafeUpdate()
            Return Result
        Catch exc As Exception
            Return False
        End Try
    End Function
    Public Function Remove(ByVal Market As String, ByVal Ticker As String, ByVal TimeInterval As TimeIntervals, ByVal TimeStart As Date, ByVal TimeEnd As Date) As Boolean
        Try
            ' A reversed range counts as an empty removal and succeeds before any database access.
            If TimeStart > TimeEnd Then Return True
            If Not IsValid() Then Return False
            Dim Result As Boolean

            Result = RemoveRecords(Market, Ticker, TimeIntToString(TimeInterval), TimeStart, TimeEnd)
            If Result Then SafeUpdate()
            Return Result
        Catch exc As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the series is unknown or a row cannot be read, and an empty RecordSet
    ''' when the series exists but has no bars. Rows arrive newest first from SqlQuery.
    ''' </summary>
    Public Function QueryData(ByVal Market As String, ByVal Ticker As String, ByVal TimeInterval As TimeIntervals) As RecordSet
        If Not IsValid() Then Return Nothing

        Dim Adapter As OleDbDataAdapter = Nothing
        Dim DataSet As New DataSet
        Dim DataRows As New RecordSet(Market, Ticker, TimeInterval)
        Try
            Dim Key As Integer = GetKey(Market, Ticker, TimeIntToString(TimeInterval), False)
            If Key < 0 Then Return Nothing

            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If

            Adapter = New OleDbDataAdapter(SqlQuery(Key), Connection)
            Adapter.Fill(DataSet, "Data")

            Dim Row As DataRow
            For Each Row In DataSet.Tables("Data").Rows
                Dim NewRecord As New Record

                ' Each column is converted implicitly. A null value throws and makes the whole
                ' query return Nothing.
                NewRecord.Time = StringToTime(Row.Item("xTime"))
                NewRecord.Open = Row.Item("xOpen")
                NewRecord.High = Row.Item("xHigh")
                NewRecord.Low = Row.Item("xLow")
                NewRecord.Close = Row.Item("xClose")
                NewRecord.Volume = Row.Item("xVolume")
                NewRecord.OpenInterest = Row.Item("xOpenInterest")

                DataRows.InsertRecord(NewRecord)
            Next
            Return DataRows
        Catch exc As Exception
            Return Nothing
        Finally
            If DataSet IsNot Nothing Then DataSet.Dispose()
            If Adapter IsNot Nothing Then Adapter.Dispose()
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Market names are trimmed and upper-cased before de-duplication, so "nyse" and "NYSE " count
    ''' as one market. The list keeps the order of first appearance, and the check is a linear scan
    ''' of the results gathered so far.
    ''' </summary>
    Public Function GetMarkets() As String()
        Try
            Dim i As Integer
            Dim j As Integer

            Dim Codes() As String = GetAvailableCodes()
            If Codes Is Nothing Then Return Nothing
            If Codes.Length < 1 Then Return Nothing

            Dim Codes1(), Code As String
            Dim Market, Ticker, Time As String

            Dim Result As New ArrayList
            Dim Found As Boolean = False

            For i = 0 To Codes.Length - 1
                Code = Codes(i)
                Codes1 = Code.Split(New Char(0) {","c})
                Market = Codes1(0).Trim.ToUpper
                Ticker = Codes1(1).Trim.ToUpper
                Time = Codes1(2).Trim.ToUpper

                Found = False
                For j = 0 To Result.Count - 1
                    If CStr(Result.Item(j)) = Market Then
                        Found = True
                        Exit For
                    End If
                Next
                If Not Found Then
                    Result.Add(Market)
                End If

            Next

            If Result.Count > 0 Then
                Dim ResultA(Result.Count - 1) As String
                Result.CopyTo(ResultA)
                Return ResultA
            End If
        Catch exc As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The Market argument is matched after trimming and upper-casing, and tickers are returned
    ''' upper-cased and de-duplicated in the order of first appearance.
    ''' </summary>
    Public Function GetTickers(ByVal Market As String) As String()
        Try
            Dim i As Integer
            Dim j As Integer

            Dim Codes() As String = GetAvailableCodes()
            If Codes Is Nothing Then Return Nothing
            If Codes.Length < 1 Then Return Nothing

            Dim Codes1(), Code As String
            Dim MarketI, TickerI, TimeI As String

            Dim Result As New ArrayList
            Dim Found As Boolean = False

            Dim MarketO As String = Market.Trim.ToUpper

            For i = 0 To Codes.Length - 1
                Code = Codes(i)
                Codes1 = Code.Split(New Char(0) {","c})
                MarketI = Codes1(0).Trim.ToUpper
                TickerI = Codes1(1).Trim.ToUpper
                TimeI = Codes1(2).Trim.ToUpper
                If MarketO = MarketI Then

                    Found = False
                    For j = 0 To Result.Count - 1
                        If CStr(Result.Item(j)) = TickerI Then
                            Found = True
                            Exit For
                        End If
                    Next
                    If Not Found Then
                        Result.Add(TickerI)
                    End If

                End If
            Next

            If Result.Count > 0 Then
                Dim ResultA(Result.Count - 1) As String
                Result.CopyTo(ResultA)
                Return ResultA
            End If
        Catch exc As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Collects one interval per System row whose market and ticker match, ignoring case and
    ''' surrounding spaces. The upper-cased names are mapped back to enum values through
    ''' StringToTimeInt's case-insensitive comparison.
    ''' </summary>
    Public Function GetTimeIntervals(ByVal Market As String, ByVal Ticker As String) As TimeIntervals()
        Try
            Dim i As Integer

            Dim Codes() As String = GetAvailableCodes()
            If Codes Is Nothing Then Return Nothing
            If Codes.Length < 1 Then Return Nothing

            Dim Codes1(), Code As String
            Dim MarketI, TickerI, TimeI As String
            Dim TimeInterval As TimeIntervals

            Dim MarketO As String = Market.Trim.ToUpper
            Dim TickerO As String = Ticker.Trim.ToUpper
            Dim Result As New ArrayList

            For i = 0 To Codes.Length - 1
                Code = Codes(i)
                Codes1 = Code.Split(New Char(0) {","c})
                MarketI = Codes1(0).Trim.ToUpper
                TickerI = Codes1(1).Trim.ToUpper
                TimeI = Codes1(2).Trim.ToUpper
                If (MarketO = MarketI) And (TickerO = TickerI) Then
                    StringToTimeInt(TimeI, TimeInterval)
                    Result.Add(TimeInterval)
                End If
            Next

            If Result.Count > 0 Then
                Dim ResultA(Result.Count - 1) As TimeIntervals
                Result.CopyTo(ResultA)
                Return ResultA
            End If
        Catch exc As Exception
        End Try
        Return Nothing
    End Function

#End Region

End Class
