''' <summary>
''' Maps a chart's value range onto its plot rectangle and draws the frame, the value scale and the
''' time scale for the parent Chart, whose rectangle, font, pens, brushes and data records it reads.
''' Create must run first: it fixes the value range, and ConvertYValue turns values into fractions
''' of that range for every Y coordinate drawn here. Draw then frames the rectangle, runs DrawYAxis
''' and then DrawXAxis. DrawYAxis gets its label values from ComputeYValues and formats them with
''' FormatValue. DrawXAxis walks the records from the right edge leftwards and spaces its ticks by
''' the chart's bar size. The Style, Grid and ShowDataLabels setters call the inherited SafeUpdate
''' after each change.
''' </summary>
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Public NotInheritable Class Axis
  Inherits SafeObject

  ' Variables
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Private m_Parent As Chart
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Private m_Style As Axis.Styles
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Private m_Grid As Axis.Grids
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Private m_ShowDataLabels As Boolean
  ''' <summary>
  ''' Tick length in pixels, used for both axes; X axis minor ticks are drawn at half this length.
  ''' </summary>
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Private m_TickSize As Single
  ''' <summary>
  ''' The data range as passed to Create, with any reversed bounds put in order but without the 10%
  ''' margin; label stepping starts from the minimum.
  ''' </summary>
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Private m_DataMinimum As Double
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Private m_DataMaximum As Double
  ''' <summary>
  ''' Values marked with boxed labels, the left one beside the left scale and the right one beside
  ''' the right scale.
  ''' </summary>
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Private m_DataLeft As Double
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Private m_DataRight As Double
  ''' <summary>
  ''' The data range widened by 10% on each side; ConvertYValue maps this range, not the data range,
  ''' onto the rectangle height.
  ''' </summary>
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Private m_YMinimum As Double
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Private m_YMaximum As Double

  ' Constructors
  Friend Sub New(ByRef Parent As Chart)
    MyBase.New()

    ' Initialize
    m_Parent = Nothing
    ' Defaults: labels and ticks on both sides, grid lines in both directions, data labels shown,
    ' 5 pixel ticks and a zero range until Create is called.
    m_Style = Axis.Styles.Both
    m_Grid = Axis.Grids.Both
    m_ShowDataLabels = True
    m_TickSize = 5
    m_DataMinimum = 0.0#
    m_DataMaximum = 0.0#
    m_DataLeft = 0.0#
    m_DataRight = 0.0#
    m_YMinimum = 0.0#
    m_YMaximum = 0.0#

    ' Assign variables
    m_Parent = Parent
  End Sub

  ' Methods
  Friend Sub Create(ByVal MinValue As Double, ByVal MaxValue As Double, ByVal LeftValue As Double, ByVal RightValue As Double)
    ' Sets the vertical range. The bounds may come in either order, and an empty range is widened
    ' by one unit each way so that ConvertYValue never divides by zero after this call.
    Dim YDifference As Double

    ' Compute minimum and maximum
    If MaxValue < MinValue Then
      ' Reversed bounds are swapped, so Min=20, Max=10 gives the same range as Min=10, Max=20.
      m_YMinimum = MaxValue
      m_YMaximum = MinValue
    ElseIf MaxValue > MinValue Then
      m_YMinimum = MinValue
      m_YMaximum = MaxValue
    Else
      ' Equal bounds, for example both 5, become 4 to 6.
      m_YMinimum = MinValue - 1.0#
      m_YMaximum = MaxValue + 1.0#
    End If
    m_DataMinimum = m_YMinimum
    m_DataMaximum = m_YMaximum

    ' Assign S/R
    m_DataLeft = LeftValue
    m_DataRight = RightValue

    ' Margin
    YDifference = m_YMaximum - m_YMinimum
    ' Pads the range by a tenth of its span on each side: 10 to 20 becomes 9 to 21, and 4 to 6
    ' becomes 3.8 to 6.2.
    m_YMinimum = m_YMinimum - 0.1# * YDifference
    m_YMaximum = m_YMaximum + 0.1# * YDifference
  End Sub

  ''' <summary>
  ''' Returns 0 at the padded minimum and 1 at the padded maximum. With the range 9 to 21, the value
  ''' 15 gives (15-9)/12 = 0.5. Draw relies on Create having run first, because the constructor's
  ''' zero range would divide zero by zero here.
  ''' </summary>
  Friend Function ConvertYValue(ByVal Value As Double) As Double
    Return (Value - m_YMinimum) / (m_YMaximum - m_YMinimum)
  End Function

  ''' <summary>
  ''' Fills Values with the Y axis label values. It grows a step from 0.0001 until the range yields
  ''' no more steps than fit in the rectangle height, then lists the step multiples inside the
  ''' padded range.
  ''' </summary>
  Private Sub ComputeYValues(ByRef Graphics As System.Drawing.Graphics, ByRef Values As System.Collections.ArrayList)
    Dim Labels As Integer, Index As Long
    Dim Step1, Step2, Y As Double
    Dim ValueSize, ValueStep As Single

    ' Clear values
    Values.Clear()

    ' Determine number of labels to display
    ValueStep = m_Parent.Rectangle.Height
    ValueSize = Graphics.MeasureString("A", m_Parent.Font).Height
    ' Each label is given twice the text height plus 4 pixels. A 300 pixel height with 11 pixel
    ' text allows 300/(2*15) = 10 labels.
    Labels = ValueStep / (2.0! * (4.0! + ValueSize))

    ' Compute step
    Step1 = 0.0001
    Step2 = 0.0001
    Y = m_DataMinimum
    If Step1 >= 1.0# Then
      Step1 = 5.0#
    Else
      Step1 = 0.0001
      ' The range divided by 0.0001 must fit in a Long.
      Index = (m_YMaximum - m_DataMinimum) / Step1
      ' Each pass adds Step2 to the step. Once the step reaches ten times Step2, Step2 doubles, so
      ' the increment grows as the step grows and the loop ends in far fewer passes than a fixed
      ' 0.0001 increment would need. The count uses the padded maximum but the unpadded minimum.
      Do While Labels < Index
        Step1 = Step1 + Step2
        Index = (m_YMaximum - m_DataMinimum) / Step1
        If Step1 >= 10.0# * Step2 Then Step2 = 2.0# * Step2
      Loop
    End If

    ' Generate labels
    Y = m_DataMinimum - (m_DataMinimum Mod Step1)
    ' Stepping starts at the data minimum less its remainder by the step, so a minimum of 11 with
    ' step 2 starts at 10. Values below the padded minimum are skipped, and the loop runs to the
    ' padded maximum.
    Do While Y <= m_YMaximum
      If Y >= m_YMinimum Then Values.Add(Y)
      Y = Y + Step1
    Loop
  End Sub

  ''' <summary>
  ''' Fewer decimals for larger values: 1234.5678 gives one decimal, while values of 10 or less,
  ''' including all negatives, get four decimals.
  ''' </summary>
  Private Function FormatValue(ByVal Value As Double) As String
    ' Format value according to its range
    If Value > 1000.0# Then
      Return Format(Value, "00.0")
    ElseIf Value > 100.0# Then
      Return Format(Value, "00.00")
    ElseIf Value > 10.0# Then
      Return Format(Value, "00.000")
    Else
      Return Format(Value, "0.0000")
    End If
  End Function

  ''' <summary>
  ''' Returns the start time of record Index and that time plus one period of the records' interval,
  ''' months and years by calendar arithmetic. For an interval not listed, TimeEnd keeps the value
  ''' the caller passed in.
  ''' </summary>
  Private Sub GetRecordTimeInterval(ByVal Index As Integer, ByRef TimeStart As Date, ByRef TimeEnd As Date)
    ' Compute time range incl.
    TimeStart = m_Parent.Data(Index).Time
    Select Case m_Parent.Data.Records.TimeInterval
      Case TimeIntervals.Minute
        TimeEnd = TimeStart.AddMinutes(+1)
      Case TimeIntervals.Minute5
        TimeEnd = TimeStart.AddMinutes(+5)
      Case TimeIntervals.Minute10
        TimeEnd = TimeStart.AddMinutes(+10)
      Case TimeIntervals.Minute15
        TimeEnd = TimeStart.AddMinutes(+15)
      Case TimeIntervals.Minute30
        TimeEnd = TimeStart.AddMinutes(+30)
      Case TimeIntervals.Hour
        TimeEnd = TimeStart.AddHours(+1)
      Case TimeIntervals.Hour4
        TimeEnd = TimeStart.AddHours(+4)
      Case TimeIntervals.Day
        TimeEnd = TimeStart.AddDays(+1)
      Case TimeIntervals.Week
        TimeEnd = TimeStart.AddDays(+7)
      Case TimeIntervals.Month
        TimeEnd = TimeStart.AddMonths(+1)
      Case TimeIntervals.Quarter
        TimeEnd = TimeStart.AddMonths(+3)
      Case TimeIntervals.Year
        TimeEnd = TimeStart.AddYears(+1)
    End Select
  End Sub

  ''' <summary>
  ''' Draws the ticks, grid lines and labels for each computed value on the sides chosen by Style.
  ''' When ShowDataLabels is set, it then draws the boxed left and right values over them, so those
  ''' boxes cover any scale label they overlap.
  ''' </summary>
  Private Sub DrawYAxis(ByRef Graphics As System.Drawing.Graphics)
    Dim Values As System.Collections.ArrayList
    Dim Y, FontHeight, FontWidth, VX, VY, VH, VW As Single
    Dim V As Double
    Dim Brush As System.Drawing.Drawing2D.HatchBrush
    Dim Pen As System.Drawing.Pen
    Dim StringFormat As System.Drawing.StringFormat
    Dim Index As Integer
    Dim Text As String
    Dim TextSize As System.Drawing.SizeF

    ' Compute labels
    Values = New System.Collections.ArrayList
    ComputeYValues(Graphics, Values)

    ' Create pen
    Brush = New System.Drawing.Drawing2D.HatchBrush(System.Drawing.Drawing2D.HatchStyle.DarkVertical, System.Drawing.Color.Transparent, m_Parent.ForeColor)
    ' A hatched pen made from a transparent background and the fore colour gives grid lines a
    ' lighter look than the solid frame.
    Pen = New System.Drawing.Pen(Brush)

    ' Create string format
    StringFormat = New System.Drawing.StringFormat
    StringFormat.Alignment = System.Drawing.StringAlignment.Center
    StringFormat.LineAlignment = System.Drawing.StringAlignment.Center

    ' Draw axis
    For Index = 0 To Values.Count - 1
      ' Get value
      V = Values(Index)

      ' Get value and compute Y coordinate
      With m_Parent.Rectangle
        ' Screen Y grows downwards, so fraction 0 lands on the bottom edge and fraction 0.5 lands
        ' midway up.
        Y = .Bottom - m_Parent.Rectangle.Height * ConvertYValue(V)
      End With

      ' Draw vertical line
      If m_Style = Axis.Styles.Left Or m_Style = Axis.Styles.Both Then Graphics.DrawLine(m_Parent.ForePen, m_Parent.Rectangle.Left, Y, m_Parent.Rectangle.Left - m_TickSize, Y)
      If m_Style = Axis.Styles.Right Or m_Style = Axis.Styles.Both Then Graphics.DrawLine(m_Parent.ForePen, m_Parent.Rectangle.Right, Y, m_Parent.Rectangle.Right + m_TickSize, Y)

      ' Draw horizontal grid line
      If m_Grid = Axis.Grids.Horizontal Or m_Grid = Axis.Grids.Both Then Graphics.DrawLine(Pen, m_Parent.Rectangle.Left + 1, Y, m_Parent.Rectangle.Right - 1, Y)

      ' Get text attributes
      Text = FormatValue(V)
      TextSize = Graphics.MeasureString(Text, m_Parent.Font)
      FontWidth = TextSize.Width
      FontHeight = TextSize.Height

      ' Draw text
      If m_Style = Axis.Styles.Left Or m_Style = Axis.Styles.Both Then Graphics.DrawString(Text, m_Parent.Font, m_Parent.FontBrush, m_Parent.Rectangle.Left - (m_TickSize + m_Parent.Border + 0.5# * FontWidth), Y, StringFormat)
      If m_Style = Axis.Styles.Right Or m_Style = Axis.Styles.Both Then Graphics.DrawString(Text, m_Parent.Font, m_Parent.FontBrush, m_Parent.Rectangle.Right + (m_TickSize + m_Parent.Border + 0.5# * FontWidth), Y, StringFormat)
    Next Index

    ' Check if the data labels are hidden
    If Not m_ShowDataLabels Then Exit Sub

    ' Draw S/R line
    If m_Style = Axis.Styles.Left Or m_Style = Axis.Styles.Both Then
      ' Compute Y
      Y = m_Parent.Rectangle.Bottom - m_Parent.Rectangle.Height * ConvertYValue(m_DataLeft)

      ' Draw line
      Graphics.DrawLine(m_Parent.ForePen, m_Parent.Rectangle.Left, Y, m_Parent.Rectangle.Left - m_TickSize, Y)

      ' Get text attributes
      Text = FormatValue(m_DataLeft)
      TextSize = Graphics.MeasureString(Text, m_Parent.Font)
      FontWidth = TextSize.Width
      FontHeight = TextSize.Height

      ' Compute rectangle coordinates
      VX = m_Parent.Rectangle.Left - (m_TickSize + m_Parent.Border + FontWidth + m_Parent.Border)
      VY = Y - 0.5# * FontHeight - m_Parent.Border
      VW = m_Parent.Border + FontWidth + m_Parent.Border
      VH = m_Parent.Border + FontHeight + m_Parent.Border

      ' Draw rectangle
      Graphics.FillRectangle(m_Parent.BackBrush, VX, VY, VW, VH)
      Graphics.DrawRectangle(m_Parent.ForePen, VX, VY, VW, VH)

      ' Draw value
      Graphics.DrawString(Text, m_Parent.Font, m_Parent.FontBrush, m_Parent.Rectangle.Left - (m_TickSize + m_Parent.Border + 0.5# * FontWidth), Y, StringFormat)
    End If
    If m_Style = Axis.Styles.Right Or m_Style = Axis.Styles.Both Then
      ' Compute Y
      Y = m_Parent.Rectangle.Bottom - m_Parent.Rectangle.Height * ConvertYValue(m_DataRight)

      ' Draw line
      Graphics.DrawLine(m_Parent.ForePen, m_Parent.Rectangle.Right, Y, m_Parent.Rectangle.Right + m_TickSize, Y)

      ' Get text attributes
      Text = FormatValue(m_DataRight)
      TextSize = Graphics.MeasureString(Text, m_Parent.Font)
      FontWidth = TextSize.Width
      FontHeight = TextSize.Height

      ' Compute rectangle coordinates
      VX = m_Parent.Rectangle.Right + m_TickSize
      VY = Y - 0.5# * FontHeight - m_Parent.Border
      VW = m_Parent.Border + FontWidth + m_Parent.Border
      VH = m_Parent.Border + FontHeight + m_Parent.Border

      ' Draw rectangle
      Graphics.FillRectangle(m_Parent.BackBrush, VX, VY, VW, VH)
      Graphics.DrawRectangle(m_Parent.ForePen, VX, VY, VW, VH)

      ' Draw value
      Graphics.DrawString(Text, m_Parent.Font, m_Parent.FontBrush, m_Parent.Rectangle.Right + (m_TickSize + m_Parent.Border + 0.5# * FontWidth), Y, StringFormat)
    End If
  End Sub

  ''' <summary>
  ''' Records are laid out from the right edge leftwards, one RecordSize wide each, with record 0
  ''' rightmost. Each is marked at its left edge by a labelled major line, a full tick or a half
  ''' tick, depending on which spacing in Ticks its index is a multiple of.
  ''' </summary>
  Private Sub DrawXAxis(ByRef Graphics As System.Drawing.Graphics)
    Dim Date1, Date2 As System.DateTime
    Dim Index As Integer
    Dim Text1, Text2 As String
    Dim Brush As System.Drawing.Drawing2D.HatchBrush
    Dim Pen As System.Drawing.Pen
    Dim StringFormat As System.Drawing.StringFormat
    Dim Ticks() As Integer
    Dim X1, X2, X, FontHeight As Single

    ' Compute label font height
    FontHeight = Graphics.MeasureString("A", m_Parent.Font).Height

    ' Create string format
    StringFormat = New System.Drawing.StringFormat
    StringFormat.Alignment = System.Drawing.StringAlignment.Center
    StringFormat.LineAlignment = System.Drawing.StringAlignment.Center

    ' Create pen
    Brush = New System.Drawing.Drawing2D.HatchBrush(System.Drawing.Drawing2D.HatchStyle.DarkHorizontal, System.Drawing.Color.Transparent, m_Parent.ForeColor)
    Pen = New System.Drawing.Pen(Brush)

    ' Create ticks
    ReDim Ticks(2)
    ' Ticks holds the record spacing for labelled lines, for full ticks and for half ticks. Thin
    ' bars, for example, get a label every 40 records, a full tick every 10 and a half tick every
    ' 2. The other sizes use a spacing of 1 for half ticks, so every record gets at least a half
    ' tick.
    If m_Parent.BarSize = Chart.BarSizes.Thin Then
      Ticks(0) = 40
      Ticks(1) = 10
      Ticks(2) = 2
    ElseIf m_Parent.BarSize = Chart.BarSizes.Small Then
      Ticks(0) = 20
      Ticks(1) = 5
      Ticks(2) = 1
    ElseIf m_Parent.BarSize = Chart.BarSizes.Normal Then
      Ticks(0) = 20
      Ticks(1) = 5
      Ticks(2) = 1
    ElseIf m_Parent.BarSize = Chart.BarSizes.Large Then
      Ticks(0) = 10
      Ticks(1) = 5
      Ticks(2) = 1
    ElseIf m_Parent.BarSize = Chart.BarSizes.Huge Then
      Ticks(0) = 10
      Ticks(1) = 5
      Ticks(2) = 1
    End If

    ' Draw axis
    For Index = 0 To m_Parent.Data.RecordNumber - 1
      ' Draw line
      With m_Parent.Rectangle
        ' Compute record coordinates
        X1 = .Right - m_Parent.RecordSize * (Index + 1)
        ' For index 2, X1 is three record widths left of the right edge and X2 is two widths left
        ' of it.
        X2 = .Right - m_Parent.RecordSize * (Index + 0)
        X = 0.5 * (X1 + X2)

        ' Get time interval
        GetRecordTimeInterval(Index, Date1, Date2)

        ' Major line
        If Index Mod Ticks(0) = 0 Then
          ' Draw line
          Graphics.DrawLine(m_Parent.ForePen, X1, .Bottom, X1, .Bottom + m_TickSize)

          ' Format time
          Text1 = String.Format("{0:H:mm}", Date1)
          Text2 = String.Format("{0:dd-MMM-yyyy}", Date1)

          ' Draw label
          Graphics.DrawString(Text1, m_Parent.Font, m_Parent.FontBrush, X1, .Bottom + m_TickSize + m_Parent.Border + 0.5! * FontHeight, StringFormat)
          ' The date goes on a second row, one border plus one text height below the time row.
          Graphics.DrawString(Text2, m_Parent.Font, m_Parent.FontBrush, X1, .Bottom + m_TickSize + m_Parent.Border + FontHeight + m_Parent.Border + 0.5! * FontHeight, StringFormat)

          ' Draw grid line
          If m_Grid = Axis.Grids.Vertical Or m_Grid = Axis.Grids.Both Then Graphics.DrawLine(Pen, X1, .Top, X1, .Bottom)
        ElseIf Index Mod Ticks(1) = 0 Then
          ' Major tick
          Graphics.DrawLine(m_Parent.ForePen, X1, .Bottom, X1, .Bottom + m_TickSize)
        ElseIf Index Mod Ticks(2) = 0 Then
          ' Minor tick
          Graphics.DrawLine(m_Parent.ForePen, X1, .Bottom, X1, .Bottom + 0.5! * m_TickSize)
        End If
      End With
    Next Index
  End Sub

  ''' <summary>
  ''' Draws nothing when there are no records or when the rectangle is less than 8 pixels tall or
  ''' wide.
  ''' </summary>
  Friend Sub Draw(ByRef Graphics As System.Drawing.Graphics)
    ' Check if there are records to display
    If m_Parent.Data.Records.Count < 1 Then Exit Sub

    ' Don't draw when the area is too small
    If m_Parent.Rectangle.Bottom < m_Parent.Rectangle.Top + 8 Or m_Parent.Rectangle.Right < m_Parent.Rectangle.Left + 8 Then Exit Sub

    ' Draw overall axis rectangle
    Graphics.DrawRectangle(m_Parent.ForePen, m_Parent.Rectangle.Left, m_Parent.Rectangle.Top, m_Parent.Rectangle.Width, m_Parent.Rectangle.Height)

    ' Draw axis
    DrawYAxis(Graphics)
    ' The X axis is drawn after the Y axis and its boxed data labels.
    DrawXAxis(Graphics)
  End Sub

  ' Properties
  Public Property Style() As Axis.Styles
    Get
      Return m_Style
    End Get
    Set(ByVal Value As Axis.Styles)
      ' Each setter stores the new value and then calls SafeUpdate, inherited from SafeObject.
      m_Style = Value
      SafeUpdate()
    End Set
  End Property

  Public Property Grid() As Axis.Grids
    Get
      Return m_Grid
    End Get
    Set(ByVal Value As Axis.Grids)
      m_Grid = Value
      SafeUpdate()
    End Set
  End Property

  Public Property ShowDataLabels() As Boolean
    Get
      Return m_ShowDataLabels
    End Get
    Set(ByVal Value As Boolean)
      m_ShowDataLabels = Value
      SafeUpdate()
    End Set
  End Property

  ''' <summary>
  ''' Horizontal lines are drawn by DrawYAxis and vertical ones by DrawXAxis. Both is tested as its
  ''' own value, so it is not read as a combination of the two flags.
  ''' </summary>
  Public Enum Grids
    None = 0
    Horizontal = 1
    Vertical = 2
    Both = 3
  End Enum

  ''' <summary>
  ''' Selects which side or sides of the rectangle get Y ticks, labels and boxed data labels. The X
  ''' axis is drawn regardless of this setting.
  ''' </summary>
  Public Enum Styles
    None = 0
    Left = 1
    Right = 2
    Both = 3
  End Enum
End Class
