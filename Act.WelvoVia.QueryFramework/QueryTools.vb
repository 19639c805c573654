''' <summary>
''' This is a collection of tools that perform frequently needed operations with SQL statements.
''' </summary>
''' <remarks></remarks>
Public Class QueryTools

    Public Shared Function GetTablesFromQuery(ByVal SQL As String) As String()
        If String.IsNullOrEmpty(SQL) Then Return New String() {}

        Dim lstTables As New ArrayList
        ' Everything below, including the returned names, is upper case.
        SQL = UCase(SQL)

        'WARNING!...actually a very bad idea... Remove reference to DBO
        '(These references come from the CustomView table (the development and runtime custom view tables - TBL_CUSTOMVIEWS 
        '     and TBL_CUSTOMVIEWS_RT respectively).
        SQL = SQL.Replace("DBO.", "")

        ' Text from the first "IN (SELECT" onward is dropped, so tables used only inside such a
        ' subquery are not returned.
        If SQL.Contains("IN (SELECT") Then
            Dim loc As Integer = SQL.IndexOf("IN (SELECT")
            SQL = SQL.Substring(0, loc)
        End If

        ' Without " FROM " the result is an empty array.
        If SQL.Contains(" FROM ") = True Then
            'Multiple Tables
            Dim locStart As Integer
            Dim locEnd As Integer

            If SQL.Contains(" WHERE ") Then
                locEnd = SQL.LastIndexOf(" WHERE ")
                ' The +5 skips " FROM" and the leading space is trimmed. For example, "SELECT *
                ' FROM A AS X JOIN B ON X.ID = B.ID WHERE X.N = 1" leaves "A AS X JOIN B ON X.ID =
                ' B.ID", which yields {"A AS X", "B"}.
                locStart = SQL.LastIndexOf(" FROM ", locEnd) + 5
                Dim length As Integer = locEnd - locStart
                SQL = SQL.Substring(locStart, length)
            Else
                '...no where exists in the SQL statement, so remove the FROM
                locStart = SQL.LastIndexOf(" FROM ") + 5
                SQL = SQL.Substring(locStart)
                If SQL.Contains(" GROUP BY ") Then SQL = SQL.Substring(0, SQL.IndexOf(" GROUP BY "))
                If SQL.Contains(" ORDER BY ") Then SQL = SQL.Substring(0, SQL.IndexOf(" ORDER BY "))
            End If

            SQL = Trim(SQL)

            Dim sub1 As String
            Dim sub2 As String
            Dim locPrev As Integer = 0
            Dim locStop As Integer = SQL.Length - 1
            If SQL.Contains(" JOIN ") Then
                Do
                    locStop = SQL.IndexOf(" JOIN ")
                    If locStop >= 0 Then
                        sub1 = SQL.Substring(locPrev, locStop)
                        SQL = Trim(SQL.Substring(locStop + 5))
                    Else
                        sub1 = SQL
                        SQL = ""
                    End If
                    'clear out the remaining JOIN instructions
                    sub1 = (sub1 & " ").Replace(" LEFT ", " ").Replace(" RIGHT ", " ")
                    sub1 = sub1.Replace(" OUTER", " ").Replace(" INNER", " ")
                    sub1 = Trim(sub1)
                    ' Everything from " ON " onward is the join condition, so only the table name
                    ' and any alias are kept.
                    If sub1.Contains(" ON ") Then
                        sub1 = sub1.Substring(0, sub1.IndexOf(" ON "))
                        ' Brackets, quotes and line breaks are removed so the names compare with
                        ' ACT_TABLES view names.
                        sub2 = sub1.Replace("[", "").Replace("]", "").Replace("""", "").Replace(vbCr, "").Replace(vbLf, "")
                        lstTables.Add(sub2)
                    Else
                        lstTables.Add(sub1.Replace("[", "").Replace("]", "").Replace("""", "").Replace(vbCr, "").Replace(vbLf, ""))
                    End If
                Loop While SQL.Length <> 0
            Else
                lstTables.Add(SQL.Replace("[", "").Replace("]", "").Replace("""", "").Replace(vbCr, "").Replace(vbLf, ""))
            End If

        End If

        Return DirectCast(lstTables.ToArray(GetType(String)), String())
    End Function

    Public Shared Function GetQueryTablesFromSQL(ByVal QueryEngine As QueryEngine, ByVal SQL As String) As List(Of Act.WelvoVia.QueryFramework.QueryTable)
        If QueryEngine Is Nothing OrElse String.IsNullOrEmpty(SQL) Then Return New List(Of QueryTable)

        Dim lstQueryTable As New List(Of QueryFramework.QueryTable)
        Dim tbl As Table
        Dim tblalias As String

        Dim strTables() As String = GetTablesFromQuery(SQL)

        For Each line As String In strTables
            tblalias = ""
            ' Without an alias, the view name itself serves as the alias, so columns qualified by
            ' the table name still find their QueryTable. Tables not in the metadata are skipped.
            If line.Contains(" AS ") Then
                tbl = QueryEngine.TableController.GetTable(Trim(line.Substring(0, line.IndexOf(" AS "))))
                tblalias = Trim(line.Substring(line.IndexOf(" AS ") + 3))
            Else
                tbl = QueryEngine.TableController.GetTable(line)
                If tbl IsNot Nothing Then
                    tblalias = tbl.ProviderViewName
                End If
            End If
            If tbl IsNot Nothing Then
                Dim qt As New QueryTable
                qt.Table = tbl
                qt.TableAlias = tblalias
                lstQueryTable.Add(qt)
            End If
        Next
        Return lstQueryTable
    End Function

    ''' <summary>
    ''' This function checks to see if a table within a query still contains the fields that are required for the query.
    ''' Since metadata could change in the ACT database, this function can be used to verify that a query is still usable.
    ''' </summary>
    ''' <param name="QueryEngine">The query engine.</param>
    ''' <param name="SQL">string SQL: a query String to be validated against ACT's metadata</param>
    ''' <returns></returns>
    Public Shared Function IsSQLValidForThisDatabase(ByVal QueryEngine As QueryEngine, ByVal SQL As String) As Boolean
        Dim FailedValidation As Boolean = False

        Try
            Dim tbl As Table
            Dim strTables() As String = GetTablesFromQuery(SQL)

            For Each line As String In strTables
                If line.Contains(" AS ") Then
                    tbl = QueryEngine.TableController.GetTable(Trim(line.Substring(0, line.IndexOf(" AS "))))
                Else
                    tbl = QueryEngine.TableController.GetTable(line)
                End If
                ' The query is rejected as soon as a table is unknown, or a field selected from
                ' that table no longer resolves by display name.
                If tbl Is Nothing Then Return False

                For Each ff As QueryField In GetFieldsFromQuery(QueryEngine, SQL)
                    If ff.QueryTable.Table.ProviderViewName = tbl.ProviderViewName Then
                        Dim f As Field = tbl.GetField(ff.Field.DisplayName)
                        If f Is Nothing Then Return False
                    End If
                Next
            Next
        Catch ex As Exception
            FailedValidation = True
        End Try
        Return Not FailedValidation
    End Function

    Public Shared Function GetFROMLocation(ByVal SQL As String) As Integer
        Dim startLoc As Long = 0
        Dim loopPeg As Long
        Dim FromLoc As Integer
        Dim temp As String

        Do
            loopPeg += 1
            temp = SQL.Substring(startLoc)
            FromLoc = temp.IndexOf(" FROM ")
            Dim FirstQuotesLoc As Integer = temp.IndexOf("""")

            ' A " FROM " before the first double quote, or with no quotes at all, is outside a
            ' quoted name. Otherwise the quoted span is skipped and the search repeats on the rest
            ' of the text.
            If FromLoc < FirstQuotesLoc OrElse FirstQuotesLoc = -1 Then
                'Good.. this is out of string territory, so  see if you can return a value..
                Return startLoc + FromLoc + 1
            End If

            Dim secondQuotesLoc As Integer = temp.IndexOf("""", FirstQuotesLoc + 1)
            'Drop the beginning of the string, to the 2nd quote, and try again...
            startLoc = startLoc + (secondQuotesLoc + 1)

        Loop While loopPeg <= 20000
        ' Reached only after 20000 passes.
        Return 0
    End Function

    ''' <summary>
    ''' This function retrieves the QueryFields that exist within a SQL statement.
    ''' It is used to populate the QueryFields collection present in the Query Engine.
    ''' </summary>
    ''' <param name="QueryEngine"></param>
    ''' <param name="SQL"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFieldsFromQuery(ByVal QueryEngine As QueryEngine, ByVal SQL As String) As List(Of Act.WelvoVia.QueryFramework.QueryField)

        Dim QueryFields As New List(Of QueryField)

        Dim QueryTables As List(Of Act.WelvoVia.QueryFramework.QueryTable) = GetQueryTablesFromSQL(QueryEngine, SQL)
        'remove the sql up to the " FROM "

        Dim SelectSQL As String = Trim(SQL.Substring(0, GetFROMLocation(SQL)).Replace("SELECT", "").Replace("DISTINCT", ""))
        Dim TableSQL As String = Trim(SQL.Substring(GetFROMLocation(SQL)))

        'Get the fields in the query, get their aliases, create query column objects from them

        'care must be taken when we encounter a column like:
        '"EMPLOYEE"."ANNUALREVENUECURRENCYID" AS "EMPLOYEE__ANNUALREVENUECURRENCYID" , from Act, we get duplicate ANNUALREVENUECURRENCYID columns
        '                                      AS "EMPLOYEE__ACCESSOR__ANNUALREVENUECURRENCYID"
        Dim FieldList() As String = SelectSQL.Split(","c)
        For Each f As String In FieldList
            Dim t As String = Trim(f)     '"EMPLOYEE"."EMAILADDRESSID" AS "EMPLOYEE__EMAILADDRESSID"
            f = Trim(f).Replace("""", "") 'EMPLOYEE.EMAILADDRESSID AS EMPLOYEE__EMAILADDRESSID

            ' "ALIAS.*" expands to every field of the matching table. A bare "*" adds nothing.
            If f.Contains("*") Then
                If f.Contains(".") Then
                    Dim tableAlias As String = f.Substring(0, 
                                               f.IndexOf("."))
                    'remove unwanted quotes...
                    tableAlias = tableAlias.Replace("""", "")

                    Dim qTable As QueryTable = QueryTables.Find(Function(qt) qt.TableAlias.ToUpper = tableAlias.ToUpper)

                    'Add all the Table Fields (*) to the Query Field List
                    If qTable IsNot Nothing Then
                        Dim ff As Field
                        For Each ff In qTable.Table.Fields
                            Dim newField As New QueryField
                            newField.QueryTable = qTable
                            newField.Field = ff
                            AddToFieldList(QueryFields, newField)
                        Next
                    End If
                End If

            ElseIf t.Contains(""" AS """) Then
                'This is the alias column.
                If f.Contains(".") Then
                    Dim tableAlias As String = f.Substring(0, f.IndexOf("."))
                    ' Dropping the final quote lets LastIndexOf find the alias's opening quote,
                    ' and the - 4 removes " AS ". For "E"."X" AS "E__X" this gives column "E"."X",
                    ' fieldName X and fieldAlias E__X.
                    Dim column As String = t.Substring(0, (t.Substring(0, t.Length - 1).LastIndexOf("""") - 4))
                    Dim fieldName As String = column.Substring(column.IndexOf(".") + 1).Replace("""", "")
                    Dim fieldAlias As String = t.Substring(t.Substring(0, t.Length - 1).LastIndexOf("""")).Replace("""", "")

                    Dim QueryTable As QueryTable = QueryTables.Find(Function(qt) qt.TableAlias.ToUpper = tableAlias.ToUpper)
                    If QueryTable IsNot Nothing Then
                        Dim newField As New QueryField
                        newField.QueryTable = QueryTable
                        newField.Field = QueryTable.Table.GetField(fieldName)
                        newField.FieldAlias = fieldAlias

                        AddToFieldList(QueryFields, newField)
                    End If
                End If

            ElseIf t.Contains(" ASD ") Then
                ' This reads back the "expression ASD alias" form written by
                ' ConvertSelectStarFieldsToNormalFields for function columns.
                Dim fieldExpr As String = t.Substring(0, t.IndexOf("ASD") - 1)
                Dim column As String = t.Substring(t.IndexOf("ASD") + 4)
                ' The table comes from before the first "__" and the field from after the last.
                ' For example, CONTACT__ACCESSOR__NAME gives CONTACT and NAME.
                Dim tableName As String = column.Substring(0, column.IndexOf("__"))
                Dim fieldName As String = column.Substring(column.LastIndexOf("__") + 2)

                ' tableName is not upper-cased here, so it only matches when written in upper
                ' case.
                Dim QueryTable As QueryTable = QueryTables.Find(Function(qt) qt.TableAlias.ToUpper = tableName)
                Dim newField As New QueryField
                Dim newFieldObj = New Field(QueryEngine.TableController.GetTable(tableName))
                newFieldObj.ActDataType = "Character"
                newFieldObj.DisplayName = fieldName
                newFieldObj.FunctionColumn = fieldExpr
                newFieldObj.PhysicalColumn = fieldExpr

                newField.FieldAlias = column
                newField.Field = newFieldObj
                newField.QueryTable = QueryTable

                AddToFieldList(QueryFields, newField)

            ElseIf f.Contains(".") Then
                'This query does not use the column as alias format. As a result, fields are not easily mapped.
                Dim tableAlias As String = f.Substring(0, f.IndexOf(".")).Replace("[", "").Replace("]", "").Replace("""", "")
                Dim fieldName As String = f.Substring(f.IndexOf(".") + 1)

                Dim QueryTable As QueryTable = QueryTables.Find(Function(qt) qt.TableAlias.ToUpper = tableAlias.ToUpper)
                If QueryTable IsNot Nothing Then
                    Dim newField As QueryField
                    Dim fieldObject As Field = QueryTable.Table.GetField(fieldName)

                    newField = New QueryField
                    newField.QueryTable = QueryTable
                    newField.Field = fieldObject
                    AddToFieldList(QueryFields, newField)
                End If

            End If
        Next

        Return QueryFields
    End Function

    ''' <summary>
    ''' Only the first field with a given FieldAlias is kept, except the same field under another table alias.
    ''' </summary>
    Private Shared Sub AddToFieldList(ByVal FieldList As List(Of QueryField), ByVal Field As QueryField)
        'check to see if this Field Alias has already been used
        'may exist in the case where two entities contain field with the same physical name
        'i.e. tbl_activity.name may exist in this list twice if TBL_ACTIVITY is joined twice (ACTIVITY and PARENTACTIVITY)
        'the same field under another alias of its table (CONTACT1, CONTACT2) is a column of its own
        Dim Found As Boolean = False
        For Each ff As QueryField In FieldList
            If ff.FieldAlias = Field.FieldAlias AndAlso (ff.QueryTable Is Field.QueryTable OrElse ff.Field IsNot Field.Field) Then
                Found = True
            End If
        Next
        If Found = False Then FieldList.Add(Field)
    End Sub

    ''' <summary>
    ''' Replaces "SELECT * " with a list of Select Fields.
    ''' </summary>
    ''' <param name="QueryEngine">The query engine.</param>
    ''' <param name="SQL">Sql Statement</param>
    ''' <returns></returns>
    ''' <remarks>This replacement is necessary because Act's View system does not preserve field names in result sets.
    ''' Act supports the "SELECT * " syntax, but the view system is still cross-reference fields that have the same name and cannot 
    ''' result sets uniquely.</remarks>
    Public Shared Function ConvertSelectStarFieldsToNormalFields(ByVal QueryEngine As QueryEngine, ByVal SQL As String) As String
        Dim FieldList As String = ""
        Dim distinctClause As String
        Dim fromClause As String
        Dim DistinctList = GetFieldsFromQuery(QueryEngine, SQL)

        For Each qField As QueryField In DistinctList
            If qField Is Nothing OrElse
                qField.QueryTable Is Nothing OrElse
                qField.Field Is Nothing Then
                'skip this one

            Else
                ' check for a function column.....
                If String.IsNullOrEmpty(qField.Field.ViewName) Then
                    ' this is a special case, we just want the name for a function column....
                    FieldList &= String.Format(", {1} ASD {2}", qField.QueryTable.TableAlias, qField.Field.FunctionColumn, qField.FieldAlias)
                Else
                    ' Spaces are removed from the alias prefix, and spaces, "-" and "/" from the
                    ' field alias. For example, table alias "Contact Info" with field alias
                    ' "E-Mail/Home" becomes "ContactInfo__EMailHome".
                    FieldList += String.Format(", ""{0}"".""{1}"" AS ""{2}__{3}""", qField.QueryTable.TableAlias, qField.Field.FunctionColumn, qField.QueryTable.TableAlias.Replace(" ", ""), qField.FieldAlias.Replace(" ", "").Replace("-", "").Replace("/", ""))
                End If
            End If

        Next

        ' The leading ", " is removed. A query that resolves to no usable fields throws instead of
        ' producing an empty select list.
        If FieldList.Length > 2 Then
            FieldList = FieldList.Substring(2)
        Else
            Throw New Exception("The SQL statement created does not conform to WelvoVia Advanced Query standards.")
        End If

        ' The first "FROM" found in the text starts the kept tail. DISTINCT is kept only when the
        ' text begins exactly with "SELECT DISTINCT".
        fromClause = Trim(SQL.Substring(SQL.IndexOf("FROM")))
        distinctClause = If(SQL.StartsWith("SELECT DISTINCT"), "DISTINCT", "")

        Return String.Format("SELECT {0} {1} {2}", distinctClause, FieldList, fromClause)
    End Function

    Public Shared Function ReplaceSelectFields(ByVal QueryEngine As QueryEngine, ByVal SQL As String, ByVal SelectFields As String) As String
        Dim distinctClause As String
        Dim fromClause As String

        fromClause = Trim(SQL.Substring(SQL.IndexOf("FROM")))
        distinctClause = If(SQL.StartsWith("SELECT DISTINCT"), "DISTINCT", "")

        Return String.Format("SELECT {0} {1} {2}", distinctClause, SelectFields, fromClause)
    End Function

    Public Shared Function AddSelectField(ByVal SQL As String, ByVal Field As String) As String
        Dim pos As String

        pos = CStr(SQL.IndexOf("FROM"))

        Return String.Format("{0}, {1} {2}", Trim(SQL.Substring(0, CInt(pos))), Field, SQL.Substring(CInt(pos)))
    End Function

    Public Shared Function AddQueryItemFieldsToSelect(ByVal SQL As String, ByVal QueryItems As QueryItemsList) As String
        ' The character before FROM is dropped, and each item is appended as "alias"."column" AS
        ' "alias.DisplayName" before the FROM tail.
        Dim start As String = SQL.Substring(0, SQL.IndexOf("FROM") - 1)
        Dim tail As String = SQL.Substring(SQL.IndexOf("FROM"))
        Dim PIVOT_SQL As New Text.StringBuilder(start)

        For Each qi As QueryItem In QueryItems
            PIVOT_SQL.Append(", ")
            PIVOT_SQL.Append("""")
            PIVOT_SQL.Append(qi.Table.TableAlias)
            PIVOT_SQL.Append("""")
            PIVOT_SQL.Append(".")
            PIVOT_SQL.Append("""")
            PIVOT_SQL.Append(qi.Field.FunctionColumn)
            PIVOT_SQL.Append("""")
            PIVOT_SQL.Append(" AS """)
            PIVOT_SQL.Append(qi.Table.TableAlias)
            PIVOT_SQL.Append(".")
            PIVOT_SQL.Append(qi.Field.DisplayName)
            PIVOT_SQL.Append("""")
        Next

        Return PIVOT_SQL.ToString & " " & tail
    End Function

End Class
