''' <summary>A grid column descriptor over an IField: the grid reads each record's value through the field.</summary>
Public Class Field
    Inherits PropertyDescriptor

    Private ReadOnly _MyField As IField

    Public Sub New(ByVal f As IField, ByVal Name As String, ByVal Attrs As Attribute())
        ' An empty Name falls back to Table.Name, or to the field name alone when Table is empty:
        ' table Orders and field Total give "Orders.Total".
        MyBase.New(If(String.IsNullOrEmpty(Name), DescriptorName(f), Name), Attrs)
        _MyField = f
    End Sub

    Private Shared Function DescriptorName(ByVal f As IField) As String
        If f Is Nothing Then Return "Field"
        Dim n As String = If(String.IsNullOrEmpty(f.Table), f.Name, f.Table & "." & f.Name)
        ' "Field" is used when neither a field nor any name is available, since the base
        ' constructor needs a name.
        Return If(String.IsNullOrEmpty(n), "Field", n)
    End Function

    Public ReadOnly Property MyField() As IField
        Get
            Return _MyField
        End Get
    End Property
    Public ReadOnly Property DataType() As IField.DataTypes
        Get
            Return _MyField.DataType
        End Get
    End Property
    Public ReadOnly Property PrecisionRight() As Integer
        Get
            Return _MyField.PrecisionRight
        End Get
    End Property
    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Return _MyField.DisplayName
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentType() As Type
        Get
            ' Object, so the descriptor fits any record type; GetValue hands each record to the
            ' field.
            Return GetType(Object)
        End Get
    End Property
    Public Overrides ReadOnly Property IsReadOnly() As Boolean
        Get
            ' Grid cells stay read-only; SetValue and ResetValue below do nothing.
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property PropertyType() As Type
        Get
            ' Falls back to Object when the field reports no type.
            Return If(_MyField.PropertyType, GetType(Object))
        End Get
    End Property
    Public Overrides Function GetValue(ByVal component As Object) As Object
        ' The field computes the value from the record passed in by the grid.
        Return _MyField.Value(component)
    End Function
    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        Return False
    End Function
    Public Overrides Sub ResetValue(ByVal component As Object)
    End Sub
    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
    End Sub
    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
        Return False
    End Function
End Class

''' <summary>A list column: its field (or a plain descriptor), width, summaries ("Sum|Average" or "None") and sort.</summary>
Public Class ListColumn
    Public Property Field As IField
    Public Property Descriptor As PropertyDescriptor
    Public Property Width As Integer = 100
    Public Property SummaryType As String = "None"
    Public Property SortIndicator As Infragistics.Win.UltraWinGrid.SortIndicator

    ''' <summary>Field is an IField or a PropertyDescriptor; the third argument is the summary type (String) or the sort indicator.</summary>
    Public Sub New(ByVal Field As Object, Optional ByVal Width As Integer = 100, Optional ByVal SummaryOrSort As Object = Nothing)
        ' The order matters: a WelvoVia.Field fills both Field (its IField) and Descriptor. Any
        ' other PropertyDescriptor fills only Descriptor, and anything else leaves both Nothing.
        If TypeOf Field Is IField Then
            Me.Field = CType(Field, IField)
        ElseIf TypeOf Field Is WelvoVia.Field Then
            Me.Field = CType(Field, WelvoVia.Field).MyField
            Me.Descriptor = CType(Field, PropertyDescriptor)
        ElseIf TypeOf Field Is PropertyDescriptor Then
            Me.Descriptor = CType(Field, PropertyDescriptor)
        End If
        Me.Width = Width
        ' A String sets the summary type. Any other non-Nothing value goes through CInt into the
        ' sort indicator, so a value that CInt cannot convert throws.
        If TypeOf SummaryOrSort Is String Then
            Me.SummaryType = CStr(SummaryOrSort)
        ElseIf SummaryOrSort IsNot Nothing Then
            Me.SortIndicator = CType(CInt(SummaryOrSort), Infragistics.Win.UltraWinGrid.SortIndicator)
        End If
    End Sub

    Public Overrides Function ToString() As String
        ' The field's display name takes precedence over the descriptor's; with neither, the
        ' result is "".
        If Field IsNot Nothing Then Return Field.DisplayName
        If Descriptor IsNot Nothing Then Return Descriptor.DisplayName
        Return ""
    End Function
End Class

''' <summary>One CSS style of the HTML report: selector, description, colours and font.</summary>
Public Class StyleOption
    Public Property CSSName As String = ""
    Public Property Description As String = ""
    Public Property BackColor As Color = Color.White
    Public Property TextColor As Color = Color.Black
    Public Property Font As Font

    ''' <summary>The CSS rule, e.g. "tr.alt { background-color: #FFFFFF; color: #000000; }".</summary>
    Public Function GetStyleDefinition() As String
        Dim sb As New System.Text.StringBuilder
        ' FromArgb with alpha 255 builds an unnamed colour, so ToHtml writes #RRGGBB rather than a
        ' colour name such as White.
        sb.Append(CSSName & " { background-color: " & ColorTranslator.ToHtml(Color.FromArgb(255, BackColor)) & "; color: " & ColorTranslator.ToHtml(Color.FromArgb(255, TextColor)) & ";")
        If Font IsNot Nothing Then
            ' Invariant culture so a size like 10.5 is written as "10.5", never "10,5".
            sb.Append(" font-family: '" & Font.FontFamily.Name & "'; font-size: " & Font.SizeInPoints.ToString(Globalization.CultureInfo.InvariantCulture) & "pt;")
            If Font.Bold Then sb.Append(" font-weight: bold;")
            If Font.Italic Then sb.Append(" font-style: italic;")
            If Font.Underline Then sb.Append(" text-decoration: underline;")
        End If
        sb.Append(" }")
        Return sb.ToString
    End Function

    Public Overrides Function ToString() As String
        Return Description
    End Function
End Class
