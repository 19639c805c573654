<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UltraListPropertiesControl
    Inherits WelvoVia.BaseDisplayStyleProperties

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblColumns = New System.Windows.Forms.Label()
        Me.lstFields = New System.Windows.Forms.CheckedListBox()
        Me.btnUp = New System.Windows.Forms.Button()
        Me.btnDown = New System.Windows.Forms.Button()
        Me.lblFontCaption = New System.Windows.Forms.Label()
        Me.lblFont = New System.Windows.Forms.Label()
        Me.btnFont = New System.Windows.Forms.Button()
        Me.chkShowGridLines = New System.Windows.Forms.CheckBox()
        Me.lblMaxRowHeight = New System.Windows.Forms.Label()
        Me.nudMaxRowHeight = New System.Windows.Forms.NumericUpDown()
        CType(Me.nudMaxRowHeight, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblColumns
        '
        Me.lblColumns.AutoSize = True
        Me.lblColumns.Location = New System.Drawing.Point(8, 6)
        Me.lblColumns.Name = "lblColumns"
        Me.lblColumns.TabIndex = 0
        Me.lblColumns.Text = "Columns:"
        '
        'lstFields
        '
        Me.lstFields.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lstFields.Location = New System.Drawing.Point(8, 24)
        Me.lstFields.Name = "lstFields"
        Me.lstFields.Size = New System.Drawing.Size(300, 280)
        Me.lstFields.TabIndex = 1
        '
        'btnUp
        '
        Me.btnUp.Location = New System.Drawing.Point(316, 24)
        Me.btnUp.Name = "btnUp"
        Me.btnUp.Size = New System.Drawing.Size(70, 23)
        Me.btnUp.TabIndex = 2
        Me.btnUp.Text = "Up"
        '
        'btnDown
        '
        Me.btnDown.Location = New System.Drawing.Point(316, 52)
        Me.btnDown.Name = "btnDown"
        Me.btnDown.Size = New System.Drawing.Size(70, 23)
        Me.btnDown.TabIndex = 3
        Me.btnDown.Text = "Down"
        '
        'lblFontCaption
        '
        Me.lblFontCaption.AutoSize = True
        Me.lblFontCaption.Location = New System.Drawing.Point(396, 6)
        Me.lblFontCaption.Name = "lblFontCaption"
        Me.lblFontCaption.TabIndex = 4
        Me.lblFontCaption.Text = "Font:"
        '
        'lblFont
        '
        Me.lblFont.Location = New System.Drawing.Point(396, 24)
        Me.lblFont.Name = "lblFont"
        Me.lblFont.Size = New System.Drawing.Size(116, 30)
        Me.lblFont.TabIndex = 5
        '
        'btnFont
        '
        Me.btnFont.Location = New System.Drawing.Point(396, 56)
        Me.btnFont.Name = "btnFont"
        Me.btnFont.Size = New System.Drawing.Size(75, 23)
        Me.btnFont.TabIndex = 6
        Me.btnFont.Text = "Font..."
        '
        'chkShowGridLines
        '
        Me.chkShowGridLines.AutoSize = True
        Me.chkShowGridLines.Location = New System.Drawing.Point(396, 92)
        Me.chkShowGridLines.Name = "chkShowGridLines"
        Me.chkShowGridLines.TabIndex = 7
        Me.chkShowGridLines.Text = "Show grid lines"
        '
        'lblMaxRowHeight
        '
        Me.lblMaxRowHeight.Location = New System.Drawing.Point(396, 122)
        Me.lblMaxRowHeight.Name = "lblMaxRowHeight"
        Me.lblMaxRowHeight.Size = New System.Drawing.Size(116, 30)
        Me.lblMaxRowHeight.TabIndex = 8
        Me.lblMaxRowHeight.Text = "Maximum row height (lines):"
        '
        'nudMaxRowHeight
        '
        Me.nudMaxRowHeight.Location = New System.Drawing.Point(396, 154)
        Me.nudMaxRowHeight.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudMaxRowHeight.Name = "nudMaxRowHeight"
        Me.nudMaxRowHeight.Size = New System.Drawing.Size(60, 20)
        Me.nudMaxRowHeight.TabIndex = 9
        Me.nudMaxRowHeight.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'UltraListPropertiesControl
        '
        Me.Controls.Add(Me.lblColumns)
        Me.Controls.Add(Me.lstFields)
        Me.Controls.Add(Me.btnUp)
        Me.Controls.Add(Me.btnDown)
        Me.Controls.Add(Me.lblFontCaption)
        Me.Controls.Add(Me.lblFont)
        Me.Controls.Add(Me.btnFont)
        Me.Controls.Add(Me.chkShowGridLines)
        Me.Controls.Add(Me.lblMaxRowHeight)
        Me.Controls.Add(Me.nudMaxRowHeight)
        Me.Name = "UltraListPropertiesControl"
        Me.Size = New System.Drawing.Size(520, 310)
        CType(Me.nudMaxRowHeight, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblColumns As System.Windows.Forms.Label
    Friend WithEvents lstFields As System.Windows.Forms.CheckedListBox
    Friend WithEvents btnUp As System.Windows.Forms.Button
    Friend WithEvents btnDown As System.Windows.Forms.Button
    Friend WithEvents lblFontCaption As System.Windows.Forms.Label
    Friend WithEvents lblFont As System.Windows.Forms.Label
    Friend WithEvents btnFont As System.Windows.Forms.Button
    Friend WithEvents chkShowGridLines As System.Windows.Forms.CheckBox
    Friend WithEvents lblMaxRowHeight As System.Windows.Forms.Label
    Friend WithEvents nudMaxRowHeight As System.Windows.Forms.NumericUpDown
End Class
