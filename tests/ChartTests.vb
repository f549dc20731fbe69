Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports Xunit

' The chart, its view, export, presets, legend, axis, indicators and registration.
Public Class ChartTests

    ''' <summary>
    ''' The bars' trend color, matched by exact ARGB in Pixels; the white background, the Lime
    ''' bodies and the blue indicators used here all differ from it, so the counted pixels come from
    ''' drawn bars.
    ''' </summary>
    Private Shared ReadOnly Trend As Color = Color.FromArgb(255, 0, 255)

    ' Daily bars, each closing above its open, on a plain white background.
    Private Shared Function NewChart(ByVal Count As Integer) As Chart
        Dim Bars As New RecordSet("M", "T", "7")
        For Index As Integer = 0 To Count - 1
            ' Open cycles 10 to 14 every five bars and each close is Open + 1, so every bar rises:
            ' Index 7 gives Open 12, High 14, Low 11, Close 13 and Volume 100 + 10 * 0 = 100.
            Dim Open As Double = 10 + (Index Mod 5)
            Bars.Add(New BririLor.Record(New Date(2024, 1, 1).AddDays(Index), Open, Open + 2, Open - 1, Open + 1, 100 + 10 * (Index Mod 7)))
        Next
        Dim Chart As New Chart()
        ' A solid white background leaves only drawn marks in other colors, and TrendColorPositive
        ' Lime is the body color that Candles looks for.
        Chart.BackStyle = Chart.Backgrounds.Solid
        Chart.BackColor = Color.White
        Chart.TrendColor = Trend
        Chart.TrendColorPositive = Color.Lime
        Chart.Records = Bars
        Return Chart
    End Function

    ''' <summary>
    ''' Every pixel is checked, and ToArgb includes alpha, so a translucent or blended shade of
    ''' Wanted is not counted.
    ''' </summary>
    Private Shared Function Pixels(ByVal Image As Bitmap, ByVal Wanted As Color) As Integer
        Dim Count As Integer = 0
        For X As Integer = 0 To Image.Width - 1
            For Y As Integer = 0 To Image.Height - 1
                If Image.GetPixel(X, Y).ToArgb() = Wanted.ToArgb() Then Count += 1
            Next
        Next
        Return Count
    End Function

    ''' <summary>
    ''' Walks First's size and reads Second at the same points, so Second must be at least as large;
    ''' it stops at the first pixel that differs.
    ''' </summary>
    Private Shared Function Differs(ByVal First As Bitmap, ByVal Second As Bitmap) As Boolean
        For X As Integer = 0 To First.Width - 1
            For Y As Integer = 0 To First.Height - 1
                If First.GetPixel(X, Y) <> Second.GetPixel(X, Y) Then Return True
            Next
        Next
        Return False
    End Function

    ' Runs of columns that hold a candle body.
    Private Shared Function Candles(ByVal Chart As Chart) As Integer
        ' A column counts when any of its pixels is Lime, and only the first column of each run
        ' adds one, so two bodies with no gap between them count as a single candle.
        Dim Image As Bitmap = Chart.SaveToBitmap(300, 200)
        Dim Count As Integer = 0
        Dim Previous As Boolean = False
        For X As Integer = 0 To Image.Width - 1
            Dim Found As Boolean = False
            For Y As Integer = 0 To Image.Height - 1
                If Image.GetPixel(X, Y).ToArgb() = Color.Lime.ToArgb() Then Found = True
            Next
            If Found And Not Previous Then Count += 1
            Previous = Found
        Next
        Return Count
    End Function

    <Fact>
    Public Sub EachStyleDrawsTheBars()
        Dim Chart As Chart = NewChart(30)
        ' Every ChartStyles value must put more than 20 trend-colored pixels into a 300 by 200
        ' image; the style name is the failure message.
        For Each Style As Chart.ChartStyles In [Enum].GetValues(GetType(Chart.ChartStyles))
            Chart.ChartStyle = Style
            Assert.True(Pixels(Chart.SaveToBitmap(300, 200), Trend) > 20, Style.ToString())
        Next
        ' With RecordsVisible off, no pixel at all is in the trend color.
        Chart.RecordsVisible = False
        Assert.Equal(0, Pixels(Chart.SaveToBitmap(300, 200), Trend))
    End Sub

    <Fact>
    Public Sub EveryBarFromTheOffsetOnIsDrawn()
        Dim Chart As Chart = NewChart(3)
        Chart.ChartStyle = Chart.ChartStyles.Candlesticks
        Assert.Equal(3, Candles(Chart))
        ' An offset past the end is held at Count - 1: with 3 bars, 99 becomes 2, and only the one
        ' bar from there on is drawn.
        Chart.RecordsOffset = 99
        Assert.Equal(2, Chart.RecordsOffset)
        Assert.Equal(1, Candles(Chart))
        ' Even with the Huge bar size, the three bodies at offset 0 stay at least one column apart
        ' in 300 pixels.
        Chart.BarSize = Chart.BarSizes.Huge
        Chart.RecordsOffset = 0
        Assert.Equal(3, Candles(Chart))
        ' An offset set before the bars stays at the newest bar.
        Dim Early As New Chart()
        Early.RecordsOffset = 0
        ' Early gets Lime as its positive color, as Candles needs, but not NewChart's background.
        Early.TrendColorPositive = Color.Lime
        Early.Records = Chart.Records
        Assert.Equal(3, Candles(Early))
    End Sub

    <Fact>
    Public Sub AChartWithoutBarsDrawsNothing()
        Dim Chart As New Chart()
        ' With no Records the chart gives no bitmap, and SaveToFile reports False.
        Assert.Null(Chart.SaveToBitmap(300, 200))
        Assert.False(Chart.SaveToFile(300, 200, IO.Path.Combine(IO.Path.GetTempPath(), "empty.jpg")))
    End Sub

    <Fact>
    Public Sub SaveToFileWritesAJpegOfTheAskedSize()
        ' A Guid name keeps runs from clashing in the temp folder.
        Dim Path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".jpg")
        Assert.True(NewChart(30).SaveToFile(320, 240, Path, 90))
        ' The image reads back as a JPEG of exactly 320 by 240; Using frees the file afterwards.
        Using Image As Image = Image.FromFile(Path)
            Assert.Equal(ImageFormat.Jpeg, Image.RawFormat)
            Assert.Equal(New Size(320, 240), Image.Size)
        End Using
    End Sub

    <Fact>
    Public Sub EditsOfTheAssignedBarsRaiseUpdate()
        Dim Chart As Chart = NewChart(3)
        Dim Updates As Integer = 0
        ' Update is raised once per change: once for the bar added to the assigned set and once
        ' for the close set on a bar already in it.
        AddHandler Chart.Update, Sub(ByRef Sender As Object) Updates += 1
        Chart.Records.Add(New BririLor.Record(New Date(2024, 2, 1), 10, 12, 9, 11))
        Assert.Equal(1, Updates)
        Chart.Records(0).Close = 11.5
        Assert.Equal(2, Updates)
        ' The chart draws the added bar too, as a fourth separate Lime body.
        Assert.Equal(4, Candles(Chart))
    End Sub

    <Fact>
    Public Sub PresetsRestyleTheChartAndItsIndicators()
        Dim Chart As Chart = NewChart(30)
        Dim Volume As New Indicator.Volume()
        Dim Line As New Indicator.Line()
        Dim Average As New Indicator.Average()
        Chart.Indicators.Add(Volume)
        Chart.Indicators.Add(Line)
        Chart.Indicators.Add(Average)
        ' Before is taken in the old colors, so Differs shows that the preset reached the drawing
        ' and not only the properties.
        Dim Before As Bitmap = Chart.SaveToBitmap(300, 200)
        Chart.ApplyPreset(Chart.Presets.DarkGreen)
        Assert.Equal(Color.Black.ToArgb(), Chart.BackColor.ToArgb())
        Assert.Equal(Color.Lime.ToArgb(), Chart.TrendColor.ToArgb())
        ' Volume is compared as a whole Color, its alpha of 128 included; the others only by ARGB
        ' value.
        Assert.Equal(Color.FromArgb(128, 64, 96, 64), Volume.Color)
        Assert.Equal(Color.Honeydew.ToArgb(), Line.Color.ToArgb())
        Assert.Equal(Color.Tomato.ToArgb(), Average.Color.ToArgb())
        Assert.Equal(2.0!, Average.Size)
        Assert.True(Differs(Before, Chart.SaveToBitmap(300, 200)))
    End Sub

    <Fact>
    Public Sub LegendAndAxisSettingsChangeTheDrawing()
        Dim Chart As Chart = NewChart(30)
        ' Each change stays applied on top of those before it, and Before is taken fresh each
        ' round, so each change alone must alter the image.
        Dim Changes() As Action = {
            Sub() Chart.Legend.ShowDataValues = False,
            Sub() Chart.Legend.ShowEndTime = False,
            Sub() Chart.Axis.Grid = Axis.Grids.None,
            Sub() Chart.Axis.ShowDataLabels = False,
            Sub() Chart.Axis.Style = Axis.Styles.Left}
        For Each Change As Action In Changes
            Dim Before As Bitmap = Chart.SaveToBitmap(300, 200)
            Change()
            Assert.True(Differs(Before, Chart.SaveToBitmap(300, 200)))
        Next
        ' A price range wider than 214,748 still gets its labels.
        Chart.Records.Add(New BririLor.Record(New Date(2024, 3, 1), 500000, 500000, 500000, 500000))
        ' Only that a bitmap still comes back is checked here.
        Assert.NotNull(Chart.SaveToBitmap(300, 200))
    End Sub

    <Fact>
    Public Sub IndicatorsDrawInEachKind()
        Dim Chart As Chart = NewChart(30)
        ' The chart without indicators, kept to show at the end that removing them all restores it
        ' pixel for pixel.
        Dim Plain As Bitmap = Chart.SaveToBitmap(300, 200)
        ' One average per weighting, with period 5, shifted by -2 and drawn in blue, which nothing
        ' else in this chart uses; RemoveAll clears it before the next one.
        For Each Weight As Indicator.Average.WeightTypes In [Enum].GetValues(GetType(Indicator.Average.WeightTypes))
            Dim Average As New Indicator.Average()
            Average.WeightType = Weight
            Average.Period = 5
            Average.Offset = -2
            Average.Color = Color.Blue
            Chart.Indicators.Add(Average)
            Assert.True(Pixels(Chart.SaveToBitmap(300, 200), Color.Blue) > 20, Weight.ToString())
            Chart.Indicators.RemoveAll()
        Next
        Dim Line As New Indicator.Line()
        Line.Color = Color.Blue
        Chart.Indicators.Add(Line)
        Assert.True(Pixels(Chart.SaveToBitmap(300, 200), Color.Blue) > 20)
        ' Line is the only indicator, so RemoveAt(0) takes it.
        Chart.Indicators.RemoveAt(0)
        ' Volume keeps its default color, so each style is only required to change the image from
        ' Plain.
        For Each Style As Indicator.Volume.Styles In [Enum].GetValues(GetType(Indicator.Volume.Styles))
            Dim Volume As New Indicator.Volume()
            Volume.Style = Style
            Chart.Indicators.Add(Volume)
            Assert.True(Differs(Plain, Chart.SaveToBitmap(300, 200)), Style.ToString())
            Chart.Indicators.RemoveAt(0)
        Next
        Assert.False(Differs(Plain, Chart.SaveToBitmap(300, 200)))
    End Sub

    <Fact>
    Public Sub IndicatorSetChangesRaiseUpdate()
        Dim Chart As Chart = NewChart(3)
        Dim Updates As Integer = 0
        AddHandler Chart.Update, Sub(ByRef Sender As Object) Updates += 1
        Dim Average As New Indicator.Average()
        Chart.Indicators.Add(Average)
        Chart.Indicators.Add(New Indicator.Line())
        Average.Period = 3
        Chart.Indicators.RemoveAt(0)
        ' A set added to itself holds its indicators twice.
        Chart.Indicators.Add(Chart.Indicators)
        Assert.Equal(2, Chart.Indicators.Count)
        Chart.Indicators.RemoveAll()
        ' Six Updates, one per step: two Adds, the new Period, RemoveAt(0) taking the Average,
        ' adding the set to itself and RemoveAll; adding the set that holds one Line raises a
        ' single Update.
        Assert.Equal(6, Updates)
        ' A removed indicator no longer reaches the chart.
        Average.Period = 4
        Assert.Equal(6, Updates)
    End Sub

    <Fact>
    Public Sub TheNoticeStaysUntilAKeyVerifies()
        Dim Chart As Chart = NewChart(3)
        Chart.ForeColor = Color.Blue
        Chart.FontColor = Color.Blue
        ' Register returns False for this key; ForeColor and FontColor are blue, so neither of
        ' them adds black to the image counted below.
        Assert.False(Chart.Register("user", "ABCDEFGHIJKL"))
        ' The notice is drawn in the inverse of the white background.
        Assert.True(Pixels(Chart.SaveToBitmap(400, 200), Color.Black) > 20)
    End Sub

    <Fact>
    Public Sub AViewOnAShownFormPaintsItsChart()
        Using Form As New Form()
            Dim View As New ChartView()
            View.Dock = DockStyle.Fill
            Form.ClientSize = New Size(300, 200)
            Form.Controls.Add(View)
            ' Show creates the window so the view can paint; each DoEvents lets queued paint
            ' messages run before DrawToBitmap copies the view.
            Form.Show()
            View.Chart.BackStyle = Chart.Backgrounds.Solid
            View.Chart.BackColor = Color.White
            View.Chart.TrendColorPositive = Color.Lime
            ' The view's chart is given another chart's RecordSet, and the bar added to that set
            ' below still reaches the view.
            View.Chart.Records = NewChart(10).Records
            Application.DoEvents()
            Dim Shown As New Bitmap(View.Width, View.Height)
            View.DrawToBitmap(Shown, New Rectangle(0, 0, View.Width, View.Height))
            Assert.True(Pixels(Shown, Color.Lime) > 20)
            ' A bar added after assignment is repainted.
            View.Chart.Records.Add(New BririLor.Record(New Date(2024, 2, 1), 10, 12, 9, 11))
            Application.DoEvents()
            Dim Repainted As New Bitmap(View.Width, View.Height)
            View.DrawToBitmap(Repainted, New Rectangle(0, 0, View.Width, View.Height))
            Assert.True(Differs(Shown, Repainted))
            ' Without Autorefresh the view is cleared to its ForeColor.
            View.Autorefresh = False
            ' Repaint with Autorefresh off fills every pixel with ForeColor and leaves Autorefresh
            ' off.
            View.Repaint()
            Dim Cleared As New Bitmap(View.Width, View.Height)
            View.DrawToBitmap(Cleared, New Rectangle(0, 0, View.Width, View.Height))
            Assert.Equal(View.Width * View.Height, Pixels(Cleared, View.ForeColor))
            Assert.False(View.Autorefresh)
        End Using
    End Sub

End Class
