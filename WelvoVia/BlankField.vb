' Implements IField with a field that carries no data. Every getter returns an empty string,
' Nothing, False, zero or a fixed number. Setters, Serialize and SetCompareDelegate discard their
' input.
Imports Ascend.Core.Dimensions
Imports Infragistics.Win.UltraWinGrid
Imports System.Xml
Imports Ascend.Core

Public Class BlankField
    Implements IField
    ''' <summary>
    ''' Returns Nothing instead of a new field and never reads from the reader, so its position is
    ''' unchanged.
    ''' </summary>
    Public Overridable Function Deserialize(reader As XmlReader) As IField Implements IField.Deserialize
        Return Nothing
    End Function

    Public Overridable ReadOnly Property DisplayName As String Implements IField.DisplayName
        Get
            Return ""
        End Get
    End Property

    Public Overridable ReadOnly Property Name As String Implements IField.Name
        Get
            Return ""
        End Get
    End Property

    Public Overridable Sub Serialize(xw As System.Xml.XmlWriter) Implements IField.Serialize

    End Sub

    Public Overridable ReadOnly Property Table As String Implements IField.Table
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Ignores Obj, so every object yields Nothing.
    ''' </summary>
    Public Overridable ReadOnly Property Value(Obj As Object) As Object Implements IField.Value
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' A single property answers both DataType and FieldType, each returning -1 converted to
    ''' DataTypes.
    ''' </summary>
    Public ReadOnly Property DataType As IField.DataTypes Implements IField.DataType, IField.FieldType
        Get
            Return -1
        End Get
    End Property
    Public ReadOnly Property IsDate As Boolean Implements IField.IsDate
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsNumeric As Boolean Implements IField.IsNumeric
        Get
            Return False
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return ""
    End Function

    ''' <summary>
    ''' Returns -2 for any pair of values, a result outside the usual -1, 0 and 1.
    ''' </summary>
    Public Function Compare(Component As IDataComponent, First As Object, Second As Object) As Integer Implements IField.Compare
        Return -2
    End Function

    ''' <summary>
    ''' The delegate is discarded, so Compare keeps returning its fixed result.
    ''' </summary>
    Public Sub SetCompareDelegate(CompareMethod As IField.dCompare) Implements IField.SetCompareDelegate

    End Sub
    ''' <summary>
    ''' Reports String as the type even though Value always yields Nothing.
    ''' </summary>
    Public ReadOnly Property PropertyType As Type Implements IField.PropertyType
        Get
            Return GetType(String)
        End Get
    End Property
    Public ReadOnly Property PrecisionLeft As Integer Implements IField.PrecisionLeft
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property PrecisionRight As Integer Implements IField.PrecisionRight
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The setter discards its value, so the getter returns an empty string after any assignment.
    ''' </summary>
    Property DisplayCategory As String Implements IField.DisplayCategory
        Get
            Return ""
        End Get
        Set(value As String)

        End Set
    End Property

    ''' <summary>
    ''' Like DisplayCategory, assignments are dropped and the getter returns Nothing.
    ''' </summary>
    Property Tag As Object Implements IField.Tag
        Get
            Return Nothing
        End Get
        Set(value As Object)

        End Set
    End Property
End Class
