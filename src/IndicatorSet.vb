' Keeps an ordered collection of chart indicators and turns any change in a member, or any add or
' remove, into an update of the set itself through the inherited SafeUpdate. Each indicator is
' subscribed to through its Update event when it enters the list and unsubscribed when it leaves,
' so the subscriptions always follow the list contents. Indicator is the abstract base that holds
' a name and a description. The nested Average, Line and Volume classes store drawing settings,
' clamp some of them to fixed ranges, and call SafeUpdate from every setter.
Option Strict On
Option Explicit On

'
'	Set of indicators
'

<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Always)> _
Public Class IndicatorSet
	Inherits SafeObject

	'
	'	Properties
	'

	<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Parent As Chart = Nothing
	''' <summary>
	''' Holds Indicator references in insertion order. The same instance may appear more than once,
	''' and each occurrence has its own Update subscription, so a duplicate triggers IndicatorUpdate
	''' once per occurrence.
	''' </summary>
	<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Indicators As New System.Collections.ArrayList

	''' <summary>
	''' Walks every stored indicator and attaches or detaches IndicatorUpdate. Passing True is how
	''' RemoveAll drops all subscriptions before the list is emptied.
	''' </summary>
	Private Sub UpdateHandlers(ByVal Remove As Boolean)
		For Index As Integer = 0 To Me.m_Indicators.Count - 1
			If Remove = True Then
				RemoveHandler DirectCast(Me.m_Indicators(Index), Indicator).Update, AddressOf Me.IndicatorUpdate
			Else
				AddHandler DirectCast(Me.m_Indicators(Index), Indicator).Update, AddressOf Me.IndicatorUpdate
			End If
		Next
	End Sub

	''' <summary>
	''' Ignores which indicator raised the event and refreshes the whole set, so a change in any
	''' member reaches whoever listens to the set.
	''' </summary>
	Private Sub IndicatorUpdate(ByRef Sender As Object)
		Me.SafeUpdate()
	End Sub

	''' <summary>
	''' Both public Add overloads go through here, so storing an indicator and subscribing to it
	''' always happen together.
	''' </summary>
	Private Sub InsertIndicator(ByRef Indicator As Indicator)
		'	Add an indicator
		Dim Index As Integer = Me.m_Indicators.Add(Indicator)
		' ArrayList.Add returns the new element's index, which is used to fetch the indicator just
		' stored so it can be subscribed.
		AddHandler DirectCast(Me.m_Indicators(Index), Indicator).Update, AddressOf Me.IndicatorUpdate
	End Sub

	''' <summary>
	''' Out-of-range indexes are ignored silently rather than raising an error.
	''' </summary>
	Private Sub RemoveIndicator(ByVal Index As Integer)
		'	Check the boundaries
		If Index < 0 Or Index >= Me.m_Indicators.Count Then Return
		'	Remove indicator
		RemoveHandler DirectCast(Me.m_Indicators(Index), Indicator).Update, AddressOf Me.IndicatorUpdate
		' The handler is detached above, before RemoveAt, because after removal the index no
		' longer refers to this indicator and the indicator would otherwise keep refreshing the
		' set.
		Me.m_Indicators.RemoveAt(Index)
	End Sub

	''' <summary>
	''' Replaces this set's contents with the other set's indicators, which are shared by reference.
	''' A Nothing argument leaves the set unchanged.
	''' </summary>
	Friend Sub CopyFrom(ByRef Indicators As IndicatorSet)
		If Indicators Is Nothing Then Return
		' Lock and Unlock bracket the clear and the refill, each of which calls SafeUpdate on its
		' own. A final SafeUpdate follows once the set is unlocked.
		Me.Lock()
		Me.RemoveAll()
		Me.Add(Indicators)
		Me.Unlock()
		Me.SafeUpdate()
	End Sub

	'	Count indicators
	Public ReadOnly Property Count() As Integer
		Get
			Return Me.m_Indicators.Count
		End Get
	End Property

	'	Get a specific indicator
	Default Public ReadOnly Property Item(ByVal Index As Integer) As Indicator
		Get
			' Returns Nothing for an out-of-range index instead of raising an error, so callers
			' must check the result.
			If Index < 0 Or Index >= Me.m_Indicators.Count Then Return Nothing
			Return DirectCast(Me.m_Indicators(Index), Indicator)
		End Get
	End Property

	'
	'	Constructors
	'

	'	Create indicator set
	Public Sub New()

	End Sub

	'	Create a copy of another indicator set
	Public Sub New(ByRef Indicators As IndicatorSet)
		' When given Nothing, the new set simply stays empty.
		If Indicators Is Nothing Then Return
		Me.CopyFrom(Indicators)
		Me.SafeUpdate()
	End Sub

	'
	'	Methods
	'

	'	Add an indicator to the set
	Public Overloads Sub Add(ByVal Indicator As Indicator)
		'	Add an indicator
		Me.InsertIndicator(Indicator)
		Me.SafeUpdate()
	End Sub

	'	Combine indicators described in two sets together
	Public Overloads Sub Add(ByVal Indicators As IndicatorSet)
		' Indicators are added by reference, not cloned. A copy of the list is walked, so a set
		' can be added to itself.
		For Each Indicator As Indicator In Indicators.m_Indicators.ToArray()
			' Each indicator gets its own subscription here, so an indicator present in both sets
			' ends up subscribed twice.
			Me.InsertIndicator(Indicator)
		Next
		Me.SafeUpdate()
	End Sub

	'	Remove indicator
	Public Overloads Sub RemoveAt(ByVal Index As Integer)
		'	Check the boundaries
		If Index < 0 Or Index >= Me.m_Indicators.Count Then Return
		'	Remove indicator
		Me.RemoveIndicator(Index)
		Me.SafeUpdate()
	End Sub

	'	Completely empty the collection
	Public Overloads Sub RemoveAll()
		' Subscriptions are dropped while the references are still in the list. Clearing first
		' would leave the removed indicators still calling IndicatorUpdate.
		Me.UpdateHandlers(True)
		Me.m_Indicators.Clear()
		Me.SafeUpdate()
	End Sub

End Class

'
'	Indicator
'

<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Always)> _
Public MustInherit Class Indicator
	Inherits SafeObject

	''' <summary>
	''' Set by each concrete subclass's constructor; the base class only exposes them read-only.
	''' </summary>
	<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Friend m_Name As String = String.Empty
	<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Friend m_Description As String = String.Empty

	Public Sub New()

	End Sub

	Public ReadOnly Property Name() As String
		Get
			Return Me.m_Name
		End Get
	End Property

	Public ReadOnly Property Description() As String
		Get
			Return Me.m_Description
		End Get
	End Property

	'	Draw an average line indicator
	<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Always)> _
	Public Class Average
		Inherits Indicator

		''' <summary>
		''' Separate from Line.DataTypes even though the members match, so under Option Strict a
		''' value of one cannot be assigned to the other without a conversion.
		''' </summary>
		Public Enum DataTypes
			Open
			High
			Low
			Close
			AverageHighLow
			AverageOpenClose
		End Enum

		Public Enum WeightTypes
			None
			Linear
			Exponential
		End Enum

		Public Enum Styles
			Solid
			Dash
			Dot
			DashDot
			DashDotDot
		End Enum

		<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_DataType As DataTypes = DataTypes.Close
		<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_WeightType As WeightTypes = WeightTypes.Linear
		''' <summary>
		''' Defaults are a period of 10 and an offset of 0. The setters below keep both values
		''' inside fixed ranges.
		''' </summary>
		<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Period As Integer = 10
		<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Offset As Integer = 0
		<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Color As System.Drawing.Color = System.Drawing.Color.Red
		<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Size As Single = 1.0!
		<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Style As Styles = Styles.Solid

		Public Property DataType() As DataTypes
			Get
				Return m_DataType
			End Get
			Set(ByVal Value As DataTypes)
				Me.m_DataType = Value
				Me.SafeUpdate()
			End Set
		End Property

		Public Property WeightType() As WeightTypes
			Get
				Return m_WeightType
			End Get
			Set(ByVal Value As WeightTypes)
				Me.m_WeightType = Value
				Me.SafeUpdate()
			End Set
		End Property

		Public Property Period() As Integer
			Get
				Return m_Period
			End Get
			Set(ByVal Value As Integer)
				' Clamped to 1..1000, so 0 becomes 1 and 5000 becomes 1000. The period is never
				' zero or negative.
				Me.m_Period = Math.Min(Math.Max(1, Value), 1000)
				Me.SafeUpdate()
			End Set
		End Property

		Public Property Offset() As Integer
			Get
				Return m_Offset
			End Get
			Set(ByVal Value As Integer)
				' Clamped to -100..100, so -250 becomes -100 and 40 stays 40.
				Me.m_Offset = Math.Min(Math.Max(Value, -100), 100)
				Me.SafeUpdate()
			End Set
		End Property

		Public Property Color() As System.Drawing.Color
			Get
				Return m_Color
			End Get
			Set(ByVal Value As System.Drawing.Color)
				Me.m_Color = Value
				Me.SafeUpdate()
			End Set
		End Property

		Public Property Size() As Single
			Get
				Return m_Size
			End Get
			Set(ByVal Value As Single)
				' Clamped to 0..10 in Double arithmetic and then narrowed back to Single, so 12.5
				' becomes 10 and -3 becomes 0.
				Me.m_Size = CSng(Math.Min(Math.Max(0.0, Value), 10.0))
				Me.SafeUpdate()
			End Set
		End Property

		Public Property Style() As Styles
			Get
				Return m_Style
			End Get
			Set(ByVal Value As Styles)
				Me.m_Style = Value
				Me.SafeUpdate()
			End Set
		End Property

		''' <summary>
		''' Sets the name and description that the base class exposes. All other settings keep their
		''' field defaults.
		''' </summary>
		Public Sub New()
			MyBase.New()
			Me.m_Name = "Average"
			Me.m_Description = "Draws a curve of average values for specified period and offset using selected formatting"
		End Sub

	End Class

	'	Draw a line indicator
	<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Always)> _
	Public Class Line
		Inherits Indicator

		Public Enum DataTypes
			Open
			High
			Low
			Close
			AverageHighLow
			AverageOpenClose
		End Enum

		Public Enum Styles
			Solid
			Dash
			Dot
			DashDot
			DashDotDot
		End Enum

		<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_DataType As DataTypes = DataTypes.Close
		<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Color As System.Drawing.Color = System.Drawing.Color.Red
		<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Size As Single = 1.0!
		<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Style As Styles = Styles.Solid

		Public Property DataType() As DataTypes
			Get
				Return m_DataType
			End Get
			Set(ByVal Value As DataTypes)
				Me.m_DataType = Value
				Me.SafeUpdate()
			End Set
		End Property

		Public Property Color() As System.Drawing.Color
			Get
				Return m_Color
			End Get
			Set(ByVal Value As System.Drawing.Color)
				Me.m_Color = Value
				Me.SafeUpdate()
			End Set
		End Property

		Public Property Size() As Single
			Get
				Return m_Size
			End Get
			Set(ByVal Value As Single)
				' Stored as given with no range limit, unlike Average.Size.
				Me.m_Size = Value
				Me.SafeUpdate()
			End Set
		End Property

		Public Property Style() As Styles
			Get
				Return m_Style
			End Get
			Set(ByVal Value As Styles)
				Me.m_Style = Value
				Me.SafeUpdate()
			End Set
		End Property

		Public Sub New()
			MyBase.New()
			Me.m_Name = "Line"
			Me.m_Description = "Draws a line of values of specified type"
		End Sub

	End Class

	'	Draw volume
	<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Always)> _
	Public Class Volume
		Inherits Indicator

		Public Enum Styles
			CurveSimple
			CurveSolid
			ColumnsWide
			ColumnsThin
			ColumnsColored
			Mountains
		End Enum

		<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Style As Styles = Styles.ColumnsWide
		''' <summary>
		''' An alpha of 128 makes the default grey roughly half transparent.
		''' </summary>
		<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Color As System.Drawing.Color = System.Drawing.Color.FromArgb(128, 64, 64, 64)
		<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> Private m_Height As Integer = 30

		Public Property Style() As Styles
			Get
				Return m_Style
			End Get
			Set(ByVal Value As Styles)
				Me.m_Style = Value
				Me.SafeUpdate()
			End Set
		End Property

		Public Property Color() As System.Drawing.Color
			Get
				Return m_Color
			End Get
			Set(ByVal Value As System.Drawing.Color)
				Me.m_Color = Value
				Me.SafeUpdate()
			End Set
		End Property

		Public Property Height() As Integer
			Get
				Return m_Height
			End Get
			Set(ByVal Value As Integer)
				' Clamped to 5..75, so 2 becomes 5 and 90 becomes 75.
				Me.m_Height = Math.Min(Math.Max(5, Value), 75)
				Me.SafeUpdate()
			End Set
		End Property

		Public Sub New()
			MyBase.New()
			Me.m_Name = "Volume"
			Me.m_Description = "Draws a volume data using selected style and formatting"
		End Sub

	End Class

End Class
