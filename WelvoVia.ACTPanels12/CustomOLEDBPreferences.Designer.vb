<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CustomOLEDBPreferences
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
        Me.lblSQL = New System.Windows.Forms.Label()
        Me.txtSQL = New System.Windows.Forms.TextBox()
        Me.pnlMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.lblSQL)
        Me.pnlMain.Controls.Add(Me.txtSQL)
        '
        'lblSQL
        '
        Me.lblSQL.AutoSize = True
        Me.lblSQL.Location = New System.Drawing.Point(9, 12)
        Me.lblSQL.Name = "lblSQL"
        Me.lblSQL.Size = New System.Drawing.Size(28, 13)
        Me.lblSQL.TabIndex = 0
        Me.lblSQL.Text = "SQL"
        '
        'txtSQL
        '
        Me.txtSQL.Font = New System.Drawing.Font("Courier New", 9.0!)
        Me.txtSQL.Location = New System.Drawing.Point(139, 9)
        Me.txtSQL.Multiline = True
        Me.txtSQL.Name = "txtSQL"
        Me.txtSQL.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtSQL.Size = New System.Drawing.Size(290, 260)
        Me.txtSQL.TabIndex = 1
        '
        'CustomOLEDBPreferences
        '
        Me.ClientSize = New System.Drawing.Size(444, 381)
        Me.Name = "CustomOLEDBPreferences"
        Me.pnlMain.ResumeLayout(False)
        Me.pnlMain.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblSQL As System.Windows.Forms.Label
    Friend WithEvents txtSQL As System.Windows.Forms.TextBox
End Class
