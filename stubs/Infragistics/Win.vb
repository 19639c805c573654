' Stand-in for Infragistics.Win (appearance object and shared enums) and Infragistics.Shared (imported only).

Namespace Infragistics.Win

    Public Class Appearance
        Public Property BackColor As Color = Color.Empty
        Public Property BackColor2 As Color = Color.Empty
        Public Property ForeColor As Color = Color.Empty
        Public Property BorderColor As Color = Color.Empty
        Public Property TextHAlign As HAlign = HAlign.Default
        Public Property TextHAlignAsString As String
            Get
                Return TextHAlign.ToString()
            End Get
            Set(value As String)
                TextHAlign = CType([Enum].Parse(GetType(HAlign), value, True), HAlign)
            End Set
        End Property
        Public Property BackGradientStyle As GradientStyle
        Public Property BackGradientAlignment As GradientAlignment
        Public Property TextTrimming As TextTrimming
        Public Property Image As System.Drawing.Image
    End Class

    Public Enum DefaultableBoolean
        [Default] = 0
        [True] = 1
        [False] = 2
    End Enum

    Public Enum UIElementBorderStyle
        [Default] = 0
        None = 1
        Dotted = 2
        Solid = 4
    End Enum

    Public Enum HAlign
        [Default] = 0
        Left = 1
        Center = 2
        Right = 3
    End Enum

    Public Enum GradientStyle
        [Default] = 0
        Vertical = 2
        Horizontal = 3
    End Enum

    Public Enum GradientAlignment
        [Default] = 0
        Element = 1
    End Enum

    Public Enum TextTrimming
        [Default] = 0
        Word = 3
        EllipsisCharacter = 4
    End Enum

    Public Enum HeaderStyle
        [Default] = 0
        WindowsXPCommand = 2
        WindowsVista = 3
    End Enum

End Namespace

Namespace Infragistics.Shared
    ''' <summary>Placeholder: the project only imports this namespace.</summary>
    Public NotInheritable Class SharedPlaceholder
        Private Sub New()
        End Sub
    End Class
End Namespace
