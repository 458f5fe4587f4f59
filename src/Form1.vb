' Runs a Windows Forms dashboard that simulates objects degrading over simulated hours and draws
' each object as a line on a chart. The constructor builds the left control panel and then the
' chart. A one-second timer then drives the run: each tick advances the simulated clock and adds a
' point for every tracked object, using its material's lifespan and curve exponent. The objects
' list, the list box and the chart series must stay in step, because removal by list box index
' touches all three. Observations are logged separately with wall-clock and simulated time and
' exported to CSV, and clicking a chart point attaches a note to it.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports System.Windows.Forms.DataVisualization.Charting

Public Class Form1

    ''' <summary>
    ''' Starts False, but ApplyTheme is not called at startup, so the form shows default colors
    ''' until the first toggle, which switches to dark.
    ''' </summary>
    Private isDarkTheme As Boolean = False

    ''' <summary>
    ''' Kept in the same order as the lstObjects items, because BtnRemove_Click and
    ''' BtnLogObservation_Click index this list with the list box's SelectedIndex.
    ''' </summary>
    Private objects As New List(Of ShipObject)
    Private observations As New List(Of Observation)
    ''' <summary>
    ''' Simulated clock in hours; only TimerTick_Tick advances it and nothing resets it, so pausing
    ''' and restarting resumes from the same time.
    ''' </summary>
    Private simHoursElapsed As Double = 0
    Private isRunning As Boolean = False

    ''' <summary>
    ''' One tracked object. StartSimHours holds the simulated time when it was added, so its own age
    ''' drives its degradation rather than the global clock, and Series is the chart line that its
    ''' points are appended to.
    ''' </summary>
    Private Class ShipObject
        Public Property Id As Guid = Guid.NewGuid()
        Public Property Name As String
        Public Property Material As String
        Public Property StartSimHours As Double
        Public Property Series As Series
    End Class

    ''' <summary>
    ''' A free-text log entry made by BtnLogObservation_Click, holding both the wall-clock moment
    ''' and the simulated hour; ObjectName is empty when no object was selected.
    ''' </summary>
    Private Class Observation
        Public Property TimeSimHours As Double
        Public Property RealTime As DateTime
        Public Property ObjectName As String
        Public Property Note As String
    End Class

    Public Sub New()
        Me.Text = "Shipwreck Experiment — Lab Dashboard"
        Me.Width = 1200
        Me.Height = 750
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Font = New Font("Segoe UI", 11, FontStyle.Regular)

        ' InitializeControls must run before InitializeChart, because the chart's tooltip is set
        ' on the ToolTip created there.
        InitializeControls()
        InitializeChart()

        ' TimerTick_Tick also reads back the 1000 ms interval to size each step, so changing it
        ' changes the simulated time per tick.
        timerTick = New Timer With {.Interval = 1000}
        AddHandler timerTick.Tick, AddressOf TimerTick_Tick
    End Sub

    Private Sub InitializeControls()
        pnlLeft = New Panel With {
            .Left = 10, .Top = 10, .Width = 380, .Height = 690, .BorderStyle = BorderStyle.FixedSingle
        }
        Me.Controls.Add(pnlLeft)

        lblInstructions = New Label With {.Text = "Shipwreck Lab Controls", .Font = New Font("Segoe UI", 13, FontStyle.Bold), .Left = 10, .Top = 10, .AutoSize = True}
        pnlLeft.Controls.Add(lblInstructions)

        lstObjects = New ListBox With {.Left = 10, .Top = 50, .Width = 350, .Height = 200}
        pnlLeft.Controls.Add(lstObjects)

        Dim lblName As New Label With {.Text = "Object name:", .Left = 10, .Top = 260}
        pnlLeft.Controls.Add(lblName)

        txtName = New TextBox With {.Left = 10, .Top = 285, .Width = 250}
        pnlLeft.Controls.Add(txtName)

        Dim lblMat As New Label With {.Text = "Material:", .Left = 10, .Top = 320}
        pnlLeft.Controls.Add(lblMat)

        cmbMaterial = New ComboBox With {.Left = 10, .Top = 345, .Width = 250, .DropDownStyle = ComboBoxStyle.DropDownList}
        cmbMaterial.Items.AddRange({"Paper", "Plastic", "Metal - Iron", "Metal - Aluminum", "Metal - Stainless Steel"})
        ' Selecting the first item means SelectedItem is not Nothing when BtnAdd_Click reads it.
        ' These strings must match the lowercased cases in GetMaterialColor, MaterialLifespan and
        ' ComputeDegradation.
        cmbMaterial.SelectedIndex = 0
        pnlLeft.Controls.Add(cmbMaterial)

        btnAdd = New Button With {.Text = "Add", .Left = 270, .Top = 283, .Width = 90, .AutoSize = True}
        AddHandler btnAdd.Click, AddressOf BtnAdd_Click
        pnlLeft.Controls.Add(btnAdd)

        btnRemove = New Button With {.Text = "Remove", .Left = 270, .Top = 345, .Width = 90, .AutoSize = True}
        AddHandler btnRemove.Click, AddressOf BtnRemove_Click
        pnlLeft.Controls.Add(btnRemove)

        Dim lblSpeed As New Label With {.Text = "Simulation speed (sec per tick):", .Left = 10, .Top = 390}
        pnlLeft.Controls.Add(lblSpeed)

        ' In accelerated mode each tick adds 1/Value hours: a value of 1 gives one simulated hour
        ' per real second, and 3600 gives one simulated second.
        nudSpeed = New NumericUpDown With {.Left = 10, .Top = 415, .Width = 120, .Minimum = 1, .Maximum = 3600, .Value = 1}
        pnlLeft.Controls.Add(nudSpeed)

        chkSimulate = New CheckBox With {.Text = "Accelerate simulation", .Left = 150, .Top = 415, .Checked = True}
        pnlLeft.Controls.Add(chkSimulate)

        btnStart = New Button With {.Text = "▶ Start", .Left = 10, .Top = 460, .Width = 160, .AutoSize = True}
        AddHandler btnStart.Click, AddressOf BtnStart_Click
        pnlLeft.Controls.Add(btnStart)

        ' Pause starts disabled; Start and Pause are always switched opposite to each other, so
        ' only one is enabled at a time.
        btnPause = New Button With {.Text = "⏸ Pause", .Left = 190, .Top = 460, .Width = 160, .Enabled = False, .AutoSize = True}
        AddHandler btnPause.Click, AddressOf BtnPause_Click
        pnlLeft.Controls.Add(btnPause)

        lblElapsed = New Label With {.Text = "Simulated time: 0.0 h", .Left = 10, .Top = 505, .AutoSize = True}
        pnlLeft.Controls.Add(lblElapsed)

        Dim lblNote As New Label With {.Text = "Observation note:", .Left = 10, .Top = 535}
        pnlLeft.Controls.Add(lblNote)

        txtLog = New TextBox With {.Left = 10, .Top = 560, .Width = 350, .Height = 45, .Multiline = True}
        pnlLeft.Controls.Add(txtLog)

        btnLogObservation = New Button With {.Text = "Add Observation", .Left = 10, .Top = 615, .Width = 160, .AutoSize = True}
        AddHandler btnLogObservation.Click, AddressOf BtnLogObservation_Click
        pnlLeft.Controls.Add(btnLogObservation)

        btnExport = New Button With {.Text = "Export CSV", .Left = 190, .Top = 615, .Width = 160, .AutoSize = True}
        AddHandler btnExport.Click, AddressOf BtnExport_Click
        pnlLeft.Controls.Add(btnExport)

        btnTheme = New Button With {.Text = "🌗 Toggle Theme", .Left = 10, .Top = 650, .Width = 160, .AutoSize = True}
        AddHandler btnTheme.Click, AddressOf BtnTheme_Click
        pnlLeft.Controls.Add(btnTheme)

        ' Tooltips
        tip = New ToolTip()
        tip.SetToolTip(txtName, "Enter a name for the object (e.g. 'Iron Nail').")
        tip.SetToolTip(cmbMaterial, "Select the material type for realistic corrosion.")
        tip.SetToolTip(btnStart, "Start simulation and track degradation.")
    End Sub

    Private Sub InitializeChart()
        chart = New Chart With {.Left = 400, .Top = 10, .Width = 760, .Height = 690}

        Dim area As New ChartArea("MainArea")
        area.AxisX.Title = "Simulated Time (hours)"
        area.AxisY.Title = "Degradation (%)"
        area.AxisX.TitleFont = New Font("Segoe UI", 12, FontStyle.Bold)
        area.AxisY.TitleFont = New Font("Segoe UI", 12, FontStyle.Bold)
        area.AxisX.LabelStyle.Font = New Font("Segoe UI", 10)
        area.AxisY.LabelStyle.Font = New Font("Segoe UI", 10)
        area.AxisX.MajorGrid.LineColor = Color.LightGray
        area.AxisY.MajorGrid.LineColor = Color.LightGray
        ' The Y axis is fixed to 0–100 to match the clamped percentage from ComputeDegradation.
        area.AxisX.Minimum = 0
        area.AxisY.Minimum = 0
        area.AxisY.Maximum = 100
        area.InnerPlotPosition = New ElementPosition(10, 5, 85, 85)
        chart.ChartAreas.Add(area)

        chart.Legends.Add(New Legend("Legend") With {.Docking = Docking.Bottom, .Font = New Font("Segoe UI", 10)})
        AddHandler chart.MouseClick, AddressOf Chart_MouseClick
        Me.Controls.Add(chart)

        tip.SetToolTip(chart, "Click any point to add annotations directly.")
    End Sub

    Private Sub BtnTheme_Click(sender As Object, e As EventArgs)
        isDarkTheme = Not isDarkTheme
        ApplyTheme()
    End Sub

    ''' <summary>
    ''' Both branches set every themed color explicitly, so toggling back fully restores the light
    ''' palette; the button text names the theme the next click switches to.
    ''' </summary>
    Private Sub ApplyTheme()
        If isDarkTheme Then
            Me.BackColor = Color.FromArgb(25, 25, 30)
            Me.ForeColor = Color.WhiteSmoke
            pnlLeft.BackColor = Color.FromArgb(35, 35, 40)
            lstObjects.BackColor = Color.FromArgb(45, 45, 50)
            lstObjects.ForeColor = Color.White
            txtLog.BackColor = Color.FromArgb(45, 45, 50)
            txtLog.ForeColor = Color.White
            chart.BackColor = Color.FromArgb(30, 30, 35)
            chart.ChartAreas(0).BackColor = Color.FromArgb(20, 20, 25)
            chart.ChartAreas(0).AxisX.LabelStyle.ForeColor = Color.WhiteSmoke
            chart.ChartAreas(0).AxisY.LabelStyle.ForeColor = Color.WhiteSmoke
            chart.ChartAreas(0).AxisX.TitleForeColor = Color.Gainsboro
            chart.ChartAreas(0).AxisY.TitleForeColor = Color.Gainsboro
            btnTheme.Text = "☀ Light Mode"
        Else
            Me.BackColor = Color.WhiteSmoke
            Me.ForeColor = Color.Black
            pnlLeft.BackColor = Color.White
            lstObjects.BackColor = Color.White
            lstObjects.ForeColor = Color.Black
            txtLog.BackColor = Color.White
            txtLog.ForeColor = Color.Black
            chart.BackColor = Color.WhiteSmoke
            chart.ChartAreas(0).BackColor = Color.White
            chart.ChartAreas(0).AxisX.LabelStyle.ForeColor = Color.Black
            chart.ChartAreas(0).AxisY.LabelStyle.ForeColor = Color.Black
            chart.ChartAreas(0).AxisX.TitleForeColor = Color.Black
            chart.ChartAreas(0).AxisY.TitleForeColor = Color.Black
            btnTheme.Text = "🌗 Dark Mode"
        End If
    End Sub

    Private Sub BtnAdd_Click(sender As Object, e As EventArgs)
        Dim name = txtName.Text.Trim()
        If name = "" Then
            MessageBox.Show("Enter a name for the object.")
            Return
        End If
        Dim material = cmbMaterial.SelectedItem.ToString()
        ' StartSimHours takes the current clock, so an object added mid-run starts at 0% while its
        ' points are still plotted at absolute simulated time.
        Dim ship As New ShipObject With {.Name = name, .Material = material, .StartSimHours = simHoursElapsed}
        objects.Add(ship)
        lstObjects.Items.Add($"{name} ({material})")

        ' Keyed by the object's Id, as the chart refuses a second series of one name; the legend
        ' shows the name.
        Dim ser As New Series(ship.Id.ToString()) With {
            .LegendText = ship.Name,
            .ChartType = SeriesChartType.Line,
            .ChartArea = "MainArea",
            .BorderWidth = 3,
            .Color = GetMaterialColor(material),
            .Legend = "Legend",
            .MarkerStyle = MarkerStyle.Circle,
            .MarkerSize = 7
        }
        ship.Series = ser
        chart.Series.Add(ser)
        txtName.Clear()
    End Sub

    ''' <summary>
    ''' Matching ignores case because the text is lowercased first; any material without a case is
    ''' drawn in black.
    ''' </summary>
    Private Function GetMaterialColor(material As String) As Color
        Select Case material.ToLower()
            Case "paper" : Return Color.SaddleBrown
            Case "plastic" : Return Color.SeaGreen
            Case "metal - iron" : Return Color.IndianRed
            Case "metal - aluminum" : Return Color.Gray
            Case "metal - stainless steel" : Return Color.SteelBlue
            Case Else : Return Color.Black
        End Select
    End Function

    Private Sub BtnRemove_Click(sender As Object, e As EventArgs)
        Dim idx = lstObjects.SelectedIndex
        If idx < 0 Then Return
        ' The series is removed first because it is reached through objects(idx); removing from
        ' both lists at the same index keeps them aligned.
        chart.Series.Remove(objects(idx).Series)
        objects.RemoveAt(idx)
        lstObjects.Items.RemoveAt(idx)
    End Sub

    Private Sub BtnStart_Click(sender As Object, e As EventArgs)
        isRunning = True
        btnStart.Enabled = False
        btnPause.Enabled = True
        timerTick.Start()
    End Sub

    Private Sub BtnPause_Click(sender As Object, e As EventArgs)
        isRunning = False
        btnStart.Enabled = True
        btnPause.Enabled = False
        timerTick.Stop()
    End Sub

    Private Sub TimerTick_Tick(sender As Object, e As EventArgs)
        ' Returns early for a tick that arrives while paused; BtnPause_Click also stops the timer.
        If Not isRunning Then Return
        ' With the interval at 1000 ms, accelerated mode adds 1/nudSpeed hours (speed 4 gives 0.25
        ' h per tick); unaccelerated mode adds 1/3600 h, so simulated time matches real time.
        Dim delta As Double = If(chkSimulate.Checked, (timerTick.Interval / 1000) / nudSpeed.Value, (timerTick.Interval / 1000) / 3600)
        simHoursElapsed += delta
        lblElapsed.Text = $"Simulated time: {simHoursElapsed:F1} h"
        For Each shp In objects
            Dim lifeSpan = MaterialLifespan(shp.Material)
            Dim ageHours As Double = simHoursElapsed - shp.StartSimHours
            Dim degradation = ComputeDegradation(shp.Material, ageHours, lifeSpan)
            ' Every object gets one point per tick at the same X value, so the series keep growing
            ' while the simulation runs.
            Dim pt As New DataPoint(simHoursElapsed, degradation) With {
                .ToolTip = $"{shp.Name} ({shp.Material}){vbCrLf}Time: {simHoursElapsed:F1} h{vbCrLf}Degradation: {degradation:F1}%"
            }
            shp.Series.Points.Add(pt)
        Next
    End Sub

    ''' <summary>
    ''' Hours an object takes to reach 100% degradation; a material without a case gets 200.
    ''' </summary>
    Private Function MaterialLifespan(material As String) As Double
        Select Case material.ToLower()
            Case "paper" : Return 48
            Case "plastic" : Return 1000
            Case "metal - iron" : Return 300
            Case "metal - aluminum" : Return 800
            Case "metal - stainless steel" : Return 2000
            Case Else : Return 200
        End Select
    End Function

    Private Function ComputeDegradation(material As String, ageHours As Double, lifeSpan As Double) As Double
        ' Materials without a case keep the linear exponent 1.0.
        Dim curve As Double = 1.0
        Select Case material.ToLower()
            Case "paper" : curve = 1.6
            Case "plastic" : curve = 0.5
            Case "metal - iron" : curve = 1.2
            Case "metal - aluminum" : curve = 0.8
            Case "metal - stainless steel" : curve = 0.5
        End Select
        ' Degradation is 100 × (age/lifespan)^curve. Plastic at 250 h of 1000 with curve 0.5 gives
        ' 100 × √0.25 = 50%, and iron at 150 h of 300 with curve 1.2 gives about 43.5%. Exponents
        ' below 1 rise fast and then slow down; exponents above 1 start slowly.
        Dim val = 100 * Math.Pow(ageHours / lifeSpan, curve)
        ' Clamping holds any age past the lifespan at 100%; the age is not negative here because
        ' StartSimHours never exceeds the clock.
        Return Math.Min(100, Math.Max(0, val))
    End Function

    Private Sub Chart_MouseClick(sender As Object, e As MouseEventArgs)
        Dim htr = chart.HitTest(e.X, e.Y)
        ' Only clicks that land on a data point react; clicks on the lines between points, on the
        ' legend or on empty space do nothing.
        If htr.ChartElementType = ChartElementType.DataPoint Then
            Dim ser = htr.Series
            Dim dp = ser.Points(htr.PointIndex)
            ' The previous note in Tag pre-fills the box. InputBox returns an empty string on
            ' cancel, so cancelling or clearing the text leaves the existing annotation unchanged.
            Dim note As String = InputBox("Add a note:", "Annotation", dp.Tag?.ToString())
            If note IsNot Nothing AndAlso note.Trim() <> "" Then
                dp.Tag = note
                dp.MarkerColor = Color.Gold
                dp.Label = "★ " & note
                dp.LabelForeColor = Color.DarkGoldenrod
                dp.LabelAngle = -20
                dp.LabelBackColor = Color.FromArgb(200, Color.LightYellow)
            End If
        End If
    End Sub

    Private Sub BtnLogObservation_Click(sender As Object, e As EventArgs)
        If txtLog.Text.Trim() = "" Then Return
        ' ObjectName follows the list box selection, which indexes objects because both lists stay
        ' aligned; the note is stored untrimmed.
        observations.Add(New Observation With {
            .RealTime = DateTime.Now,
            .TimeSimHours = simHoursElapsed,
            .ObjectName = If(lstObjects.SelectedIndex >= 0, objects(lstObjects.SelectedIndex).Name, ""),
            .Note = txtLog.Text
        })
        txtLog.Clear()
    End Sub

    Private Sub BtnExport_Click(sender As Object, e As EventArgs)
        Dim sfd As New SaveFileDialog With {.Filter = "CSV|*.csv", .FileName = "ShipwreckObservations.csv"}
        If sfd.ShowDialog() = DialogResult.OK Then
            ' StreamWriter overwrites any existing file at the chosen path, and the header's four
            ' columns match each row.
            Using sw As New StreamWriter(sfd.FileName)
                sw.WriteLine("Time,SimHours,Object,Note")
                For Each o In observations
                    ' Only the object name and the note pass through CsvField, as they hold user
                    ' text; SimHours is written with two decimals.
                    sw.WriteLine($"{o.RealTime},{o.TimeSimHours:F2},{CsvField(o.ObjectName)},{CsvField(o.Note)}")
                Next
            End Using
            MessageBox.Show("Export complete.")
        End If
    End Sub

    ''' <summary>
    ''' Quotes a field that holds a comma, a quote or a line break, doubling its quotes.
    ''' </summary>
    Private Shared Function CsvField(value As String) As String
        ' For example, He said "hi", ok becomes "He said ""hi"", ok", while text without those
        ' characters is returned unchanged.
        If value.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return value
        Return """" & value.Replace("""", """""") & """"
    End Function

    <STAThread>
    Public Shared Sub Main()
        ' Both calls must run before any window is created; STAThread is needed for Windows Forms
        ' and the save dialog.
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New Form1())
    End Sub
End Class
