<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DashboardGrid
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
        Me.tlpStrips = New System.Windows.Forms.TableLayoutPanel()
        Me.tmrAutoRefresh = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'tlpStrips
        '
        Me.tlpStrips.ColumnCount = 1
        Me.tlpStrips.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpStrips.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpStrips.Location = New System.Drawing.Point(0, 0)
        Me.tlpStrips.Margin = New System.Windows.Forms.Padding(0)
        Me.tlpStrips.Name = "tlpStrips"
        Me.tlpStrips.Size = New System.Drawing.Size(150, 150)
        Me.tlpStrips.TabIndex = 0
        '
        'tmrAutoRefresh
        '
        Me.tmrAutoRefresh.Interval = 5000
        '
        'DashboardGrid
        '
        Me.Controls.Add(Me.tlpStrips)
        Me.Name = "DashboardGrid"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tlpStrips As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tmrAutoRefresh As System.Windows.Forms.Timer
End Class
