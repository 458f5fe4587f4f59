Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Windows.Forms.DataVisualization.Charting
Imports Mini_Shipwreck_Experiment
Imports Xunit

''' <summary>
''' Each test opens Form1 as Main does and works it through its controls, as a user would. Modal
''' dialogs are answered from a timer that ticks inside their own message loop.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test and disposes it afterwards, so every
    ''' test gets its own form and nothing carries over between tests.
    ''' </summary>
    Private ReadOnly form As New Form1

    Public Sub New()
        form.Show()
        ' Show raises the form's Load event; DoEvents then pumps the queued messages so the form
        ' is laid out before a test reads or clicks its controls.
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    ''' <summary>
    ''' Depth first, each control before its children, so Find returns the first match in that
    ''' order.
    ''' </summary>
    Private Shared Iterator Function AllControls(parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each child In AllControls(c)
                Yield child
            Next
        Next
    End Function

    Private Shared Function Find(Of T As Control)(parent As Control, Optional text As String = Nothing) As T
        Return AllControls(parent).OfType(Of T)().First(Function(c) text Is Nothing OrElse c.Text = text)
    End Function

    Private Sub Click(text As String)
        Find(Of Button)(form, text).PerformClick()
    End Sub

    Private ReadOnly Property Chart As Chart
        Get
            Return Find(Of Chart)(form)
        End Get
    End Property

    Private ReadOnly Property Objects As ListBox
        Get
            Return Find(Of ListBox)(form)
        End Get
    End Property

    ' The name box is the single-line text box; the observation note box is multi-line.
    Private Function TextBox(multiline As Boolean) As TextBox
        ' Only text boxes whose parent is the first Panel in the walk count, so text boxes in
        ' other containers are passed over.
        Return AllControls(form).OfType(Of TextBox)().First(Function(t) t.Multiline = multiline AndAlso t.Parent Is Find(Of Panel)(form))
    End Function

    ' Runs answer on the next form that opens. Call it before the click that opens one.
    Private Sub Answer(answer As Action(Of Form))
        ' A WinForms timer ticks on whatever message loop is running, including the nested one of
        ' a modal dialog or message box, so it can reach a dialog that blocks the click that
        ' opened it.
        Dim watch As New Timer With {.Interval = 20}
        AddHandler watch.Tick, Sub()
                                   ' Any open form other than the main one counts as the dialog;
                                   ' until one opens, the tick returns and the timer tries again
                                   ' 20 ms later.
                                   Dim dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot form)
                                   If dialog Is Nothing Then Return
                                   ' Disposed before answering, so it cannot tick again inside a
                                   ' modal loop that the answer itself opens and act twice on the
                                   ' same dialog.
                                   watch.Dispose()
                                   answer(dialog)
                               End Sub
        watch.Start()
    End Sub

    ' Clicks OK on a message box and returns its message.
    Private Shared Function Dismiss(box As Form) As String
        Find(Of Button)(box, "OK").PerformClick()
        Return CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
    End Function

    Private Sub AddObject(name As String, material As String)
        TextBox(False).Text = name
        Find(Of ComboBox)(form).SelectedItem = material
        Click("Add")
    End Sub

    ' Ticks of the form's own timer, without waiting a second for each.
    Private Sub Tick(Optional count As Integer = 1)
        ' OnTick raises the Tick event at once, whether or not the timer is enabled, so each call
        ' is one synchronous tick of the form's handler.
        Dim timer = GetType(Form1).GetField("timerTick", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
        Dim onTick = GetType(Timer).GetMethod("OnTick", BindingFlags.NonPublic Or BindingFlags.Instance)
        For i = 1 To count
            onTick.Invoke(timer, {EventArgs.Empty})
        Next
    End Sub

    Private Function LastPoint(series As Integer) As DataPoint
        Dim points = Chart.Series(series).Points
        Return points(points.Count - 1)
    End Function

    ' Saves through the dialog to a new file and returns its lines, or Nothing when none was written.
    Private Function Export(save As Boolean) As String()
        ' A unique file in the temp folder, so a missing file afterwards shows the dialog wrote
        ' nothing.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".csv")
        Dim said As String = Nothing
        Answer(Sub(dialog)
                   ' The save dialog's file name box is found by its suggested name and given the
                   ' full path.
                   Find(Of ComboBox)(dialog, "ShipwreckObservations.csv").Text = path
                   ' Registered before Save is clicked, since the confirmation box opens after the
                   ' dialog closes, while Click("Export CSV") is still running.
                   If save Then Answer(Sub(box) said = Dismiss(box))
                   Find(Of Button)(dialog, If(save, "Save", "Cancel")).PerformClick()
               End Sub)
        Click("Export CSV")
        ' Cancel leaves no file, so the confirmation is only checked after a save.
        If Not File.Exists(path) Then Return Nothing
        Assert.Equal("Export complete.", said)
        Dim lines = File.ReadAllLines(path)
        File.Delete(path)
        Return lines
    End Function

    <Fact>
    Public Sub MainOpensTheDashboardWithItsChart()
        Dim shown As Form = Nothing, chart As Chart = Nothing, start As Button = Nothing
        ' The window Main shows is the first other open form; its controls are collected before
        ' Close, so they can be checked after Main returns.
        Answer(Sub(window)
                   shown = window
                   chart = AllControls(window).OfType(Of Chart)().FirstOrDefault()
                   start = AllControls(window).OfType(Of Button)().FirstOrDefault(Function(b) b.Text = "▶ Start")
                   window.Close()
               End Sub)
        Form1.Main()

        Assert.Equal("Shipwreck Experiment — Lab Dashboard", shown.Text)
        Assert.NotNull(start)
        Dim area = chart.ChartAreas(0)
        Assert.Equal("Simulated Time (hours)", area.AxisX.Title)
        Assert.Equal("Degradation (%)", area.AxisY.Title)
        Assert.Equal({0.0, 100.0}, {area.AxisY.Minimum, area.AxisY.Maximum})
        Assert.Equal(Docking.Bottom, chart.Legends(0).Docking)
    End Sub

    <Fact>
    Public Sub AddListsTheObjectAndGivesItASeriesInItsMaterialColour()
        AddObject("Iron Nail", "Metal - Iron")

        Assert.Equal({"Iron Nail (Metal - Iron)"}, Objects.Items.Cast(Of String)())
        Dim series = Assert.Single(Chart.Series)
        Assert.Equal(Drawing.Color.IndianRed, series.Color)
        Assert.Equal(SeriesChartType.Line, series.ChartType)
        Assert.Equal("Legend", series.Legend)
        Assert.Equal("", TextBox(False).Text)

        ' Since the chart refuses two series of one name, this also checks that series names
        ' differ even when object names match.
        AddObject("Iron Nail", "Paper")
        Assert.Equal({"Iron Nail (Metal - Iron)", "Iron Nail (Paper)"}, Objects.Items.Cast(Of String)())
        Assert.Equal({"Iron Nail", "Iron Nail"}, Chart.Series.Select(Function(s) s.LegendText))
    End Sub

    <Fact>
    Public Sub AddWithABlankNameWarnsAndAddsNothing()
        Dim said As String = Nothing
        Answer(Sub(box) said = Dismiss(box))
        TextBox(False).Text = "   "
        Click("Add")

        Assert.Equal("Enter a name for the object.", said)
        Assert.Empty(Objects.Items)
        Assert.Empty(Chart.Series)
    End Sub

    <Fact>
    Public Sub RemoveTakesTheSelectedObjectAndKeepsTheRestAligned()
        AddObject("Letter", "Paper")
        AddObject("Bottle", "Plastic")
        AddObject("Can", "Metal - Aluminum")
        Click("Remove")
        Assert.Equal(3, Chart.Series.Count)

        Objects.SelectedIndex = 1
        Click("Remove")
        ' One tick after removal shows that the second series now belongs to Can, so list items
        ' and series stay paired by index.
        Click("▶ Start")
        Tick()

        Assert.Equal({"Letter (Paper)", "Can (Metal - Aluminum)"}, Objects.Items.Cast(Of String)())
        Assert.Equal({Drawing.Color.SaddleBrown, Drawing.Color.Gray}, Chart.Series.Select(Function(s) s.Color))
        Assert.StartsWith("Can (Metal - Aluminum)", LastPoint(1).ToolTip)
    End Sub

    <Fact>
    Public Sub StartPauseAndResumeAdvanceTimeOnTheTimersTicks()
        AddObject("Letter", "Paper")
        Dim elapsed = Find(Of Label)(form, "Simulated time: 0.0 h")

        Click("▶ Start")
        Dim deadline = DateTime.Now.AddSeconds(5)
        ' Waits up to five seconds for the form's own timer to tick once, which shows that Start
        ' enabled it.
        While Chart.Series(0).Points.Count = 0 AndAlso DateTime.Now < deadline
            Application.DoEvents()
        End While
        Click("⏸ Pause")
        ' These ticks run even though the timer is stopped, so the checks below show the form
        ' ignores ticks while paused: time stays at 1.0 h with one point.
        Tick(3)

        Assert.Equal("Simulated time: 1.0 h", elapsed.Text)
        Assert.Single(Chart.Series(0).Points)
        Click("▶ Start")
        Tick()
        Assert.Equal("Simulated time: 2.0 h", elapsed.Text)
        Assert.Contains("Degradation: 0.6%", LastPoint(0).ToolTip)
    End Sub

    <Fact>
    Public Sub TimePerTickFollowsSpeedOrRealTime()
        Dim elapsed = Find(Of Label)(form, "Simulated time: 0.0 h")
        Find(Of NumericUpDown)(form).Value = 2
        Click("▶ Start")
        Tick()
        Assert.Equal("Simulated time: 0.5 h", elapsed.Text)

        Find(Of CheckBox)(form).Checked = False
        ' With real time on, each tick adds one second: 0.5 + 360 / 3600 = 0.6 h.
        Tick(360)
        Assert.Equal("Simulated time: 0.6 h", elapsed.Text)
    End Sub

    <Fact>
    Public Sub EachMaterialDegradesByItsLifespanAndCurve()
        Dim materials = {"Paper", "Plastic", "Metal - Iron", "Metal - Aluminum", "Metal - Stainless Steel"}
        For Each material In materials
            AddObject(material, material)
        Next
        Click("▶ Start")
        ' At one hour per tick, Points(23) is each series' reading at 24 h, and the last word of
        ' its tooltip is the degradation percentage.
        Tick(24)

        Assert.Equal({"33.0", "15.5", "4.8", "6.0", "11.0"},
                     Chart.Series.Select(Function(s) s.Points(23).ToolTip.Split(" "c).Last().TrimEnd("%"c)))
    End Sub

    <Fact>
    Public Sub AgeCountsFromAddingAndDegradationStopsAt100()
        AddObject("Letter", "Paper")
        Click("▶ Start")
        Tick(30)
        ' Nail joins at 30 h, so its first point, at 31 h, is one hour old (0.1%) and its
        ' thirtieth, at 60 h, is thirty hours old (6.3%).
        AddObject("Nail", "Metal - Iron")
        Tick(30)

        Assert.Contains("Degradation: 100.0%", LastPoint(0).ToolTip)
        Assert.Equal(30, Chart.Series(1).Points.Count)
        Assert.Contains("Time: 31.0 h", Chart.Series(1).Points(0).ToolTip)
        Assert.Contains("Degradation: 0.1%", Chart.Series(1).Points(0).ToolTip)
        Assert.Contains("Degradation: 6.3%", LastPoint(1).ToolTip)
    End Sub

    <Fact>
    Public Sub ClickingAPointAnnotatesIt()
        AddObject("Nail", "Metal - Iron")
        Click("▶ Start")
        Tick(2)
        Dim chart = Me.Chart
        ' Invoking the protected method by reflection still dispatches to Chart's override, which
        ' calls the base to raise MouseClick for the form's handler.
        Dim onMouseClick = GetType(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim clickAt = Sub(x As Integer, y As Integer) onMouseClick.Invoke(chart, {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
        ' Scans every pixel row by row until HitTest reports the second point, so the click lands
        ' on its marker wherever the layout put it.
        Dim hit = Enumerable.Range(0, chart.Width * chart.Height).Select(Function(i) New Drawing.Point(i Mod chart.Width, i \ chart.Width)).
            First(Function(p) chart.HitTest(p.X, p.Y).PointIndex = 1)
        Dim point = chart.Series(0).Points(1)

        ' A click on no marker must open no dialog, so the answer is registered only after it; an
        ' unanswered dialog would block here.
        clickAt(5, 5)
        Answer(Sub(box)
                   Find(Of TextBox)(box).Text = "Rust"
                   Find(Of Button)(box, "OK").PerformClick()
               End Sub)
        clickAt(hit.X, hit.Y)
        Assert.Equal("★ Rust", point.Label)
        Assert.Equal(Drawing.Color.Gold, point.MarkerColor)

        Dim offered As String = Nothing
        Answer(Sub(box)
                   offered = Find(Of TextBox)(box).Text
                   Find(Of Button)(box, "Cancel").PerformClick()
               End Sub)
        ' A second click offers the existing note without its star; cancelling leaves the label as
        ' it was.
        clickAt(hit.X, hit.Y)
        Assert.Equal("Rust", offered)
        Assert.Equal("★ Rust", point.Label)
        Assert.Null(chart.Series(0).Points(0).Label)
    End Sub

    <Fact>
    Public Sub ObservationsAreStampedWithTheSelectedObject()
        AddObject("Nail", "Metal - Iron")
        Click("▶ Start")
        Tick()
        Objects.SelectedIndex = 0
        TextBox(True).Text = "Orange flakes"
        Click("Add Observation")
        Assert.Equal("", TextBox(True).Text)
        Objects.SelectedIndex = -1
        TextBox(True).Text = "Water cloudy"
        Click("Add Observation")
        ' A blank note adds no row: the export holds only the two rows checked below.
        TextBox(True).Text = "  "
        Click("Add Observation")

        ' Skip(1) drops the header; column 0 is the wall-clock stamp, checked on its own because
        ' its value varies.
        Dim rows = Export(True).Skip(1).Select(Function(r) r.Split(","c)).ToArray()
        Assert.Equal({"1.00,Nail,Orange flakes", "1.00,,Water cloudy"}, rows.Select(Function(r) String.Join(",", r.Skip(1))))
        Assert.True(DateTime.Now - DateTime.Parse(rows(0)(0)) < TimeSpan.FromMinutes(1))
    End Sub

    <Fact>
    Public Sub ExportWritesTheHeaderAndRowsOnlyWhenSaved()
        TextBox(True).Text = "Start of run"
        Click("Add Observation")

        Assert.Null(Export(False))
        Dim lines = Export(True)
        Assert.Equal("Time,SimHours,Object,Note", lines(0))
        Assert.EndsWith(",0.00,,Start of run", lines(1))
        Assert.Equal(2, lines.Length)

        ' A note with a comma, quotes and a line break must be written as one quoted CSV field
        ' with each quote doubled.
        TextBox(True).Text = "Cloudy, ""grey""" & vbLf & "then clear"
        Click("Add Observation")
        ' ReadAllLines splits the field at its embedded line break, so the lines are joined back
        ' with vbLf before the check.
        Assert.EndsWith(",0.00,,""Cloudy, """"grey""""" & vbLf & "then clear""", String.Join(vbLf, Export(True)))
    End Sub

    <Fact>
    Public Sub ThemeTogglesBetweenDarkAndLight()
        Dim area = Chart.ChartAreas(0)
        Click("🌗 Toggle Theme")
        Assert.Equal(Drawing.Color.FromArgb(25, 25, 30), form.BackColor)
        Assert.Equal(Drawing.Color.FromArgb(35, 35, 40), Find(Of Panel)(form).BackColor)
        Assert.Equal(Drawing.Color.FromArgb(45, 45, 50), Objects.BackColor)
        Assert.Equal(Drawing.Color.FromArgb(45, 45, 50), TextBox(True).BackColor)
        Assert.Equal(Drawing.Color.FromArgb(30, 30, 35), Chart.BackColor)
        Assert.Equal(Drawing.Color.FromArgb(20, 20, 25), area.BackColor)
        Assert.Equal(Drawing.Color.WhiteSmoke, area.AxisX.LabelStyle.ForeColor)
        Assert.Equal(Drawing.Color.Gainsboro, area.AxisY.TitleForeColor)

        ' The toggle's caption follows the theme, so this click and the check below find the same
        ' button by its new text.
        Click("☀ Light Mode")
        Assert.NotNull(Find(Of Button)(form, "🌗 Dark Mode"))
        Assert.Equal(Drawing.Color.WhiteSmoke, form.BackColor)
        Assert.Equal(Drawing.Color.White, area.BackColor)
        Assert.Equal(Drawing.Color.Black, area.AxisY.LabelStyle.ForeColor)
    End Sub
End Class
