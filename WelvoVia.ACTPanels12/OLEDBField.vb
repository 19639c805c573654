' Describes one column of a SQL query result as a field with a name, table, display name and data
' type, so that values can be read from data rows, compared for sorting and saved to and loaded
' from XML. DeserializeField builds an instance from a SQLFieldDescriptor element and links it to
' the matching field of the component's base query, and Serialize writes the same four attributes
' back, so the two calls round-trip. Compare and Value classify values through the DataType
' mapping, and a compare delegate set with SetCompareDelegate replaces the built-in comparison.
Imports Act.WelvoVia.QueryFramework
Imports System.Xml

Public Class OLEDBField
    Implements IField

#Region " Properties "

    Private _Name As String
    Private _Table As String
    Private _DisplayName As String
    ''' <summary>
    ''' The raw type name as read from XML; it is mapped to the enum only when DataType is read, and
    ''' it is written back unchanged by Serialize.
    ''' </summary>
    Private _DataType As String

    ''' <summary>
    ''' Stays Nothing when DeserializeField finds no query field with the same alias and table
    ''' alias.
    ''' </summary>
    Private _QueryField As QueryField

    ''' <summary>
    ''' Optional; while it is Nothing, Compare uses its own type-based comparison.
    ''' </summary>
    Private _CompareMethod As IField.dCompare

#End Region

#Region " Constructors "

    Public Sub New(ByVal Name As String, ByVal Table As String, ByVal DisplayName As String, ByVal DataType As String, ByVal QueryField As QueryField)
        _Name = Name
        _Table = Table
        _DisplayName = DisplayName
        _DataType = DataType
        _QueryField = QueryField
    End Sub

#End Region

    Private ReadOnly Property CompareMethod() As IField.dCompare
        Get
            Return _CompareMethod
        End Get
    End Property

    Public ReadOnly Property QueryField() As QueryField
        Get
            Return _QueryField
        End Get
    End Property

    ''' <summary>
    ''' Maps the stored type name to the enum, and backs both DataType and FieldType of the
    ''' interface. Several text-like names such as Email, Phone and URL Address become CharText, as
    ''' does any name that is not listed. For example, "Smallint" becomes Number and "smalldatetime"
    ''' becomes dtOleDateTime.
    ''' </summary>
    Public ReadOnly Property DataType() As IField.DataTypes Implements IField.DataType, IField.FieldType
        Get
            Select Case _DataType
                Case "Annual Event"
                    Return IField.DataTypes.Annual_Event
                Case "Char"
                    Return IField.DataTypes.CharText
                Case "Character"
                    Return IField.DataTypes.CharText
                Case "Currency"
                    Return IField.DataTypes.Currency
                Case "Date"
                    Return IField.DataTypes.dtOleDate
                Case "Datetime"
                    Return IField.DataTypes.dtOleDateTime
                Case "Decimal"
                    Return IField.DataTypes.Decimal_
                Case "Email"
                    Return IField.DataTypes.CharText
                Case "KeyID"
                    Return IField.DataTypes.CharText
                Case "Lowercase"
                    Return IField.DataTypes.CharText
                Case "Memo"
                    Return IField.DataTypes.Memo
                Case "Number"
                    Return IField.DataTypes.Number
                Case "Phone"
                    Return IField.DataTypes.CharText
                Case "Picture"
                Case "smalldatetime"
                    Return IField.DataTypes.dtOleDateTime
                Case "Smallint"
                    Return IField.DataTypes.Number
                Case "Tinyint"
                    Return IField.DataTypes.Number
                Case "Time"
                    Return IField.DataTypes.dtOleTime
                Case "Uppercase"
                    Return IField.DataTypes.CharText
                Case "URL Address"
                    Return IField.DataTypes.CharText
                Case "Yes/No"
                    Return IField.DataTypes.YesNo
                Case Else
                    Return IField.DataTypes.CharText
            End Select
        End Get
    End Property

    Public Function Deserialize(ByVal reader As System.Xml.XmlReader) As WelvoVia.IField Implements WelvoVia.IField.Deserialize
        Return Nothing
    End Function

    Public Shared Function DeserializeField(ByVal reader As XmlReader, ByVal Component As BaseACTComponent) As IField
        ' Skips nodes until it reaches a SQLFieldDescriptor, an end element or the end of input,
        ' so the reader may start ahead of the descriptor inside its parent.
        Do Until reader.LocalName = "SQLFieldDescriptor" Or reader.NodeType = XmlNodeType.EndElement Or reader.NodeType = XmlNodeType.None
            reader.Read()
        Loop
        ' The loop can also stop on an end element or at the end of input, so the element check is
        ' still needed before the attributes are read.
        If reader.NodeType = XmlNodeType.Element AndAlso reader.LocalName = "SQLFieldDescriptor" Then
            Dim Name As String = reader("Name")
            Dim DataType As String = reader("DataType")
            Dim DisplayName As String = reader("DisplayName")
            Dim Table As String = reader("TableName")

            ' A missing or empty DisplayName attribute falls back to the field name, because VB
            ' treats Nothing as equal to "".
            If DisplayName = "" Then DisplayName = Name
            Dim MyQueryField As QueryField = Nothing
            ' Component must be an AdvancedQueryInfo; the query's SQL is parsed into fields, and
            ' the first field whose alias equals Name and whose table alias equals Table is kept.
            For Each qf As QueryField In QueryTools.GetFieldsFromQuery(Globals.QueryEngine, CType(Component, AdvancedQueryInfo).QueryItems.BaseQuery.QuerySQL)
                ' If checking one candidate throws, that candidate is passed over and the search
                ' goes on with the next one.
                Try
                    If qf.FieldAlias = Name AndAlso qf.QueryTable.TableAlias = Table Then
                        MyQueryField = qf
                        Exit For
                    End If
                Catch ex As Exception

                End Try
            Next

            Dim MyOLEDBField As New OLEDBField(Name, Table, DisplayName, DataType, MyQueryField)
            Return MyOLEDBField
        End If
    End Function

    Public ReadOnly Property DisplayName() As String Implements IField.DisplayName
        Get
            Return _DisplayName
        End Get
    End Property

    ''' <summary>
    ''' Only date and datetime count here; dtOleTime is not treated as a date, although Compare
    ''' treats it as one.
    ''' </summary>
    Public ReadOnly Property IsDate() As Boolean Implements IField.IsDate
        Get
            If DataType = IField.DataTypes.dtOleDate OrElse DataType = IField.DataTypes.dtOleDateTime Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property IsNumeric() As Boolean Implements IField.IsNumeric
        Get
            If DataType = IField.DataTypes.Number OrElse DataType = IField.DataTypes.Decimal_ OrElse DataType = IField.DataTypes.Currency Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IField.Name
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' Writes the raw type string and the attribute names that DeserializeField reads, so a saved
    ''' field loads back with the same values.
    ''' </summary>
    Public Sub Serialize(ByVal xw As System.Xml.XmlWriter) Implements WelvoVia.IField.Serialize
        With xw
            .WriteStartElement("SQLFieldDescriptor")
            .WriteAttributeString("Name", Name)
            .WriteAttributeString("TableName", Table)
            .WriteAttributeString("DisplayName", DisplayName)
            .WriteAttributeString("DataType", _DataType)
            .WriteEndElement()
        End With
    End Sub

    Public Sub SetCompareDelegate(ByVal CompareMethod As IField.dCompare) Implements IField.SetCompareDelegate
        _CompareMethod = CompareMethod
    End Sub

    ''' <summary>
    ''' Returns 1, -1 or 0 using late-bound comparison, and a delegate set with SetCompareDelegate
    ''' takes precedence.
    ''' </summary>
    Public Function Compare(ByVal Component As WelvoVia.IDataComponent, ByVal First As Object, ByVal Second As Object) As Integer Implements WelvoVia.IField.Compare
        If CompareMethod IsNot Nothing Then
            Return CompareMethod(Component, Me, First, Second)
        Else
            Try
                ' DBNull is turned into "" first, so that each branch below can map a blank to its
                ' own lowest value.
                If First Is System.DBNull.Value Then First = ""
                If Second Is System.DBNull.Value Then Second = ""

                If DataType = IField.DataTypes.dtOleDate Or _
DataType = IField.DataTypes.dtOleDateTime Or _
                    DataType = IField.DataTypes.dtOleTime Then
                    ' Blank dates become DateTime.MinValue, so they sort before real dates;
                    ' comparing DBNull with a date gives -1.
                    If First.ToString = "" Then First = System.DateTime.MinValue
                    If Second.ToString = "" Then Second = System.DateTime.MinValue
                    If First > Second Then Return 1
                    If First < Second Then Return -1
                    Return 0
                ElseIf DataType = IField.DataTypes.Number OrElse _
DataType = IField.DataTypes.Decimal_ OrElse _
DataType = IField.DataTypes.Currency Then
                    ' Blank numbers become Integer.MinValue; for example, DBNull compared with 5
                    ' gives -1.
                    If First.ToString = "" Then First = Integer.MinValue
                    If Second.ToString = "" Then Second = Integer.MinValue
                    If First > Second Then Return 1
                    If First < Second Then Return -1
                    Return 0
                Else
                    ' Guids are turned into strings so that they can be ordered as text with the
                    ' same operators.
                    If First.GetType Is GetType(System.Guid) Then
                        First = First.ToString
                    End If
                    If Second.GetType Is GetType(System.Guid) Then
                        Second = Second.ToString
                    End If
                    If First > Second Then Return 1
                    If First < Second Then Return -1
                    Return 0
                End If
            Catch ex As Exception
                ' The failure is logged and the function ends without a Return, so it yields 0 and
                ' the two values rank as equal.
                Logging.WriteToLog("Unable to compare two value: " & First & ", " & Second, Logging.DiagnosticLevel.AlwaysReport, ex, False)
            End Try
        End If
    End Function

    Public ReadOnly Property Table() As String Implements IField.Table
        Get
            Return _Table
        End Get
    End Property

    ''' <summary>
    ''' Obj must be a DataRow; the column is looked up by Name, not by the table-qualified name.
    ''' </summary>
    Public ReadOnly Property Value(ByVal Obj As Object) As Object Implements IField.Value
        Get
            Dim rw As DataRow = CType(Obj, DataRow)
            Try
                If rw.Table.Columns.Contains(Name) = True Then
                    Dim RetVal As Object = rw.Item(Name)
                    ' Text and memo values that begin with an RTF header are turned into plain
                    ' text; DBNull and other types are returned as they are.
                    If (DataType = IField.DataTypes.CharText OrElse DataType = IField.DataTypes.Memo) AndAlso Not RetVal Is System.DBNull.Value AndAlso RetVal.ToString.StartsWith("{\rtf") Then
                        RetVal = ConvertFromRTF(RetVal)
                    End If
                    Return RetVal
                Else
                    ' A missing column, or an ArgumentException raised while reading it, gives
                    ' this marker text instead of an error.
                    Return "(Field Not Found)"
                End If
            Catch ex As ArgumentException
                Return "(Field Not Found)"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Uses a RichTextBox, which is created and disposed on each call, only to parse the RTF and
    ''' read back its plain text.
    ''' </summary>
    Private Function ConvertFromRTF(ByVal RTF As String) As String
        Dim RetVal As String = RTF
        Using RTB As New System.Windows.Forms.RichTextBox
            RTB.Rtf = RTF
            RetVal = RTB.Text
        End Using
        Return RetVal
    End Function

    ''' <summary>
    ''' For example, table "Contacts" with display name "Phone" gives "Contacts - Phone"; an empty
    ''' display name gives "".
    ''' </summary>
    Public Overrides Function ToString() As String
        If DisplayName <> "" Then
            Return Table & " - " & DisplayName
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' All three numeric kinds are exposed as Decimal, and the date, time and annual-event kinds as
    ''' DateTime.
    ''' </summary>
    Public ReadOnly Property PropertyType() As System.Type Implements WelvoVia.IField.PropertyType
        Get
            Select Case DataType
                Case IField.DataTypes.Number
                    Return GetType(Decimal)
                Case IField.DataTypes.Decimal_
                    Return GetType(Decimal)
                Case IField.DataTypes.Currency
                    Return GetType(Decimal)
                Case IField.DataTypes.dtOleDate, IField.DataTypes.dtOleDateTime, IField.DataTypes.dtOleTime
                    Return GetType(DateTime)
                Case IField.DataTypes.Annual_Event
                    Return GetType(DateTime)
                Case IField.DataTypes.KeyID
                    Return GetType(Int32)
                Case Else
                    Return GetType(String)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Fixed at 10 digits before the point for every field, whatever its data type.
    ''' </summary>
    Public ReadOnly Property PrecisionLeft() As Integer Implements WelvoVia.IField.PrecisionLeft
        Get
            Return 10
        End Get
    End Property

    ''' <summary>
    ''' Fixed at 2 digits after the point for every field.
    ''' </summary>
    Public ReadOnly Property PrecisionRight() As Integer Implements WelvoVia.IField.PrecisionRight
        Get
            Return 2
        End Get
    End Property

    ''' <summary>
    ''' The getter always returns "" and the setter discards what it is given.
    ''' </summary>
    Public Property DisplayCategory() As String Implements WelvoVia.IField.DisplayCategory
        Get
            Return ""
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    ''' <summary>
    ''' The getter always returns Nothing and the setter discards what it is given.
    ''' </summary>
    Public Property Tag() As Object Implements WelvoVia.IField.Tag
        Get
            Return Nothing
        End Get
        Set(ByVal value As Object)

        End Set
    End Property
End Class
