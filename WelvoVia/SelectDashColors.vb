''' <summary>The three title-bar colours and the text colour of the dashboard, with a preview.</summary>
Public Class SelectDashColors

    ''' <summary>
    ''' The colour lives only in the swatch button's BackColor, not in a field. The getter therefore
    ''' returns whatever the button shows, including a choice made in the dialog. The setter
    ''' invalidates the preview so that it repaints.
    ''' </summary>
    Public Property Color1() As Color
        Get
            Return btnColor1.BackColor
        End Get
        Set(ByVal value As Color)
            btnColor1.BackColor = value
            pnlPreview.Invalidate()
        End Set
    End Property
    Public Property Color2() As Color
        Get
            Return btnColor2.BackColor
        End Get
        Set(ByVal value As Color)
            btnColor2.BackColor = value
            pnlPreview.Invalidate()
        End Set
    End Property
    Public Property Color3() As Color
        Get
            Return btnColor3.BackColor
        End Get
        Set(ByVal value As Color)
            btnColor3.BackColor = value
            pnlPreview.Invalidate()
        End Set
    End Property
    Public Property TextColor() As Color
        Get
            Return btnTextColor.BackColor
        End Get
        Set(ByVal value As Color)
            btnTextColor.BackColor = value
            pnlPreview.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' One handler serves all four swatches, and sender identifies which button to recolour.
    ''' Cancelling the dialog leaves the colour unchanged.
    ''' </summary>
    Private Sub Swatch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnColor1.Click, btnColor2.Click, btnColor3.Click, btnTextColor.Click
        Dim b As Button = CType(sender, Button)
        Using cd As New ColorDialog
            cd.Color = b.BackColor
            cd.FullOpen = True
            If cd.ShowDialog(Me) = DialogResult.OK Then
                b.BackColor = cd.Color
                pnlPreview.Invalidate()
            End If
        End Using
    End Sub

    Private Sub pnlPreview_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles pnlPreview.Paint
        ' In vertical mode the gradient starts with Color2 at the top and ends with Color1 at the
        ' bottom. FromArgb(255, …) forces full opacity, so a translucent choice previews as
        ' opaque.
        Using br As New Drawing2D.LinearGradientBrush(pnlPreview.ClientRectangle, Color.FromArgb(255, Color2), Color.FromArgb(255, Color1), Drawing2D.LinearGradientMode.Vertical)
            e.Graphics.FillRectangle(br, pnlPreview.ClientRectangle)
        End Using
        Using tb As New SolidBrush(Color.FromArgb(255, TextColor))
            ' The sample title is drawn in bold default font, 4 pixels from the left and 5 from
            ' the top.
            e.Graphics.DrawString("Panel title", New Font(SystemFonts.DefaultFont, FontStyle.Bold), tb, 4, 5)
        End Using
    End Sub
End Class
