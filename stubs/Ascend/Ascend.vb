' Stand-in for the Ascend controls library: the gradient navigation button of the dashboard's saved-file strip
' and the CornerRadius it takes (Ascend.Core / Ascend.Core.Dimensions exist only for the Imports).

Namespace Ascend
    Public Structure CornerRadius
        Public Property TopLeft As Integer
        Public Property TopRight As Integer
        Public Property BottomLeft As Integer
        Public Property BottomRight As Integer
        Public Sub New(radius As Integer)
            TopLeft = radius
            TopRight = radius
            BottomLeft = radius
            BottomRight = radius
        End Sub
    End Structure
End Namespace

Namespace Ascend.Core
    Public NotInheritable Class NamespaceMarker
    End Class
End Namespace

Namespace Ascend.Core.Dimensions
    Public NotInheritable Class NamespaceMarker
    End Class
End Namespace

Namespace Ascend.Windows.Forms
    ''' <summary>A button filled with a vertical gradient inside a rounded outline.</summary>
    Public Class GradientNavigationButton
        Inherits Button

        Private _hover As Boolean
        Private _active As Boolean
        Private _radius As New Ascend.CornerRadius(0)

        Public Property GradientHighColor As Color = SystemColors.ControlLightLight
        Public Property GradientLowColor As Color = SystemColors.Control
        Public Property HighlightGradientLowColor As Color = SystemColors.Highlight
        Public Property StayActiveAfterClick As Boolean = True
        Public Property AntiAlias As Boolean = True

        Public Property CornerRadius As Ascend.CornerRadius
            Get
                Return _radius
            End Get
            Set(value As Ascend.CornerRadius)
                _radius = value
                Invalidate()
            End Set
        End Property

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        End Sub

        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            _hover = True
            Invalidate()
            MyBase.OnMouseEnter(e)
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            _hover = False
            Invalidate()
            MyBase.OnMouseLeave(e)
        End Sub

        ''' <summary>A Button raises MouseClick for the left button only; this button raises it for the right one too.</summary>
        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            If e.Button = MouseButtons.Right AndAlso ClientRectangle.Contains(e.Location) Then OnMouseClick(e)
        End Sub

        Protected Overrides Sub OnClick(e As EventArgs)
            _active = StayActiveAfterClick
            Invalidate()
            MyBase.OnClick(e)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            Using back As New SolidBrush(If(Parent IsNot Nothing, Parent.BackColor, BackColor))
                g.FillRectangle(back, ClientRectangle)
            End Using
            If Width < 2 OrElse Height < 2 Then Return
            g.SmoothingMode = If(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)
            Dim r As New Rectangle(0, 0, Width - 1, Height - 1)
            Using path = RoundedPath(r), brush As New LinearGradientBrush(r, GradientHighColor, If(_hover OrElse _active, HighlightGradientLowColor, GradientLowColor), LinearGradientMode.Vertical)
                g.FillPath(brush, path)
                Using pen As New Pen(SystemColors.ControlDark)
                    g.DrawPath(pen, path)
                End Using
            End Using
            TextRenderer.DrawText(g, Text, Font, r, ForeColor, AlignFlags(TextAlign) Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis)
        End Sub

        Private Function RoundedPath(r As Rectangle) As GraphicsPath
            Dim p As New GraphicsPath()
            Dim m = Math.Min(r.Width, r.Height)
            Dim tl = Math.Min(_radius.TopLeft * 2, m), tr = Math.Min(_radius.TopRight * 2, m)
            Dim br = Math.Min(_radius.BottomRight * 2, m), bl = Math.Min(_radius.BottomLeft * 2, m)
            If tl > 0 Then p.AddArc(r.X, r.Y, tl, tl, 180, 90) Else p.AddLine(r.X, r.Y, r.X, r.Y)
            If tr > 0 Then p.AddArc(r.Right - tr, r.Y, tr, tr, 270, 90) Else p.AddLine(r.Right, r.Y, r.Right, r.Y)
            If br > 0 Then p.AddArc(r.Right - br, r.Bottom - br, br, br, 0, 90) Else p.AddLine(r.Right, r.Bottom, r.Right, r.Bottom)
            If bl > 0 Then p.AddArc(r.X, r.Bottom - bl, bl, bl, 90, 90) Else p.AddLine(r.X, r.Bottom, r.X, r.Bottom)
            p.CloseFigure()
            Return p
        End Function

        Private Shared Function AlignFlags(a As ContentAlignment) As TextFormatFlags
            Dim f As TextFormatFlags
            Select Case a
                Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft : f = TextFormatFlags.Left
                Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight : f = TextFormatFlags.Right
                Case Else : f = TextFormatFlags.HorizontalCenter
            End Select
            Select Case a
                Case ContentAlignment.TopLeft, ContentAlignment.TopCenter, ContentAlignment.TopRight : f = f Or TextFormatFlags.Top
                Case ContentAlignment.BottomLeft, ContentAlignment.BottomCenter, ContentAlignment.BottomRight : f = f Or TextFormatFlags.Bottom
                Case Else : f = f Or TextFormatFlags.VerticalCenter
            End Select
            Return f
        End Function
    End Class
End Namespace
