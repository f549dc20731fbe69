Imports System.IO
Imports System.Collections
Imports System.Globalization

''' <summary>
''' Parses delimited text into a RecordSet: ImportText is driven by a format string of Name=Value
''' pairs, while ASCII.Import reads its column layout from a header line of &lt;NAME&gt; tokens;
''' both build one Record per data line, fill it while locked, insert it, then unlock it.
''' </summary>
<System.ComponentModel.EditorBrowsableAttribute(ComponentModel.EditorBrowsableState.Always)> _
Public Class DataImporter

    ''' <summary>
    ''' Splits a format such as "SkipFirstLines=1;Separator=,;Date=0;Open=2" at ';' and then '='.
    ''' The nine column names go into FormatOrder as Int32 column indexes; any other name, such as
    ''' SkipFirstLines, Separator or DateTimeFormat, goes into FormatValue as a trimmed string. A
    ''' piece without exactly one '=' is dropped, so "Separator==" is ignored and the comma default
    ''' applies. A repeated name makes Hashtable.Add throw, and a non-numeric index makes
    ''' Convert.ToInt32 throw.
    ''' </summary>
    Private Shared Sub ParseFormatString(ByVal Format As String, ByRef FormatValue As Hashtable, ByRef FormatOrder As Hashtable)
        Dim Field As String
        Dim Fields() As String
        Dim ValueOrder() As String

        ' Both tables are cleared first so entries from a caller's earlier use cannot mix into
        ' this parse.
        FormatValue.Clear()
        FormatOrder.Clear()
        Fields = Format.Split(New Char() {";"c})
        For Each Field In Fields
            ValueOrder = Field.Split(New Char() {"="c})
            If ValueOrder.Length = 2 Then
                ValueOrder(0) = ValueOrder(0).Trim()
                If (ValueOrder(0) = "Date") Or _
                (ValueOrder(0) = "Time") Or _
                (ValueOrder(0) = "DateTime") Or _
                (ValueOrder(0) = "Open") Or _
                (ValueOrder(0) = "High") Or _
                (ValueOrder(0) = "Low") Or _
                (ValueOrder(0) = "Close") Or _
                (ValueOrder(0) = "Volume") Or _
                (ValueOrder(0) = "OpenInterest") Then
                    FormatOrder.Add(ValueOrder(0), Convert.ToInt32(ValueOrder(1).Trim()))
                Else
                    FormatValue.Add(ValueOrder(0), ValueOrder(1).Trim())
                End If
            End If
        Next Field

    End Sub

    ''' <summary>
    ''' Fills the caller's Records in place and returns True; False comes back only when Reader is
    ''' Nothing, which is how a failed download surfaces. A parse error propagates after Finally has
    ''' unlocked Records and closed the reader, leaving the set holding the lines inserted before
    ''' the error. The reader is always closed here, so callers must not reuse it.
    ''' </summary>
    Friend Shared Function ImportText(ByVal Reader As StreamReader, ByVal Format As String, ByRef Records As RecordSet) As Boolean
        Dim Index As Integer
        Dim RecordLine As String
        Dim RecordFields() As String
        Dim Record As Record
        Dim Fields As Hashtable
        Dim FormatOrder As Hashtable
        Dim SkipFirstLines As Integer
        Dim FieldSeparator As Char

        If Reader Is Nothing Then Return False

        Fields = New Hashtable()
        FormatOrder = New Hashtable()
        ParseFormatString(Format, Fields, FormatOrder)

        Records.Lock()
        Try
            ' Existing records are removed first, so afterwards the set holds only this stream's
            ' lines.
            Records.RemoveAll()

            ' Parse the records.
            RecordLine = String.Empty
            ' Missing settings default to no skipped lines and a comma separator; a given
            ' Separator must be exactly one character for Convert.ToChar.
            SkipFirstLines = CInt(IIf((Fields("SkipFirstLines") Is Nothing), 0, Convert.ToInt32(Fields("SkipFirstLines"))))
            FieldSeparator = CChar(IIf((Fields("Separator") Is Nothing), ",", Convert.ToChar(Fields("Separator"))))

            ' Header lines are read and discarded; if the stream ends early, ReadLine returns
            ' Nothing and the data loop runs zero times.
            For Index = 0 To SkipFirstLines - 1
                RecordLine = Reader.ReadLine()
            Next Index

            RecordLine = Reader.ReadLine()
            While RecordLine IsNot Nothing
                RecordFields = RecordLine.Split(New Char() {FieldSeparator})

                Record = New Record()
                Record.Lock()

                ' A single DateTime column wins over separate Date and Time columns; otherwise the
                ' two cells are joined with nothing between them and parsed as one, so
                ' DateTimeFormat must cover both: under yyMMddHHmm, cells "990105" and "1530" form
                ' "9901051530". With neither layout, Time keeps the new Record's value.
                If FormatOrder("DateTime") IsNot Nothing Then
                    Record.Time = Date.ParseExact(RecordFields(FormatOrder("DateTime")).Trim(), Fields("DateTimeFormat"), CultureInfo.InvariantCulture)
                ElseIf ((FormatOrder("Date") IsNot Nothing) And (FormatOrder("Time") IsNot Nothing)) Then
                    Record.Time = Date.ParseExact(RecordFields(FormatOrder("Date")).Trim() + RecordFields(FormatOrder("Time")).Trim(), Fields("DateTimeFormat"), CultureInfo.InvariantCulture)
                End If
                ' Each price field is optional and parsed with the invariant culture, so '.' is
                ' the decimal mark on any machine; a column index past the end of a short line
                ' throws.
                If FormatOrder("Open") IsNot Nothing Then Record.Open = Double.Parse(RecordFields(CInt(FormatOrder("Open"))).Trim(), CultureInfo.InvariantCulture)
                If FormatOrder("High") IsNot Nothing Then Record.High = Double.Parse(RecordFields(CInt(FormatOrder("High"))).Trim(), CultureInfo.InvariantCulture)
                If FormatOrder("Low") IsNot Nothing Then Record.Low = Double.Parse(RecordFields(CInt(FormatOrder("Low"))).Trim(), CultureInfo.InvariantCulture)
                If FormatOrder("Close") IsNot Nothing Then Record.Close = Double.Parse(RecordFields(CInt(FormatOrder("Close"))).Trim(), CultureInfo.InvariantCulture)
                If FormatOrder("Volume") IsNot Nothing Then Record.Volume = Double.Parse(RecordFields(CInt(FormatOrder("Volume"))).Trim(), CultureInfo.InvariantCulture)
                If FormatOrder("OpenInterest") IsNot Nothing Then Record.OpenInterest = Double.Parse(RecordFields(CInt(FormatOrder("OpenInterest"))).Trim(), CultureInfo.InvariantCulture)

                ' The record stays locked from creation until after InsertRecord.
                Records.InsertRecord(Record)
                Record.Unlock()

                RecordLine = Reader.ReadLine()
            End While

        Finally
            Records.Unlock()
            Reader.Close()
        End Try

        Return True

    End Function

    '  CnC ASCII input.
    Public Class ASCII

        Inherits SafeObject

        ' Default constructor.
        Public Sub New()

        End Sub

        ' Import the ascii file.
        Public Shared Function Import(ByVal Path As String, ByVal Market As String, ByVal Ticker As String, ByVal TimeInterval As TimeIntervals) As RecordSet
            ' Reads a file whose first line names its columns as comma-separated <NAME> tokens,
            ' followed by one comma-separated bar per line. Returns the filled set, or Nothing
            ' when the first line is missing or has no '<', or when any exception occurs; one bad
            ' cell in any row therefore discards the whole file, since the empty Catch swallows
            ' it.
            Dim Index As Integer
            Dim CharIndex As Integer
            Dim DateIndex As Integer
            Dim TimeIndex As Integer
            Dim OpenIndex As Integer
            Dim HighIndex As Integer
            Dim LowIndex As Integer
            Dim CloseIndex As Integer
            Dim VolumeIndex As Integer
            Dim OpenIntIndex As Integer
            Dim RecordLine As String
            Dim RecordFields() As String
            Dim FieldName As String
            Dim Record As Record
            Dim Records As RecordSet
            Dim Reader As StreamReader = Nothing
            Dim DateFormat As String
            Dim TimeFormat As String

            Records = New RecordSet(Market, Ticker, CStr(TimeInterval))

            Try

                Reader = New StreamReader(Path)
                If Reader Is Nothing Then Return Nothing

                ' Parse the input file.
                RecordLine = Reader.ReadLine()
                If RecordLine Is Nothing Then Return Nothing
                ' A first line without '<' is not taken as a header, and the file is rejected
                ' instead of being read as data.
                If RecordLine.IndexOf("<") < 0 Then Return Nothing
                ' These patterns apply when the header uses plain DATE and TIME; every column
                ' index starts at -1, meaning absent.
                DateFormat = "yyyyMMdd"
                TimeFormat = "HHmmss"
                DateIndex = -1
                TimeIndex = -1
                OpenIndex = -1
                HighIndex = -1
                LowIndex = -1
                CloseIndex = -1
                VolumeIndex = -1
                OpenIntIndex = -1
                RecordFields = RecordLine.Split(New Char() {","c})
                For Index = 0 To RecordFields.Length - 1
                    ' Only cells wrapped in angle brackets count; the inner name is upper-cased
                    ' and trimmed, so "<Vol>" and "<VOLUME>" both select the volume column, and a
                    ' later duplicate name overwrites the earlier index.
                    If RecordFields(Index).StartsWith("<") And RecordFields(Index).EndsWith(">") Then
                        FieldName = RecordFields(Index).Substring(1, RecordFields(Index).Length - 2).ToUpper().Trim()
                        Select Case FieldName
                            Case "DATE"
                                DateIndex = Index
                            Case "TIME"
                                TimeIndex = Index
                            Case "OPEN"
                                OpenIndex = Index
                            Case "HIGH"
                                HighIndex = Index
                            Case "LOW"
                                LowIndex = Index
                            Case "CLOSE"
                                CloseIndex = Index
                            Case "VOLUME", "VOL"
                                VolumeIndex = Index
                            Case "OPENINTEREST", "OPENINT"
                                OpenIntIndex = Index
                            Case Else
                                ' An unknown name starting with DT is a date column carrying its
                                ' own pattern: characters from position 1 on are scanned, Y, M and
                                ' D become y, M and d, and all others are dropped, so
                                ' "<DTYYYYMMDD>" yields "yyyyMMdd" and "<DTDDMMYY>" yields
                                ' "ddMMyy".
                                If FieldName.StartsWith("DT") Then
                                    DateIndex = Index
                                    DateFormat = ""
                                    For CharIndex = 1 To FieldName.Length - 1
                                        If FieldName.Chars(CharIndex) = "Y" Then DateFormat = DateFormat + "y"
                                        If FieldName.Chars(CharIndex) = "M" Then DateFormat = DateFormat + "M"
                                        If FieldName.Chars(CharIndex) = "D" Then DateFormat = DateFormat + "d"
                                    Next CharIndex
                                End If
                        End Select
                    End If
                Next Index

                ' The set is locked while the data lines are inserted and unlocked once the last
                ' line has been read.
                Records.Lock()

                RecordLine = Reader.ReadLine()
                While RecordLine IsNot Nothing
                    ' A blank line, such as one at the end of the file, holds no bar.
                    If RecordLine.Trim().Length = 0 Then
                        RecordLine = Reader.ReadLine()
                        Continue While
                    End If
                    RecordFields = RecordLine.Split(New Char() {","c})

                    Record = New Record()
                    Record.Lock()

                    ' A date column alone parses with DateFormat, a time column alone with HHmmss,
                    ' and both together are joined and parsed with the joined pattern, for example
                    ' a yyyyMMdd cell plus an HHmmss cell under yyyyMMddHHmmss.
                    If (DateIndex >= 0) And (TimeIndex < 0) Then
                        Record.Time = System.DateTime.ParseExact(RecordFields(DateIndex).Trim(), DateFormat, CultureInfo.InvariantCulture)
                    ElseIf (DateIndex < 0) And (TimeIndex >= 0) Then
                        Record.Time = System.DateTime.ParseExact(RecordFields(TimeIndex).Trim(), TimeFormat, CultureInfo.InvariantCulture)
                    ElseIf (DateIndex >= 0) And (TimeIndex >= 0) Then
                        Record.Time = Date.ParseExact(RecordFields(DateIndex).Trim() + RecordFields(TimeIndex).Trim(), DateFormat + TimeFormat, CultureInfo.InvariantCulture)
                    End If

                    ' Prices use the invariant culture, as in ImportText.
                    If OpenIndex >= 0 Then Record.Open = Double.Parse(RecordFields(OpenIndex).Trim(), CultureInfo.InvariantCulture)
                    If HighIndex >= 0 Then Record.High = Double.Parse(RecordFields(HighIndex).Trim(), CultureInfo.InvariantCulture)
                    If LowIndex >= 0 Then Record.Low = Double.Parse(RecordFields(LowIndex).Trim(), CultureInfo.InvariantCulture)
                    If CloseIndex >= 0 Then Record.Close = Double.Parse(RecordFields(CloseIndex).Trim(), CultureInfo.InvariantCulture)
                    If VolumeIndex >= 0 Then Record.Volume = Double.Parse(RecordFields(VolumeIndex).Trim(), CultureInfo.InvariantCulture)
                    If OpenIntIndex >= 0 Then Record.OpenInterest = Double.Parse(RecordFields(OpenIntIndex).Trim(), CultureInfo.InvariantCulture)

                    Records.InsertRecord(Record)
                    Record.Unlock()

                    RecordLine = Reader.ReadLine()
                End While

                Records.Unlock()

                Return Records

            Catch
            Finally
                ' The reader is closed on every path, including the early returns after an empty
                ' or headerless first line.
                If Reader IsNot Nothing Then Reader.Close()
            End Try

            Return Nothing

        End Function

    End Class

End Class
