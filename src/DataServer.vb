Imports System.Net
Imports System.IO
Imports System.Text

<System.ComponentModel.EditorBrowsableAttribute(ComponentModel.EditorBrowsableState.Always)> _
Public Class DataServer

    ''' <summary>
    ''' Opens Url with WebClient and wraps the response stream in an ASCII StreamReader that the
    ''' caller then owns and must close, which ImportText does. Any failure returns Nothing, which
    ''' ImportText turns into False. The WebClient is disposed in Finally on success as well.
    ''' </summary>
    Friend Shared Function DownloadFile(ByVal Url As String) As StreamReader
        Dim Client As WebClient = Nothing
        Dim Stream As Stream = Nothing

        Try

            Client = New WebClient()
            Stream = Client.OpenRead(Url)

            Return New StreamReader(Stream, Encoding.ASCII)

        Catch
        Finally
            If Client IsNot Nothing Then Client.Dispose()
        End Try

        Return Nothing

    End Function


    ' Lycos data server.
    Public Class Lycos

        Inherits SafeObject

        ' Default constructor.
        Public Sub New()

        End Sub

        ' Query the data from the server.
        Public Shared Function QueryData(ByVal Market As String, ByVal Ticker As String, ByVal TimeInterval As TimeIntervals, Optional ByVal User As String = "demo", Optional ByVal Password As String = "demo") As RecordSet
            ' Maps the interval to the server's resolution code, builds the query from market,
            ' ticker, code and the user name and password, and imports the response; a failed
            ' download or a parse exception returns Nothing instead of a partial set.
            Dim Url As String
            Dim LycosResolution As String
            Dim ResultStream As StreamReader
            Dim Records As RecordSet

            Records = New RecordSet(Market, Ticker, CStr(TimeInterval))

            Try

                ' Minute intervals map to their length in minutes, Hour to 60 and Hour4 to 240,
                ' and longer periods to a single letter; an interval matching no branch keeps the
                ' initial "1".
                LycosResolution = "1"
                If TimeInterval = TimeIntervals.Minute Then
                    LycosResolution = "1"
                ElseIf TimeInterval = TimeIntervals.Minute5 Then
                    LycosResolution = "5"
                ElseIf TimeInterval = TimeIntervals.Minute10 Then
                    LycosResolution = "10"
                ElseIf TimeInterval = TimeIntervals.Minute15 Then
                    LycosResolution = "15"
                ElseIf TimeInterval = TimeIntervals.Minute30 Then
                    LycosResolution = "30"
                ElseIf TimeInterval = TimeIntervals.Hour Then
                    LycosResolution = "60"
                ElseIf TimeInterval = TimeIntervals.Hour4 Then
                    LycosResolution = "240"
                ElseIf TimeInterval = TimeIntervals.Day Then
                    LycosResolution = "D"
                ElseIf TimeInterval = TimeIntervals.Week Then
                    LycosResolution = "W"
                ElseIf TimeInterval = TimeIntervals.Month Then
                    LycosResolution = "M"
                ElseIf TimeInterval = TimeIntervals.Quarter Then
                    LycosResolution = "Q"
                ElseIf TimeInterval = TimeIntervals.Year Then
                    LycosResolution = "Y"
                End If

                ' Placeholders follow argument order, so {3} and {4} take User and Password
                ' although they appear before {0} in the string.
                Url = String.Format("http://charts-d.quote.com:443/1029313322656?User={3}&Pswd={4}&DataType=DATA&Symbol={0}:{1}&Interval={2}", Market, Ticker, LycosResolution, User, Password)
                ResultStream = DownloadFile(Url)
                ' The response's first line is skipped; date and time come from columns 0 and 1
                ' and are joined under yyMMddHHmm, and columns 2 to 6 hold open, high, low, close
                ' and volume.
                If Not DataImporter.ImportText(ResultStream, "SkipFirstLines=1;Separator=,;DateTimeFormat=yyMMddHHmm;Date=0;Time=1;Open=2;High=3;Low=4;Close=5;Volume=6", Records) Then Return Nothing

            Catch
                Return Nothing
            End Try

            Return Records

        End Function

        ''' <summary>
        ''' Lists the twelve intervals QueryData maps explicitly, in order of increasing length.
        ''' </summary>
        Public Shared Function GetTimeIntervals() As TimeIntervals()
            Dim Result() As TimeIntervals

            ' ReDim Result(11) gives indexes 0 through 11, twelve slots.
            ReDim Result(11)
            Result(0) = TimeIntervals.Minute
            Result(1) = TimeIntervals.Minute5
            Result(2) = TimeIntervals.Minute10
            Result(3) = TimeIntervals.Minute15
            Result(4) = TimeIntervals.Minute30
            Result(5) = TimeIntervals.Hour
            Result(6) = TimeIntervals.Hour4
            Result(7) = TimeIntervals.Day
            Result(8) = TimeIntervals.Week
            Result(9) = TimeIntervals.Month
            Result(10) = TimeIntervals.Quarter
            Result(11) = TimeIntervals.Year

            Return Result

        End Function

    End Class

    ' Yahoo data server.
    Public Class Yahoo

        Inherits SafeObject

        ' Default constructor.
        Public Sub New()

        End Sub

        ' Query the data from the server.
        Public Shared Function QueryData(ByVal Market As String, ByVal Ticker As String, ByVal TimeInterval As TimeIntervals) As RecordSet
            ' Requests the full history from a fixed start to now and imports it; intervals
            ' rejected by the filter below return Nothing before any request is made.
            Dim Url As String
            Dim Style As String
            Dim DateStart As System.DateTime
            Dim DateEnd As System.DateTime
            Dim ResultStream As StreamReader
            Dim Records As RecordSet

            If (TimeInterval = TimeIntervals.Minute) Or _
            (TimeInterval = TimeIntervals.Minute5) Or _
            (TimeInterval = TimeIntervals.Minute10) Or _
            (TimeInterval = TimeIntervals.Minute15) Or _
            (TimeInterval = TimeIntervals.Minute30) Or _
            (TimeInterval = TimeIntervals.Hour) Or _
            (TimeInterval = TimeIntervals.Quarter) Or _
            (TimeInterval = TimeIntervals.Year) Then
                Return Nothing
            End If

            Records = New RecordSet(Market, Ticker, CStr(TimeInterval))

            Try

                ' Day maps to "d" and Week to "w"; every other interval that passed the filter,
                ' Month included, maps to "m".
                Style = String.Empty
                If TimeInterval = TimeIntervals.Day Then
                    Style = "d"
                ElseIf TimeInterval = TimeIntervals.Week Then
                    Style = "w"
                Else
                    Style = "m"
                End If

                ' The range ends at the local current time, so each call asks for everything up to
                ' the moment of the request.
                DateStart = New System.DateTime(1950, 1, 1)
                DateEnd = System.DateTime.Now
                ' Start month, day and year fill {2} to {4}, end month, day and year fill {5} to
                ' {7}, the ticker is {0} and the style {1}.
                Url = String.Format("http://chart.yahoo.com/table.csv?a={2}&b={3}&c={4}&d={5}&e={6}&f={7}&s={0}&g={1}&ignore=.csv", Ticker, Style, DateStart.Month, DateStart.Day, DateStart.Year, DateEnd.Month, DateEnd.Day, DateEnd.Year)
                ResultStream = DownloadFile(Url)
                ' One header line is skipped; column 0 is a single date cell in d-MMM-yy form,
                ' whose month abbreviation parses as English under the invariant culture, and
                ' columns 1 to 5 hold prices and volume.
                If Not DataImporter.ImportText(ResultStream, "SkipFirstLines=1;Separator=,;DateTimeFormat=d-MMM-yy;DateTime=0;Open=1;High=2;Low=3;Close=4;Volume=5", Records) Then Return Nothing

            Catch
                Return Nothing
            End Try

            Return Records

        End Function

        ''' <summary>
        ''' Lists Day, Week and Month, the intervals QueryData gives their own style letters.
        ''' </summary>
        Public Shared Function GetTimeIntervals() As TimeIntervals()
            Dim Result() As TimeIntervals

            ReDim Result(2)
            Result(0) = TimeIntervals.Day
            Result(1) = TimeIntervals.Week
            Result(2) = TimeIntervals.Month

            Return Result

        End Function

    End Class

    ' MSN data server.
    Public Class Msn

        Inherits SafeObject

        ' Default constructor.
        Public Sub New()

        End Sub

        ' Query the data from the server.
        Public Shared Function QueryData(ByVal Market As String, ByVal Ticker As String, ByVal TimeInterval As TimeIntervals) As RecordSet
            ' Follows the same download and import flow, but the query carries only the month and
            ' year of each end of the range, and the response's date layout depends on the
            ' interval.
            Dim Url As String
            Dim Style As String
            Dim Format As String
            Dim DateStart As System.DateTime
            Dim DateEnd As System.DateTime
            Dim ResultStream As StreamReader
            Dim Records As RecordSet

            If (TimeInterval = TimeIntervals.Minute) Or _
            (TimeInterval = TimeIntervals.Minute5) Or _
            (TimeInterval = TimeIntervals.Minute10) Or _
            (TimeInterval = TimeIntervals.Minute15) Or _
            (TimeInterval = TimeIntervals.Minute30) Or _
            (TimeInterval = TimeIntervals.Hour) Or _
            (TimeInterval = TimeIntervals.Quarter) Then
                Return Nothing
            End If

            Records = New RecordSet(Market, Ticker, CStr(TimeInterval))

            Try

                Style = String.Empty
                ' Day, Week and Month map to "0", "1" and "2"; any other interval that passed the
                ' filter, Year included, maps to "3".
                If TimeInterval = TimeIntervals.Day Then
                    Style = "0"
                ElseIf TimeInterval = TimeIntervals.Week Then
                    Style = "1"
                ElseIf TimeInterval = TimeIntervals.Month Then
                    Style = "2"
                Else
                    Style = "3"
                End If

                DateStart = New System.DateTime(1950, 1, 1)
                DateEnd = System.DateTime.Now
                ' The range is sent as month and year only: start month {2}, start year {3}, end
                ' month {4}, end year {5}, with the ticker in {0} and the style in {1}.
                Url = String.Format("http://data.moneycentral.msn.com/scripts/chrtsrv.dll?Symbol={0}&FileDownload=&C1=2&C5={2}&C6={3}&C7={4}&C8={5}&C9={1}", Ticker, Style, DateStart.Month, DateStart.Year, DateEnd.Month, DateEnd.Year)

                ' Six leading lines are skipped and column 0 holds the date: monthly rows use
                ' MMM-yyyy, yearly rows a bare yyyy, and every other interval M/d/yyyy, with
                ' columns 1 to 5 holding prices and volume.
                If TimeInterval = TimeIntervals.Month Then
                    Format = String.Format("SkipFirstLines=6;Separator=,;DateTimeFormat={0};DateTime=0;Open=1;High=2;Low=3;Close=4;Volume=5", "MMM-yyyy")
                ElseIf TimeInterval = TimeIntervals.Year Then
                    Format = String.Format("SkipFirstLines=6;Separator=,;DateTimeFormat={0};DateTime=0;Open=1;High=2;Low=3;Close=4;Volume=5", "yyyy")
                Else
                    Format = String.Format("SkipFirstLines=6;Separator=,;DateTimeFormat={0};DateTime=0;Open=1;High=2;Low=3;Close=4;Volume=5", "M/d/yyyy")
                End If

                ResultStream = DownloadFile(Url)
                If Not DataImporter.ImportText(ResultStream, Format, Records) Then Return Nothing

            Catch
                Return Nothing
            End Try

            Return Records

        End Function

        ''' <summary>
        ''' Lists Day, Week, Month and Year, the intervals that get their own style code, three of
        ''' them also getting their own date pattern.
        ''' </summary>
        Public Shared Function GetTimeIntervals() As TimeIntervals()
            Dim Result() As TimeIntervals

            ' ReDim Result(3) gives indexes 0 through 3, four slots.
            ReDim Result(3)
            Result(0) = TimeIntervals.Day
            Result(1) = TimeIntervals.Week
            Result(2) = TimeIntervals.Month
            Result(3) = TimeIntervals.Year

            Return Result

        End Function

    End Class

End Class
