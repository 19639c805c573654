<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DashboardForm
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
        Me.Dashboard1 = New WelvoVia.Dashboard(Me._UserContact, Me._ActVersion)
        Me.SuspendLayout()
        '
        'Dashboard1
        '
        Me.Dashboard1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Dashboard1.Location = New System.Drawing.Point(0, 0)
        Me.Dashboard1.Name = "Dashboard1"
        Me.Dashboard1.Size = New System.Drawing.Size(150, 150)
        Me.Dashboard1.TabIndex = 0
        '
        'DashboardForm
        '
        Me.Controls.Add(Me.Dashboard1)
        Me.Name = "DashboardForm"
        Me.Size = New System.Drawing.Size(150, 150)
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents Dashboard1 As WelvoVia.Dashboard
End Class
