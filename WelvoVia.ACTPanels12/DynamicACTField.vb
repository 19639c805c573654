''' <summary>
''' A computed ACT! field: its value is worked out by a getter from the record of its table
''' (reached from the listed record through ACTComponentController.GetSubComponent).
''' </summary>
Public Class DynamicACTField
    Inherits ACTField

    ''' <summary>
    ''' The getter receives the field's Name and the record of the field's own table, and it returns
    ''' the field's value for that record.
    ''' </summary>
    Public Delegate Function ValueGetter(ByVal Name As String, ByVal Obj As Object) As Object

    Private _Name As String
    Private _DisplayName As String
    Private _Getter As ValueGetter
    Private _IsDate As Boolean
    Private _IsNumeric As Boolean

    Public Sub New(ByVal FieldDescriptor As Act.Framework.ComponentModel.DBFieldDescriptor, ByVal Table As Globals.ComponentTypes, ByVal Name As String, ByVal DisplayName As String, ByVal Getter As ValueGetter)
        ' This shorter form makes a string field that is neither a date nor numeric.
        Me.New(FieldDescriptor, Table, Name, DisplayName, Getter, False, False, IField.DataTypes.String)
    End Sub

    Public Sub New(ByVal FieldDescriptor As Act.Framework.ComponentModel.DBFieldDescriptor, ByVal Table As Globals.ComponentTypes, ByVal Name As String, ByVal DisplayName As String, ByVal Getter As ValueGetter, ByVal IsDate As Boolean, ByVal IsNumeric As Boolean, ByVal DataType As IField.DataTypes)
        ' The base class gets the Dynamic type and an empty string. The name and display name are
        ' kept here and returned by the overrides below.
        MyBase.New(FieldDescriptor, Table, ACTField.Type.Dynamic, "")
        _Name = Name
        _DisplayName = DisplayName
        _Getter = Getter
        _IsDate = IsDate
        _IsNumeric = IsNumeric
        SetDataType(DataType)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName() As String
        Get
            ' A category is appended in parentheses: display name "Age" with category "Contact"
            ' gives "Age (Contact)".
            If String.IsNullOrEmpty(DisplayCategory) Then Return _DisplayName
            Return _DisplayName & " (" & DisplayCategory & ")"
        End Get
    End Property

    Public Overrides ReadOnly Property IsDate() As Boolean
        Get
            Return _IsDate
        End Get
    End Property

    Public Overrides ReadOnly Property IsNumeric() As Boolean
        Get
            Return _IsNumeric
        End Get
    End Property

    Public Overrides ReadOnly Property Value(ByVal Obj As Object) As Object
        Get
            Dim record As Object = ACTComponentController.GetSubComponent(Me, Obj, _Table, Me.Table, Nothing)
            ' If no record is found, or GetSubComponent returns a String, the getter is not called
            ' and the value is Nothing.
            If record Is Nothing OrElse TypeOf record Is String Then Return Nothing
            Return _Getter(_Name, record)
        End Get
    End Property
End Class
