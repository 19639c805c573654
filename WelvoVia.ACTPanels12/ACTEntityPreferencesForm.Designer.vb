<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ACTEntityPreferencesForm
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
        Me.pnlDates = New System.Windows.Forms.Panel()
        Me.lblDateFrom = New System.Windows.Forms.Label()
        Me.txtDateFrom = New System.Windows.Forms.TextBox()
        Me.lblDateTo = New System.Windows.Forms.Label()
        Me.txtDateTo = New System.Windows.Forms.TextBox()
        Me.pnlUsers = New System.Windows.Forms.Panel()
        Me.lblUsers = New System.Windows.Forms.Label()
        Me.lstUsers = New System.Windows.Forms.CheckedListBox()
        Me.pnlGroup = New System.Windows.Forms.Panel()
        Me.lblGroup = New System.Windows.Forms.Label()
        Me.cboGroup = New System.Windows.Forms.ComboBox()
        Me.pnlMain.SuspendLayout()
        Me.pnlDates.SuspendLayout()
        Me.pnlUsers.SuspendLayout()
        Me.pnlGroup.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.pnlGroup)
        Me.pnlMain.Controls.Add(Me.pnlUsers)
        Me.pnlMain.Controls.Add(Me.pnlDates)
        '
        'pnlDates
        '
        Me.pnlDates.Controls.Add(Me.lblDateFrom)
        Me.pnlDates.Controls.Add(Me.txtDateFrom)
        Me.pnlDates.Controls.Add(Me.lblDateTo)
        Me.pnlDates.Controls.Add(Me.txtDateTo)
        Me.pnlDates.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlDates.Location = New System.Drawing.Point(0, 6)
        Me.pnlDates.Name = "pnlDates"
        Me.pnlDates.Size = New System.Drawing.Size(444, 52)
        Me.pnlDates.TabIndex = 0
        '
        'lblDateFrom
        '
        Me.lblDateFrom.AutoSize = True
        Me.lblDateFrom.Location = New System.Drawing.Point(9, 6)
        Me.lblDateFrom.Name = "lblDateFrom"
        Me.lblDateFrom.Size = New System.Drawing.Size(107, 13)
        Me.lblDateFrom.TabIndex = 0
        Me.lblDateFrom.Text = "From (date or Today)"
        '
        'txtDateFrom
        '
        Me.txtDateFrom.Location = New System.Drawing.Point(139, 3)
        Me.txtDateFrom.Name = "txtDateFrom"
        Me.txtDateFrom.Size = New System.Drawing.Size(290, 20)
        Me.txtDateFrom.TabIndex = 1
        '
        'lblDateTo
        '
        Me.lblDateTo.AutoSize = True
        Me.lblDateTo.Location = New System.Drawing.Point(9, 32)
        Me.lblDateTo.Name = "lblDateTo"
        Me.lblDateTo.Size = New System.Drawing.Size(97, 13)
        Me.lblDateTo.TabIndex = 2
        Me.lblDateTo.Text = "To (date or Today)"
        '
        'txtDateTo
        '
        Me.txtDateTo.Location = New System.Drawing.Point(139, 29)
        Me.txtDateTo.Name = "txtDateTo"
        Me.txtDateTo.Size = New System.Drawing.Size(290, 20)
        Me.txtDateTo.TabIndex = 3
        '
        'pnlUsers
        '
        Me.pnlUsers.Controls.Add(Me.lblUsers)
        Me.pnlUsers.Controls.Add(Me.lstUsers)
        Me.pnlUsers.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlUsers.Location = New System.Drawing.Point(0, 58)
        Me.pnlUsers.Name = "pnlUsers"
        Me.pnlUsers.Size = New System.Drawing.Size(444, 106)
        Me.pnlUsers.TabIndex = 1
        '
        'lblUsers
        '
        Me.lblUsers.AutoSize = True
        Me.lblUsers.Location = New System.Drawing.Point(9, 6)
        Me.lblUsers.Name = "lblUsers"
        Me.lblUsers.Size = New System.Drawing.Size(87, 13)
        Me.lblUsers.TabIndex = 0
        Me.lblUsers.Text = "Record managers"
        '
        'lstUsers
        '
        Me.lstUsers.CheckOnClick = True
        Me.lstUsers.IntegralHeight = False
        Me.lstUsers.Location = New System.Drawing.Point(139, 3)
        Me.lstUsers.Name = "lstUsers"
        Me.lstUsers.Size = New System.Drawing.Size(290, 100)
        Me.lstUsers.TabIndex = 1
        '
        'pnlGroup
        '
        Me.pnlGroup.Controls.Add(Me.lblGroup)
        Me.pnlGroup.Controls.Add(Me.cboGroup)
        Me.pnlGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlGroup.Location = New System.Drawing.Point(0, 164)
        Me.pnlGroup.Name = "pnlGroup"
        Me.pnlGroup.Size = New System.Drawing.Size(444, 27)
        Me.pnlGroup.TabIndex = 2
        '
        'lblGroup
        '
        Me.lblGroup.AutoSize = True
        Me.lblGroup.Location = New System.Drawing.Point(9, 6)
        Me.lblGroup.Name = "lblGroup"
        Me.lblGroup.Size = New System.Drawing.Size(36, 13)
        Me.lblGroup.TabIndex = 0
        Me.lblGroup.Text = "Group"
        '
        'cboGroup
        '
        Me.cboGroup.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboGroup.Location = New System.Drawing.Point(139, 3)
        Me.cboGroup.Name = "cboGroup"
        Me.cboGroup.Size = New System.Drawing.Size(290, 21)
        Me.cboGroup.TabIndex = 1
        '
        'ACTEntityPreferencesForm
        '
        Me.ClientSize = New System.Drawing.Size(444, 381)
        Me.Name = "ACTEntityPreferencesForm"
        Me.pnlMain.ResumeLayout(False)
        Me.pnlDates.ResumeLayout(False)
        Me.pnlDates.PerformLayout()
        Me.pnlUsers.ResumeLayout(False)
        Me.pnlUsers.PerformLayout()
        Me.pnlGroup.ResumeLayout(False)
        Me.pnlGroup.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlDates As System.Windows.Forms.Panel
    Friend WithEvents lblDateFrom As System.Windows.Forms.Label
    Friend WithEvents txtDateFrom As System.Windows.Forms.TextBox
    Friend WithEvents lblDateTo As System.Windows.Forms.Label
    Friend WithEvents txtDateTo As System.Windows.Forms.TextBox
    Friend WithEvents pnlUsers As System.Windows.Forms.Panel
    Friend WithEvents lblUsers As System.Windows.Forms.Label
    Friend WithEvents lstUsers As System.Windows.Forms.CheckedListBox
    Friend WithEvents pnlGroup As System.Windows.Forms.Panel
    Friend WithEvents lblGroup As System.Windows.Forms.Label
    Friend WithEvents cboGroup As System.Windows.Forms.ComboBox
End Class
