' Describes a date, date-time or time column of a DataRow so it can act as a field. Value turns
' row cells into dates, Compare orders them with DBNull first, and ToString and Serialize give its
' caption and XML form. The constructor refuses every other data type, so FieldType and DataType
' always report one of those three kinds. Cells are found by DisplayName, which equals Name, so
' the column must carry exactly that name. The shared DeserializeField does not build this type:
' it reads a SQLFieldDescriptor and returns an OLEDBField matched against the component's query.
Imports WelvoVia
Imports Act.WelvoVia.QueryFramework
Public Class CustomDateField
    Implements IField
    ''' <summary>
    ''' Serves both as the field's name and as the column key that Value looks up.
    ''' </summary>
    Private _Name As String
    Private _FieldType As IField.DataTypes
    ''' <summary>
    ''' Example: passing dtDate stores it, while passing dtInteger2 throws, so no object is created.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal FieldType As IField.DataTypes)
        Me._Name = Name
        If FieldType = IField.DataTypes.dtDate OrElse FieldType = IField.DataTypes.dtDateTime OrElse FieldType = IField.DataTypes.dtTime Then
            Me._FieldType = FieldType

        Else
            Throw New Exception("CustomDateField can only accept Date/Time field types")
        End If
    End Sub
    ReadOnly Property DataType() As IField.DataTypes Implements IField.DataType
        Get
            Return Me.FieldType
        End Get
    End Property

    ''' <summary>
    ''' Has no body, so it returns Nothing.
    ''' </summary>
    Public Function Deserialize(ByVal reader As System.Xml.XmlReader) As IField Implements IField.Deserialize

    End Function
    ''' <summary>
    ''' Reads forward until it reaches a SQLFieldDescriptor, an end tag or the unread None state.
    ''' Only a SQLFieldDescriptor start element is parsed; anything else returns Nothing.
    ''' </summary>
    Public Shared Function DeserializeField(ByVal reader As System.Xml.XmlReader, ByVal Component As BaseACTComponent) As IField

        While reader.LocalName <> "SQLFieldDescriptor" AndAlso (reader.NodeType <> Xml.XmlNodeType.EndElement) AndAlso (reader.NodeType <> Xml.XmlNodeType.None)
            reader.Read()
        End While
        If reader.NodeType = Xml.XmlNodeType.Element AndAlso reader.LocalName = "SQLFieldDescriptor" Then
            Dim strName As String = reader.Item("Name")
            Dim strDataTypeName As String = reader.Item("DataType")
            Dim strDisplayName As String = reader.Item("DisplayName")
            Dim strTableName As String = reader.Item("TableName")
            ' A missing DisplayName attribute reads as Nothing, which VB treats as equal to "", so
            ' the name is used instead.
            If strDisplayName = "" Then strDisplayName = strName
            Dim qfdField As QueryField = Nothing
            ' Looks for the query field whose alias and table alias match the descriptor;
            ' Component must be an AdvancedQueryInfo or the cast throws. Items whose comparison
            ' throws are skipped. If nothing matches, qfdField stays Nothing and is still passed
            ' to OLEDBField.
            For Each fieldItem As Act.WelvoVia.QueryFramework.QueryField In QueryTools.GetFieldsFromQuery(Globals.QueryEngine, CType(Component, AdvancedQueryInfo).QueryItems.BaseQuery.QuerySQL)
                Try
                    If fieldItem.FieldAlias = strName AndAlso fieldItem.QueryTable.TableAlias = strTableName Then
                        qfdField = fieldItem
                        Exit For
                    End If
                Catch ex As Exception

                End Try
            Next


            Dim fldNew As New OLEDBField(strName, strTableName, strDisplayName, strDataTypeName, qfdField)
            Return fldNew
        End If
        Return Nothing


    End Function

    ReadOnly Property FieldType() As IField.DataTypes Implements IField.FieldType
        Get
            Return _FieldType
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements IField.DisplayName
        Get
            Return Name
        End Get
    End Property

    ReadOnly Property IsDate() As Boolean Implements IField.IsDate
        Get
            Return True
        End Get
    End Property

    ReadOnly Property IsNumeric() As Boolean Implements IField.IsNumeric
        Get
            Return False
        End Get
    End Property

    ReadOnly Property Name() As String Implements IField.Name
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' Writes only the Name attribute, under the element name that DeserializeField searches for.
    ''' </summary>
    Public Sub Serialize(ByVal xw As System.Xml.XmlWriter) Implements IField.Serialize
        xw.WriteStartElement("SQLFieldDescriptor")
        xw.WriteAttributeString("Name", Name)
        xw.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Has no body, so the delegate is not stored and Compare keeps its own rules.
    ''' </summary>
    Public Sub SetCompareDelegate(ByVal CompareMethod As IField.dCompare) Implements IField.SetCompareDelegate
    End Sub

    ''' <summary>
    ''' A DBNull value sorts before any other value, and two DBNull values count as equal. Other
    ''' values use a late-bound comparison. If the comparison throws, the error is logged and the
    ''' function falls through to its default return of 0, so the two values count as equal.
    ''' </summary>
    Public Function Compare(ByVal Component As IDataComponent, ByVal First As Object, ByVal Second As Object) As Integer Implements IField.Compare
        Try
            If (First Is DBNull.Value) AndAlso (Second Is DBNull.Value) Then Return 0
            If (First Is DBNull.Value) Then Return -1
            If (Second Is DBNull.Value) Then Return 1

            ' These operators work late-bound on Object, so two Dates compare chronologically and
            ' mixed types are converted first or throw.
            If First > Second Then
                Return 1
            ElseIf First < Second Then
                Return -1
            Else
                Return 0
            End If
        Catch ex As Exception
            Logging.WriteToLog("Unable to compare two value: " & First & ", " & Second, Logging.DiagnosticLevel.Error, ex, False)
        End Try
    End Function

    ReadOnly Property Table() As String Implements IField.Table
        Get
            Return "Custom"
        End Get
    End Property

    ''' <summary>
    ''' Obj must be a DataRow. A DBNull cell or the text "Blank" gives Nothing, a Date cell is
    ''' returned as it is, and any other cell is parsed with Date.Parse. A missing column gives the
    ''' string "(Field Not Found)", so callers can receive a String, a Date or Nothing.
    ''' </summary>
    ReadOnly Property Value(ByVal Obj As Object) As Object Implements IField.Value
        Get
            ' An argument that is not a DataRow makes CType throw InvalidCastException, which is
            ' not caught here.
            Dim Data As DataRow = CType(Obj, DataRow)
            If Data.Table.Columns.Contains(DisplayName) Then
                Dim vValue As Object
                Try
                    vValue = Data.Item(DisplayName)
                    If TypeOf vValue Is Date Then Return vValue
                    If vValue Is DBNull.Value OrElse vValue = "Blank" Then Return Nothing
                    ' Date.Parse follows the current culture, so day-first and month-first text
                    ' read differently. Text that cannot be parsed throws FormatException, which
                    ' the ArgumentException handler does not catch.
                    Return Date.Parse(vValue)
                Catch ex As ArgumentException
                    Return "(Field Not Found)"
                End Try
            End If


            Return "(Field Not Found)"
        End Get
    End Property

    ''' <summary>
    ''' Gives "Custom - Due" for a field named "Due"; an empty name gives "" instead of "Custom - ".
    ''' </summary>
    Public Overrides Function ToString() As String
        If DisplayName <> "" Then
            Return Table & " - " & DisplayName
        Else
            Return ""
        End If
    End Function

    ReadOnly Property PropertyType() As System.Type Implements IField.PropertyType
        Get
            Return GetType(System.String)
        End Get
    End Property

    ReadOnly Property PrecisionLeft() As Integer Implements IField.PrecisionLeft
        Get
            Return 0
        End Get
    End Property

    ReadOnly Property PrecisionRight() As Integer Implements IField.PrecisionRight
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The getter always returns ""; the setter discards whatever is assigned.
    ''' </summary>
    Property DisplayCategory() As String Implements IField.DisplayCategory
        Get
            Return ""
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    ''' <summary>
    ''' The getter has no body, so Tag always reads Nothing and assigned values are discarded.
    ''' </summary>
    Property Tag() As Object Implements IField.Tag
        Get

        End Get
        Set(ByVal value As Object)

        End Set
    End Property
End Class
