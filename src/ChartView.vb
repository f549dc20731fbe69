Imports System.Drawing.Drawing2D

<System.ComponentModel.EditorBrowsableAttribute(ComponentModel.EditorBrowsableState.Always)> _
Public NotInheritable Class ChartView

    Inherits Control

    ' Chart.
    <System.ComponentModel.EditorBrowsableAttribute(ComponentModel.EditorBrowsableState.Never)> _
    Private m_Chart As Chart = Nothing
    ' Autorefresh value.
    <System.ComponentModel.EditorBrowsableAttribute(ComponentModel.EditorBrowsableState.Never)> _
    Private m_Autorefresh As Boolean = True
    ' Screenshot.
    <System.ComponentModel.EditorBrowsableAttribute(ComponentModel.EditorBrowsableState.Never)> _
    Private m_Screenshot As Bitmap = Nothing
    ' Value which indicates if the screenshot'll be
    ' rebuilded at next refresh.
    <System.ComponentModel.EditorBrowsableAttribute(ComponentModel.EditorBrowsableState.Never)> _
    Private m_NeedRebuild As Boolean = True


    ' Rebuild the screenshot.
    Friend Sub Rebuild()

        Dim Autorefresh As Boolean

        Autorefresh = m_Autorefresh
        m_Autorefresh = False

        ' Allocate the screenshot bitmap, releasing the previous one.
        If m_Screenshot IsNot Nothing Then m_Screenshot.Dispose()
        m_Screenshot = New Bitmap(Width, Height)
        ' Get the Graphics object from the Bitmap.
        Dim Graphics As Graphics = Graphics.FromImage(m_Screenshot)

        ' Draw the chart.
        m_Chart.Draw(Graphics, New RectangleF(0, 0, Width - 1, Height - 1))
        Graphics.Dispose()
        m_NeedRebuild = False

        m_Autorefresh = Autorefresh

    End Sub


    ' This event is fired when contol is resized.
    Private Sub ChartViewSizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.SizeChanged

        ' Rebuild the screenshot at next paint.
        m_NeedRebuild = True

    End Sub

    ' Paint the preview.
    Private Sub ChartViewPaint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles MyBase.Paint

        ' Clear the preview.
        If Not m_Autorefresh Then
            e.Graphics.Clear(ForeColor)
            Return
        End If

        ' Rebuild the screenshot.
        If m_NeedRebuild Then Rebuild()
        If m_Screenshot Is Nothing Then Return

        ' Display the screenshot.
        e.Graphics.Clip = New Region(New RectangleF(0, 0, Width, Height))
        e.Graphics.DrawImage(m_Screenshot, 0, 0)

    End Sub

    ' Update the control.
    Private Sub ViewUpdate(ByRef Sender As Object)

        m_NeedRebuild = True
        Invalidate()

    End Sub

    ' Chart settings manager.
    <System.ComponentModel.DescriptionAttribute("Chart settings manager")> _
    Public ReadOnly Property Chart() As Chart
        Get

            Return m_Chart

        End Get
    End Property

    ' Auto-refresh property.
    <System.ComponentModel.DescriptionAttribute("Value which indicates how to refresh the chart preview")> _
    Public Property Autorefresh() As Boolean
        Get

            Return m_Autorefresh

        End Get
        Set(ByVal Value As Boolean)
            m_Autorefresh = Value

            ' Force rendering.
            If Value Then Invalidate()

        End Set
    End Property

    ' Constructor.
    <System.ComponentModel.DescriptionAttribute("Default chart view constructor")> _
    Public Sub New()

        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.ResizeRedraw, True)

        ' Setup the chart.
        m_Chart = New Chart()
        AddHandler m_Chart.Update, AddressOf ViewUpdate

    End Sub

    ' Refresh the chart preview.
    <System.ComponentModel.DescriptionAttribute("Refresh the chart preview")> _
    Public Sub Repaint()

        Dim Autorefresh As Boolean

        ' Force rendering.
        Autorefresh = m_Autorefresh
        m_Autorefresh = True
        Invalidate()
        Update()

        m_Autorefresh = Autorefresh

    End Sub

End Class
