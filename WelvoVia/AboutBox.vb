''' <summary>Product, version, edition and serial number of the given assembly.</summary>
Public Class AboutBox
    Private _AppEntryAssembly As Assembly

    Public Sub New()
        InitializeComponent()
        ' By default the dialog describes its own assembly; because the setter fills the label at
        ' once, assigning another assembly later redraws it for that one.
        AppEntryAssembly = GetType(AboutBox).Assembly
    End Sub

    Public Property AppEntryAssembly() As Assembly
        Get
            Return _AppEntryAssembly
        End Get
        Set(ByVal value As Assembly)
            _AppEntryAssembly = value
            ' With Nothing the label keeps whatever text it had.
            If value Is Nothing Then Return
            Dim Name As AssemblyName = value.GetName
            Dim Product As String = Name.Name
            Dim pa As AssemblyProductAttribute = CType(Attribute.GetCustomAttribute(value, GetType(AssemblyProductAttribute)), AssemblyProductAttribute)
            ' The product line falls back to the assembly's simple name when the product attribute
            ' is missing or empty.
            If pa IsNot Nothing AndAlso pa.Product <> "" Then Product = pa.Product
            Dim Copyright As String = ""
            Dim ca As AssemblyCopyrightAttribute = CType(Attribute.GetCustomAttribute(value, GetType(AssemblyCopyrightAttribute)), AssemblyCopyrightAttribute)
            If ca IsNot Nothing Then Copyright = ca.Copyright
            lblInfo.Text = Product & vbCrLf & "Version " & Name.Version.ToString & vbCrLf & vbCrLf &
                "Edition: " & Globals.Edition & vbCrLf & "Serial number: " & Globals.SerialNumber & vbCrLf & vbCrLf & Copyright
        End Set
    End Property
End Class
