<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class KPIControl
    Inherits WelvoVia.BaseDisplayStyle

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
        Me.lstList = New System.Windows.Forms.ListView()
        Me.SuspendLayout()
        '
        'lstList
        '
        Me.lstList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstList.FullRowSelect = True
        Me.lstList.GridLines = True
        Me.lstList.Location = New System.Drawing.Point(0, 0)
        Me.lstList.Name = "lstList"
        Me.lstList.Size = New System.Drawing.Size(290, 226)
        Me.lstList.TabIndex = 0
        Me.lstList.UseCompatibleStateImageBehavior = False
        Me.lstList.View = System.Windows.Forms.View.Details
        '
        'KPIControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.lstList)
        Me.Name = "KPIControl"
        Me.Size = New System.Drawing.Size(290, 226)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lstList As System.Windows.Forms.ListView
End Class
