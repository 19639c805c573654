<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GettingStartedWizard
    Inherits WelvoVia.BaseDialog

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
        Me.lblGuide = New System.Windows.Forms.Label()
        Me.chkShowAgain = New System.Windows.Forms.CheckBox()
        Me.Panel2.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel2
        '
        Me.Panel2.Location = New System.Drawing.Point(0, 252)
        Me.Panel2.Size = New System.Drawing.Size(470, 32)
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(306, 5)
        Me.btnOK.Text = "Finish"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(386, 5)
        Me.btnCancel.Visible = False
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.lblGuide)
        Me.pnlMain.Controls.Add(Me.chkShowAgain)
        Me.pnlMain.Size = New System.Drawing.Size(470, 196)
        '
        'lblGuide
        '
        Me.lblGuide.Location = New System.Drawing.Point(12, 8)
        Me.lblGuide.Name = "lblGuide"
        Me.lblGuide.Size = New System.Drawing.Size(440, 150)
        Me.lblGuide.TabIndex = 0
        Me.lblGuide.Text = "Welcome to WelvoVia Dash." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "1. Click New to start a dashboard: it begins with one blank panel." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "2. Right-click a panel's title (or use its setup button) to choose the panel type, the data it lists and how it is shown: list, graph or KPI." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "3. Add panels beside it or rows below it from the same menu." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "4. Double-click the dashboard title to rename it, then Save: it appears in the saves bar." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "5. Settings sets the dashboards folder and which dashboard opens at start-up."
        '
        'chkShowAgain
        '
        Me.chkShowAgain.AutoSize = True
        Me.chkShowAgain.Location = New System.Drawing.Point(12, 166)
        Me.chkShowAgain.Name = "chkShowAgain"
        Me.chkShowAgain.Size = New System.Drawing.Size(233, 17)
        Me.chkShowAgain.TabIndex = 1
        Me.chkShowAgain.Text = "Show this guide when the dashboard starts"
        '
        'GettingStartedWizard
        '
        Me.ClientSize = New System.Drawing.Size(470, 284)
        Me.Name = "GettingStartedWizard"
        Me.Text = "Getting Started"
        Me.Title = "Getting Started"
        Me.Panel2.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        Me.pnlMain.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblGuide As System.Windows.Forms.Label
    Friend WithEvents chkShowAgain As System.Windows.Forms.CheckBox
End Class
