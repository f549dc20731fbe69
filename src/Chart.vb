' Renders a financial record set onto a GDI+ surface in one of six price styles, with an axis, a
' legend, indicator overlays and a solid, gradient or textured background. Draw runs a fixed
' pipeline: IsValid checks that the parts exist and that records are present, CreatePrepare caches
' pens and brushes, CreateLayout computes the plot rectangle and how many records fit, and
' CreateAxis sets the vertical scale. After that the background, axis, legend, price data and
' indicators are painted in that order. The plot rectangle fields, the record width and
' Data.RecordNumber are shared state written during layout and read by every drawing routine, so
' those routines are only meaningful after a layout pass. Record index 0 is drawn at the right
' edge and higher indices move left; property setters and the four sub-components' Update events
' all end in SafeUpdate.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.ComponentModel
Imports System.Collections
Imports System.Convert
Imports System.drawing
Imports Microsoft.Win32
Imports System.Text
Imports System.Math
Imports System.IO

''' <summary>
''' The <b>Chart</b> class is a charting object designed to display financial data in a graphical format.
''' The chart draws the records of its <b>RecordSet</b> together with an axis, a legend and a set of indicators.
''' </summary>
<EditorBrowsable(EditorBrowsableState.Always)> _
Public NotInheritable Class Chart
    Inherits SafeObject

#Region "Members"

    ' Members: Control basic
    Private m_Locked As Boolean = False     ' If the object is serialized, variable set to true
    ''' <summary>
    ''' Holds the record set, the visible window (Offset and RecordNumber) and the minimal, maximal
    ''' and edge records used for scaling; its Update event is routed to ChartUpdate.
    ''' </summary>
    Private m_Data As Data = Nothing        ' Data component of chart         
    Private m_Legend As Legend = Nothing    ' Legend
    Private m_Axis As Axis = Nothing        ' Axis component of chart
    ''' <summary>
    ''' Iterated by DrawIndicators; entries are painted over the price data in list order.
    ''' </summary>
    Private m_Indicators As IndicatorSet = Nothing  ' Indicator set (data analysis output)

    ' Members: Basic chart functionality
    Private m_RecordsVisible As Boolean = True          ' If the data records are to be shown
    ''' <summary>
    ''' Selects the routine in DrawData and also which price fields CreateAxis uses for the vertical
    ''' range.
    ''' </summary>
    Private m_StyleChart As ChartStyles = ChartStyles.Candlesticks    ' Drawing style for data
    Private m_Smooth As Boolean = False                 ' Draw using antialiasing (smoothing mode)

    ' Members: General layout
    Private m_Border As Single = 1                          ' General chart border in pixels
    ''' <summary>
    ''' Overwritten by CreateLayout from m_BarSize on every draw, so this initial value is only seen
    ''' before the first layout.
    ''' </summary>
    Private m_RecordSize As Single = 5                      ' Width in pixels of a data record
    Private m_BarSize As BarSizes = BarSizes.Small          ' Units of width of a data record

    ' Members: Appearance
    Private m_ColorTrend As Color = Color.FromArgb(16, 16, 64)              ' Trend color (for all trends)
    Private m_ColorTrendInc As Color = Color.FromArgb(64, 255, 64)          ' Positive (increasing) trend
    Private m_ColorTrendDec As Color = Color.FromArgb(255, 64, 64)          ' Negative (decreasing) trend
    ''' <summary>
    ''' Read by CreatePrepare to decide whether m_BackBrush becomes a solid, gradient or texture
    ''' brush.
    ''' </summary>
    Private m_BackStyle As Backgrounds = Backgrounds.GradientDark           ' Background type
    Private m_BackColor As Color = Color.FromArgb(227, 226, 233)            ' Background color
    Private m_ForeColor As Color = Color.Black                              ' Foreground color
    Private m_FontColor As Color = Color.Black                              ' Font color
    ''' <summary>
    ''' Also measured in CreateLayout to size the legend strip at the top and the two text rows at
    ''' the bottom.
    ''' </summary>
    Private m_Font As New Font("Small Fonts", 7)                            ' Font

    ' Members: Drawing only
    Friend ReadOnly Property ForePen() As Pen
        Get
            Return m_ForePen
        End Get
    End Property
    ''' <summary>
    ''' This pen and the brushes below stay Nothing until CreatePrepare runs and are rebuilt on
    ''' every Draw, so other components can rely on them only during a draw.
    ''' </summary>
    Private m_ForePen As Pen                        ' Foreground pen
    Friend ReadOnly Property BackPen() As Pen
        Get
            Return m_BackPen
        End Get
    End Property
    Private m_BackPen As Pen                        ' Background pen
    Friend ReadOnly Property ForeBrush() As Brush
        Get
            Return m_ForeBrush
        End Get
    End Property
    Private m_ForeBrush As Brush                    ' Foreground brush
    Friend ReadOnly Property BackBrush() As Brush
        Get
            Return m_BackBrush
        End Get
    End Property
    Private m_BackBrush As Brush                    ' Background brush
    Friend ReadOnly Property FontBrush() As Brush
        Get
            Return m_FontBrush
        End Get
    End Property
    Private m_FontBrush As Brush                    ' Font brush
    Friend ReadOnly Property Font() As Font
        Get
            Return m_Font
        End Get
    End Property
    ''' <summary>
    ''' Per-pixel brightness offsets, filled with random values in the constructor and added to each
    ''' color channel when a texture background is built.
    ''' </summary>
    Private m_TextureLightPixels(63, 63) As Double      ' Light texture used for background
    Private m_TextureDarkPixels(63, 63) As Double       ' Dark texture used for background
    ''' <summary>
    ''' Plot rectangle set by CreateLayout; every data and indicator coordinate is computed from
    ''' these four values.
    ''' </summary>
    Private m_RectLeft, m_RectTop As Single         ' Coordinates of top left corner of drawing surface
    Private m_RectRight, m_RectBottom As Single     ' Coordinate of bottom right corner of drawing surface
    Friend ReadOnly Property Border() As Single
        Get
            Return m_Border
        End Get
    End Property
    Friend ReadOnly Property RecordSize() As Single
        Get
            Return m_RecordSize
        End Get
    End Property
    ''' <summary>
    ''' Decides whether Draw paints the centered notice; changed only by Register.
    ''' </summary>
    Private m_Registered As Boolean = False        ' User activated indication
    Private m_Registrator As New LRegistrator      ' Registrator for user activation

#End Region

#Region "Initialisation and Setup"

    ''' <summary>
    ''' Clamps a channel value to 0..255 before conversion, because texture offsets can push a
    ''' channel out of byte range; for example 250 + 20 gives 255 and 10 - 30 gives 0, while
    ''' in-range values are rounded by Convert.ToByte.
    ''' </summary>
    Friend Function ToByte(ByVal Value As Double) As Byte
        If (Value < 0) Then Return 0
        If (Value > 255) Then Return 255
        Return System.Convert.ToByte(Value)
    End Function

    ''' <summary>
    ''' Precondition for Draw and the save methods: data, legend and axis exist and there is at
    ''' least one record, so range and axis code always have data to work on. The record-set check
    ''' sits on its own line so it is reached only once m_Data is known to be set.
    ''' </summary>
    Friend Function IsValid() As Boolean
        If m_Data Is Nothing Or m_Legend Is Nothing Or m_Axis Is Nothing Then Return False
        If m_Data.Records Is Nothing Then Return False
        Return (m_Data.Records.Count > 0)
    End Function


    ''' <summary>
    ''' Plot area as a rectangle; all zeros until the first CreateLayout.
    ''' </summary>
    Friend ReadOnly Property Rectangle() As RectangleF
        Get
            Return New RectangleF(m_RectLeft, m_RectTop, m_RectRight - m_RectLeft, m_RectBottom - m_RectTop)
        End Get
    End Property

    ''' <summary>
    ''' Builds the pens and brushes for one draw from the current colors, so a color change takes
    ''' effect on the next draw without extra bookkeeping. Gradients run vertically from the top to
    ''' the bottom of the given rectangle, and the texture styles bake an offset table into a 64 by
    ''' 64 bitmap that the texture brush tiles. It always returns True.
    ''' </summary>
    Friend Function CreatePrepare(ByRef Graphics As Graphics, ByVal Rectangle As RectangleF) As Boolean
        Dim PixelR, PixelG, PixelB As Byte
        Dim ColorBright, ColorDark As Color

        ' Create (cache) resources needed
        ' Pens: ForePen, BackPen
        m_ForePen = New Pen(m_ForeColor)
        m_ForeBrush = New SolidBrush(m_ForeColor)
        m_FontBrush = New SolidBrush(m_FontColor)
        m_BackPen = New Pen(m_BackColor)

        ' Brushes: BackBrush
        If m_BackStyle = Backgrounds.Solid Then
            ' Background: Solid
            m_BackBrush = New SolidBrush(m_BackColor)
        Else

            ' ControlPaint.Light and Dark derive the second gradient stop from the background
            ' color itself, so the gradient stays within its hue.
            If m_BackStyle = Backgrounds.GradientLight Then
                ' Background: Gradient
                ColorBright = System.Windows.Forms.ControlPaint.Light(m_BackColor)
                m_BackBrush = New LinearGradientBrush(New PointF(Rectangle.Left, Rectangle.Top), New PointF(Rectangle.Left, Rectangle.Bottom), m_BackColor, ColorBright)
            ElseIf m_BackStyle = Backgrounds.GradientDark Then
                ' Background: Gradient
                ColorDark = System.Windows.Forms.ControlPaint.Dark(m_BackColor)
                m_BackBrush = New LinearGradientBrush(New PointF(Rectangle.Left, Rectangle.Top), New PointF(Rectangle.Left, Rectangle.Bottom), m_BackColor, ColorDark)
            ElseIf m_BackStyle = Backgrounds.TextureLight Then
                ' Background: Texture
                Dim Image As New Bitmap(m_TextureLightPixels.GetLength(0), m_TextureLightPixels.GetLength(1))
                Dim X, Y As Integer
                ' All three channels get the same offset, so pixels vary in brightness but keep
                ' the background's hue; ToByte keeps each sum within a byte.
                For Y = 0 To Image.Height - 1
                    For X = 0 To Image.Width - 1
                        PixelR = ToByte(m_BackColor.R + m_TextureLightPixels(X, Y))
                        PixelG = ToByte(m_BackColor.G + m_TextureLightPixels(X, Y))
                        PixelB = ToByte(m_BackColor.B + m_TextureLightPixels(X, Y))
                        Image.SetPixel(X, Y, Color.FromArgb(PixelR, PixelG, PixelB))
                    Next X
                Next Y
                ' The texture brush repeats this 64-pixel tile across the whole filled area.
                m_BackBrush = New TextureBrush(Image)
            ElseIf m_BackStyle = Backgrounds.TextureDark Then
                ' Background: Texture
                Dim Image As New Bitmap(m_TextureDarkPixels.GetLength(0), m_TextureDarkPixels.GetLength(1))
                Dim X, Y As Integer
                ' Same as the light case but with the wider offset table, giving a coarser grain.
                For Y = 0 To Image.Height - 1
                    For X = 0 To Image.Width - 1
                        PixelR = ToByte(m_BackColor.R + m_TextureDarkPixels(X, Y))
                        PixelG = ToByte(m_BackColor.G + m_TextureDarkPixels(X, Y))
                        PixelB = ToByte(m_BackColor.B + m_TextureDarkPixels(X, Y))
                        Image.SetPixel(X, Y, Color.FromArgb(PixelR, PixelG, PixelB))
                    Next X
                Next Y
                m_BackBrush = New TextureBrush(Image)
            End If

        End If

        Return True

    End Function

#End Region

#Region "Setup"

    ''' <summary>
    ''' Reserves margins for the legend at the top, two text rows at the bottom and 45 pixels per
    ''' axis side, then sets the record width and how many records fit. Example: a 600 by 400
    ''' rectangle, border 1, text height 12, legend visible and a right axis give top 14, bottom
    ''' 368, left 1 and right 554; with Small bars of 4 pixels, Floor(553 / 4) = 138 records. It
    ''' returns False when the plot would be under 8 pixels in either direction, and Draw then
    ''' stops.
    ''' </summary>
    Friend Function CreateLayout(ByRef Graphics As Graphics, ByRef Rectangle As RectangleF)
        ' This function defines the rectangle for the axis
        ' It also recomputes the number of records to display
        ' based on available space for record display surface

        Dim DrawHeightText, HeightBottom, DrawWidthAxis As Single


        ' Determine the size of the fonts being used
        DrawHeightText = Graphics.MeasureString("W", m_Font).Height

        ' Determine the sizes of the topmost and bottommost areas
        HeightBottom = IIf(m_Legend.IsVisible, m_Border + DrawHeightText + m_Border, m_Border)
        DrawWidthAxis = 45
        ' From here the variable holds the bottom margin: 5 pixels plus two text rows with
        ' borders, for example 5 + 1 + 12 + 1 + 12 + 1 = 32 with 12-pixel text.
        DrawHeightText = 5 + m_Border + DrawHeightText + m_Border + DrawHeightText + m_Border

        ' Define the display surface
        m_RectLeft = Rectangle.Left + m_Border
        ' The strip height computed above is reserved at the top: border, one text row and border
        ' when the legend is shown, otherwise the border only.
        m_RectTop = Rectangle.Top + HeightBottom
        m_RectRight = Rectangle.Right - m_Border
        m_RectBottom = Rectangle.Bottom - DrawHeightText

        ' Shink to account for Axis
        If Axis.Style = Axis.Styles.Left Or Axis.Style = Axis.Styles.Both Then m_RectLeft += DrawWidthAxis
        ' Each axis side takes 45 pixels, so with Both the plot narrows by 90.
        If Axis.Style = Axis.Styles.Right Or Axis.Style = Axis.Styles.Both Then m_RectRight -= DrawWidthAxis

        ' Make sure that the display surface is large enough
        If (m_RectBottom < m_RectTop + 8) Or (m_RectRight < m_RectLeft + 8) Then Return False

        ' Get record width according to mode
        If m_BarSize = BarSizes.Thin Then m_RecordSize = 2
        ' Together with the Thin line above, maps the bar size to 2, 4, 6, 8 or 10 pixels; a value
        ' outside the enum leaves the previous width in place.
        If m_BarSize = BarSizes.Small Then m_RecordSize = 4
        If m_BarSize = BarSizes.Normal Then m_RecordSize = 6
        If m_BarSize = BarSizes.Large Then m_RecordSize = 8
        If m_BarSize = BarSizes.Huge Then m_RecordSize = 10

        ' Determine how many records can be displayed
        Data.RecordNumber = Floor((m_RectRight - m_RectLeft) / m_RecordSize)
        ' The record count is capped to the records left after the offset. With 50 records and
        ' Offset 0, at most 50 slots are drawn, even if the width allows 100.
        Data.RecordNumber = Min(Records.Count - Data.Offset, Data.RecordNumber)

        Return True

    End Function

    ''' <summary>
    ''' Recomputes the data ranges, then gives the axis a minimum, a maximum and two edge values
    ''' chosen by chart style. Close-only styles use the close prices of the extreme records; Bars
    ''' and Candlesticks take the lowest and highest of all four prices of those records, so a
    ''' minimal record with open 10, close 11, high 12 and low 9 yields 9. It always returns True.
    ''' </summary>
    Friend Function CreateAxis() As Boolean

        ' Get the ranges in data display
        Data.ComputeRanges()

        ' Create the axis according to current settings
        If ChartStyle = ChartStyles.Line Or ChartStyle = ChartStyles.Points Or ChartStyle = ChartStyles.Mountains Then
            ' Maximum and minimum determined by close price over data
            m_Axis.Create(Data.RecordMinimal.Close, Data.RecordMaximal.Close, Data.RecordLeft.Close, Data.RecordRight.Close)
        ElseIf ChartStyle = ChartStyles.Bars Or ChartStyle = ChartStyles.Candlesticks Then
            ' Maximum and minimum determine by highest, lowest, open and close prices over data
            Dim Minimal, Maximal As Double
            Minimal = Min(Min(Data.RecordMinimal.Open, Data.RecordMinimal.Close), Min(Data.RecordMinimal.High, Data.RecordMinimal.Low))
            Maximal = Max(Max(Data.RecordMaximal.Open, Data.RecordMaximal.Close), Max(Data.RecordMaximal.High, Data.RecordMaximal.Low))
            m_Axis.Create(Minimal, Maximal, Data.RecordLeft.Close, Data.RecordRight.Open)
        ElseIf ChartStyle = ChartStyles.Range Then
            ' Maximum and minimum determined by highest and lowest prices over data
            Dim Minimal, Maximal As Double
            Minimal = Min(Data.RecordMinimal.High, Data.RecordMinimal.Low)
            Maximal = Max(Data.RecordMaximal.High, Data.RecordMaximal.Low)
            ' Edge values are the midpoint of each edge record's low and high; for low 9 and high
            ' 13 that is 11.
            m_Axis.Create(Minimal, Maximal, 0.5 * (Data.RecordLeft.Low + Data.RecordLeft.High), 0.5 * (Data.RecordRight.Low + Data.RecordRight.High))
        End If

        Return True

    End Function

#End Region

#Region "Draw"

    ''' <summary>
    ''' Paints the whole chart into the given rectangle. The caller's smoothing mode and text hint
    ''' are saved first and restored at the end. The preparation steps must run in this order:
    ''' brushes before layout, layout before the axis since it sets RecordNumber, and the axis
    ''' before any routine that calls ConvertYValue.
    ''' </summary>
    Friend Sub Draw(ByRef Graphics As Graphics, ByVal Rectangle As RectangleF)
        Dim CachedSmoothingMode As Object = Graphics.SmoothingMode
        Dim CachedTextRenderingHint As Object = Graphics.TextRenderingHint

        ' Prepare canvas options
        Graphics.SmoothingMode = IIf(m_Smooth, SmoothingMode.AntiAlias, SmoothingMode.HighSpeed)
        ' Smoothing switches both shapes and text to antialiased output; otherwise the faster
        ' aliased modes are used.
        Graphics.TextRenderingHint = IIf(m_Smooth, Drawing.Text.TextRenderingHint.AntiAliasGridFit, Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit)

        ' Prepare what is needed for drawing
        If Not IsValid() Then Exit Sub
        If Not CreatePrepare(Graphics, Rectangle) Then Exit Sub
        If Not CreateLayout(Graphics, Rectangle) Then Exit Sub
        If Not CreateAxis() Then Exit Sub

        ' Draw background
        Graphics.FillRectangle(m_BackBrush, Rectangle.Left, Rectangle.Top, Rectangle.Width, Rectangle.Height)

        ' Draw the registration notice if necessary
        If m_Registered = False Then
            Dim Text As String = "Register the control at http://www.vendor.example", Format As StringFormat
            Dim Font As Font, Brush As Brush, RectText As RectangleF
            Dim Dimensions As SizeF
            Format = New StringFormat : Format.Alignment = StringAlignment.Center : Format.LineAlignment = StringAlignment.Center
            Font = New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point)
            ' The notice color is the RGB inverse of the background so it contrasts with it; for
            ' the default background (227, 226, 233) it is (28, 29, 22).
            Brush = New SolidBrush(Color.FromArgb(255 - BackColor.R, 255 - BackColor.G, 255 - BackColor.B))
            Dimensions = Graphics.MeasureString(Text, Font)
            ' The text box is centered in the rectangle with 2 pixels of padding on each side, and
            ' the centered StringFormat then centers the string within that box.
            RectText = New RectangleF(Rectangle.Left + 0.5 * Rectangle.Width - 0.5 * Dimensions.Width - 2, Rectangle.Top + 0.5 * Rectangle.Height - 0.5 * Dimensions.Height - 2, Dimensions.Width + 4, Dimensions.Height + 4)
            Graphics.DrawString(Text, Font, Brush, RectText, Format)
        End If

        ' Draw components
        m_Axis.Draw(Graphics)
        m_Legend.Draw(Graphics)
        ' Price data and then indicators are painted last, so they sit above whatever the axis and
        ' legend drew, with indicators topmost.
        DrawData(Graphics)
        DrawIndicators(Graphics)

        ' Restore original state
        Graphics.SmoothingMode = CachedSmoothingMode
        Graphics.TextRenderingHint = CachedTextRenderingHint

    End Sub

#End Region

#Region "Internal drawing individual indicator"

    ''' <summary>
    ''' Computes a weighted average for each visible slot over Indicator.Period records read
    ''' directly from Data.Records, then draws the values as polylines clipped to the plot area.
    ''' Weights are 1 for None, Period - Count for Linear and Exp(-Count) for Exponential, and the
    ''' weighted sum is divided by the total weight. Example: Linear with Period 3 and closes 10, 11
    ''' and 12 gives weights 3, 2 and 1, and (30 + 22 + 12) / 6 ≈ 10.67.
    ''' </summary>
    Friend Sub DrawIndicatorAverage(ByRef Indicator As Indicator.Average, ByRef Graphics As Graphics)
        Dim Index, Count As Integer
        Dim RecordMark As Integer
        Dim Values(Data.RecordNumber - 1) As Double
        Dim Start As Boolean
        Dim SumType, SumBase, SumWeight As Double
        ' Fist get the values
        For Index = 0 To Data.RecordNumber - 1
            ' Get the value
            Start = True
            SumType = 0
            SumWeight = 1
            SumBase = 0
            For Count = 0 To Indicator.Period - 1
                ' Index into the full record list rather than the visible window, offset by one
                ' record and by the indicator's own offset; a mark below 0 or past the last record
                ' flags the whole slot as missing.
                RecordMark = Data.Offset + Index + 1 + Count + Indicator.Offset
                If RecordMark < 0 Or RecordMark > Data.Records.Count - 1 Then
                    Start = False
                    Exit For
                End If
                If Indicator.WeightType = BririLor.Indicator.Average.WeightTypes.None Then
                    SumWeight = 1
                ElseIf Indicator.WeightType = BririLor.Indicator.Average.WeightTypes.Linear Then
                    SumWeight = Indicator.Period - Count
                ElseIf Indicator.WeightType = BririLor.Indicator.Average.WeightTypes.Exponential Then
                    ' The nearest record has weight 1 and each further one is e times smaller, so
                    ' the total weight never drops below 1.
                    SumWeight = Exp(-Count)
                End If
                SumBase += SumWeight
                If Indicator.DataType = BririLor.Indicator.Average.DataTypes.Open Then
                    SumType += SumWeight * Data.Records.Item(RecordMark).Open
                ElseIf Indicator.DataType = BririLor.Indicator.Average.DataTypes.High Then
                    SumType += SumWeight * Data.Records.Item(RecordMark).High
                ElseIf Indicator.DataType = BririLor.Indicator.Average.DataTypes.Low Then
                    SumType += SumWeight * Data.Records.Item(RecordMark).Low
                ElseIf Indicator.DataType = BririLor.Indicator.Average.DataTypes.Close Then
                    SumType += SumWeight * Data.Records.Item(RecordMark).Close
                ElseIf Indicator.DataType = BririLor.Indicator.Average.DataTypes.AverageOpenClose Then
                    SumType += SumWeight * 0.5 * (Data.Records.Item(RecordMark).Open + Data.Records.Item(RecordMark).Close)
                ElseIf Indicator.DataType = BririLor.Indicator.Average.DataTypes.AverageHighLow Then
                    SumType += SumWeight * 0.5 * (Data.Records.Item(RecordMark).High + Data.Records.Item(RecordMark).Low)
                End If
            Next Count
            ' Math.Max guards a Period of 0, where no weight is added: the slot then gets 0
            ' instead of a division by zero. Missing slots get -1.
            If Start Then Values(Index) = SumType / Math.Max(1, SumBase) Else Values(Index) = -1
        Next Index
        ' Draw the set of values, by lines
        Dim Stack As New ArrayList, Point As PointF, Points() As PointF
        ' Pen width comes from Indicator.Size and the style picks the dash pattern; an unlisted
        ' style keeps the pen's default solid pattern.
        Dim Pen As New Pen(Indicator.Color, Indicator.Size)
        If Indicator.Style = BririLor.Indicator.Average.Styles.Solid Then Pen.DashStyle = DashStyle.Solid
        If Indicator.Style = BririLor.Indicator.Average.Styles.Dash Then Pen.DashStyle = DashStyle.Dash
        If Indicator.Style = BririLor.Indicator.Average.Styles.Dot Then Pen.DashStyle = DashStyle.Dot
        If Indicator.Style = BririLor.Indicator.Average.Styles.DashDot Then Pen.DashStyle = DashStyle.DashDot
        If Indicator.Style = BririLor.Indicator.Average.Styles.DashDotDot Then Pen.DashStyle = DashStyle.DashDotDot
        ' Clipping keeps the curve inside the plot so it cannot cover the axis or legend margins.
        Graphics.SetClip(New RectangleF(m_RectLeft, m_RectTop, m_RectRight - m_RectLeft, m_RectBottom - m_RectTop))
        For Index = 0 To Data.RecordNumber - 1
            ' Any value below zero splits the curve: the points collected so far are drawn as one
            ' polyline and a new run starts, leaving gaps blank instead of bridging them.
            If Values(Index) >= 0 Then
                ' Add to current list
                Point = New PointF(m_RectRight - (m_RecordSize * (Index + 0.5)), m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(Values(Index))))
                Stack.Add(Point)
            Else
                ' DrawLines needs at least two points, so a run of one point is dropped.
                If Stack.Count > 1 Then
                    ReDim Points(Stack.Count - 1)
                    Stack.CopyTo(Points)
                    Graphics.DrawLines(Pen, Points)
                End If
                Stack.Clear()
            End If
        Next Index
        ' Flushes the final run, which has no following gap to trigger it.
        If Stack.Count > 1 Then
            ReDim Points(Stack.Count - 1)
            Stack.CopyTo(Points)
            Graphics.DrawLines(Pen, Points)
        End If

        ' Clears the clip completely, including any clip region the caller had set.
        Graphics.ResetClip()
    End Sub

    ''' <summary>
    ''' Plots one price field, or the mean of open and close or of high and low, for each visible
    ''' record via Data.Item as a single clipped polyline, using the same x and y mapping as the
    ''' price data.
    ''' </summary>
    Friend Sub DrawIndicatorLine(ByRef Indicator As Indicator.Line, ByRef Graphics As Graphics)
        Dim Index As Integer
        ' At least one element is allocated, so zero visible records still yields a valid array;
        ' the length test below then skips drawing.
        Dim Points(System.Math.Max(0, Data.RecordNumber - 1)) As PointF
        Dim Value As Double
        Dim Pen As New Pen(Indicator.Color, Indicator.Size)
        If Indicator.Style = BririLor.Indicator.Line.Styles.Solid Then Pen.DashStyle = DashStyle.Solid
        If Indicator.Style = BririLor.Indicator.Line.Styles.Dash Then Pen.DashStyle = DashStyle.Dash
        If Indicator.Style = BririLor.Indicator.Line.Styles.Dot Then Pen.DashStyle = DashStyle.Dot
        If Indicator.Style = BririLor.Indicator.Line.Styles.DashDot Then Pen.DashStyle = DashStyle.DashDot
        If Indicator.Style = BririLor.Indicator.Line.Styles.DashDotDot Then Pen.DashStyle = DashStyle.DashDotDot

        Graphics.SetClip(New RectangleF(m_RectLeft, m_RectTop, m_RectRight - m_RectLeft, m_RectBottom - m_RectTop))

        For Index = 0 To Data.RecordNumber - 1
            If Indicator.DataType = BririLor.Indicator.Line.DataTypes.Open Then
                Value = Data.Item(Index).Open
            ElseIf Indicator.DataType = BririLor.Indicator.Line.DataTypes.High Then
                Value = Data.Item(Index).High
            ElseIf Indicator.DataType = BririLor.Indicator.Line.DataTypes.Low Then
                Value = Data.Item(Index).Low
            ElseIf Indicator.DataType = BririLor.Indicator.Line.DataTypes.Close Then
                Value = Data.Item(Index).Close
            ElseIf Indicator.DataType = BririLor.Indicator.Line.DataTypes.AverageOpenClose Then
                Value = 0.5 * (Data.Item(Index).Open + Data.Item(Index).Close)
            ElseIf Indicator.DataType = BririLor.Indicator.Line.DataTypes.AverageHighLow Then
                Value = 0.5 * (Data.Item(Index).High + Data.Item(Index).Low)
            End If
            Points(Index) = New PointF(m_RectRight - (m_RecordSize * (Index + 0.5)), m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(Value)))
        Next Index

        ' DrawLines needs two points, so with a single visible record nothing is drawn.
        If Points.Length > 1 Then
            Graphics.DrawLines(Pen, Points)
        End If

        Graphics.ResetClip()
    End Sub

    ''' <summary>
    ''' Draws volume in the lower part of the plot, scaled so the lowest visible volume sits on the
    ''' bottom and the highest reaches Indicator.Height percent of the plot height. The two curve
    ''' styles join adjacent record centers, optionally filling down to the bottom. The column
    ''' styles draw one bar or line per record, and ColumnsColored blends from the dark to the light
    ''' shade of the indicator color by the same ratio. Nothing is drawn when the spread is under 1,
    ''' the maximum is under 1 or the minimum is negative, which also prevents dividing by a zero
    ''' spread.
    ''' </summary>
    Friend Sub DrawIndicatorVolume(ByRef Indicator As Indicator.Volume, ByRef Graphics As Graphics)
        Dim Index As Integer
        Dim Ratio As Double
        Dim Volume As Double
        Dim X1, Y1, X2 As Single
        Dim Color As Color
        Dim Pen, Line, LineDark, LineLight As Pen
        Dim Brush As Brush
        Dim ColorR, ColorG, ColorB, StepR, StepG, StepB As Integer

        ' Check that the volume data is valid
        If System.Math.Abs(Data.RecordMaximal.Volume - Data.RecordMinimal.Volume) < 1 Then Exit Sub
        If Data.RecordMaximal.Volume < 1 Then Exit Sub
        If Data.RecordMinimal.Volume < 0 Then Exit Sub

        ' Draw volume
        If Indicator.Style = BririLor.Indicator.Volume.Styles.CurveSimple Or Indicator.Style = BririLor.Indicator.Volume.Styles.CurveSolid Then

            Dim ValuesX(1) As Double, ValuesY(1) As Single
            Dim PolygonPoints(3) As PointF
            ' The fill uses the lighter shade at half the indicator's alpha, so the price data
            ' stays visible beneath the filled area.
            Color = Color.FromArgb(Indicator.Color.A / 2, ControlPaint.Light(Indicator.Color))
            Pen = New Pen(Indicator.Color)
            Brush = New SolidBrush(Color)
            For Index = 1 To Data.RecordNumber - 1
                X1 = m_RectRight - (m_RecordSize * (Index - 0.5))
                X2 = m_RectRight - (m_RecordSize * (Index + 0.5))
                ValuesX(0) = Data.Item(Index - 1).Volume
                ValuesX(1) = Data.Item(Index - 0).Volume
                ' Example: Height 30, plot height 200 and a volume halfway between minimum and
                ' maximum put the point 0.3 * 200 * 0.5 = 30 pixels above the bottom.
                ValuesY(0) = m_RectBottom - (Indicator.Height / 100) * (m_RectBottom - m_RectTop) * (ValuesX(0) - Data.RecordMinimal.Volume) / (Data.RecordMaximal.Volume - Data.RecordMinimal.Volume)
                ValuesY(1) = m_RectBottom - (Indicator.Height / 100) * (m_RectBottom - m_RectTop) * (ValuesX(1) - Data.RecordMinimal.Volume) / (Data.RecordMaximal.Volume - Data.RecordMinimal.Volume)
                PolygonPoints(0).X = X1 : PolygonPoints(0).Y = ValuesY(0)
                PolygonPoints(1).X = X2 : PolygonPoints(1).Y = ValuesY(1)
                ' The polygon closes one pixel above the plot bottom, so the fill is a strip from
                ' the curve segment down to the baseline.
                PolygonPoints(2).X = X2 : PolygonPoints(2).Y = m_RectBottom - 1
                PolygonPoints(3).X = X1 : PolygonPoints(3).Y = m_RectBottom - 1
                If Indicator.Style = BririLor.Indicator.Volume.Styles.CurveSolid Then Graphics.FillPolygon(Brush, PolygonPoints)
                Graphics.DrawLine(Pen, X1, ValuesY(0), X2, ValuesY(1))
            Next
            ' The curve styles are complete at this point, so the column code below is skipped.
            Exit Sub

        Else

            ' Prepare
            Line = New Pen(Indicator.Color)
            LineDark = New Pen(ControlPaint.Dark(Indicator.Color))
            LineLight = New Pen(ControlPaint.Light(Indicator.Color))
            Brush = New SolidBrush(Indicator.Color)

            ' Compute steps for gradient
            ColorR = ControlPaint.Dark(Indicator.Color).R
            ColorG = ControlPaint.Dark(Indicator.Color).G
            ColorB = ControlPaint.Dark(Indicator.Color).B
            StepR = ControlPaint.Light(Indicator.Color).R - ColorR
            StepG = ControlPaint.Light(Indicator.Color).G - ColorG
            StepB = ControlPaint.Light(Indicator.Color).B - ColorB

            ' Draw: Every record
            For Index = 0 To Data.RecordNumber - 1

                ' A column covers the whole record slot: X1 is its left edge and X2 its right
                ' edge.
                X1 = m_RectRight - (m_RecordSize * (Index + 1))
                X2 = m_RectRight - (m_RecordSize * (Index + 0))

                ' Value of volume at record
                Volume = Data.Item(Index).Volume

                ' Ratio size of volume (and drawing color) with respect to bottom
                Ratio = (Volume - Data.RecordMinimal.Volume) / (Data.RecordMaximal.Volume - Data.RecordMinimal.Volume)

                ' Vertical location of top of volume
                Y1 = m_RectBottom - ((m_RectBottom - m_RectTop) * Ratio * Indicator.Height / 100)

                ' Draw column
                If m_BarSize = BarSizes.Thin Then
                    ' 1-pixel size records
                    If Indicator.Style = BririLor.Indicator.Volume.Styles.ColumnsColored Then
                        ' Columns: Colored
                        Pen = New Pen(Color.FromArgb(Indicator.Color.A, CInt(ColorR + StepR * Ratio), CInt(ColorG + StepG * Ratio), CInt(ColorB + StepB * Ratio)))
                        ' A 2-pixel slot leaves no room for a filled bar with insets, so the
                        ' colored style draws a centered line in the blended color instead.
                        Graphics.DrawLine(Pen, 0.5F * (X1 + X2), Y1, 0.5F * (X1 + X2), m_RectBottom - 1)
                    ElseIf Indicator.Style = BririLor.Indicator.Volume.Styles.ColumnsWide Then
                        ' Columns: Dark
                        Graphics.FillRectangle(Brush, X1, Y1, X2 - X1, m_RectBottom - Y1 - 1)
                        Graphics.DrawLine(Line, 0.5F * (X1 + X2), Y1, 0.5F * (X1 + X2), m_RectBottom - 1)
                    ElseIf Indicator.Style = BririLor.Indicator.Volume.Styles.ColumnsThin Then
                        ' Columns: Dark
                        Graphics.DrawLine(Line, 0.5F * (X1 + X2), Y1, 0.5F * (X1 + X2), m_RectBottom - 1)
                    ElseIf Indicator.Style = BririLor.Indicator.Volume.Styles.Mountains Then
                        ' Mountains: Colored
                        Graphics.DrawLine(Line, 0.5F * (X1 + X2), Y1, 0.5F * (X1 + X2), m_RectBottom - 1)
                    End If
                Else
                    ' Multiple pixel size records
                    If Indicator.Style = BririLor.Indicator.Volume.Styles.ColumnsColored Then
                        ' Columns: Colored
                        Brush = New SolidBrush(Color.FromArgb(Indicator.Color.A, CInt(ColorR + StepR * Ratio), CInt(ColorG + StepG * Ratio), CInt(ColorB + StepB * Ratio)))
                        ' Insets by one pixel on each side so neighbouring columns stay apart;
                        ' with 4-pixel records the bar is 2 pixels wide.
                        Graphics.FillRectangle(Brush, X1 + 1, Y1, X2 - X1 - 2, m_RectBottom - Y1 - 1)
                    ElseIf Indicator.Style = BririLor.Indicator.Volume.Styles.ColumnsWide Then
                        ' Columns: Dark
                        Graphics.FillRectangle(Brush, X1, Y1, X2 - X1, m_RectBottom - Y1 - 1)
                    ElseIf Indicator.Style = BririLor.Indicator.Volume.Styles.ColumnsThin Then
                        ' Columns: Dark
                        Graphics.FillRectangle(Brush, X1 + 1, Y1, X2 - X1 - 2, m_RectBottom - Y1 - 1)
                    ElseIf Indicator.Style = BririLor.Indicator.Volume.Styles.Mountains Then
                        ' Mountains: Colored
                        Graphics.DrawLine(Line, 0.5F * (X1 + X2), Y1, 0.5F * (X1 + X2), m_RectBottom - 1)
                    End If
                End If

            Next Index

        End If

    End Sub

#End Region

#Region "Indicator Drawing"

    ''' <summary>
    ''' Dispatches each indicator by its Name string; names other than Average, Line and Volume are
    ''' skipped. The cast assumes the name matches the runtime type, otherwise CType throws an
    ''' InvalidCastException.
    ''' </summary>
    Friend Sub DrawIndicators(ByRef Graphics As Graphics)
        Dim Index As Integer
        Dim Indicator As Indicator
        For Index = 0 To m_Indicators.Count - 1
            Indicator = m_Indicators.Item(Index)
            If Indicator.Name = "Average" Then DrawIndicatorAverage(CType(Indicator, BririLor.Indicator.Average), Graphics)
            If Indicator.Name = "Line" Then DrawIndicatorLine(CType(Indicator, BririLor.Indicator.Line), Graphics)
            If Indicator.Name = "Volume" Then DrawIndicatorVolume(CType(Indicator, BririLor.Indicator.Volume), Graphics)
        Next Index
    End Sub

#End Region

#Region "Internal data drawing"

    ''' <summary>
    ''' Joins the close prices of neighbouring records with straight segments between their slot
    ''' centers; the segment at Index runs from record Index - 1 to record Index, so a single record
    ''' draws nothing.
    ''' </summary>
    Friend Sub DrawDataCloseCurve(ByRef Graphics As Graphics)
        Dim Index As Integer
        Dim ValueX1, ValueX2 As Double
        Dim X1, X2, Y1, Y2 As Single
        Dim Pen As New Pen(m_ColorTrend)

        For Index = 1 To Data.RecordNumber - 1

            X1 = m_RectRight - (m_RecordSize * (Index - 0.5))
            X2 = m_RectRight - (m_RecordSize * (Index + 0.5))
            ValueX1 = Data.Item(Index - 1).Close
            ValueX2 = Data.Item(Index - 0).Close
            Y1 = m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(ValueX1))
            Y2 = m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(ValueX2))

            Graphics.DrawLine(Pen, X1, Y1, X2, Y2)

        Next Index

    End Sub

    ''' <summary>
    ''' Draws one vertical line per record at its slot center, in the trend color, from one pixel
    ''' above the plot bottom up to the close price.
    ''' </summary>
    Friend Sub DrawDataCloseMountains(ByRef Graphics As Graphics)
        Dim Index As Integer
        Dim ValueX As Double
        Dim X As Single, Y As Single
        Dim BrushInc, BrushDec As SolidBrush
        Dim Pen As New Pen(m_ColorTrend)

        BrushInc = New SolidBrush(m_ColorTrendInc)
        BrushDec = New SolidBrush(m_ColorTrendDec)

        For Index = 0 To Data.RecordNumber - 1
            X = m_RectRight - (m_RecordSize * (Index + 0.5))
            ValueX = Data.Item(Index).Close
            Y = m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(ValueX))
            Graphics.DrawLine(Pen, X, m_RectBottom - 1, X, Y)

        Next Index

    End Sub

    ''' <summary>
    ''' Draws a square marker for record Index - 1 at its close, one record width on a side and
    ''' inset by one pixel when that width exceeds 2. It is filled with the rising color when open
    ''' is at most close, otherwise the falling color. Example: a width of 4 and a close at y 100
    ''' give a 2 by 2 square from y 99 to 101 inside the slot.
    ''' </summary>
    Friend Sub DrawDataClosePoints(ByRef Graphics As Graphics)
        Dim Index As Integer
        Dim SizeBar As Single
        Dim ValuesX(1), ValuesClose(1) As Double, ValuesX1, ValuesX2, ValuesX3, ValueY1, ValueY2 As Single
        Dim BrushInc, BrushDec As SolidBrush
        Dim Pen As New Pen(m_ColorTrend)
        Dim PolygonPoints(3) As PointF

        BrushInc = New SolidBrush(m_ColorTrendInc)
        BrushDec = New SolidBrush(m_ColorTrendDec)

        For Index = 1 To Data.RecordNumber - 1

            ValuesX1 = m_RectRight - (m_RecordSize * (Index - 1))
            ValuesX2 = m_RectRight - (m_RecordSize * (Index - 0))
            ValuesX3 = m_RectRight - (m_RecordSize * (Index + 1))
            ValuesX(0) = Data.Item(Index - 1).Open
            ValuesClose(0) = Data.Item(Index - 1).Close
            ValuesX(1) = Data.Item(Index - 0).Open
            ValuesClose(1) = Data.Item(Index - 0).Close
            ValueY1 = m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(ValuesClose(0)))
            ValueY2 = m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(ValuesClose(1)))

            SizeBar = Math.Abs(ValuesX2 - ValuesX1)
            ' Narrow records get no inset so the marker does not shrink to nothing.
            Dim SizeMarginInc As Single = IIf(SizeBar <= 2, 0, 1)

            PolygonPoints(0).X = ValuesX1 - SizeMarginInc : PolygonPoints(0).Y = ValueY1 - 0.5 * SizeBar + SizeMarginInc
            PolygonPoints(1).X = ValuesX2 + SizeMarginInc : PolygonPoints(1).Y = ValueY1 - 0.5 * SizeBar + SizeMarginInc
            PolygonPoints(2).X = ValuesX2 + SizeMarginInc : PolygonPoints(2).Y = ValueY1 + 0.5 * SizeBar - SizeMarginInc
            PolygonPoints(3).X = ValuesX1 - SizeMarginInc : PolygonPoints(3).Y = ValueY1 + 0.5 * SizeBar - SizeMarginInc

            If ValuesX(0) <= ValuesClose(0) Then Graphics.FillPolygon(BrushInc, PolygonPoints) Else Graphics.FillPolygon(BrushDec, PolygonPoints)
            Graphics.DrawPolygon(Pen, PolygonPoints)

        Next Index

    End Sub

    ''' <summary>
    ''' Draws an open-high-low-close bar per record: a vertical high-low line at the slot center,
    ''' with the open tick reaching left and the close tick reaching right, each stopping one pixel
    ''' short of the slot edge.
    ''' </summary>
    Friend Sub DrawDataBars(ByRef Graphics As Graphics)
        Dim Index As Integer
        Dim Pen As New Pen(m_ColorTrend)
        Dim X1, X2, YClose, YHigh, YLow, YOpen As Single
        Dim ValueOpen, ValueHigh, ValueLow, ValueClose As Double

        For Index = 0 To Data.RecordNumber - 1

            X1 = m_RectRight - (m_RecordSize * (Index + 1))
            X2 = m_RectRight - (m_RecordSize * (Index + 0))
            ValueOpen = Data.Item(Index).Open
            ValueHigh = Data.Item(Index).High
            ValueLow = Data.Item(Index).Low
            ValueClose = Data.Item(Index).Close

            YOpen = m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(ValueOpen))
            YHigh = m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(ValueHigh))
            YLow = m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(ValueLow))
            YClose = m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(ValueClose))

            Graphics.DrawLine(Pen, 0.5F * (X1 + X2), YHigh, 0.5F * (X1 + X2), YLow)
            Graphics.DrawLine(Pen, X1 + 1, YOpen, 0.5F * (X1 + X2), YOpen)
            Graphics.DrawLine(Pen, X2 - 1, YClose, 0.5F * (X1 + X2), YClose)

        Next Index

    End Sub

    ''' <summary>
    ''' Draws a wick from high to low and a body between open and close. A rising record fills the
    ''' body with the rising color and a falling one with the falling color, while equal open and
    ''' close gives a flat line. Thin bars draw only the wick, since a 2-pixel slot leaves no room
    ''' for a body, and the wick is split in two so it never crosses the body.
    ''' </summary>
    Friend Sub DrawDataCandlesticks(ByRef Graphics As Graphics)
        Dim Index As Integer
        Dim BrushInc, BrushDec As SolidBrush
        Dim Pen As New Pen(m_ColorTrend)
        Dim X1, X2, YClose, YHigh, YLow, YOpen As Single
        Dim ValueOpen, ValueHigh, ValueLow, ValueClose As Double

        BrushInc = New SolidBrush(m_ColorTrendInc)
        BrushDec = New SolidBrush(m_ColorTrendDec)

        For Index = 0 To Data.RecordNumber - 1

            X1 = m_RectRight - (m_RecordSize * (Index + 1))
            X2 = m_RectRight - (m_RecordSize * (Index + 0))
            ValueOpen = Data.Item(Index).Open
            ValueHigh = Data.Item(Index).High
            ValueLow = Data.Item(Index).Low
            ValueClose = Data.Item(Index).Close

            YOpen = m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(ValueOpen))
            YHigh = m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(ValueHigh))
            YLow = m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(ValueLow))
            YClose = m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(ValueClose))

            If m_BarSize = BarSizes.Thin Then
                Graphics.DrawLine(Pen, 0.5F * (X1 + X2), YHigh, 0.5F * (X1 + X2), YLow)
            Else

                If ValueOpen < ValueClose Then

                    ' Closing price up, increase
                    Graphics.DrawLine(Pen, 0.5F * (X1 + X2), YHigh, 0.5F * (X1 + X2), YClose)
                    Graphics.DrawLine(Pen, 0.5F * (X1 + X2), YLow, 0.5F * (X1 + X2), YOpen)
                    ' A higher price has a smaller y, so for a rising record YClose is the top of
                    ' the body and YOpen - YClose is its positive height.
                    Graphics.FillRectangle(BrushInc, X1 + 1, YClose, X2 - X1 - 2, YOpen - YClose)
                    Graphics.DrawRectangle(Pen, X1 + 1, YClose, X2 - X1 - 2, YOpen - YClose)

                ElseIf ValueOpen > ValueClose Then

                    ' Closing price down, decrease
                    Graphics.DrawLine(Pen, 0.5F * (X1 + X2), YHigh, 0.5F * (X1 + X2), YOpen)
                    Graphics.DrawLine(Pen, 0.5F * (X1 + X2), YLow, 0.5F * (X1 + X2), YClose)
                    ' For a falling record the open is the top of the body instead.
                    Graphics.FillRectangle(BrushDec, X1 + 1, YOpen, X2 - X1 - 2, YClose - YOpen)
                    Graphics.DrawRectangle(Pen, X1 + 1, YOpen, X2 - X1 - 2, YClose - YOpen)

                Else

                    Graphics.DrawLine(Pen, 0.5F * (X1 + X2), YHigh, 0.5F * (X1 + X2), YOpen)
                    Graphics.DrawLine(Pen, 0.5F * (X1 + X2), YLow, 0.5F * (X1 + X2), YClose)
                    Graphics.DrawLine(Pen, X1 + 1, YOpen, X2 - 1, YOpen)

                End If

            End If

        Next Index

    End Sub

    ''' <summary>
    ''' Fills the band between the highs and lows of each pair of neighbouring records with a
    ''' lighter, half-alpha shade of the trend color and outlines its top and bottom edges, forming
    ''' a continuous high-low channel through the slot centers.
    ''' </summary>
    Friend Sub DrawDataHighLowRange(ByRef Graphics As Graphics)
        Dim Index As Integer
        Dim ValueX1(1), ValueX2(1) As Double
        Dim X1, X2, YHigh(1), YLow(1) As Single
        Dim Pen As Pen
        Dim PolygonPoints(3) As PointF
        Dim Color As Color = Color.FromArgb((m_ColorTrend.A / 2), ControlPaint.Light(m_ColorTrend))
        Pen = New Pen(m_ColorTrend)
        Dim Brush As Brush

        Brush = New SolidBrush(Color)

        For Index = 1 To Data.RecordNumber - 1
            X1 = m_RectRight - (m_RecordSize * (Index - 0.5))
            X2 = m_RectRight - (m_RecordSize * (Index + 0.5))
            ValueX1(0) = Data.Item(Index - 1).High
            ValueX2(0) = Data.Item(Index - 1).Low
            ValueX1(1) = Data.Item(Index - 0).High
            ValueX2(1) = Data.Item(Index - 0).Low
            YHigh(0) = m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(ValueX1(0)))
            YLow(0) = m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(ValueX2(0)))
            YHigh(1) = m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(ValueX1(1)))
            YLow(1) = m_RectBottom - ((m_RectBottom - m_RectTop) * m_Axis.ConvertYValue(ValueX2(1)))

            PolygonPoints(0).X = X1 : PolygonPoints(0).Y = YHigh(0)
            PolygonPoints(1).X = X2 : PolygonPoints(1).Y = YHigh(1)
            PolygonPoints(2).X = X2 : PolygonPoints(2).Y = YLow(1)
            PolygonPoints(3).X = X1 : PolygonPoints(3).Y = YLow(0)

            Graphics.FillPolygon(Brush, PolygonPoints)
            Graphics.DrawLine(Pen, X1, YHigh(0), X2, YHigh(1))
            Graphics.DrawLine(Pen, X1, YLow(0), X2, YLow(1))

        Next Index

    End Sub

    ''' <summary>
    ''' Picks one routine by ChartStyle, and each of the six enum values matches exactly one; when
    ''' records are hidden nothing is drawn here.
    ''' </summary>
    Friend Sub DrawData(ByRef Graphics As Graphics)

        ' Check if the records are to be shown
        If Not RecordsVisible Then Exit Sub

        ' Call the right drawing routine
        If ChartStyle = ChartStyles.Line Then DrawDataCloseCurve(Graphics)
        If ChartStyle = ChartStyles.Mountains Then DrawDataCloseMountains(Graphics)
        If ChartStyle = ChartStyles.Points Then DrawDataClosePoints(Graphics)
        If ChartStyle = ChartStyles.Bars Then DrawDataBars(Graphics)
        If ChartStyle = ChartStyles.Candlesticks Then DrawDataCandlesticks(Graphics)
        If ChartStyle = ChartStyles.Range Then DrawDataHighLowRange(Graphics)

    End Sub
#End Region

#Region "Events and Messages"

    ''' <summary>
    ''' Shared handler for the Update events of Data, IndicatorSet, Axis and Legend wired in the
    ''' constructor, so a change in any part refreshes the chart the same way a property change here
    ''' does.
    ''' </summary>
    Private Sub ChartUpdate(ByRef Sender As Object)
        ' Just pass up the event
        SafeUpdate()
    End Sub

#End Region

#Region "Properties"

    '
    ' Data
    '

    <BrowsableAttribute(False)> _
    Friend ReadOnly Property Data() As Data
        Get
            Return m_Data
        End Get
    End Property

    ''' <summary>
    ''' Exposes the record set held by the Data component; assigning a new set triggers a refresh.
    ''' </summary>
    <BrowsableAttribute(False)> _
    Public Property Records() As RecordSet
        Get
            Return m_Data.Records
        End Get
        Set(ByVal Value As RecordSet)
            m_Data.Records = Value
            SafeUpdate()
        End Set
    End Property

    '
    ' Legend
    '

    <BrowsableAttribute(False)> _
    Public ReadOnly Property Legend() As Legend
        Get
            Return m_Legend
        End Get
    End Property

    '
    ' Axis
    '

    <BrowsableAttribute(False)> _
    Public ReadOnly Property Axis() As Axis
        Get
            Return m_Axis
        End Get
    End Property

    '
    ' Indicators
    '

    <BrowsableAttribute(False)> _
    Public ReadOnly Property Indicators() As IndicatorSet
        Get
            Return m_Indicators
        End Get
    End Property

    '
    ' Ghraphical
    '

    Public Property Smooth() As Boolean
        Get
            Return m_Smooth
        End Get
        Set(ByVal Value As Boolean)
            ' Applied to the Graphics object on each draw and restored afterwards.
            m_Smooth = Value
            SafeUpdate()
        End Set
    End Property

    ''' <summary>
    ''' Shifts the visible window into the record list; CreateLayout caps RecordNumber at
    ''' Records.Count minus this offset.
    ''' </summary>
    Public Property RecordsOffset() As Integer
        Get
            Return m_Data.Offset
        End Get
        Set(ByVal Value As Integer)
            m_Data.Offset = Value
            SafeUpdate()
        End Set
    End Property

    Public Property ChartStyle() As ChartStyles
        Get
            Return m_StyleChart
        End Get
        Set(ByVal Value As ChartStyles)
            m_StyleChart = Value
            SafeUpdate()
        End Set
    End Property

    ''' <summary>
    ''' Takes effect on the next layout, which converts it to a pixel width.
    ''' </summary>
    Public Property BarSize() As BarSizes
        Get
            Return m_BarSize
        End Get
        Set(ByVal Value As BarSizes)
            m_BarSize = Value
            SafeUpdate()
        End Set
    End Property

    ''' <summary>
    ''' Read by CreatePrepare on the next draw to rebuild the background brush.
    ''' </summary>
    Public Property BackStyle() As Backgrounds
        Get
            Return m_BackStyle
        End Get
        Set(ByVal Value As Backgrounds)
            m_BackStyle = Value
            SafeUpdate()
        End Set
    End Property

    Public Property BackColor() As Color
        Get
            Return m_BackColor
        End Get
        Set(ByVal Value As Color)
            m_BackColor = Value
            SafeUpdate()
        End Set
    End Property

    Public Property ForeColor() As Color
        Get
            Return m_ForeColor
        End Get
        Set(ByVal Value As Color)
            m_ForeColor = Value
            SafeUpdate()
        End Set
    End Property

    ''' <summary>
    ''' Used for outlines, wicks, bar lines, curves and range edges in every data style.
    ''' </summary>
    Public Property TrendColor() As Color
        Get
            Return m_ColorTrend
        End Get
        Set(ByVal Value As Color)
            m_ColorTrend = Value
            SafeUpdate()
        End Set
    End Property

    ''' <summary>
    ''' Fill color for rising records in candlesticks and point markers.
    ''' </summary>
    Public Property TrendColorPositive() As Color
        Get
            Return m_ColorTrendInc
        End Get
        Set(ByVal Value As Color)
            m_ColorTrendInc = Value
            SafeUpdate()
        End Set
    End Property

    Public Property TrendColorNegative() As Color
        Get
            Return m_ColorTrendDec
        End Get
        Set(ByVal Value As Color)
            m_ColorTrendDec = Value
            SafeUpdate()
        End Set
    End Property

    ''' <summary>
    ''' Becomes m_FontBrush on the next CreatePrepare.
    ''' </summary>
    Public Property FontColor() As Color
        Get
            Return m_FontColor
        End Get
        Set(ByVal Value As Color)
            m_FontColor = Value
            SafeUpdate()
        End Set
    End Property

    ''' <summary>
    ''' When False, DrawData returns at once, but the axis, legend and indicators are still drawn.
    ''' </summary>
    Public Property RecordsVisible() As Boolean
        Get
            Return m_RecordsVisible
        End Get
        Set(ByVal Value As Boolean)
            m_RecordsVisible = Value
            SafeUpdate()
        End Set
    End Property

#End Region

#Region "Initialisation"

    ''' <summary>
    ''' Creates the four sub-components, passing this chart to the legend and axis, and wires their
    ''' Update events to ChartUpdate. It then fills both texture tables with random offsets, so each
    ''' chart instance gets its own texture pattern.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)> _
    Public Sub New()
        m_Data = New Data()
        m_Indicators = New IndicatorSet()
        m_Legend = New Legend(Me)
        m_Axis = New Axis(Me)
        AddHandler m_Data.Update, AddressOf ChartUpdate
        AddHandler m_Indicators.Update, AddressOf ChartUpdate
        AddHandler m_Axis.Update, AddressOf ChartUpdate
        AddHandler m_Legend.Update, AddressOf ChartUpdate
        Dim Random As New System.Random
        Dim X, Y As Integer
        For Y = 0 To m_TextureLightPixels.GetLength(0) - 1
            For X = 0 To m_TextureLightPixels.GetLength(1) - 1
                ' NextDouble is in [0, 1), so light offsets fall in [-16, 16) and dark ones in
                ' [-32, 32).
                m_TextureLightPixels(X, Y) = 32 * (-0.5 + Random.NextDouble)
                m_TextureDarkPixels(X, Y) = 64 * (-0.5 + Random.NextDouble)
            Next X
        Next Y
    End Sub

#End Region

#Region "Operations"

    ''' <summary>
    ''' Stores the verification result directly, so a failed attempt turns the notice back on; the
    ''' flag is read only by Draw.
    ''' </summary>
    Public Function Register(ByVal User As String, ByVal Password As String) As Boolean
        m_Registered = m_Registrator.Verify(User, Password)
        Return m_Registered
    End Function

    ''' <summary>
    ''' Each value is passed, along with the chart, to its matching PresetManager routine by
    ''' ApplyPreset.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)> _
    Public Enum Presets
        Standard = 0
        DarkGreen = 1
        PaleBlue = 2
        Green = 3
        Beige = 4
        Blues = 5
        Brown = 6
        Fire = 7
        Indigo = 8
        Olive = 9
        SlateGray = 10
        DarkBrown = 11
        DarkBlue = 12
        GradientBlue = 13
        HighContrast = 14
    End Enum

    ''' <summary>
    ''' Sets m_Locked for the duration of the preset call and clears it before a single SafeUpdate
    ''' at the end. Each preset value maps to one PresetManager routine; a value outside the enum
    ''' applies nothing but still refreshes.
    ''' </summary>
    Public Sub ApplyPreset(ByVal Preset As Presets)
        m_Locked = True
        If Preset = Presets.Standard Then PresetManager.ApplyPresetStandard(Me, Preset)
        If Preset = Presets.DarkGreen Then PresetManager.ApplyPresetDarkGreen(Me, Preset)
        If Preset = Presets.PaleBlue Then PresetManager.ApplyPresetPaleBlue(Me, Preset)
        If Preset = Presets.Green Then PresetManager.ApplyPresetGreen(Me, Preset)
        If Preset = Presets.Beige Then PresetManager.ApplyPresetBeige(Me, Preset)
        If Preset = Presets.Blues Then PresetManager.ApplyPresetBlues(Me, Preset)
        If Preset = Presets.Brown Then PresetManager.ApplyPresetBrown(Me, Preset)
        If Preset = Presets.Fire Then PresetManager.ApplyPresetFire(Me, Preset)
        If Preset = Presets.Indigo Then PresetManager.ApplyPresetIndigo(Me, Preset)
        If Preset = Presets.Olive Then PresetManager.ApplyPresetOlive(Me, Preset)
        If Preset = Presets.SlateGray Then PresetManager.ApplyPresetSlateGray(Me, Preset)
        If Preset = Presets.DarkBrown Then PresetManager.ApplyPresetDarkBrown(Me, Preset)
        If Preset = Presets.DarkBlue Then PresetManager.ApplyPresetDarkBlue(Me, Preset)
        If Preset = Presets.GradientBlue Then PresetManager.ApplyPresetGradientBlue(Me, Preset)
        If Preset = Presets.HighContrast Then PresetManager.ApplyPresetHighContrast(Me, Preset)
        m_Locked = False
        SafeUpdate()
    End Sub

    ''' <summary>
    ''' Renders the chart off-screen at the requested size and returns the bitmap, which the caller
    ''' must dispose; it returns Nothing when IsValid fails. The drawing rectangle is one pixel
    ''' smaller than the bitmap in each direction, for example 799 by 599 for an 800 by 600 image.
    ''' </summary>
    Public Function SaveToBitmap(ByVal Width As Integer, ByVal Height As Integer) As Bitmap
        Dim Graphics As Graphics
        Dim Image As Bitmap
        If Not IsValid() Then Return Nothing
        Image = New Bitmap(Width, Height)
        ' The Graphics object is disposed right after drawing, while the bitmap stays alive for
        ' the caller.
        Graphics = Graphics.FromImage(Image)
        Draw(Graphics, New RectangleF(0, 0, Width - 1, Height - 1))
        Graphics.Dispose()
        Return Image
    End Function

    ''' <summary>
    ''' Writes the chart as a JPEG, using the installed JPEG encoder with the given quality (default
    ''' 75) when one is found and the plain JPEG format otherwise. Any exception while saving is
    ''' caught and reported as False, and the bitmap is disposed in every case.
    ''' </summary>
    Public Function SaveToFile(ByVal Width As Integer, ByVal Height As Integer, ByVal Path As String, Optional ByVal Quality As Integer = 75) As Boolean
        Dim Image As Bitmap
        If Not IsValid() Then Return False
        Image = SaveToBitmap(Width, Height)
        Try
            Dim Codec As Imaging.ImageCodecInfo = GetCodecInfo("image/jpeg")
            If Not (Codec Is Nothing) Then
                Dim EncoderParameter As System.Drawing.Imaging.EncoderParameter = New Imaging.EncoderParameter(Imaging.Encoder.Quality, Quality)
                Dim EncoderParameters As Imaging.EncoderParameters = New Imaging.EncoderParameters(1)
                EncoderParameters.Param(0) = EncoderParameter
                Image.Save(Path, Codec, EncoderParameters)
            Else
                Image.Save(Path, ImageFormat.Jpeg)
            End If
            Return True
        Catch
            Return False
        Finally
            Image.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Linear search of the installed GDI+ encoders by MIME type; returns Nothing when none
    ''' matches.
    ''' </summary>
    Friend Function GetCodecInfo(ByVal Type As String) As Imaging.ImageCodecInfo
        Dim Codec As Imaging.ImageCodecInfo = Nothing
        For Each Codec In Imaging.ImageCodecInfo.GetImageEncoders()
            If (Codec.MimeType = Type) Then Return Codec
        Next Codec
        Return Nothing
    End Function


#End Region

#Region "Enums"

    ''' <summary>
    ''' Solid uses the back color, the gradient styles blend it toward a lighter or darker shade
    ''' from top to bottom, and the texture styles add random per-pixel brightness.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)> _
    Public Enum Backgrounds
        Solid
        GradientLight
        GradientDark
        TextureLight
        TextureDark
    End Enum

    ''' <summary>
    ''' Line, Points and Mountains scale the axis by close prices, Bars and Candlesticks by all four
    ''' prices, and Range by high and low.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)> _
    Public Enum ChartStyles
        Bars
        Candlesticks
        Range
        Line
        Points
        Mountains
    End Enum

    ''' <summary>
    ''' Converted in CreateLayout to 2, 4, 6, 8 and 10 pixels per record.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)> _
    Public Enum BarSizes
        Thin
        Small
        Normal
        Large
        Huge
    End Enum

#End Region

End Class
