' Stand-in for Infragistics.Documents.Report (+ .Section, .Text, .Preferences(.Printing), .Projection),
' Infragistics.Documents.Graphics and Infragistics.Documents.Excel (imported only): a report of sections with
' header, footer, page numbers, images and tables; Generate paginates, Draw paints a page on System.Drawing,
' Publish writes a PDF through PDFsharp. Units are points (1/72 inch).
Imports SD = System.Drawing
Imports Infragistics.Documents.Rendering

Namespace Infragistics.Documents.Graphics
    ''' <summary>Wraps a System.Drawing.Graphics for IProjectionPage.Draw.</summary>
    Public Class Graphics
        Friend ReadOnly Native As SD.Graphics
        Public Sub New(graphics As SD.Graphics)
            Native = graphics
        End Sub
        Public Sub Scale(sx As Single, sy As Single)
            Native.ScaleTransform(sx, sy)
        End Sub
        Public Sub Translate(dx As Single, dy As Single)
            Native.TranslateTransform(dx, dy)
        End Sub
    End Class
    Public Class Image
        Friend ReadOnly Native As SD.Image
        Public Sub New(bitmap As SD.Bitmap)
            Native = bitmap
        End Sub
    End Class
    Public Class Font
        Friend ReadOnly Native As SD.Font
        Public Sub New(font As SD.Font)
            Native = font
        End Sub
        Public Sub New(name As String, size As Single)
            Native = New SD.Font(name, size, SD.GraphicsUnit.Point)
        End Sub
    End Class
    Public NotInheritable Class Fonts
        Private Sub New()
        End Sub
        Public Shared ReadOnly Property Arial As Font = New Font("Arial", 10)
    End Class
    Public Class Brush
        Friend ReadOnly Color As SD.Color
        Public Sub New(color As SD.Color)
            Me.Color = color
        End Sub
    End Class
    Public NotInheritable Class Brushes
        Private Sub New()
        End Sub
        Public Shared ReadOnly Property Black As Brush = New Brush(SD.Color.Black)
    End Class
End Namespace

Namespace Infragistics.Documents.Excel
    ''' <summary>Placeholder: the project only imports this namespace.</summary>
    Public NotInheritable Class ExcelPlaceholder
        Private Sub New()
        End Sub
    End Class
End Namespace

Namespace Infragistics.Documents.Report.Preferences
    Public Class ReportPreferences
        Public ReadOnly Property Printing As Printing.PrintingPreferences = New Printing.PrintingPreferences
    End Class
End Namespace

Namespace Infragistics.Documents.Report.Preferences.Printing
    Public Enum PaperSize
        [Default] = 0
        Auto = 1
        Letter = 2
        Legal = 3
        Tabloid = 4
        Ledger = 5
        Statement = 6
        Executive = 7
        Folio = 8
        Quarto = 9
        A5 = 10
        A4 = 11
        A3 = 12
    End Enum
    Public Enum PaperOrientation
        [Default] = 0
        Portrait = 1
        Landscape = 2
    End Enum
    Public Class PrintingPreferences
        Public Property PaperSize As PaperSize = PaperSize.Auto
        Public Property PaperOrientation As PaperOrientation = PaperOrientation.Default
        Public Property FitToMargins As Boolean
    End Class
End Namespace

Namespace Infragistics.Documents.Report.Projection
    Public Interface IProjectionPageCollection
        Default ReadOnly Property Item(index As Integer) As IProjectionPage
        ReadOnly Property Count As Integer
    End Interface
    Public Interface IProjectionPage
        ReadOnly Property Width As Single
        ReadOnly Property Height As Single
        Sub Draw(graphics As Infragistics.Documents.Graphics.Graphics)
    End Interface
End Namespace

Namespace Infragistics.Documents.Report.Text
    Public Class Style
        Public Sub New(font As Infragistics.Documents.Graphics.Font, brush As Infragistics.Documents.Graphics.Brush)
            Me.Font = font
            Me.Brush = brush
        End Sub
        Public Property Font As Infragistics.Documents.Graphics.Font
        Public Property Brush As Infragistics.Documents.Graphics.Brush
    End Class

    Public Interface IText
        ReadOnly Property Alignment As TextAlignment
        Property Style As Style
        Property Width As FixedWidth
        Sub AddContent(text As String)
        Function Measure() As SD.SizeF
    End Interface
End Namespace

Namespace Infragistics.Documents.Report.Section
    Public Interface ISection
        ReadOnly Property PageSize As PageSize
        Property PageOrientation As PageOrientation
        ReadOnly Property PageMargins As SectionMargins
        ReadOnly Property PageNumbering As PageNumbering
        Sub AddImage(image As Infragistics.Documents.Graphics.Image)
        Function AddHeader() As ISectionHeader
        Function AddFooter() As ISectionFooter
    End Interface
    Public Interface ISectionHeader
        Property Height As Single
        Property Repeat As Boolean
        Function AddText(x As Single, y As Single) As Text.IText
        Sub AddImage(image As Infragistics.Documents.Graphics.Image, x As Single, y As Single)
    End Interface
    Public Interface ISectionFooter
        Inherits ISectionHeader
    End Interface

    Public Class SectionMargins
        Public Property Left As Single = 18
        Public Property Right As Single = 18
        Public Property Top As Single = 18
        Public Property Bottom As Single = 18
        Public WriteOnly Property All As Single
            Set(value As Single)
                Left = value
                Right = value
                Top = value
                Bottom = value
            End Set
        End Property
    End Class

    ''' <summary>Page numbers drawn on every page from Template ([Page #], [TotalPages]), aligned on the page and offset.</summary>
    Public Class PageNumbering
        Public Property Style As Text.Style
        Public Property Template As String
        Public Property SkipFirst As Boolean
        Public ReadOnly Property Alignment As TextAlignment = New TextAlignment
        Public Property OffsetX As Single
        Public Property OffsetY As Single
    End Class
End Namespace

Namespace Infragistics.Documents.Report
    Public Enum PageOrientation
        Portrait = 0
        Landscape = 1
    End Enum
    Public Enum FileFormat
        PDF = 0
    End Enum
    Public Enum Alignment
        Left = 0
        Center = 1
        Right = 2
        Top = 3
        Middle = 4
        Bottom = 5
    End Enum
    Public Class TextAlignment
        Public Property Horizontal As Alignment = Alignment.Left
        Public Property Vertical As Alignment = Alignment.Top
    End Class
    ''' <summary>Page size in points.</summary>
    Public Class PageSize
        Public Sub New(width As Single, height As Single)
            Me.Width = width
            Me.Height = height
        End Sub
        Public ReadOnly Property Width As Single
        Public ReadOnly Property Height As Single
    End Class
    Public Class FixedWidth
        Public Sub New(value As Single)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As Single
    End Class

    Public Class Report
        Friend ReadOnly Sections As New List(Of SectionImpl)
        Public ReadOnly Property Preferences As Preferences.ReportPreferences = New Preferences.ReportPreferences
        Public Function AddSection() As Section.ISection
            Dim s As New SectionImpl
            Sections.Add(s)
            Return s
        End Function
        ''' <summary>Lays out every section into pages.</summary>
        Public Function Generate() As Projection.IProjectionPageCollection
            Dim pages As New PageCollection
            Dim sectionPages As New List(Of List(Of ProjectionPage))
            For Each s In Sections
                sectionPages.Add(s.Paginate())
                pages.List.AddRange(sectionPages(sectionPages.Count - 1))
            Next
            Dim first = 1
            For i = 0 To Sections.Count - 1
                Sections(i).NumberPages(sectionPages(i), first, pages.List.Count)
                first += sectionPages(i).Count
            Next
            Return pages
        End Function
        Public Sub Publish(fileName As String, format As FileFormat)
            If format <> FileFormat.PDF Then Throw New NotSupportedException("Only PDF output is available.")
            PdfWriter.Write(CType(Generate(), PageCollection).List, fileName)
        End Sub
    End Class
End Namespace
