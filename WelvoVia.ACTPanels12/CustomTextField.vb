Imports WelvoVia
Imports Act.WelvoVia.QueryFramework
''' <summary>
''' A text column in a custom query result, read from a DataRow by column name.
''' </summary>
Public Class CustomTextField
    Implements IField
    ''' <summary>
    ''' Set only by the constructor. It serves as both Name and DisplayName, and DisplayName is the
    ''' column that Value looks up in the DataRow.
    ''' </summary>
    Private _Name As String
    Public Sub New(ByVal Name As String)
        Me._Name = Name
    End Sub
    ''' <summary>
    ''' Always dtString; the constructor takes no type.
    ''' </summary>
    ReadOnly Property DataType() As IField.DataTypes Implements IField.DataType, IField.FieldType
        Get
            Return IField.DataTypes.dtString
        End Get
    End Property
    Public Function Deserialize(ByVal reader As System.Xml.XmlReader) As IField Implements IField.Deserialize

    End Function
    ''' <summary>
    ''' Same reading rules as the other custom fields. It returns an OLEDBField, or Nothing when no
    ''' SQLFieldDescriptor element is reached.
    ''' </summary>
    Public Shared Function DeserializeField(ByVal reader As System.Xml.XmlReader, ByVal Component As BaseACTComponent) As IField

        ' The loop also stops at any end element or at node type None. For example, if the reader
        ' reaches the parent's closing tag before any descriptor, the test below fails and Nothing
        ' is returned.
        While reader.LocalName <> "SQLFieldDescriptor" AndAlso (reader.NodeType <> Xml.XmlNodeType.EndElement) AndAlso (reader.NodeType <> Xml.XmlNodeType.None)
            reader.Read()
        End While
        ' The loop also stops on the closing tag of a SQLFieldDescriptor, and the Element check
        ' keeps that end tag from being read as a descriptor.
        If reader.NodeType = Xml.XmlNodeType.Element AndAlso reader.LocalName = "SQLFieldDescriptor" Then
            Dim strName As String = reader.Item("Name")
            Dim strDataTypeName As String = reader.Item("DataType")
            Dim strDisplayName As String = reader.Item("DisplayName")
            Dim strTableName As String = reader.Item("TableName")
            ' For example, a descriptor with Name "Total" and no DisplayName attribute gets the
            ' display name "Total".
            If strDisplayName = "" Then strDisplayName = strName
            Dim qfdField As QueryField = Nothing
            ' The cast to AdvancedQueryInfo sits outside the Try, so a component of another type
            ' throws to the caller. The query SQL is parsed again on every call.
            For Each fieldItem As Act.WelvoVia.QueryFramework.QueryField In QueryTools.GetFieldsFromQuery(Globals.QueryEngine, CType(Component, AdvancedQueryInfo).QueryItems.BaseQuery.QuerySQL)
                ' An item that throws while being compared, such as one whose QueryTable is
                ' Nothing, is skipped, and the search goes on.
                Try
                    ' Both aliases must agree. For example, alias "Total" in table "T2" does not
                    ' match Name "Total" with TableName "T1".
                    If fieldItem.FieldAlias = strName AndAlso fieldItem.QueryTable.TableAlias = strTableName Then
                        qfdField = fieldItem
                        Exit For
                    End If
                Catch ex As Exception

                End Try
            Next


            ' The DataType text is passed on as read, and qfdField is Nothing when no query field
            ' matched.
            Dim fldNew As New OLEDBField(strName, strTableName, strDisplayName, strDataTypeName, qfdField)
            Return fldNew
        End If
        Return Nothing


    End Function
    ''' <summary>
    ''' DisplayName is Name, so Name decides both the column that Value reads and the text that
    ''' ToString shows.
    ''' </summary>
    ReadOnly Property DisplayName() As String Implements IField.DisplayName
        Get
            Return Name
        End Get
    End Property

    ReadOnly Property IsDate() As Boolean Implements IField.IsDate
        Get
            Return False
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
    ''' Only Name is written, so DisplayName falls back to Name when the XML is read back.
    ''' </summary>
    Public Sub Serialize(ByVal xw As System.Xml.XmlWriter) Implements IField.Serialize
        xw.WriteStartElement("SQLFieldDescriptor")
        xw.WriteAttributeString("Name", Name)
        xw.WriteEndElement()
    End Sub

    Public Sub SetCompareDelegate(ByVal CompareMethod As IField.dCompare) Implements IField.SetCompareDelegate
    End Sub

    ''' <summary>
    ''' DBNull becomes "", so among string values blanks compare equal to empty text. A comparison
    ''' that throws is logged, and the function returns the default 0.
    ''' </summary>
    Public Function Compare(ByVal Component As IDataComponent, ByVal First As Object, ByVal Second As Object) As Integer Implements IField.Compare
        Try
            If (First Is DBNull.Value) Then First = ""
            If (Second Is DBNull.Value) Then Second = ""

            ' For example, DBNull against "A" becomes "" against "A" and returns -1, so blanks
            ' sort first. Comparing "abc" with the number 5 forces a numeric conversion that
            ' throws, so it is logged and counts as equal.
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
    ''' The raw cell is returned unchanged, DBNull included. A missing column gives "(Field Not
    ''' Found)".
    ''' </summary>
    ReadOnly Property Value(ByVal Obj As Object) As Object Implements IField.Value
        Get
            ' Obj must be a DataRow. The cast is outside the Try, so any other object throws to
            ' the caller.
            Dim Data As DataRow = CType(Obj, DataRow)
            ' The column is checked before the lookup, so the catch below only covers a lookup
            ' that still fails.
            If Data.Table.Columns.Contains(DisplayName) Then
                Try
                    Dim vValue As Object = Data.Item(DisplayName)
                    Return vValue
                Catch ex As ArgumentException
                    Return "(Field Not Found)"
                End Try
            End If
            Return "(Field Not Found)"
        End Get
    End Property

    ''' <summary>
    ''' For example, Name "Region" gives "Custom - Region". An empty Name gives "".
    ''' </summary>
    Public Overrides Function ToString() As String
        If DisplayName <> "" Then
            Return Table & " - " & DisplayName
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Reported as String whatever is stored, which agrees with the fixed dtString data type.
    ''' </summary>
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
    ''' The getter always returns "", and the setter discards the value it is given.
    ''' </summary>
    Property DisplayCategory() As String Implements IField.DisplayCategory
        Get
            Return ""
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    ''' <summary>
    ''' The getter returns Nothing, and the setter discards the value, so nothing can be stored
    ''' here.
    ''' </summary>
    Property Tag() As Object Implements IField.Tag
        Get

        End Get
        Set(ByVal value As Object)

        End Set
    End Property
End Class
