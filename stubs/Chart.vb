' Stand-in for the .NET Framework charting control (System.Windows.Forms.DataVisualization),
' which Mono lacks: Mono's own assembly of that name is an empty skeleton. It holds only the
' types and members that the program uses, draws a plain line chart from their values and
' hit-tests the drawn markers.
Imports System.Collections.ObjectModel
Imports System.Drawing

Namespace System.Windows.Forms.DataVisualization.Charting

    Public Enum SeriesChartType
        Line
    End Enum

    Public Enum MarkerStyle
        Circle
    End Enum

    Public Enum Docking
        Bottom
    End Enum

    Public Enum ChartElementType
        [Nothing]
        DataPoint
    End Enum

    ''' <summary>
    ''' A list that tells its chart to redraw when an item is added or removed.
    ''' </summary>
    Public Class ChartList(Of T)
        Inherits Collection(Of T)

        Friend Changed As Action

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item)
            Changed?.Invoke()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            Changed?.Invoke()
        End Sub
    End Class

    ''' <summary>
    ''' Like the real control's collection, it refuses a second series with a name already in use.
    ''' </summary>
    Public Class SeriesCollection
        Inherits ChartList(Of Series)

        Protected Overrides Sub InsertItem(index As Integer, item As Series)
            If Items.Any(Function(s) s.Name = item.Name) Then
                Throw New ArgumentException($"A chart element with the name '{item.Name}' already exists in the 'SeriesCollection'.")
            End If
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    ''' <summary>
    ''' Position and size in percent of the chart area.
    ''' </summary>
    Public Class ElementPosition
        Friend ReadOnly X, Y, Width, Height As Single

        Public Sub New(x As Single, y As Single, width As Single, height As Single)
            Me.X = x : Me.Y = y : Me.Width = width : Me.Height = height
        End Sub
    End Class

    Public Class LabelStyle
        Public Property Font As Font = Control.DefaultFont
        Public Property ForeColor As Color = Color.Black
    End Class

    Public Class Grid
        Public Property LineColor As Color = Color.Gray
    End Class

    ''' <summary>
    ''' An unset Minimum or Maximum follows the smallest or largest value of the points.
    ''' </summary>
    Public Class Axis
        Public Property Title As String = ""
        Public Property TitleFont As Font = Control.DefaultFont
        Public Property TitleForeColor As Color = Color.Black
        Public Property LabelStyle As New LabelStyle
        Public Property MajorGrid As New Grid
        Public Property Minimum As Double = Double.NaN
        Public Property Maximum As Double = Double.NaN
    End Class

    Public Class ChartArea
        Public Property AxisX As New Axis
        Public Property AxisY As New Axis
        Public Property BackColor As Color = Color.White
        ''' <summary>
        ''' Left unset this stays Nothing, and Measure then throws on it, unlike the real control,
        ''' which starts every area with an automatic inner plot position.
        ''' </summary>
        Public Property InnerPlotPosition As ElementPosition

        ''' <summary>
        ''' The chart draws one area, so the name is not looked up.
        ''' </summary>
        Public Sub New(name As String)
        End Sub
    End Class

    Public Class Legend
        ''' <summary>
        ''' A new legend reads Bottom here, the enum's only value, where the real control's legends
        ''' dock Right by default.
        ''' </summary>
        Public Property Docking As Docking
        Public Property Font As Font = Control.DefaultFont

        ''' <summary>
        ''' The chart draws one legend, at the bottom, so the name is not looked up.
        ''' </summary>
        Public Sub New(name As String)
        End Sub
    End Class

    ''' <summary>
    ''' ToolTip and LabelAngle are kept, not used: the label is drawn level.
    ''' </summary>
    Public Class DataPoint
        Friend ReadOnly XValue, YValue As Double
        Public Property ToolTip As String
        Public Property Tag As Object
        Public Property MarkerColor As Color
        Public Property Label As String
        Public Property LabelForeColor As Color = Color.Black
        Public Property LabelAngle As Integer
        Public Property LabelBackColor As Color

        Public Sub New(x As Double, y As Double)
            XValue = x : YValue = y
        End Sub
    End Class

    Public Class Series
        Friend ReadOnly Name As String
        ''' <summary>
        ''' Defaults to Line and every series is drawn as a line whatever this holds; the real
        ''' series defaults to Column.
        ''' </summary>
        Public Property ChartType As SeriesChartType
        Public Property ChartArea As String
        Public Property BorderWidth As Integer = 1
        ''' <summary>
        ''' Starts Black, where the real series starts with an empty colour that the chart's palette
        ''' fills in.
        ''' </summary>
        Public Property Color As Color = Color.Black
        Public Property Legend As String
        Public Property LegendText As String
        ''' <summary>
        ''' Defaults to Circle and DrawPoint always draws a filled circle; the real series defaults
        ''' to None, showing no markers.
        ''' </summary>
        Public Property MarkerStyle As MarkerStyle
        Public Property MarkerSize As Integer = 5
        Public ReadOnly Property Points As New ChartList(Of DataPoint)

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class HitTestResult
        Public Property ChartElementType As ChartElementType
        Public Property Series As Series
        Public Property PointIndex As Integer = -1
    End Class

    Public Class Chart
        Inherits Control

        Public ReadOnly Property ChartAreas As New ChartList(Of ChartArea)
        Public ReadOnly Property Legends As New ChartList(Of Legend)
        Public ReadOnly Property Series As New SeriesCollection

        ' Set by Measure from the first area, the legend and the points. Drawing and HitTest map
        ' values to pixels through them.
        Private plot As RectangleF
        Private xRange, yRange As (Low As Double, High As Double)

        Public Sub New()
            DoubleBuffered = True
            ResizeRedraw = True
            BackColor = Color.White
            Series.Changed = AddressOf SeriesChanged
        End Sub

        ' A series' points redraw the chart once the series is on it.
        Private Sub SeriesChanged()
            For Each s In Series
                s.Points.Changed = AddressOf Invalidate
            Next
            Invalidate()
        End Sub

        ' The program's click handler may label a point, so the chart redraws after it.
        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            Invalidate()
        End Sub

        ''' <summary>
        ''' Only point markers are found, any other pixel giving ChartElementType Nothing, where the
        ''' real control also reports the plot area, axes, legend and other elements.
        ''' </summary>
        Public Function HitTest(x As Integer, y As Integer) As HitTestResult
            Measure()
            For Each s In Series
                For i = 0 To s.Points.Count - 1
                    Dim centre = Map(s.Points(i).XValue, s.Points(i).YValue)
                    If (centre.X - x) ^ 2 + (centre.Y - y) ^ 2 <= (s.MarkerSize / 2) ^ 2 Then
                        Return New HitTestResult With {.ChartElementType = ChartElementType.DataPoint, .Series = s, .PointIndex = i}
                    End If
                Next
            Next
            Return New HitTestResult
        End Function

        Private Function LegendHeight() As Integer
            Return If(Legends.Count > 0, Legends(0).Font.Height + 10, 0)
        End Function

        Private Sub Measure()
            Dim area = ChartAreas(0), position = area.InnerPlotPosition
            Dim areaHeight = Height - LegendHeight()
            plot = New RectangleF(Width * position.X / 100, areaHeight * position.Y / 100, Width * position.Width / 100, areaHeight * position.Height / 100)
            Dim points = Series.SelectMany(Function(s) s.Points)
            xRange = Range(area.AxisX, points.Select(Function(d) d.XValue))
            yRange = Range(area.AxisY, points.Select(Function(d) d.YValue))
        End Sub

        ''' <summary>
        ''' Auto limits are the exact smallest and largest values, 0 with no points and low + 1 when
        ''' they meet; the real control widens them to round intervals.
        ''' </summary>
        Private Shared Function Range(axis As Axis, values As IEnumerable(Of Double)) As (Low As Double, High As Double)
            Dim low = If(Double.IsNaN(axis.Minimum), values.DefaultIfEmpty(0).Min(), axis.Minimum)
            Dim high = If(Double.IsNaN(axis.Maximum), values.DefaultIfEmpty(0).Max(), axis.Maximum)
            Return (low, If(high > low, high, low + 1))
        End Function

        Private Function Map(x As Double, y As Double) As PointF
            Return New PointF(CSng(plot.Left + (x - xRange.Low) / (xRange.High - xRange.Low) * plot.Width),
                              CSng(plot.Bottom - (y - yRange.Low) / (yRange.High - yRange.Low) * plot.Height))
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If ChartAreas.Count = 0 Then Return
            Measure()
            Dim g = e.Graphics
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using back As New SolidBrush(ChartAreas(0).BackColor)
                g.FillRectangle(back, plot)
            End Using
            DrawAxis(g, ChartAreas(0).AxisX, True)
            DrawAxis(g, ChartAreas(0).AxisY, False)
            For Each s In Series
                Dim centres = s.Points.Select(Function(d) Map(d.XValue, d.YValue)).ToArray()
                If centres.Length > 1 Then
                    Using line As New Pen(s.Color, s.BorderWidth)
                        g.DrawLines(line, centres)
                    End Using
                End If
                For i = 0 To centres.Length - 1
                    DrawPoint(g, s, s.Points(i), centres(i))
                Next
            Next
            DrawLegend(g)
        End Sub

        ' Grid lines at five even steps, numbered, and the title beyond the numbers.
        Private Sub DrawAxis(g As Graphics, axis As Axis, horizontal As Boolean)
            Dim range = If(horizontal, xRange, yRange)
            Dim font = axis.LabelStyle.Font
            Using grid As New Pen(axis.MajorGrid.LineColor), numbers As New SolidBrush(axis.LabelStyle.ForeColor), title As New SolidBrush(axis.TitleForeColor)
                For i = 0 To 5
                    Dim value = range.Low + (range.High - range.Low) * i / 5
                    Dim text = value.ToString("0.##")
                    Dim size = g.MeasureString(text, font)
                    If horizontal Then
                        Dim x = Map(value, yRange.Low).X
                        g.DrawLine(grid, x, plot.Top, x, plot.Bottom)
                        g.DrawString(text, font, numbers, x - size.Width / 2, plot.Bottom + 2)
                    Else
                        Dim y = Map(xRange.Low, value).Y
                        g.DrawLine(grid, plot.Left, y, plot.Right, y)
                        g.DrawString(text, font, numbers, plot.Left - size.Width - 2, y - size.Height / 2)
                    End If
                Next
                Dim titleSize = g.MeasureString(axis.Title, axis.TitleFont)
                If horizontal Then
                    g.DrawString(axis.Title, axis.TitleFont, title, plot.Left + (plot.Width - titleSize.Width) / 2, plot.Bottom + font.Height + 4)
                Else
                    Dim state = g.Save()
                    g.TranslateTransform(2, plot.Top + (plot.Height + titleSize.Width) / 2)
                    g.RotateTransform(-90)
                    g.DrawString(axis.Title, axis.TitleFont, title, 0, 0)
                    g.Restore(state)
                End If
            End Using
        End Sub

        Private Sub DrawPoint(g As Graphics, s As Series, d As DataPoint, centre As PointF)
            Dim radius = s.MarkerSize / 2.0F
            Using marker As New SolidBrush(If(d.MarkerColor.IsEmpty, s.Color, d.MarkerColor))
                g.FillEllipse(marker, centre.X - radius, centre.Y - radius, s.MarkerSize, s.MarkerSize)
            End Using
            If String.IsNullOrEmpty(d.Label) Then Return
            Dim size = g.MeasureString(d.Label, Font)
            Dim box As New RectangleF(centre.X + radius, centre.Y - radius - size.Height, size.Width, size.Height)
            Using back As New SolidBrush(d.LabelBackColor), fore As New SolidBrush(d.LabelForeColor)
                g.FillRectangle(back, box)
                g.DrawString(d.Label, Font, fore, box.Location)
            End Using
        End Sub

        ' Each series' colour and legend text (or name) in one row, centred at the bottom.
        Private Sub DrawLegend(g As Graphics)
            If Legends.Count = 0 Then Return
            Dim font = Legends(0).Font
            Dim texts = Series.Select(Function(s) If(s.LegendText, s.Name)).ToArray()
            Dim widths = texts.Select(Function(t) font.Height + g.MeasureString(t, font).Width + 10).ToArray()
            Dim x = (Width - widths.Sum()) / 2, y = Height - LegendHeight() + 5
            Using text As New SolidBrush(ForeColor)
                For i = 0 To Series.Count - 1
                    Using swatch As New SolidBrush(Series(i).Color)
                        g.FillRectangle(swatch, x, y + 2, font.Height - 4, font.Height - 4)
                    End Using
                    g.DrawString(texts(i), font, text, x + font.Height, y)
                    x += widths(i)
                Next
            End Using
        End Sub
    End Class

End Namespace
