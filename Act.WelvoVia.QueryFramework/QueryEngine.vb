Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text
''' <summary>
''' Holds the operator catalogue and the base queries seen so far, and converts a QueryItemsList
''' into SQL, into a plain-English sentence, and to and from a two-part XML text.
''' </summary>
Public Class QueryEngine

    ''' <summary>
    ''' TableController is built first and any failure is rethrown unchanged, so a failed
    ''' construction never reaches LoadOperators. On success the operator list is filled exactly
    ''' once; calling LoadOperators again would append a second full set.
    ''' </summary>
    Public Sub New(ByVal ActFwk As Framework.ActFramework)
        Try
            TableController = New TableController(ActFwk)
        Catch ex As Exception
            Throw
        End Try

        LoadOperators()
    End Sub

    Private _TableController As TableController
    ''' <summary>
    ''' Shared by later steps: its ActFwk feeds each ACTDB connection, GetTable resolves tables when
    ''' saved queries are reloaded, and OLEDB runs the built SQL.
    ''' </summary>
    Public Property TableController As TableController
        Get
            Return _TableController
        End Get
        Set(value As TableController)
            _TableController = value
        End Set
    End Property

    ''' <summary>
    ''' Created on first read. List order matters because GetOperator and DeserializeQueryItems both
    ''' take the first entry that matches by name and data type.
    ''' </summary>
    Private _Operators As List(Of QueryOperator)
    Public ReadOnly Property Operators As List(Of QueryOperator)
        Get
            If _Operators Is Nothing Then
                _Operators = New List(Of QueryOperator)
            End If
            Return _Operators
        End Get
    End Property

    ''' <summary>
    ''' Starts empty and grows only through DeserializeBaseQueryOnly, which adds a parsed base query
    ''' when no entry with the same Name is already present.
    ''' </summary>
    Private _BaseQueries As List(Of BaseQuery)
    Public ReadOnly Property BaseQueries As List(Of BaseQuery)
        Get
            If _BaseQueries Is Nothing Then
                _BaseQueries = New List(Of BaseQuery)
            End If

            Return _BaseQueries
        End Get
    End Property

    ''' <summary>
    ''' Runs eight stored procedures one after another on the same connection string. The first
    ''' failure stops the rest, but the procedures that already ran are not undone. That failure is
    ''' wrapped in an exception whose message sends the user to a separate rebuild tool, with the
    ''' original kept as InnerException.
    ''' </summary>
    Public Sub RebuildOLEDBObjects()
        Dim DB As New ACTDB(Me.TableController.ActFwk)
        Try
            DB.CommandProcessor.ExecuteNonQuery(DB.CommandLoader.ConnectionString, "EXEC PRC_UPD_USER_COLUMNACCESS")
            DB.CommandProcessor.ExecuteNonQuery(DB.CommandLoader.ConnectionString, "EXEC PRC_REPORT_MAKE_OLEDBFUNCTIONS")
            DB.CommandProcessor.ExecuteNonQuery(DB.CommandLoader.ConnectionString, "EXEC PRC_REPORT_MAKE_OLEDBVIEWS")
            DB.CommandProcessor.ExecuteNonQuery(DB.CommandLoader.ConnectionString, "EXEC PRC_REPORT_MAKE_OLEDBVIEWS_STATIC")
            DB.CommandProcessor.ExecuteNonQuery(DB.CommandLoader.ConnectionString, "EXEC PRC_REPORT_MAKE_OLEDBVIEWS_SYNC")
            DB.CommandProcessor.ExecuteNonQuery(DB.CommandLoader.ConnectionString, "EXEC PRC_REPORT_MAKE_OLEDBVIEWS_METADATA")
            DB.CommandProcessor.ExecuteNonQuery(DB.CommandLoader.ConnectionString, "EXEC PRC_REPORT_UPDATE_KEYINDEX")
            DB.CommandProcessor.ExecuteNonQuery(DB.CommandLoader.ConnectionString, "EXEC PRC_CREATE_CLR_GET_ACTIVITIES_OBJECTS")

        Catch ex As Exception
            Throw New Exception("There was a problem rebuilding OLEDB objects.  Please use ACTDiag to rebuild.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uppercases Name on every TBL_SYSENTITY row with ISCUSTOM = 1. Running it twice leaves the
    ''' same result as running it once, and any failure is wrapped with the original as
    ''' InnerException.
    ''' </summary>
    Public Sub FixKnownCustomTableIssues()
        Dim DB As New ACTDB(Me.TableController.ActFwk)
        Try
            DB.CommandProcessor.ExecuteNonQuery(DB.CommandLoader.ConnectionString, "UPDATE TBL_SYSENTITY SET NAME = UPPER(Name) WHERE ISCUSTOM = 1")

        Catch ex As Exception
            Throw New Exception("There was a problem fixing known issues.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills Operators in a fixed order. In each Syntax template, {0}.{1} forms a qualified column
    ''' reference and {2} is the user's value. TextConversion is formatted with the value alone, so
    ''' {0} there is the value; this is what BuildPlainTextFromQuery relies on.
    ''' </summary>
    Public Sub LoadOperators()
        Dim AnyDataTypeSelected As New QueryOperator
        AnyDataTypeSelected.Name = "Contains Data"
        AnyDataTypeSelected.Syntax = "{0}.{1} IS NOT NULL"
        AnyDataTypeSelected.ValidDataTypes.Add("*")
        AnyDataTypeSelected.TextConversion = " contains data"
        Operators.Add(AnyDataTypeSelected)

        AnyDataTypeSelected = New QueryOperator
        AnyDataTypeSelected.Name = "Does Not Contain Data"
        AnyDataTypeSelected.Syntax = "{0}.{1} IS NULL"
        AnyDataTypeSelected.ValidDataTypes.Add("*")
        AnyDataTypeSelected.TextConversion = " does not contain data"
        Operators.Add(AnyDataTypeSelected)

        '''' NVARCHAR, TINYINT (or any other data type specific operations ''''
        Dim StringAndBooleanOperator As New QueryOperator
        StringAndBooleanOperator.Name = "Equals"
        ' The value sits inside single quotes here even for INT and TINYINT. A later DATETIME
        ' operator is also named "Equals", so lookups separate the two by the field's data type:
        ' an NVARCHAR field gets this entry and a DATETIME field gets the ranged one.
        StringAndBooleanOperator.Syntax = "{0}.{1} = '{2}'"
        StringAndBooleanOperator.ValidDataTypes.Add("NVARCHAR")
        StringAndBooleanOperator.ValidDataTypes.Add("BIT")
        StringAndBooleanOperator.ValidDataTypes.Add("TINYINT")
        StringAndBooleanOperator.ValidDataTypes.Add("INT")
        StringAndBooleanOperator.ValidDataTypes.Add("NTEXT")
        StringAndBooleanOperator.TextConversion = " equals {0}"
        Operators.Add(StringAndBooleanOperator)

        StringAndBooleanOperator = New QueryOperator
        StringAndBooleanOperator.Name = "Contains"
        ' The value is wrapped in wildcards on both sides, e.g. a value of abc yields LIKE
        ' '%abc%'. Starts With and Ends With below keep only the trailing or only the leading
        ' wildcard.
        StringAndBooleanOperator.Syntax = "{0}.{1} LIKE '%{2}%'"
        StringAndBooleanOperator.ValidDataTypes.Add("NVARCHAR")
        StringAndBooleanOperator.ValidDataTypes.Add("TINYINT")
        StringAndBooleanOperator.ValidDataTypes.Add("INT")
        StringAndBooleanOperator.ValidDataTypes.Add("DECIMAL")
        StringAndBooleanOperator.ValidDataTypes.Add("NTEXT")
        StringAndBooleanOperator.TextConversion = " contains {0}"
        Operators.Add(StringAndBooleanOperator)

        StringAndBooleanOperator = New QueryOperator
        StringAndBooleanOperator.Name = "Starts With"
        StringAndBooleanOperator.Syntax = "{0}.{1} LIKE '{2}%'"
        StringAndBooleanOperator.ValidDataTypes.Add("NVARCHAR")
        StringAndBooleanOperator.ValidDataTypes.Add("TINYINT")
        StringAndBooleanOperator.ValidDataTypes.Add("INT")
        StringAndBooleanOperator.ValidDataTypes.Add("DECIMAL")
        StringAndBooleanOperator.ValidDataTypes.Add("NTEXT")
        StringAndBooleanOperator.TextConversion = " starts with {0}"
        Operators.Add(StringAndBooleanOperator)

        StringAndBooleanOperator = New QueryOperator
        StringAndBooleanOperator.Name = "Ends With"
        StringAndBooleanOperator.Syntax = "{0}.{1} LIKE '%{2}'"
        StringAndBooleanOperator.ValidDataTypes.Add("NVARCHAR")
        StringAndBooleanOperator.ValidDataTypes.Add("TINYINT")
        StringAndBooleanOperator.ValidDataTypes.Add("INT")
        StringAndBooleanOperator.ValidDataTypes.Add("DECIMAL")
        StringAndBooleanOperator.ValidDataTypes.Add("NTEXT")
        StringAndBooleanOperator.TextConversion = " ends with {0}"
        Operators.Add(StringAndBooleanOperator)

        '''' DATETIME ''''
        Dim DateTimeOperator As New QueryOperator
        DateTimeOperator.Name = "On or After"
        ' This and On or Before accept only DATETIME and SMALLDATETIME. The part-equality
        ' operators below also accept DATE or TIME.
        DateTimeOperator.Syntax = "{0}.{1} >= '{2}'"
        DateTimeOperator.ValidDataTypes.Add("DATETIME")
        DateTimeOperator.ValidDataTypes.Add("SMALLDATETIME")
        DateTimeOperator.TextConversion = " is on or after {0}"
        Operators.Add(DateTimeOperator)

        DateTimeOperator = New QueryOperator
        DateTimeOperator.Name = "On or Before"
        DateTimeOperator.Syntax = "{0}.{1} <= '{2}'"
        DateTimeOperator.ValidDataTypes.Add("DATETIME")
        DateTimeOperator.ValidDataTypes.Add("SMALLDATETIME")
        DateTimeOperator.TextConversion = " is on or before {0}"
        Operators.Add(DateTimeOperator)


        DateTimeOperator = New QueryOperator
        DateTimeOperator.Name = "Day Equals"
        ' The value is compared unquoted against the numeric date part, e.g. 15 yields DATEPART(d,
        ' X.Y) = 15. Day, Month and Year accept DATE, while Hour, Minute and Second accept TIME
        ' instead.
        DateTimeOperator.Syntax = "DATEPART(d, {0}.{1}) = {2}"
        DateTimeOperator.ValidDataTypes.Add("DATE")
        DateTimeOperator.ValidDataTypes.Add("DATETIME")
        DateTimeOperator.ValidDataTypes.Add("SMALLDATETIME")
        DateTimeOperator.TextConversion = "'s day equals {0}"
        Operators.Add(DateTimeOperator)

        DateTimeOperator = New QueryOperator
        DateTimeOperator.Name = "Month Equals"
        DateTimeOperator.Syntax = "DATEPART(m, {0}.{1}) = {2}"
        DateTimeOperator.ValidDataTypes.Add("DATE")
        DateTimeOperator.ValidDataTypes.Add("DATETIME")
        DateTimeOperator.ValidDataTypes.Add("SMALLDATETIME")
        DateTimeOperator.TextConversion = "'s month equals {0}"
        Operators.Add(DateTimeOperator)

        DateTimeOperator = New QueryOperator
        DateTimeOperator.Name = "Year Equals"
        DateTimeOperator.Syntax = "DATEPART(yy, {0}.{1}) = {2}"
        DateTimeOperator.ValidDataTypes.Add("DATE")
        DateTimeOperator.ValidDataTypes.Add("DATETIME")
        DateTimeOperator.ValidDataTypes.Add("SMALLDATETIME")
        DateTimeOperator.TextConversion = "'s year equals {0}"
        Operators.Add(DateTimeOperator)

        DateTimeOperator = New QueryOperator
        DateTimeOperator.Name = "Hour Equals"
        DateTimeOperator.Syntax = "DATEPART(hh, {0}.{1}) = {2}"
        DateTimeOperator.ValidDataTypes.Add("TIME")
        DateTimeOperator.ValidDataTypes.Add("DATETIME")
        DateTimeOperator.ValidDataTypes.Add("SMALLDATETIME")
        DateTimeOperator.TextConversion = "'s hour equals {0}"
        Operators.Add(DateTimeOperator)

        DateTimeOperator = New QueryOperator
        DateTimeOperator.Name = "Minute Equals"
        DateTimeOperator.Syntax = "DATEPART(mi, {0}.{1}) = {2}"
        DateTimeOperator.ValidDataTypes.Add("TIME")
        DateTimeOperator.ValidDataTypes.Add("DATETIME")
        DateTimeOperator.ValidDataTypes.Add("SMALLDATETIME")
        DateTimeOperator.TextConversion = "'s minute equals {0}"
        Operators.Add(DateTimeOperator)

        DateTimeOperator = New QueryOperator
        DateTimeOperator.Name = "Second Equals"
        DateTimeOperator.Syntax = "DATEPART(s, {0}.{1}) = {2}"
        DateTimeOperator.ValidDataTypes.Add("TIME")
        DateTimeOperator.ValidDataTypes.Add("DATETIME")
        DateTimeOperator.ValidDataTypes.Add("SMALLDATETIME")
        DateTimeOperator.TextConversion = "'s second equals {0}"
        Operators.Add(DateTimeOperator)

        DateTimeOperator = New QueryOperator
        DateTimeOperator.Name = "Within Last (Days)"
        ' In T-SQL, subtracting a number from a datetime subtracts that many days. For example, 7
        ' keeps values between seven days ago and now, both measured in UTC rather than local
        ' time.
        DateTimeOperator.Syntax = "{0}.{1} <= GETUTCDATE() AND {0}.{1} >= GETUTCDATE() - {2}"
        DateTimeOperator.ValidDataTypes.Add("DATETIME")
        DateTimeOperator.ValidDataTypes.Add("SMALLDATETIME")
        DateTimeOperator.TextConversion = " is within the last {0} days"
        Operators.Add(DateTimeOperator)

        DateTimeOperator = New QueryOperator
        DateTimeOperator.Name = "Within Next (Days)"
        DateTimeOperator.Syntax = "{0}.{1} >= GETUTCDATE() AND {0}.{1} <= GETUTCDATE() + {2}"
        DateTimeOperator.ValidDataTypes.Add("DATETIME")
        DateTimeOperator.ValidDataTypes.Add("SMALLDATETIME")
        DateTimeOperator.TextConversion = " is within the next {0} days"
        Operators.Add(DateTimeOperator)

        DateTimeOperator = New QueryOperator
        DateTimeOperator.Name = "Older Than (Days)"
        ' For example, 30 keeps values at or before the moment thirty days ago in UTC. Newer Than
        ' below uses the mirrored comparison, with no upper bound at the current time.
        DateTimeOperator.Syntax = "{0}.{1} <= GETUTCDATE() - {2}"
        DateTimeOperator.ValidDataTypes.Add("DATETIME")
        DateTimeOperator.ValidDataTypes.Add("SMALLDATETIME")
        DateTimeOperator.TextConversion = " is older than {0} days"
        Operators.Add(DateTimeOperator)

        DateTimeOperator = New QueryOperator
        DateTimeOperator.Name = "Newer Than (Days)"
        DateTimeOperator.Syntax = "{0}.{1} >= GETUTCDATE() - {2}"
        DateTimeOperator.ValidDataTypes.Add("DATETIME")
        DateTimeOperator.ValidDataTypes.Add("SMALLDATETIME")
        DateTimeOperator.TextConversion = " is newer than {0} days"
        Operators.Add(DateTimeOperator)

        DateTimeOperator = New QueryOperator
        DateTimeOperator.Name = "Equals"
        ' Needs two values: {2} is the lower bound and {3} the upper bound, both inclusive.
        ' TextConversion still shows only the first value.
        DateTimeOperator.Syntax = "{0}.{1} >= '{2}' AND {0}.{1} <= '{3}'"
        DateTimeOperator.ValidDataTypes.Add("DATETIME")
        DateTimeOperator.ValidDataTypes.Add("SMALLDATETIME")
        DateTimeOperator.TextConversion = " is equal to {0}"
        Operators.Add(DateTimeOperator)

        '''' NUMERIC ''''
        Dim NumericOperator As New QueryOperator
        NumericOperator.Name = "Greater Than"
        ' The four numeric comparisons insert the value unquoted. They accept only TINYINT, INT
        ' and DECIMAL.
        NumericOperator.Syntax = "{0}.{1} > {2}"
        NumericOperator.ValidDataTypes.Add("TINYINT")
        NumericOperator.ValidDataTypes.Add("INT")
        NumericOperator.ValidDataTypes.Add("DECIMAL")
        NumericOperator.TextConversion = " is greater than {0}"
        Operators.Add(NumericOperator)

        NumericOperator = New QueryOperator
        NumericOperator.Name = "Less Than"
        NumericOperator.Syntax = "{0}.{1} < {2}"
        NumericOperator.ValidDataTypes.Add("TINYINT")
        NumericOperator.ValidDataTypes.Add("INT")
        NumericOperator.ValidDataTypes.Add("DECIMAL")
        NumericOperator.TextConversion = " is less than {0}"
        Operators.Add(NumericOperator)

        NumericOperator = New QueryOperator
        NumericOperator.Name = "Greater Than Or Equal"
        NumericOperator.Syntax = "{0}.{1} >= {2}"
        NumericOperator.ValidDataTypes.Add("TINYINT")
        NumericOperator.ValidDataTypes.Add("INT")
        NumericOperator.ValidDataTypes.Add("DECIMAL")
        NumericOperator.TextConversion = " is greater than or equal to {0}"
        Operators.Add(NumericOperator)

        NumericOperator = New QueryOperator
        NumericOperator.Name = "Less Than or Equal"
        NumericOperator.Syntax = "{0}.{1} <= {2}"
        NumericOperator.ValidDataTypes.Add("TINYINT")
        NumericOperator.ValidDataTypes.Add("INT")
        NumericOperator.ValidDataTypes.Add("DECIMAL")
        NumericOperator.TextConversion = " is less than or equal to {0}"
        Operators.Add(NumericOperator)


    End Sub

    ''' <summary>
    ''' Returns the first operator, in list order, whose Name matches exactly and which accepts the
    ''' field's PhysicalDataType. Returns Nothing when none qualifies. The return type is Object, so
    ''' callers must cast.
    ''' </summary>
    Public Function GetOperator(ByVal Field As Field, ByVal Name As String) As Object
        For Each QueryOperator As QueryOperator In Operators
            If QueryOperator.IsValidDataType(Field.PhysicalDataType) AndAlso _
               QueryOperator.Name = Name Then
                Return QueryOperator
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Produces two XML documents joined by CRLF: the BaseQuery first, then the item list.
    ''' DeserializeQueryItems later splits this text at "&lt;ArrayOfQueryItem ", so the second
    ''' document's root must begin that way. An invalid query shows a message box and returns an
    ''' empty string instead of throwing.
    ''' </summary>
    Public Function SerializeQueryItems(ByVal QueryItems As QueryItemsList) As String
        If QueryItems.IsQueryValid = True Then
            Dim Serializer As XmlSerializer = New XmlSerializer(GetType(BaseQuery))
            Dim BaseQueryBuilder As StringBuilder = New StringBuilder
            Dim BaseQueryTR As StringWriter = New StringWriter(BaseQueryBuilder)
            Serializer.Serialize(BaseQueryTR, QueryItems.BaseQuery)
            ' StringWriter reports UTF-16, so that is the declaration written here, and it is
            ' stripped. The Remove then trims any text left in front of the root element, so the
            ' first part starts directly with "<".
            BaseQueryBuilder.Replace("<?xml version=""1.0"" encoding=""utf-16""?>", "")
            BaseQueryBuilder.Remove(0, BaseQueryBuilder.ToString.IndexOf("<"))

            ' A new serializer is built on each call, listing BaseQuery among the extra types. The
            ' cached reader serializer lists only QueryItem, Table and Field.
            Dim QueryItemSerializer As XmlSerializer = _
                New XmlSerializer(GetType(QueryItemsList), _
                                  New Type() {GetType(QueryItem), _
                                              GetType(Table), _
                                              GetType(Field), _
                                              GetType(BaseQuery)})

            Dim QueryItemBuilder As StringBuilder = New StringBuilder
            Dim QueryItemTR As StringWriter = New StringWriter(QueryItemBuilder)
            QueryItemSerializer.Serialize(QueryItemTR, QueryItems)
            ' Searching from index 1 finds the second "<". This drops the declaration and its line
            ' break, e.g. "<?xml ...?>" plus CRLF plus "<ArrayOfQueryItem ..." becomes
            ' "<ArrayOfQueryItem ...".
            QueryItemBuilder.Remove(0, QueryItemBuilder.ToString.IndexOf("<", 1))

            Return BaseQueryBuilder.ToString & vbCrLf & QueryItemBuilder.ToString
        Else
            MsgBox("Your query is invalid.  Make sure it is complete before trying to save it.", MsgBoxStyle.Exclamation, "Validation")
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Parses both XML parts, then rebuilds each item against live metadata rather than the stored
    ''' copies. The table is found by ProviderViewName, the field by DisplayName, and the operator
    ''' by name and data type. Returns Nothing when either part is missing. Items whose table or
    ''' field cannot be found are skipped after a warning box.
    ''' </summary>
    Public Function DeserializeQueryItems(ByVal XML As String) As QueryItemsList
        Dim QueryItems As QueryItemsList = DeserializeQueryItemsOnly(XML)
        Dim BaseQuery As BaseQuery = DeserializeBaseQueryOnly(XML)

        If QueryItems Is Nothing = True Then
            Return Nothing
        End If

        If BaseQuery Is Nothing = True Then
            Return Nothing
        End If

        Dim NewQI As New QueryItemsList
        For Each QI As QueryItem In QueryItems
            Dim TableName As String = QI.Table.Table.ProviderViewName
            Dim FieldName As String = QI.Field.DisplayName
            Dim NewQueryItem As New QueryItem
            ' The lookup uses the saved view name. When it returns Nothing, the whole item is
            ' skipped and the user is warned.
            Dim NewTable As Table = TableController.GetTable(TableName)

            If Not NewTable Is Nothing Then
                ' Only the table object is replaced with the live one; the saved alias is kept, so
                ' aliases stay as they were saved.
                NewQueryItem.Table = New QueryTable With {.Table = NewTable, .TableAlias = QI.Table.TableAlias}

                ' Fields are matched by display name, not column name, so a saved query finds a
                ' field only while its display name is unchanged.
                NewQueryItem.Field = NewQueryItem.Table.Table.GetField(FieldName)
                NewQueryItem.Index = QI.Index
                NewQueryItem.LParenthesis = QI.LParenthesis
                NewQueryItem.RParenthesis = QI.RParenthesis

                NewQueryItem.NextOperation = QI.NextOperation
                NewQueryItem.Not = QI.Not

                NewQueryItem.Value = QI.Value

                '''''''' Operator ''''''''''''''''
                For Each QO As QueryOperator In Operators
                    ' The match uses the saved field's PhysicalDataType, not the freshly loaded
                    ' field's. When no operator matches, Operator is left unassigned on the new
                    ' item.
                    If QO.IsValidDataType(QI.Field.PhysicalDataType) AndAlso _
                        QO.Name = QI.Operator.Name Then
                        NewQueryItem.Operator = QO
                        Exit For
                    End If
                Next

                ' An item whose table loaded but whose field is missing is dropped from the
                ' result. The remaining criteria therefore change, which the warning text tells
                ' the user.
                If Not NewQueryItem.Field Is Nothing Then
                    NewQI.Add(NewQueryItem)
                Else
                    MsgBox(String.Format("WelvoVia Dash encountered a problem loading this dashboard's query items.  The field, {0}, cannot be found in the {1} table.  Since that field cannot be found, it will be removed from the query criteria.  Your results may be incorrect as a result of this.  If asked, you should not save this dashboard.", _
                                         FieldName, TableName), MsgBoxStyle.Exclamation, "Invalid Query")
                End If
            Else
                MsgBox(String.Format("WelvoVia Dash encountered a problem loading this dashboard's query items.  The table, {0}, cannot be found.  Since that table cannot be found, this dashboard will not load properly.  If asked, you should not save this dashboard.", _
                                         TableName), MsgBoxStyle.Exclamation, "Invalid Query")
            End If
        Next

        ' The result carries the freshly parsed BaseQuery, even when an entry with the same Name
        ' was already in BaseQueries and so was not added again.
        NewQI.BaseQuery = BaseQuery

        Return NewQI

    End Function

    ''' <summary>
    ''' Shared by all instances and built on first use. XmlSerializer constructors that take extra
    ''' types create a new serialization assembly on each call, so reusing one instance avoids that
    ''' repeated cost.
    ''' </summary>
    Private Shared _QueryItemsOnlySerializer As XmlSerializer

    Private Function DeserializeQueryItemsOnly(ByVal XML As String) As QueryItemsList
        ' The trailing space means only an opening tag followed by attributes matches. Everything
        ' from that tag to the end of the text is parsed as the list.
        Dim StartQI As Integer = XML.IndexOf("<ArrayOfQueryItem ")
        If StartQI <> -1 Then
            Dim QIXML As String = XML.Substring(StartQI)
            If _QueryItemsOnlySerializer Is Nothing Then
                _QueryItemsOnlySerializer = _
                    New XmlSerializer(GetType(QueryItemsList), _
                                      New Type() {GetType(QueryItem), _
                                                  GetType(Table), _
                                                  GetType(Field)})
            End If
            Dim Serializer As XmlSerializer = _QueryItemsOnlySerializer
            Dim TR As StringReader = New StringReader(QIXML)
            Dim _QueryItems As QueryItemsList = _
                DirectCast(Serializer.Deserialize(TR), QueryItemsList)
            Return _QueryItems
        Else
            Return Nothing
        End If
    End Function

    Private Function DeserializeBaseQueryOnly(ByVal XML As String) As BaseQuery
        Dim StartBQ As Integer = XML.IndexOf("<ArrayOfQueryItem ")
        If StartBQ <> -1 Then
            ' The text before the list marker is taken as the BaseQuery document. Without the
            ' marker, Nothing is returned and no base query is registered.
            Dim BQXML As String = XML.Substring(0, StartBQ)
            Dim Serializer As XmlSerializer = _
                New XmlSerializer(GetType(BaseQuery))
            Dim TR As StringReader = New StringReader(BQXML)
            Dim _BaseQuery As BaseQuery = DirectCast(Serializer.Deserialize(TR), BaseQuery)

            Dim Found As Boolean
            Found = False
            For Each BaseQuery As BaseQuery In BaseQueries
                ' Names are compared exactly. A base query whose name already exists is not added,
                ' so the first one registered under a name stays in the list.
                If _BaseQuery.Name = BaseQuery.Name Then
                    Found = True
                End If
            Next

            If Not Found Then BaseQueries.Add(_BaseQuery)

            Return _BaseQuery
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads the whole file and hands the text to DeserializeQueryItems. The reader is closed in
    ''' Finally even when reading or parsing throws, and exceptions reach the caller unchanged.
    ''' </summary>
    Public Function LoadQueryItemsFromFile(ByVal FileName As String) As QueryItemsList
        Dim XML As String = ""
        Dim _QueryItems As QueryItemsList = Nothing
        Dim SR As StreamReader = Nothing
        Try
            SR = New StreamReader(FileName)
            XML = SR.ReadToEnd
            _QueryItems = DeserializeQueryItems(XML)
        Catch ex As Exception
            Throw
        Finally
            If Not SR Is Nothing Then
                SR.Close()
            End If
        End Try

        Return _QueryItems
    End Function

    ''' <summary>
    ''' Returns an empty string when the base SQL fails QueryTools' database check. Throws when the
    ''' list or base query is missing, when the query is invalid, or when parentheses are
    ''' unbalanced. Empty items are removed from the caller's list as a side effect.
    ''' </summary>
    Public Function BuildSQLFromQueryItems(ByVal QueryItems As QueryItemsList, _
                                           ByVal ExcludeReturnSQL As Boolean) As String
        'Throw an exception if criteria set is null
        If QueryItems Is Nothing Then Throw New Exception("No Query Items were given.")
        If QueryItems.BaseQuery Is Nothing Then Throw New Exception("No Base Query was given.")
        If QueryTools.IsSQLValidForThisDatabase(Me, QueryItems.BaseQuery.QuerySQL) = False Then
            Return ""
        End If

        'Remove invalid/empty query items
        QueryItems.RemoveEmptyQueryItems()

        'Throw exception if criteria is not valid
        If QueryItems.IsQueryValid = True Then
            'Throw an exception if parenthesis are not balanced
            If QueryItems.AreParenthesisBalanced() = False Then
                Throw New Exception("Parenthesis are not balanced.  Make sure you have an equal number of left and right parenthesis.")
            End If

            Dim SelectSQL, _
                FromAndJoinSQL, _
                WhereSQL As String

            'Append normal SQL
            SelectSQL = QueryItems.BaseQuery.QuerySQL.ToUpper

            'Append WHERE
            Dim qWhereSQLBuilder As StringBuilder = New StringBuilder
            ' When the base SQL already contains WHERE, the criteria are ANDed inside parentheses.
            ' For example, base "SELECT * FROM V WHERE X=1" with items a AND b gives "... WHERE
            ' X=1 AND (a AND b)". Otherwise " WHERE a AND b" is appended.
            If QueryItems.Count > 0 Then
                Dim i As Integer = 0
                If UCase(QueryItems.BaseQuery.QuerySQL).Contains("WHERE") Then
                    qWhereSQLBuilder.Append(" AND (")
                Else
                    qWhereSQLBuilder.Append(" WHERE ")
                End If

                For Each qi As QueryItem In QueryItems
                    i += 1

                    'Append each query item
                    Dim qString As String = qi(Me)
                    If qString <> "" Then

                        ' The connector is added after every item except the last by position.
                        ' With three items, the first and second get their NextOperation and the
                        ' third ends the clause. The counter also counts skipped items.
                        If i <> QueryItems.Count Then
                            qString &= String.Format(" {0} ", qi.NextOperation)
                        End If

                        qWhereSQLBuilder.Append(qString)
                    End If
                Next

                If UCase(QueryItems.BaseQuery.QuerySQL).Contains("WHERE") Then
                    qWhereSQLBuilder.Append(")")
                End If
            End If

            WhereSQL = qWhereSQLBuilder.ToString

            Dim FinalSQLBuilder As New StringBuilder
            FinalSQLBuilder.Append(SelectSQL)
            FinalSQLBuilder.Append(WhereSQL)

            Dim ReturnSQLBuilder As New StringBuilder
            If Not String.IsNullOrEmpty(QueryItems.BaseQuery.ReturnSQL) Then
                ReturnSQLBuilder.Append(QueryItems.BaseQuery.ReturnSQL)
            End If

            ' With ExcludeReturnSQL set, only the criteria fragment is returned: it starts with "
            ' WHERE " or " AND (", or is empty when there are no items. The base SQL, ReturnSQL
            ' and select-star conversion are all left out.
            If ExcludeReturnSQL Then
                Return qWhereSQLBuilder.ToString
            Else
                Dim FinalSQL As String = ""
                If Not String.IsNullOrEmpty(QueryItems.BaseQuery.ReturnSQL) Then
                    ' ReturnSQL is a format template whose {0} receives the full select-plus-where
                    ' text. For example, "SELECT COUNT(*) FROM ({0}) Q" wraps the query.
                    FinalSQL = String.Format(ReturnSQLBuilder.ToString, FinalSQLBuilder.ToString)
                Else
                    FinalSQL = FinalSQLBuilder.ToString
                End If

                'Convert SELECT T Table.* to SELECT T Table.SysColumnName
                FinalSQL = QueryTools.ConvertSelectStarFieldsToNormalFields(Me, FinalSQL)

                Return FinalSQL
            End If
        Else
            Throw New Exception("Your query is not valid.")
        End If
    End Function

    ''' <summary>
    ''' Always builds the full statement, including ReturnSQL wrapping and select-star conversion.
    ''' </summary>
    Public Function BuildSQLFromQueryItems(ByVal QueryItems As QueryItemsList) As String
        Return BuildSQLFromQueryItems(QueryItems, False)
    End Function

    ''' <summary>
    ''' Passes the SQL unchanged to TableController.OLEDB. Any failure is rethrown as is.
    ''' </summary>
    Public Function ExecuteSQL(ByVal SQL As String) As DataTable
        Try
            Dim DT As DataTable = TableController.OLEDB.GetData(SQL)
            Return DT
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a sentence from the same items, e.g. base "Contacts" with item alias "Contact", field
    ''' "City", operator Equals and value "Paris" gives "You are viewing Contacts where the
    ''' contact's city field equals Paris". An invalid query yields an empty string. Empty items are
    ''' removed from the caller's list here too.
    ''' </summary>
    Public Function BuildPlainTextFromQuery(ByVal QueryItems As QueryItemsList) As String
        Dim vi As Integer = 0
        Dim qSB As New StringBuilder
        If QueryItems.IsQueryValid Then
            qSB.Append("You are viewing " & QueryItems.BaseQuery.Name)

            ' " where the " is added from the count before empty items are removed.
            If QueryItems.Count > 0 Then qSB.Append(" where the ")
            QueryItems.RemoveEmptyQueryItems()

            Dim tNextOp As String = ""
            For Each qi As QueryItem In QueryItems
                ' Each item's NextOperation, lowercased, is written in front of the next item. The
                ' last item's connector is never used.
                If vi > 0 Then
                    qSB.Append(" ")
                    qSB.Append(tNextOp)
                    qSB.Append(" the ")
                End If
                qSB.Append(qi.LParenthesis)
                qSB.Append(qi.Table.TableAlias.ToLower)
                qSB.Append("'s ")
                qSB.Append(qi.Field.DisplayName.ToLower)
                qSB.Append(" field")
                ' The marker goes before the operator text, e.g. "city field (not) equals Paris".
                If qi.Not Then qSB.Append(" (not)")
                qSB.Append(String.Format(qi.Operator.TextConversion, qi.Value))
                qSB.Append(qi.RParenthesis)
                tNextOp = qi.NextOperation.ToLower
                vi += 1
            Next
        End If
        Return qSB.ToString
    End Function

End Class
