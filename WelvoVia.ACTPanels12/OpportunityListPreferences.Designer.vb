<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OpportunityListPreferences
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
        Me.pnlOpportunity = New System.Windows.Forms.Panel()
        Me.lblProcess = New System.Windows.Forms.Label()
        Me.cboProcess = New System.Windows.Forms.ComboBox()
        Me.lblStages = New System.Windows.Forms.Label()
        Me.lstStages = New System.Windows.Forms.CheckedListBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.chkOpen = New System.Windows.Forms.CheckBox()
        Me.chkWon = New System.Windows.Forms.CheckBox()
        Me.chkLost = New System.Windows.Forms.CheckBox()
        Me.pnlMain.SuspendLayout()
        Me.pnlOpportunity.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.pnlOpportunity)
        Me.pnlMain.Controls.SetChildIndex(Me.pnlOpportunity, 0)
        Me.pnlMain.Size = New System.Drawing.Size(444, 394)
        '
        'pnlButtons
        '
        Me.pnlButtons.Location = New System.Drawing.Point(0, 394)
        '
        'pnlOpportunity
        '
        Me.pnlOpportunity.Controls.Add(Me.lblProcess)
        Me.pnlOpportunity.Controls.Add(Me.cboProcess)
        Me.pnlOpportunity.Controls.Add(Me.lblStages)
        Me.pnlOpportunity.Controls.Add(Me.lstStages)
        Me.pnlOpportunity.Controls.Add(Me.lblStatus)
        Me.pnlOpportunity.Controls.Add(Me.chkOpen)
        Me.pnlOpportunity.Controls.Add(Me.chkWon)
        Me.pnlOpportunity.Controls.Add(Me.chkLost)
        Me.pnlOpportunity.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlOpportunity.Location = New System.Drawing.Point(0, 191)
        Me.pnlOpportunity.Name = "pnlOpportunity"
        Me.pnlOpportunity.Size = New System.Drawing.Size(444, 198)
        Me.pnlOpportunity.TabIndex = 3
        '
        'lblProcess
        '
        Me.lblProcess.AutoSize = True
        Me.lblProcess.Location = New System.Drawing.Point(9, 6)
        Me.lblProcess.Name = "lblProcess"
        Me.lblProcess.Size = New System.Drawing.Size(45, 13)
        Me.lblProcess.TabIndex = 0
        Me.lblProcess.Text = "Process"
        '
        'cboProcess
        '
        Me.cboProcess.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboProcess.Location = New System.Drawing.Point(139, 3)
        Me.cboProcess.Name = "cboProcess"
        Me.cboProcess.Size = New System.Drawing.Size(290, 21)
        Me.cboProcess.TabIndex = 1
        '
        'lblStages
        '
        Me.lblStages.AutoSize = True
        Me.lblStages.Location = New System.Drawing.Point(9, 33)
        Me.lblStages.Name = "lblStages"
        Me.lblStages.Size = New System.Drawing.Size(40, 13)
        Me.lblStages.TabIndex = 2
        Me.lblStages.Text = "Stages"
        '
        'lstStages
        '
        Me.lstStages.CheckOnClick = True
        Me.lstStages.IntegralHeight = False
        Me.lstStages.Location = New System.Drawing.Point(139, 30)
        Me.lstStages.Name = "lstStages"
        Me.lstStages.Size = New System.Drawing.Size(290, 90)
        Me.lstStages.TabIndex = 3
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(9, 129)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(37, 13)
        Me.lblStatus.TabIndex = 4
        Me.lblStatus.Text = "Status"
        '
        'chkOpen
        '
        Me.chkOpen.Location = New System.Drawing.Point(139, 126)
        Me.chkOpen.Name = "chkOpen"
        Me.chkOpen.Size = New System.Drawing.Size(290, 20)
        Me.chkOpen.TabIndex = 5
        Me.chkOpen.Text = "Open"
        Me.chkOpen.UseVisualStyleBackColor = True
        '
        'chkWon
        '
        Me.chkWon.Location = New System.Drawing.Point(139, 150)
        Me.chkWon.Name = "chkWon"
        Me.chkWon.Size = New System.Drawing.Size(290, 20)
        Me.chkWon.TabIndex = 6
        Me.chkWon.Text = "Won"
        Me.chkWon.UseVisualStyleBackColor = True
        '
        'chkLost
        '
        Me.chkLost.Location = New System.Drawing.Point(139, 174)
        Me.chkLost.Name = "chkLost"
        Me.chkLost.Size = New System.Drawing.Size(290, 20)
        Me.chkLost.TabIndex = 7
        Me.chkLost.Text = "Lost"
        Me.chkLost.UseVisualStyleBackColor = True
        '
        'OpportunityListPreferences
        '
        Me.ClientSize = New System.Drawing.Size(444, 430)
        Me.Name = "OpportunityListPreferences"
        Me.pnlMain.ResumeLayout(False)
        Me.pnlOpportunity.ResumeLayout(False)
        Me.pnlOpportunity.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlOpportunity As System.Windows.Forms.Panel
    Friend WithEvents lblProcess As System.Windows.Forms.Label
    Friend WithEvents cboProcess As System.Windows.Forms.ComboBox
    Friend WithEvents lblStages As System.Windows.Forms.Label
    Friend WithEvents lstStages As System.Windows.Forms.CheckedListBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents chkOpen As System.Windows.Forms.CheckBox
    Friend WithEvents chkWon As System.Windows.Forms.CheckBox
    Friend WithEvents chkLost As System.Windows.Forms.CheckBox
End Class
