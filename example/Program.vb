' The library's one short example: a form whose ChartView shows the bars of the CnC ASCII file
' named on the command line, with volume columns and an average line.
Module Program

    Sub Main(ByVal Args() As String)

        Dim Form As New Form()
        Dim View As New ChartView()

        Form.Text = Args(0)
        Form.Width = 800
        Form.Height = 500
        View.Dock = DockStyle.Fill
        Form.Controls.Add(View)

        View.Chart.Records = DataImporter.ASCII.Import(Args(0), "CnC", IO.Path.GetFileNameWithoutExtension(Args(0)), TimeIntervals.Day)
        View.Chart.Indicators.Add(New Indicator.Volume())
        View.Chart.Indicators.Add(New Indicator.Average())

        Application.Run(Form)

    End Sub

End Module
