<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PanelSetup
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
        Me.lblPanelType = New System.Windows.Forms.Label()
        Me.cboPanelType = New System.Windows.Forms.ComboBox()
        Me.lblComponent = New System.Windows.Forms.Label()
        Me.cboComponent = New System.Windows.Forms.ComboBox()
        Me.btnComponentSettings = New System.Windows.Forms.Button()
        Me.lblStyle = New System.Windows.Forms.Label()
        Me.cboStyle = New System.Windows.Forms.ComboBox()
        Me.pnlStyleProperties = New System.Windows.Forms.Panel()
        Me.Panel2.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel2
        '
        Me.Panel2.Location = New System.Drawing.Point(0, 543)
        Me.Panel2.Size = New System.Drawing.Size(632, 32)
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(468, 5)
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(548, 5)
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.lblPanelType)
        Me.pnlMain.Controls.Add(Me.cboPanelType)
        Me.pnlMain.Controls.Add(Me.lblComponent)
        Me.pnlMain.Controls.Add(Me.cboComponent)
        Me.pnlMain.Controls.Add(Me.btnComponentSettings)
        Me.pnlMain.Controls.Add(Me.lblStyle)
        Me.pnlMain.Controls.Add(Me.cboStyle)
        Me.pnlMain.Controls.Add(Me.pnlStyleProperties)
        Me.pnlMain.Location = New System.Drawing.Point(0, 56)
        Me.pnlMain.Size = New System.Drawing.Size(632, 487)
        '
        'lblPanelType
        '
        Me.lblPanelType.AutoSize = True
        Me.lblPanelType.Location = New System.Drawing.Point(12, 11)
        Me.lblPanelType.Name = "lblPanelType"
        Me.lblPanelType.TabIndex = 0
        Me.lblPanelType.Text = "Panel type:"
        '
        'cboPanelType
        '
        Me.cboPanelType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPanelType.Location = New System.Drawing.Point(150, 8)
        Me.cboPanelType.Name = "cboPanelType"
        Me.cboPanelType.Size = New System.Drawing.Size(300, 21)
        Me.cboPanelType.TabIndex = 1
        '
        'lblComponent
        '
        Me.lblComponent.AutoSize = True
        Me.lblComponent.Location = New System.Drawing.Point(12, 40)
        Me.lblComponent.Name = "lblComponent"
        Me.lblComponent.TabIndex = 2
        Me.lblComponent.Text = "Data:"
        '
        'cboComponent
        '
        Me.cboComponent.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboComponent.Location = New System.Drawing.Point(150, 37)
        Me.cboComponent.Name = "cboComponent"
        Me.cboComponent.Size = New System.Drawing.Size(300, 21)
        Me.cboComponent.TabIndex = 3
        '
        'btnComponentSettings
        '
        Me.btnComponentSettings.Location = New System.Drawing.Point(456, 36)
        Me.btnComponentSettings.Name = "btnComponentSettings"
        Me.btnComponentSettings.Size = New System.Drawing.Size(80, 23)
        Me.btnComponentSettings.TabIndex = 4
        Me.btnComponentSettings.Text = "Settings..."
        '
        'lblStyle
        '
        Me.lblStyle.AutoSize = True
        Me.lblStyle.Location = New System.Drawing.Point(12, 69)
        Me.lblStyle.Name = "lblStyle"
        Me.lblStyle.TabIndex = 5
        Me.lblStyle.Text = "Show as:"
        '
        'cboStyle
        '
        Me.cboStyle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboStyle.Location = New System.Drawing.Point(150, 66)
        Me.cboStyle.Name = "cboStyle"
        Me.cboStyle.Size = New System.Drawing.Size(300, 21)
        Me.cboStyle.TabIndex = 6
        '
        'pnlStyleProperties
        '
        Me.pnlStyleProperties.AutoScroll = True
        Me.pnlStyleProperties.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlStyleProperties.Location = New System.Drawing.Point(12, 95)
        Me.pnlStyleProperties.Name = "pnlStyleProperties"
        Me.pnlStyleProperties.Size = New System.Drawing.Size(608, 384)
        Me.pnlStyleProperties.TabIndex = 7
        '
        'PanelSetup
        '
        Me.ClientSize = New System.Drawing.Size(632, 575)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.Name = "PanelSetup"
        Me.Title = "Panel Setup"
        Me.Panel2.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        Me.pnlMain.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblPanelType As System.Windows.Forms.Label
    Friend WithEvents cboPanelType As System.Windows.Forms.ComboBox
    Friend WithEvents lblComponent As System.Windows.Forms.Label
    Friend WithEvents cboComponent As System.Windows.Forms.ComboBox
    Friend WithEvents btnComponentSettings As System.Windows.Forms.Button
    Friend WithEvents lblStyle As System.Windows.Forms.Label
    Friend WithEvents cboStyle As System.Windows.Forms.ComboBox
    Friend WithEvents pnlStyleProperties As System.Windows.Forms.Panel
End Class
