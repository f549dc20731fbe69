''' <summary>
''' Applies named color themes to a chart. Each ApplyPreset method first sets the chart's
''' background, style, font, fore and trend colors directly. It then fills three new template
''' objects for volume, price line and average, and passes them to FormatVolume, FormatData and
''' FormatAverage. Those copy the template's color, size or height, and style onto each indicator
''' already in Chart.Indicators whose Name matches. The templates are never added to the chart, so a
''' chart without such indicators only gets the chart-level colors. Every preset writes the same set
''' of fields, so applying one after another leaves only the last theme.
''' </summary>
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
Friend Class PresetManager

	''' <summary>
	''' Walks the whole indicator list instead of stopping at the first match, so every indicator
	''' named "Volume" is restyled. Indicators with other names are left untouched.
	''' </summary>
	Private Shared Sub FormatVolume(ByRef Chart As Chart, ByRef Format As Indicator.Volume)

		Dim i As Integer
		Dim tIndicator As Indicator
		Dim tVolume As Indicator.Volume

		For i = 0 To Chart.Indicators.Count - 1
			tIndicator = Chart.Indicators.Item(i)
			If (tIndicator.Name = "Volume") Then
				' The assignment converts the base reference to Indicator.Volume, so it relies on
				' an indicator with this name being of that type.
				tVolume = tIndicator
				tVolume.Color = Format.Color
				tVolume.Height = Format.Height
				tVolume.Style = Format.Style
			End If
		Next

	End Sub

	''' <summary>
	''' Same pattern as FormatVolume, but it matches the name "Line" and copies Size instead of
	''' Height.
	''' </summary>
	Private Shared Sub FormatData(ByRef Chart As Chart, ByRef Format As Indicator.Line)

		Dim i As Integer
		Dim tIndicator As Indicator
		Dim tLine As Indicator.Line

		For i = 0 To Chart.Indicators.Count - 1
			tIndicator = Chart.Indicators.Item(i)
			If (tIndicator.Name = "Line") Then
				' Like the volume case, this conversion assumes indicators named "Line" are
				' Indicator.Line objects.
				tLine = tIndicator
				tLine.Color = Format.Color
				tLine.Size = Format.Size
				tLine.Style = Format.Style
			End If
		Next

	End Sub

	''' <summary>
	''' Matches the name "Average" and copies Color, Size and Style from the template onto each
	''' matching indicator.
	''' </summary>
	Private Shared Sub FormatAverage(ByRef Chart As Chart, ByRef Format As Indicator.Average)

		Dim i As Integer
		Dim tIndicator As Indicator
		Dim tAverage As Indicator.Average

		For i = 0 To Chart.Indicators.Count - 1
			tIndicator = Chart.Indicators.Item(i)
			If (tIndicator.Name = "Average") Then
				tAverage = tIndicator
				tAverage.Color = Format.Color
				tAverage.Size = Format.Size
				tAverage.Style = Format.Style
			End If
		Next

	End Sub

	Friend Shared Sub ApplyPresetStandard(ByRef Chart As Chart, ByVal Preset As Chart.Presets)

		Dim Volume As Indicator.Volume
		Dim Line As Indicator.Line
		Dim Average As Indicator.Average

		' These instances only carry values to the Format helpers and are discarded when the
		' method ends.
		Volume = New Indicator.Volume
		Line = New Indicator.Line
		Average = New Indicator.Average

		Chart.BackColor = Color.White
		Chart.BackStyle = Chart.Backgrounds.GradientDark
		Chart.FontColor = Color.Black
		Chart.ForeColor = Color.Black
		Chart.TrendColor = Color.Black
		' FromArgb with four arguments takes alpha first, so 128 makes these trend colors roughly
		' half-transparent red and green.
		Chart.TrendColorNegative = Color.FromArgb(128, 255, 0, 0)
		Chart.TrendColorPositive = Color.FromArgb(128, 0, 128, 0)

		Volume.Color = Color.FromArgb(128, 64, 64, 64)
		Volume.Style = Indicator.Volume.Styles.ColumnsWide
		' Height is 30 in every preset, so the volume band differs between themes only by color
		' and style.
		Volume.Height = 30
		Line.Color = Color.Snow
		Line.Size = 2
		Line.Style = Indicator.Line.Styles.Solid
		Average.Color = Color.Red
		Average.Size = 2
		Average.Style = Indicator.Average.Styles.Dot

		' The three helpers match different names, so each indicator is styled by at most one of
		' them. Their order among themselves does not change the result.
		FormatVolume(Chart, Volume)
		FormatData(Chart, Line)
		FormatAverage(Chart, Average)

	End Sub

	Friend Shared Sub ApplyPresetDarkGreen(ByRef Chart As Chart, ByVal Preset As Chart.Presets)

		Dim Volume As Indicator.Volume
		Dim Line As Indicator.Line
		Dim Average As Indicator.Average

		Volume = New Indicator.Volume
		Line = New Indicator.Line
		Average = New Indicator.Average

		' Introduced 120799 to address some demand to have a green theme.
		Chart.BackColor = Color.Black
		' A black background with a dark texture, and lime for both TrendColor and the negative
		' trend.
		Chart.BackStyle = Chart.Backgrounds.TextureDark
		Chart.FontColor = Color.DarkSeaGreen
		Chart.ForeColor = Color.DarkGreen
		Chart.TrendColor = Color.Lime
		Chart.TrendColorNegative = Color.Lime
		' The positive trend color has alpha zero. Only the negative side gets a visible color
		' here.
		Chart.TrendColorPositive = Color.Transparent

		Volume.Color = Color.FromArgb(128, 64, 96, 64)
		Volume.Style = Indicator.Volume.Styles.ColumnsWide
		Volume.Height = 30
		Line.Color = Color.Honeydew
		Line.Size = 2
		Line.Style = Indicator.Line.Styles.Solid
		Average.Color = Color.Tomato
		Average.Size = 2
		Average.Style = Indicator.Average.Styles.Solid

		FormatVolume(Chart, Volume)
		FormatData(Chart, Line)
		FormatAverage(Chart, Average)

	End Sub

	Friend Shared Sub ApplyPresetPaleBlue(ByRef Chart As Chart, ByVal Preset As Chart.Presets)

		Dim Volume As Indicator.Volume
		Dim Line As Indicator.Line
		Dim Average As Indicator.Average

		Volume = New Indicator.Volume
		Line = New Indicator.Line
		Average = New Indicator.Average

		Chart.BackColor = Color.AliceBlue
		Chart.BackStyle = Chart.Backgrounds.TextureDark
		Chart.FontColor = Color.DimGray
		Chart.ForeColor = Color.Black
		Chart.TrendColor = Color.Black
		Chart.TrendColorNegative = Color.Black
		Chart.TrendColorPositive = Color.White

		' Alpha 64 gives the dark volume color about a quarter of full opacity over the pale blue
		' background.
		Volume.Color = Color.FromArgb(64, 16, 16, 32)
		Volume.Style = Indicator.Volume.Styles.CurveSolid
		Volume.Height = 30
		Line.Color = Color.DarkSlateBlue
		Line.Size = 2
		Line.Style = Indicator.Line.Styles.Solid
		Average.Color = Color.Black
		Average.Size = 1
		Average.Style = Indicator.Average.Styles.Solid

		FormatVolume(Chart, Volume)
		FormatData(Chart, Line)
		FormatAverage(Chart, Average)

	End Sub

	Friend Shared Sub ApplyPresetGreen(ByRef Chart As Chart, ByVal Preset As Chart.Presets)

		Dim Volume As Indicator.Volume
		Dim Line As Indicator.Line
		Dim Average As Indicator.Average

		Volume = New Indicator.Volume
		Line = New Indicator.Line
		Average = New Indicator.Average

		' FromArgb with three arguments yields a fully opaque color. The same applies to the pink
		' negative trend below.
		Chart.BackColor = Color.FromArgb(184, 204, 176)
		Chart.BackStyle = Chart.Backgrounds.TextureDark
		Chart.FontColor = Color.Black
		Chart.ForeColor = Color.Black
		Chart.TrendColor = Color.Black
		Chart.TrendColorNegative = Color.FromArgb(255, 192, 192)
		Chart.TrendColorPositive = Color.DarkSeaGreen

		Volume.Color = Color.FromArgb(64, 16, 64, 16)
		Volume.Style = Indicator.Volume.Styles.ColumnsWide
		Volume.Height = 30
		Line.Color = Color.Maroon
		Line.Size = 2
		Line.Style = Indicator.Line.Styles.Solid
		Average.Color = Color.Crimson
		Average.Size = 1
		Average.Style = Indicator.Average.Styles.Solid

		FormatVolume(Chart, Volume)
		FormatData(Chart, Line)
		FormatAverage(Chart, Average)

	End Sub

	Friend Shared Sub ApplyPresetBeige(ByRef Chart As Chart, ByVal Preset As Chart.Presets)

		Dim Volume As Indicator.Volume
		Dim Line As Indicator.Line
		Dim Average As Indicator.Average

		Volume = New Indicator.Volume
		Line = New Indicator.Line
		Average = New Indicator.Average

		Chart.BackColor = Color.Bisque
		Chart.BackStyle = Chart.Backgrounds.TextureLight
		Chart.FontColor = Color.Black
		Chart.ForeColor = Color.Sienna
		Chart.TrendColor = Color.Black
		Chart.TrendColorNegative = Color.SaddleBrown
		Chart.TrendColorPositive = Color.Tan

		' Named colors are opaque, so Tan is rebuilt from its components with alpha 192, about 75
		' percent opacity.
		Volume.Color = Color.FromArgb(192, Color.Tan.R, Color.Tan.G, Color.Tan.B)
		Volume.Style = Indicator.Volume.Styles.ColumnsWide
		Volume.Height = 30
		Line.Color = Color.Sienna
		Line.Size = 2
		Line.Style = Indicator.Line.Styles.Solid
		Average.Color = Color.Black
		Average.Size = 1
		Average.Style = Indicator.Average.Styles.Solid

		FormatVolume(Chart, Volume)
		FormatData(Chart, Line)
		FormatAverage(Chart, Average)

	End Sub

	Friend Shared Sub ApplyPresetBlues(ByRef Chart As Chart, ByVal Preset As Chart.Presets)

		Dim Volume As Indicator.Volume
		Dim Line As Indicator.Line
		Dim Average As Indicator.Average

		Volume = New Indicator.Volume
		Line = New Indicator.Line
		Average = New Indicator.Average

		Chart.BackColor = Color.DeepSkyBlue
		Chart.BackStyle = Chart.Backgrounds.GradientDark
		Chart.FontColor = Color.LightCyan
		Chart.ForeColor = Color.White
		Chart.TrendColor = Color.Black
		' The opposite of DarkGreen: here the negative trend is transparent and only the positive
		' side is colored.
		Chart.TrendColorNegative = Color.Transparent
		Chart.TrendColorPositive = Color.LightBlue

		Volume.Color = Color.FromArgb(64, 225, 255, 255)
		Volume.Style = Indicator.Volume.Styles.CurveSolid
		Volume.Height = 30
		Line.Color = Color.SkyBlue
		Line.Size = 2
		Line.Style = Indicator.Line.Styles.Solid
		Average.Color = Color.YellowGreen
		Average.Size = 1
		Average.Style = Indicator.Average.Styles.Solid

		FormatVolume(Chart, Volume)
		FormatData(Chart, Line)
		FormatAverage(Chart, Average)

	End Sub

	Friend Shared Sub ApplyPresetBrown(ByRef Chart As Chart, ByVal Preset As Chart.Presets)

		Dim Volume As Indicator.Volume
		Dim Line As Indicator.Line
		Dim Average As Indicator.Average

		Volume = New Indicator.Volume
		Line = New Indicator.Line
		Average = New Indicator.Average

		Chart.BackColor = Color.FromArgb(238, 215, 198)
		Chart.BackStyle = Chart.Backgrounds.GradientDark
		Chart.FontColor = Color.Linen
		Chart.ForeColor = Color.FromArgb(7, 4, 45)
		Chart.TrendColor = Color.Black
		Chart.TrendColorNegative = Color.FromArgb(128, 64, 64)
		' The positive trend reuses the background's RGB values at alpha 64, giving a faint tint
		' of the background itself.
		Chart.TrendColorPositive = Color.FromArgb(64, 238, 215, 198)

		Volume.Color = Color.FromArgb(128, 32, 32, 24)
		Volume.Style = Indicator.Volume.Styles.ColumnsThin
		Volume.Height = 30
		Line.Color = Color.Linen
		Line.Size = 2
		' The price line is dotted here, unlike the solid line used by most other presets.
		Line.Style = Indicator.Line.Styles.Dot
		Average.Color = Color.Indigo
		Average.Size = 1
		Average.Style = Indicator.Average.Styles.Solid

		FormatVolume(Chart, Volume)
		FormatData(Chart, Line)
		FormatAverage(Chart, Average)

	End Sub

	Friend Shared Sub ApplyPresetFire(ByRef Chart As Chart, ByVal Preset As Chart.Presets)

		Dim Volume As Indicator.Volume
		Dim Line As Indicator.Line
		Dim Average As Indicator.Average

		Volume = New Indicator.Volume
		Line = New Indicator.Line
		Average = New Indicator.Average

		Chart.BackColor = Color.Maroon
		Chart.BackStyle = Chart.Backgrounds.GradientDark
		Chart.FontColor = Color.LemonChiffon
		Chart.ForeColor = Color.FromArgb(255, 224, 192)
		Chart.TrendColor = Color.OrangeRed
		Chart.TrendColorNegative = Color.Firebrick
		Chart.TrendColorPositive = Color.Transparent

		' The volume color is OrangeRed, matching TrendColor, rebuilt at alpha 64.
		Volume.Color = Color.FromArgb(64, Color.OrangeRed.R, Color.OrangeRed.G, Color.OrangeRed.B)
		Volume.Style = Indicator.Volume.Styles.ColumnsThin
		Volume.Height = 30
		Line.Color = Color.Orange
		Line.Size = 1
		Line.Style = Indicator.Line.Styles.Solid
		Average.Color = Color.Gold
		Average.Size = 1
		Average.Style = Indicator.Average.Styles.Solid

		FormatVolume(Chart, Volume)
		FormatData(Chart, Line)
		FormatAverage(Chart, Average)

	End Sub

	Friend Shared Sub ApplyPresetIndigo(ByRef Chart As Chart, ByVal Preset As Chart.Presets)

		Dim Volume As Indicator.Volume
		Dim Line As Indicator.Line
		Dim Average As Indicator.Average

		Volume = New Indicator.Volume
		Line = New Indicator.Line
		Average = New Indicator.Average

		Chart.BackColor = Color.FromArgb(50, 39, 69)
		Chart.BackStyle = Chart.Backgrounds.GradientLight
		Chart.FontColor = Color.Linen
		' The same dark ForeColor (7, 4, 45) also appears in the Brown and Olive presets.
		Chart.ForeColor = Color.FromArgb(7, 4, 45)
		Chart.TrendColor = Color.GhostWhite
		Chart.TrendColorNegative = Color.Lavender
		Chart.TrendColorPositive = Color.Transparent

		Volume.Color = Color.FromArgb(128, 32, 16, 64)
		Volume.Style = Indicator.Volume.Styles.ColumnsThin
		Volume.Height = 30
		Line.Color = Color.Linen
		Line.Size = 2
		Line.Style = Indicator.Line.Styles.Solid
		Average.Color = Color.LightCyan
		Average.Size = 1
		Average.Style = Indicator.Average.Styles.Solid

		FormatVolume(Chart, Volume)
		FormatData(Chart, Line)
		FormatAverage(Chart, Average)

	End Sub

	Friend Shared Sub ApplyPresetOlive(ByRef Chart As Chart, ByVal Preset As Chart.Presets)

		Dim Volume As Indicator.Volume
		Dim Line As Indicator.Line
		Dim Average As Indicator.Average

		Volume = New Indicator.Volume
		Line = New Indicator.Line
		Average = New Indicator.Average

		Chart.BackColor = Color.OliveDrab
		Chart.BackStyle = Chart.Backgrounds.GradientDark
		Chart.FontColor = Color.Linen
		Chart.ForeColor = Color.FromArgb(7, 4, 45)
		Chart.TrendColor = Color.Black
		Chart.TrendColorNegative = Color.DarkOliveGreen
		Chart.TrendColorPositive = Color.DarkKhaki

		' The volume color is the OliveDrab background at alpha 64, so the bars show as a slightly
		' deeper shade of it.
		Volume.Color = Color.FromArgb(64, Color.OliveDrab.R, Color.OliveDrab.G, Color.OliveDrab.B)
		Volume.Style = Indicator.Volume.Styles.CurveSolid
		Volume.Height = 30
		Line.Color = Color.Tan
		Line.Size = 1
		Line.Style = Indicator.Line.Styles.Solid
		Average.Color = Color.Snow
		Average.Size = 2
		' The average is dotted, as in the Standard preset, with a Snow color that stands out
		' against the olive background.
		Average.Style = Indicator.Average.Styles.Dot

		FormatVolume(Chart, Volume)
		FormatData(Chart, Line)
		FormatAverage(Chart, Average)

	End Sub

	Friend Shared Sub ApplyPresetSlateGray(ByRef Chart As Chart, ByVal Preset As Chart.Presets)

		Dim Volume As Indicator.Volume
		Dim Line As Indicator.Line
		Dim Average As Indicator.Average

		Volume = New Indicator.Volume
		Line = New Indicator.Line
		Average = New Indicator.Average

		Chart.BackColor = Color.DarkSlateGray
		Chart.BackStyle = Chart.Backgrounds.GradientLight
		Chart.FontColor = Color.LightCyan
		Chart.ForeColor = Color.Honeydew
		Chart.TrendColor = Color.Snow
		Chart.TrendColorNegative = Color.Crimson
		Chart.TrendColorPositive = Color.LightSlateGray

		' The volume color repeats the LightCyan of the price line, at alpha 64.
		Volume.Color = Color.FromArgb(64, Color.LightCyan.R, Color.LightCyan.G, Color.LightCyan.B)
		Volume.Style = Indicator.Volume.Styles.ColumnsThin
		Volume.Height = 30
		Line.Color = Color.LightCyan
		Line.Size = 1
		Line.Style = Indicator.Line.Styles.Solid
		Average.Color = Color.Aquamarine
		Average.Size = 1
		Average.Style = Indicator.Average.Styles.Solid

		FormatVolume(Chart, Volume)
		FormatData(Chart, Line)
		FormatAverage(Chart, Average)

	End Sub

	Friend Shared Sub ApplyPresetDarkBrown(ByRef Chart As Chart, ByVal Preset As Chart.Presets)

		Dim Volume As Indicator.Volume
		Dim Line As Indicator.Line
		Dim Average As Indicator.Average

		Volume = New Indicator.Volume
		Line = New Indicator.Line
		Average = New Indicator.Average

		Chart.BackColor = Color.FromArgb(96, 53, 56)
		Chart.BackStyle = Chart.Backgrounds.TextureLight
		Chart.FontColor = Color.Silver
		Chart.ForeColor = Color.FromArgb(179, 159, 149)
		Chart.TrendColor = Color.White
		' TrendColor and the negative trend are both white, and the positive trend is transparent.
		Chart.TrendColorNegative = Color.White
		Chart.TrendColorPositive = Color.Transparent

		' Equal RGB components of 225 give a light gray. At alpha 64 it lightens the dark brown
		' background only slightly.
		Volume.Color = Color.FromArgb(64, 225, 225, 225)
		Volume.Style = Indicator.Volume.Styles.ColumnsWide
		Volume.Height = 30
		Line.Color = Color.White
		Line.Size = 2
		Line.Style = Indicator.Line.Styles.Solid
		Average.Color = Color.Silver
		Average.Size = 1
		Average.Style = Indicator.Average.Styles.Solid

		FormatVolume(Chart, Volume)
		FormatData(Chart, Line)
		FormatAverage(Chart, Average)

	End Sub

	Friend Shared Sub ApplyPresetDarkBlue(ByRef Chart As Chart, ByVal Preset As Chart.Presets)

		Dim Volume As Indicator.Volume
		Dim Line As Indicator.Line
		Dim Average As Indicator.Average

		Volume = New Indicator.Volume
		Line = New Indicator.Line
		Average = New Indicator.Average

		Chart.BackColor = Color.FromArgb(0, 0, 64)
		Chart.BackStyle = Chart.Backgrounds.TextureDark
		Chart.FontColor = Color.LightCyan
		Chart.ForeColor = Color.White
		Chart.TrendColor = Color.Gold
		Chart.TrendColorNegative = Color.Gold
		' The positive trend color is the same opaque RGB as BackColor, so it matches the
		' background exactly.
		Chart.TrendColorPositive = Color.FromArgb(0, 0, 64)

		' Alpha 164 is about 64 percent opacity, more solid than the alpha-64 volume colors in
		' most other presets.
		Volume.Color = Color.FromArgb(164, 225, 225, 255)
		Volume.Style = Indicator.Volume.Styles.CurveSolid
		Volume.Height = 30
		Line.Color = Color.Khaki
		Line.Size = 2
		Line.Style = Indicator.Line.Styles.Solid
		Average.Color = Color.Coral
		Average.Size = 1
		Average.Style = Indicator.Average.Styles.Solid

		FormatVolume(Chart, Volume)
		FormatData(Chart, Line)
		FormatAverage(Chart, Average)

	End Sub

	Friend Shared Sub ApplyPresetGradientBlue(ByRef Chart As Chart, ByVal Preset As Chart.Presets)

		Dim Volume As Indicator.Volume
		Dim Line As Indicator.Line
		Dim Average As Indicator.Average

		Volume = New Indicator.Volume
		Line = New Indicator.Line
		Average = New Indicator.Average

		Chart.BackColor = Color.FromArgb(32, 32, 96)
		Chart.BackStyle = Chart.Backgrounds.GradientDark
		Chart.FontColor = Color.Azure
		Chart.ForeColor = Color.Azure
		Chart.TrendColor = Color.Azure
		' Black for the negative trend is the only dark element here. Everything else uses Azure
		' or light blues.
		Chart.TrendColorNegative = Color.Black
		Chart.TrendColorPositive = Color.Azure

		Volume.Color = Color.FromArgb(128, 192, 192, 225)
		Volume.Style = Indicator.Volume.Styles.ColumnsThin
		Volume.Height = 30
		Line.Color = Color.Azure
		Line.Size = 1
		Line.Style = Indicator.Line.Styles.Solid
		Average.Color = Color.PowderBlue
		Average.Size = 1
		Average.Style = Indicator.Average.Styles.Solid

		FormatVolume(Chart, Volume)
		FormatData(Chart, Line)
		FormatAverage(Chart, Average)

	End Sub

	Friend Shared Sub ApplyPresetHighContrast(ByRef Chart As Chart, ByVal Preset As Chart.Presets)

		Dim Volume As Indicator.Volume
		Dim Line As Indicator.Line
		Dim Average As Indicator.Average

		Volume = New Indicator.Volume
		Line = New Indicator.Line
		Average = New Indicator.Average

		Chart.BackColor = Color.Black
		' This is the only preset that uses Backgrounds.Solid. The other presets use a gradient or
		' texture.
		Chart.BackStyle = Chart.Backgrounds.Solid
		Chart.FontColor = Color.Honeydew
		Chart.ForeColor = Color.Honeydew
		' TrendColor and the positive trend share the same green at alpha 164. The negative trend
		' is black at that alpha, set against the black background.
		Chart.TrendColor = Color.FromArgb(164, 0, 255, 0)
		Chart.TrendColorNegative = Color.FromArgb(164, 0, 0, 0)
		Chart.TrendColorPositive = Color.FromArgb(164, 0, 255, 0)

		Volume.Color = Color.FromArgb(64, 192, 255, 192)
		Volume.Style = Indicator.Volume.Styles.ColumnsThin
		Volume.Height = 30
		Line.Color = Color.LightGoldenrodYellow
		Line.Size = 1
		Line.Style = Indicator.Line.Styles.Solid
		Average.Color = Color.Honeydew
		Average.Size = 1
		Average.Style = Indicator.Average.Styles.Solid

		FormatVolume(Chart, Volume)
		FormatData(Chart, Line)
		FormatAverage(Chart, Average)

	End Sub

End Class
