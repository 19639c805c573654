''' <summary>
''' Base of the plug-in's dialogs (UpdateFields): a title band, the content panel pnlMain and the
''' OK/Cancel bar Panel2. OK closes with DialogResult.OK unless a handler resets it to None.
''' </summary>
Public Class BaseDialog
    Inherits Form

    Private lblTitle As Label
    Protected Friend WithEvents Panel2 As Panel
    Protected Friend WithEvents pnlMain As Panel
    Protected Friend WithEvents btnOK As Button
    Protected Friend WithEvents btnCancel As Button

    Public Sub New()
        Me.SuspendLayout()
        lblTitle = New Label With {.Dock = DockStyle.Top, .Height = 56, .BackColor = SystemColors.Window, .Font = New Font(SystemFonts.DefaultFont.FontFamily, 12, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(12, 0, 0, 0)}
        pnlMain = New Panel With {.Location = New Point(0, 56), .Size = New Size(630, 265), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom}
        Panel2 = New Panel With {.Location = New Point(0, 321), .Size = New Size(630, 32), .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom}
        btnOK = New Button With {.Text = "OK", .Size = New Size(75, 23), .Location = New Point(472, 6), .DialogResult = DialogResult.OK, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        btnCancel = New Button With {.Text = "Cancel", .Size = New Size(75, 23), .Location = New Point(552, 6), .DialogResult = DialogResult.Cancel, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        Panel2.Controls.Add(btnOK)
        Panel2.Controls.Add(btnCancel)
        Me.Controls.Add(pnlMain)
        Me.Controls.Add(Panel2)
        Me.Controls.Add(lblTitle)
        Me.ClientSize = New Size(630, 353)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.AcceptButton = btnOK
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
End Class
