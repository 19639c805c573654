<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CustomSubEntityPreferences
    Inherits WelvoVia.ACTPanels12.ACTEntityPreferencesForm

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
        Me.pnlTable = New System.Windows.Forms.Panel()
        Me.lblTable = New System.Windows.Forms.Label()
        Me.cboTable = New System.Windows.Forms.ComboBox()
        Me.chkFilterByDate = New System.Windows.Forms.CheckBox()
        Me.lblDateField = New System.Windows.Forms.Label()
        Me.cboDateField = New System.Windows.Forms.ComboBox()
        Me.pnlFilter = New System.Windows.Forms.Panel()
        Me.lblField = New System.Windows.Forms.Label()
        Me.cboField = New System.Windows.Forms.ComboBox()
        Me.lblOperator = New System.Windows.Forms.Label()
        Me.cboOperator = New System.Windows.Forms.ComboBox()
        Me.lblValue = New System.Windows.Forms.Label()
        Me.txtValue = New System.Windows.Forms.TextBox()
        Me.pnlMain.SuspendLayout()
        Me.pnlTable.SuspendLayout()
        Me.pnlFilter.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.pnlTable)
        Me.pnlMain.Controls.Add(Me.pnlFilter)
        Me.pnlMain.Controls.SetChildIndex(Me.pnlFilter, 0)
        Me.pnlMain.Size = New System.Drawing.Size(444, 360)
        '
        'pnlButtons
        '
        Me.pnlButtons.Location = New System.Drawing.Point(0, 360)
        '
        'pnlTable
        '
        Me.pnlTable.Controls.Add(Me.lblTable)
        Me.pnlTable.Controls.Add(Me.cboTable)
        Me.pnlTable.Controls.Add(Me.chkFilterByDate)
        Me.pnlTable.Controls.Add(Me.lblDateField)
        Me.pnlTable.Controls.Add(Me.cboDateField)
        Me.pnlTable.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTable.Location = New System.Drawing.Point(0, 6)
        Me.pnlTable.Name = "pnlTable"
        Me.pnlTable.Size = New System.Drawing.Size(444, 80)
        Me.pnlTable.TabIndex = 0
        '
        'lblTable
        '
        Me.lblTable.AutoSize = True
        Me.lblTable.Location = New System.Drawing.Point(9, 6)
        Me.lblTable.Name = "lblTable"
        Me.lblTable.Size = New System.Drawing.Size(34, 13)
        Me.lblTable.TabIndex = 0
        Me.lblTable.Text = "Table"
        '
        'cboTable
        '
        Me.cboTable.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTable.Location = New System.Drawing.Point(139, 3)
        Me.cboTable.Name = "cboTable"
        Me.cboTable.Size = New System.Drawing.Size(290, 21)
        Me.cboTable.TabIndex = 1
        '
        'chkFilterByDate
        '
        Me.chkFilterByDate.Location = New System.Drawing.Point(139, 29)
        Me.chkFilterByDate.Name = "chkFilterByDate"
        Me.chkFilterByDate.Size = New System.Drawing.Size(290, 20)
        Me.chkFilterByDate.TabIndex = 2
        Me.chkFilterByDate.Text = "Filter by date"
        Me.chkFilterByDate.UseVisualStyleBackColor = True
        '
        'lblDateField
        '
        Me.lblDateField.AutoSize = True
        Me.lblDateField.Location = New System.Drawing.Point(9, 57)
        Me.lblDateField.Name = "lblDateField"
        Me.lblDateField.Size = New System.Drawing.Size(54, 13)
        Me.lblDateField.TabIndex = 3
        Me.lblDateField.Text = "Date field"
        '
        'cboDateField
        '
        Me.cboDateField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDateField.Location = New System.Drawing.Point(139, 54)
        Me.cboDateField.Name = "cboDateField"
        Me.cboDateField.Size = New System.Drawing.Size(290, 21)
        Me.cboDateField.TabIndex = 4
        '
        'pnlFilter
        '
        Me.pnlFilter.Controls.Add(Me.lblField)
        Me.pnlFilter.Controls.Add(Me.cboField)
        Me.pnlFilter.Controls.Add(Me.lblOperator)
        Me.pnlFilter.Controls.Add(Me.cboOperator)
        Me.pnlFilter.Controls.Add(Me.lblValue)
        Me.pnlFilter.Controls.Add(Me.txtValue)
        Me.pnlFilter.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlFilter.Location = New System.Drawing.Point(0, 271)
        Me.pnlFilter.Name = "pnlFilter"
        Me.pnlFilter.Size = New System.Drawing.Size(444, 81)
        Me.pnlFilter.TabIndex = 4
        '
        'lblField
        '
        Me.lblField.AutoSize = True
        Me.lblField.Location = New System.Drawing.Point(9, 6)
        Me.lblField.Name = "lblField"
        Me.lblField.Size = New System.Drawing.Size(54, 13)
        Me.lblField.TabIndex = 0
        Me.lblField.Text = "Filter field"
        '
        'cboField
        '
        Me.cboField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboField.Location = New System.Drawing.Point(139, 3)
        Me.cboField.Name = "cboField"
        Me.cboField.Size = New System.Drawing.Size(290, 21)
        Me.cboField.TabIndex = 1
        '
        'lblOperator
        '
        Me.lblOperator.AutoSize = True
        Me.lblOperator.Location = New System.Drawing.Point(9, 33)
        Me.lblOperator.Name = "lblOperator"
        Me.lblOperator.Size = New System.Drawing.Size(48, 13)
        Me.lblOperator.TabIndex = 2
        Me.lblOperator.Text = "Operator"
        '
        'cboOperator
        '
        Me.cboOperator.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOperator.Items.AddRange(New Object() {"Contains", "=", "<", ">"})
        Me.cboOperator.Location = New System.Drawing.Point(139, 30)
        Me.cboOperator.Name = "cboOperator"
        Me.cboOperator.Size = New System.Drawing.Size(290, 21)
        Me.cboOperator.TabIndex = 3
        '
        'lblValue
        '
        Me.lblValue.AutoSize = True
        Me.lblValue.Location = New System.Drawing.Point(9, 60)
        Me.lblValue.Name = "lblValue"
        Me.lblValue.Size = New System.Drawing.Size(34, 13)
        Me.lblValue.TabIndex = 4
        Me.lblValue.Text = "Value"
        '
        'txtValue
        '
        Me.txtValue.Location = New System.Drawing.Point(139, 57)
        Me.txtValue.Name = "txtValue"
        Me.txtValue.Size = New System.Drawing.Size(290, 20)
        Me.txtValue.TabIndex = 5
        '
        'CustomSubEntityPreferences
        '
        Me.ClientSize = New System.Drawing.Size(444, 396)
        Me.Name = "CustomSubEntityPreferences"
        Me.pnlMain.ResumeLayout(False)
        Me.pnlTable.ResumeLayout(False)
        Me.pnlTable.PerformLayout()
        Me.pnlFilter.ResumeLayout(False)
        Me.pnlFilter.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlTable As System.Windows.Forms.Panel
    Friend WithEvents lblTable As System.Windows.Forms.Label
    Friend WithEvents cboTable As System.Windows.Forms.ComboBox
    Friend WithEvents chkFilterByDate As System.Windows.Forms.CheckBox
    Friend WithEvents lblDateField As System.Windows.Forms.Label
    Friend WithEvents cboDateField As System.Windows.Forms.ComboBox
    Friend WithEvents pnlFilter As System.Windows.Forms.Panel
    Friend WithEvents lblField As System.Windows.Forms.Label
    Friend WithEvents cboField As System.Windows.Forms.ComboBox
    Friend WithEvents lblOperator As System.Windows.Forms.Label
    Friend WithEvents cboOperator As System.Windows.Forms.ComboBox
    Friend WithEvents lblValue As System.Windows.Forms.Label
    Friend WithEvents txtValue As System.Windows.Forms.TextBox
End Class
