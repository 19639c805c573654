<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LeftNavControl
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
        Me.picIcon = New System.Windows.Forms.PictureBox()
        Me.btnOpen = New System.Windows.Forms.Button()
        Me.lblTip = New System.Windows.Forms.Label()
        CType(Me.picIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picIcon
        '
        Me.picIcon.Image = Global.WelvoVia.ACTPanels12.My.Resources.Resources.TLD_Icon32
        Me.picIcon.Location = New System.Drawing.Point(6, 6)
        Me.picIcon.Name = "picIcon"
        Me.picIcon.Size = New System.Drawing.Size(32, 32)
        Me.picIcon.TabIndex = 0
        Me.picIcon.TabStop = False
        '
        'btnOpen
        '
        Me.btnOpen.AutoSize = True
        Me.btnOpen.Location = New System.Drawing.Point(44, 10)
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.TabIndex = 1
        Me.btnOpen.Text = "Open the dashboard"
        '
        'lblTip
        '
        Me.lblTip.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTip.Location = New System.Drawing.Point(6, 48)
        Me.lblTip.Name = "lblTip"
        Me.lblTip.Size = New System.Drawing.Size(180, 60)
        Me.lblTip.TabIndex = 2
        '
        'LeftNavControl
        '
        Me.Controls.Add(Me.picIcon)
        Me.Controls.Add(Me.btnOpen)
        Me.Controls.Add(Me.lblTip)
        Me.Name = "LeftNavControl"
        Me.Size = New System.Drawing.Size(192, 114)
        CType(Me.picIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents picIcon As System.Windows.Forms.PictureBox
    Friend WithEvents btnOpen As System.Windows.Forms.Button
    Friend WithEvents lblTip As System.Windows.Forms.Label
End Class
