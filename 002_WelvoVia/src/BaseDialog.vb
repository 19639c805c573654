''' <summary>Base of the dashboard's dialogs: a title band, the content panel pnlMain and the OK/Cancel bar Panel2.</summary>
Public Class BaseDialog
    Inherits Form

    Private pnlTitle As Panel
    Private lblTitle As Label
    Protected Friend WithEvents Panel2 As Panel
    Protected Friend WithEvents pnlMain As Panel
    Protected Friend WithEvents btnOK As Button
    Protected Friend WithEvents btnCancel As Button
    Protected Friend WithEvents GroupBox1 As GroupBox

    Public Sub New()
        Me.SuspendLayout()
        pnlTitle = New Panel With {.Dock = DockStyle.Top, .Height = 56, .BackColor = SystemColors.Window}
        lblTitle = New Label With {.Dock = DockStyle.Fill, .Font = New Font(SystemFonts.DefaultFont.FontFamily, 12, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(12, 0, 0, 0)}
        pnlTitle.Controls.Add(lblTitle)
        pnlMain = New Panel With {.Location = New Point(0, 56), .Size = New Size(400, 200), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom}
        Panel2 = New Panel With {.Dock = DockStyle.Bottom, .Height = 32}
        GroupBox1 = New GroupBox With {.Location = New Point(0, -6), .Size = New Size(2000, 8), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        btnOK = New Button With {.Text = "OK", .Size = New Size(75, 23), .DialogResult = DialogResult.OK, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        btnCancel = New Button With {.Text = "Cancel", .Size = New Size(75, 23), .DialogResult = DialogResult.Cancel, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        btnOK.Location = New Point(240, 6) : btnCancel.Location = New Point(320, 6)
        Panel2.Controls.Add(GroupBox1)
        Panel2.Controls.Add(btnOK)
        Panel2.Controls.Add(btnCancel)
        Me.Controls.Add(pnlMain)
        Me.Controls.Add(Panel2)
        Me.Controls.Add(pnlTitle)
        Me.ClientSize = New Size(400, 288)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.CancelButton = btnCancel
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>The text of the title band and of the window.</summary>
    Public Property Title() As String
        Get
            Return lblTitle.Text
        End Get
        Set(ByVal value As String)
            lblTitle.Text = value
            Me.Text = value
        End Set
    End Property

    ''' <summary>Adds a label and a control on one line of pnlMain; returns the next free line.</summary>
    Protected Function AddRow(ByVal Caption As String, ByVal Ctl As Control, ByVal Top As Integer, Optional ByVal Width As Integer = 220) As Integer
        pnlMain.Controls.Add(New Label With {.Text = Caption, .Location = New Point(12, Top + 3), .AutoSize = True})
        Ctl.Location = New Point(150, Top)
        Ctl.Width = Width
        pnlMain.Controls.Add(Ctl)
        Return Top + Math.Max(Ctl.Height, 23) + 6
    End Function

    ''' <summary>Fits pnlMain between the title band and the button bar.</summary>
    Protected Sub FitMain(ByVal Width As Integer, ByVal Height As Integer)
        Me.ClientSize = New Size(Width, 56 + Height + 32)
        pnlMain.Location = New Point(0, 56)
        pnlMain.Size = New Size(Width, Height)
        btnOK.Location = New Point(Width - 164, 5)
        btnCancel.Location = New Point(Width - 84, 5)
    End Sub
End Class
