<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class JalbeDorAdvancedQueryPreferences
    Inherits WelvoVia.ACTPanels12.ACTPreferencesForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblMonth = New System.Windows.Forms.Label()
        Me.numMonth = New System.Windows.Forms.NumericUpDown()
        Me.lblStart = New System.Windows.Forms.Label()
        Me.dtpStart = New System.Windows.Forms.DateTimePicker()
        Me.lblEnd = New System.Windows.Forms.Label()
        Me.dtpEnd = New System.Windows.Forms.DateTimePicker()
        Me.pnlMain.SuspendLayout()
        CType(Me.numMonth, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.lblMonth)
        Me.pnlMain.Controls.Add(Me.numMonth)
        Me.pnlMain.Controls.Add(Me.lblStart)
        Me.pnlMain.Controls.Add(Me.dtpStart)
        Me.pnlMain.Controls.Add(Me.lblEnd)
        Me.pnlMain.Controls.Add(Me.dtpEnd)
        Me.pnlMain.Size = New System.Drawing.Size(444, 96)
        '
        'pnlButtons
        '
        Me.pnlButtons.Location = New System.Drawing.Point(0, 96)
        '
        'lblMonth
        '
        Me.lblMonth.AutoSize = True
        Me.lblMonth.Location = New System.Drawing.Point(9, 12)
        Me.lblMonth.Name = "lblMonth"
        Me.lblMonth.Size = New System.Drawing.Size(58, 13)
        Me.lblMonth.TabIndex = 0
        Me.lblMonth.Text = "Join month"
        '
        'numMonth
        '
        Me.numMonth.Location = New System.Drawing.Point(139, 9)
        Me.numMonth.Maximum = New Decimal(New Integer() {12, 0, 0, 0})
        Me.numMonth.Name = "numMonth"
        Me.numMonth.Size = New System.Drawing.Size(290, 20)
        Me.numMonth.TabIndex = 1
        '
        'lblStart
        '
        Me.lblStart.AutoSize = True
        Me.lblStart.Location = New System.Drawing.Point(9, 39)
        Me.lblStart.Name = "lblStart"
        Me.lblStart.Size = New System.Drawing.Size(55, 13)
        Me.lblStart.TabIndex = 2
        Me.lblStart.Text = "Paid after"
        '
        'dtpStart
        '
        Me.dtpStart.Format = System.Windows.Forms.DateTimePickerFormat.Short
        Me.dtpStart.Location = New System.Drawing.Point(139, 36)
        Me.dtpStart.Name = "dtpStart"
        Me.dtpStart.Size = New System.Drawing.Size(290, 20)
        Me.dtpStart.TabIndex = 3
        '
        'lblEnd
        '
        Me.lblEnd.AutoSize = True
        Me.lblEnd.Location = New System.Drawing.Point(9, 66)
        Me.lblEnd.Name = "lblEnd"
        Me.lblEnd.Size = New System.Drawing.Size(64, 13)
        Me.lblEnd.TabIndex = 4
        Me.lblEnd.Text = "Paid before"
        '
        'dtpEnd
        '
        Me.dtpEnd.Format = System.Windows.Forms.DateTimePickerFormat.Short
        Me.dtpEnd.Location = New System.Drawing.Point(139, 63)
        Me.dtpEnd.Name = "dtpEnd"
        Me.dtpEnd.Size = New System.Drawing.Size(290, 20)
        Me.dtpEnd.TabIndex = 5
        '
        'JalbeDorAdvancedQueryPreferences
        '
        Me.ClientSize = New System.Drawing.Size(444, 132)
        Me.Name = "JalbeDorAdvancedQueryPreferences"
        Me.pnlMain.ResumeLayout(False)
        Me.pnlMain.PerformLayout()
        CType(Me.numMonth, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblMonth As System.Windows.Forms.Label
    Friend WithEvents numMonth As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblStart As System.Windows.Forms.Label
    Friend WithEvents dtpStart As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblEnd As System.Windows.Forms.Label
    Friend WithEvents dtpEnd As System.Windows.Forms.DateTimePicker
End Class
