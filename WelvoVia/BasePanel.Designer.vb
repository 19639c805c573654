<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BasePanel
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.lblName = New System.Windows.Forms.Label()
        Me.cmHeader = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuRename = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRefresh = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAddPanel = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddStrip = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemovePanel = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblRightHeader = New System.Windows.Forms.Label()
        Me.flpButtons = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.btnSetup = New System.Windows.Forms.Button()
        Me.pnlContent = New System.Windows.Forms.Panel()
        Me.pnlStatus = New System.Windows.Forms.Panel()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.pbProgress = New System.Windows.Forms.ProgressBar()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlHeader.SuspendLayout()
        Me.cmHeader.SuspendLayout()
        Me.flpButtons.SuspendLayout()
        Me.pnlStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlHeader
        '
        Me.pnlHeader.ContextMenuStrip = Me.cmHeader
        Me.pnlHeader.Controls.Add(Me.lblName)
        Me.pnlHeader.Controls.Add(Me.lblRightHeader)
        Me.pnlHeader.Controls.Add(Me.flpButtons)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(150, 22)
        Me.pnlHeader.TabIndex = 2
        '
        'lblName
        '
        Me.lblName.AutoEllipsis = True
        Me.lblName.BackColor = System.Drawing.Color.Transparent
        Me.lblName.ContextMenuStrip = Me.cmHeader
        Me.lblName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblName.Font = New System.Drawing.Font(System.Drawing.SystemFonts.DefaultFont, System.Drawing.FontStyle.Bold)
        Me.lblName.Name = "lblName"
        Me.lblName.TabIndex = 0
        Me.lblName.Text = "Blank"
        Me.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmHeader
        '
        Me.cmHeader.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRename, Me.mnuSetup, Me.mnuRefresh, Me.ToolStripSeparator1, Me.mnuAddPanel, Me.mnuAddStrip, Me.mnuRemovePanel})
        Me.cmHeader.Name = "cmHeader"
        '
        'mnuRename
        '
        Me.mnuRename.Name = "mnuRename"
        Me.mnuRename.Text = "Rename..."
        '
        'mnuSetup
        '
        Me.mnuSetup.Name = "mnuSetup"
        Me.mnuSetup.Text = "Panel Setup..."
        '
        'mnuRefresh
        '
        Me.mnuRefresh.Name = "mnuRefresh"
        Me.mnuRefresh.Text = "Refresh"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        '
        'mnuAddPanel
        '
        Me.mnuAddPanel.Name = "mnuAddPanel"
        Me.mnuAddPanel.Text = "Add Panel Beside"
        '
        'mnuAddStrip
        '
        Me.mnuAddStrip.Name = "mnuAddStrip"
        Me.mnuAddStrip.Text = "Add Row Below"
        '
        'mnuRemovePanel
        '
        Me.mnuRemovePanel.Name = "mnuRemovePanel"
        Me.mnuRemovePanel.Text = "Remove Panel"
        '
        'lblRightHeader
        '
        Me.lblRightHeader.AutoSize = True
        Me.lblRightHeader.BackColor = System.Drawing.Color.Transparent
        Me.lblRightHeader.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblRightHeader.Name = "lblRightHeader"
        Me.lblRightHeader.Padding = New System.Windows.Forms.Padding(0, 4, 4, 0)
        Me.lblRightHeader.TabIndex = 1
        Me.lblRightHeader.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'flpButtons
        '
        Me.flpButtons.BackColor = System.Drawing.Color.Transparent
        Me.flpButtons.Controls.Add(Me.btnRefresh)
        Me.flpButtons.Controls.Add(Me.btnSetup)
        Me.flpButtons.Dock = System.Windows.Forms.DockStyle.Right
        Me.flpButtons.Margin = New System.Windows.Forms.Padding(0)
        Me.flpButtons.Name = "flpButtons"
        Me.flpButtons.Padding = New System.Windows.Forms.Padding(0)
        Me.flpButtons.Size = New System.Drawing.Size(44, 22)
        Me.flpButtons.TabIndex = 2
        Me.flpButtons.WrapContents = False
        '
        'btnRefresh
        '
        Me.btnRefresh.BackColor = System.Drawing.Color.Transparent
        Me.btnRefresh.FlatAppearance.BorderSize = 0
        Me.btnRefresh.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRefresh.Image = My.Resources.Resources.PanelRefresh
        Me.btnRefresh.Location = New System.Drawing.Point(1, 1)
        Me.btnRefresh.Margin = New System.Windows.Forms.Padding(1)
        Me.btnRefresh.Name = "Refresh"
        Me.btnRefresh.Size = New System.Drawing.Size(20, 20)
        Me.btnRefresh.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.btnRefresh, "Refresh")
        '
        'btnSetup
        '
        Me.btnSetup.BackColor = System.Drawing.Color.Transparent
        Me.btnSetup.FlatAppearance.BorderSize = 0
        Me.btnSetup.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSetup.Image = My.Resources.Resources.PanelSettings
        Me.btnSetup.Location = New System.Drawing.Point(23, 1)
        Me.btnSetup.Margin = New System.Windows.Forms.Padding(1)
        Me.btnSetup.Name = "ComponentPreferences"
        Me.btnSetup.Size = New System.Drawing.Size(20, 20)
        Me.btnSetup.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.btnSetup, "Panel Setup")
        '
        'pnlContent
        '
        Me.pnlContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContent.Name = "pnlContent"
        Me.pnlContent.TabIndex = 0
        '
        'pnlStatus
        '
        Me.pnlStatus.Controls.Add(Me.lblStatus)
        Me.pnlStatus.Controls.Add(Me.pbProgress)
        Me.pnlStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlStatus.Name = "pnlStatus"
        Me.pnlStatus.Size = New System.Drawing.Size(150, 18)
        Me.pnlStatus.TabIndex = 1
        Me.pnlStatus.Visible = False
        '
        'lblStatus
        '
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.TabIndex = 0
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pbProgress
        '
        Me.pbProgress.Dock = System.Windows.Forms.DockStyle.Right
        Me.pbProgress.Name = "pbProgress"
        Me.pbProgress.Size = New System.Drawing.Size(120, 18)
        Me.pbProgress.TabIndex = 1
        Me.pbProgress.Visible = False
        '
        'BasePanel
        '
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.pnlContent)
        Me.Controls.Add(Me.pnlStatus)
        Me.Controls.Add(Me.pnlHeader)
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        Me.cmHeader.ResumeLayout(False)
        Me.flpButtons.ResumeLayout(False)
        Me.pnlStatus.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlHeader As System.Windows.Forms.Panel
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents cmHeader As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuRename As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRefresh As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAddPanel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAddStrip As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRemovePanel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblRightHeader As System.Windows.Forms.Label
    Friend WithEvents flpButtons As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents btnRefresh As System.Windows.Forms.Button
    Friend WithEvents btnSetup As System.Windows.Forms.Button
    Friend WithEvents pnlContent As System.Windows.Forms.Panel
    Friend WithEvents pnlStatus As System.Windows.Forms.Panel
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents pbProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
