<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AboutBox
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
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.Panel2.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel2
        '
        Me.Panel2.Location = New System.Drawing.Point(0, 226)
        Me.Panel2.Size = New System.Drawing.Size(400, 32)
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(236, 5)
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(316, 5)
        Me.btnCancel.Visible = False
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.lblInfo)
        Me.pnlMain.Size = New System.Drawing.Size(400, 170)
        '
        'lblInfo
        '
        Me.lblInfo.Location = New System.Drawing.Point(12, 12)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(380, 150)
        Me.lblInfo.TabIndex = 0
        '
        'AboutBox
        '
        Me.ClientSize = New System.Drawing.Size(400, 258)
        Me.Name = "AboutBox"
        Me.Text = "About WelvoVia Dash"
        Me.Title = "About WelvoVia Dash"
        Me.Panel2.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblInfo As System.Windows.Forms.Label
End Class
