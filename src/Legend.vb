' Builds a single line of text and draws it above the chart's plot rectangle. The line can show
' the market, the ticker, the time interval, the time of the record at index 0 and that record's
' values. Five Boolean flags choose which parts appear; the parts are joined by " : " and the
' values are gathered into one comma-separated group in parentheses. IsVisible reports whether any
' flag is on, and Draw returns at once when none is. The owning Chart, passed to the constructor,
' supplies the records, font, brush, rectangle and border used for drawing, and every flag setter
' calls SafeUpdate.
Option Strict On
Option Explicit On

Imports System.Drawing

'
'	Chart Legend
'

<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
Public NotInheritable Class Legend
	Inherits SafeObject

	''' <summary>
	''' Set only by the Friend constructor. Draw reads all of its data and layout from this chart.
	''' </summary>
	<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Parent As Chart = Nothing

	<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_ShowMarketName As Boolean = True
	<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_ShowTickerName As Boolean = True
	<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_ShowTimeInterval As Boolean = True
	<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_ShowEndTime As Boolean = True
	<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_ShowDataValues As Boolean = True

	Friend Sub New(ByRef Parent As Chart)
		Me.m_Parent = Parent
	End Sub

	'	Any legend info selected for display?
	Friend Function IsVisible() As Boolean
		' True when at least one flag is set. With all five off, Draw returns before it touches
		' the parent chart.
		If (m_ShowMarketName Or m_ShowTickerName Or m_ShowTimeInterval Or m_ShowEndTime Or m_ShowDataValues) = True Then Return True
		Return False
	End Function

	'	Draw legend
	Friend Sub Draw(ByRef Graphics As Graphics)
		If Me.IsVisible = False Then Return
		'	Populate legend text
		Dim Legend As String = ""
		' Each later part adds " : " only when text already exists, so the line never starts with
		' a separator, whatever combination of flags is on.
		If Me.m_ShowMarketName = True Then Legend &= Me.m_Parent.Data.Records.Market
		If Me.m_ShowTickerName = True Then
			If Legend.Length > 0 Then Legend &= " : "
			Legend &= Me.m_Parent.Data.Records.Ticker
		End If
		If Me.m_ShowTimeInterval = True Then
			If Legend.Length > 0 Then Legend &= " : "
			' Interval values not listed in this chain add no text.
			If Me.m_Parent.Data.Records.TimeInterval = TimeIntervals.Minute Then
				Legend &= "Minute"
			ElseIf Me.m_Parent.Data.Records.TimeInterval = TimeIntervals.Minute5 Then
				Legend &= "5 Minutes"
			ElseIf Me.m_Parent.Data.Records.TimeInterval = TimeIntervals.Minute10 Then
				Legend &= "10 Minutes"
			ElseIf Me.m_Parent.Data.Records.TimeInterval = TimeIntervals.Minute15 Then
				Legend &= "15 Minutes"
			ElseIf Me.m_Parent.Data.Records.TimeInterval = TimeIntervals.Minute30 Then
				Legend &= "30 Minutes"
			ElseIf Me.m_Parent.Data.Records.TimeInterval = TimeIntervals.Hour Then
				Legend &= "Hour"
			ElseIf Me.m_Parent.Data.Records.TimeInterval = TimeIntervals.Hour4 Then
				Legend &= "4 Hours"
			ElseIf Me.m_Parent.Data.Records.TimeInterval = TimeIntervals.Day Then
				Legend &= "Day"
			ElseIf Me.m_Parent.Data.Records.TimeInterval = TimeIntervals.Week Then
				Legend &= "Week"
			ElseIf Me.m_Parent.Data.Records.TimeInterval = TimeIntervals.Month Then
				Legend &= "Month"
			ElseIf Me.m_Parent.Data.Records.TimeInterval = TimeIntervals.Quarter Then
				Legend &= "Quarter"
			ElseIf Me.m_Parent.Data.Records.TimeInterval = TimeIntervals.Year Then
				Legend &= "Year"
			End If
		End If
		If Me.m_ShowEndTime = True Then
			If Legend.Length > 0 Then Legend &= " : "
			' Uses the record at index 0. It shows the day without padding, the abbreviated month
			' name, a four-digit year and 24-hour time.
			Legend &= String.Format("{0:d-MMM-yyyy H:mm}", Me.m_Parent.Data(0).Time)
		End If
		If Me.m_ShowDataValues = True Then
			' A single space, not " : ", separates the value group from the text before it.
			If Legend.Length > 0 Then Legend &= " "
               ' Negative values count as absent and are skipped. The first field that is present
               ' opens the parenthesis, and each later present field is preceded by ", ", which is
               ' why every branch re-checks all earlier fields. Example: Open -1, High 10, Low 8,
               ' Close 9, Volume -1 and OpenInterest -1 give "(10, 8, 9)".
               If Me.m_Parent.Data(0).Open >= 0 Then
                   Legend &= "("
                   ' CStr formats the number using the current culture.
                   Legend &= CStr(Me.m_Parent.Data(0).Open)
               End If
               If Me.m_Parent.Data(0).High >= 0 Then
                   If Me.m_Parent.Data(0).Open >= 0 Then
                       Legend &= ", "
                   Else
                       Legend &= "("
                   End If
                   Legend &= CStr(Me.m_Parent.Data(0).High)
               End If
               If Me.m_Parent.Data(0).Low >= 0 Then
                   If Me.m_Parent.Data(0).Open >= 0 Or Me.m_Parent.Data(0).High >= 0 Then
                       Legend &= ", "
                   Else
                       Legend &= "("
                   End If
                   Legend &= CStr(Me.m_Parent.Data(0).Low)
               End If
               If Me.m_Parent.Data(0).Close >= 0 Then
                   If Me.m_Parent.Data(0).Open >= 0 Or Me.m_Parent.Data(0).High >= 0 Or Me.m_Parent.Data(0).Low >= 0 Then
                       Legend &= ", "
                   Else
                       Legend &= "("
                   End If
                   Legend &= CStr(Me.m_Parent.Data(0).Close)
               End If
               If Me.m_Parent.Data(0).Volume >= 0 Then
                   If Me.m_Parent.Data(0).Open >= 0 Or Me.m_Parent.Data(0).High >= 0 Or Me.m_Parent.Data(0).Low >= 0 Or Me.m_Parent.Data(0).Close >= 0 Then
                       Legend &= ", "
                   Else
                       Legend &= "("
                   End If
                   Legend &= CStr(Me.m_Parent.Data(0).Volume)
               End If
               If Me.m_Parent.Data(0).OpenInterest >= 0 Then
                   If Me.m_Parent.Data(0).Open >= 0 Or Me.m_Parent.Data(0).High >= 0 Or Me.m_Parent.Data(0).Low >= 0 Or Me.m_Parent.Data(0).Close >= 0 Or Me.m_Parent.Data(0).Volume >= 0 Then
                       Legend &= ", "
                   Else
                       Legend &= "("
                   End If
                   Legend &= CStr(Me.m_Parent.Data(0).OpenInterest)
               End If
               ' Closes the group only if some field opened it. When all six values are negative,
               ' no brackets appear.
               If Me.m_Parent.Data(0).Open >= 0 Or Me.m_Parent.Data(0).High >= 0 Or Me.m_Parent.Data(0).Low >= 0 Or Me.m_Parent.Data(0).Close >= 0 Or Me.m_Parent.Data(0).Volume >= 0 Or Me.m_Parent.Data(0).OpenInterest >= 0 Then
                   Legend &= ")"
               End If
		End If
		'	Draw the legend
		Dim LegendHeight As Single = Graphics.MeasureString(Legend, Me.m_Parent.Font).Height
		' The y position is the rectangle top minus the border minus the text height, so the
		' bottom of the text sits one border width above the plot. With Top 40, Border 5 and a
		' height of 13, the text is drawn at y 22. The text starts at the rectangle's left edge.
		Graphics.DrawString(Legend, Me.m_Parent.Font, Me.m_Parent.FontBrush, Me.m_Parent.Rectangle.Left, Me.m_Parent.Rectangle.Top - Me.m_Parent.Border - LegendHeight)
	End Sub

	'	Show market name in legend
	Public Property ShowMarketName() As Boolean
		Get
			Return Me.m_ShowMarketName
		End Get
		Set(ByVal Value As Boolean)
			Me.m_ShowMarketName = Value
			Me.SafeUpdate()
		End Set
	End Property

	'	Show ticker in legend?
	Public Property ShowTickerName() As Boolean
		Get
			Return Me.m_ShowTickerName
		End Get
		Set(ByVal Value As Boolean)
			Me.m_ShowTickerName = Value
			Me.SafeUpdate()
		End Set
	End Property

	'	Show time interval in legend?
	Public Property ShowTimeInterval() As Boolean
		Get
			Return Me.m_ShowTimeInterval
		End Get
		Set(ByVal Value As Boolean)
			Me.m_ShowTimeInterval = Value
			Me.SafeUpdate()
		End Set
	End Property

	'	Show end time in legend?
	Public Property ShowEndTime() As Boolean
		Get
			Return Me.m_ShowEndTime
		End Get
		Set(ByVal Value As Boolean)
			Me.m_ShowEndTime = Value
			Me.SafeUpdate()
		End Set
	End Property

	'	Show data (OHLC:V:OI) in legend?
	Public Property ShowDataValues() As Boolean
		Get
			Return Me.m_ShowDataValues
		End Get
		Set(ByVal Value As Boolean)
			Me.m_ShowDataValues = Value
			Me.SafeUpdate()
		End Set
	End Property

End Class
