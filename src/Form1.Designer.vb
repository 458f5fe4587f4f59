<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Text = "Form1"
    End Sub

    Private lblInstructions As System.Windows.Forms.Label
    Private lstObjects As System.Windows.Forms.ListBox
    Private cmbMaterial As System.Windows.Forms.ComboBox
    Private txtName As System.Windows.Forms.TextBox
    Private btnAdd As System.Windows.Forms.Button
    Private btnRemove As System.Windows.Forms.Button
    Private btnStart As System.Windows.Forms.Button
    Private btnPause As System.Windows.Forms.Button
    Private nudSpeed As System.Windows.Forms.NumericUpDown
    Private chkSimulate As System.Windows.Forms.CheckBox
    Private chart As System.Windows.Forms.DataVisualization.Charting.Chart
    Private txtLog As System.Windows.Forms.TextBox
    Private btnLogObservation As System.Windows.Forms.Button
    Private btnExport As System.Windows.Forms.Button
    Private lblElapsed As System.Windows.Forms.Label
    Private tip As System.Windows.Forms.ToolTip
    Private timerTick As System.Windows.Forms.Timer
    Private lblEnhance As System.Windows.Forms.Label
    Private btnTheme As System.Windows.Forms.Button
    Private pnlLeft As System.Windows.Forms.Panel

End Class
