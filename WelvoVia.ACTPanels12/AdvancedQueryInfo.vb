' Supplies a dashboard data component whose rows come from an advanced query built in a query
' editor and stored in QueryItems. LoadMainEntityQueries registers base queries for BaseTable with
' the shared query engine: one unfiltered, then "with" and "without" pairs for activities,
' histories, notes, opportunities and linkable custom tables. PropertiesForm opens the editor and
' adopts its QueryItems only on OK. Components turns QueryItems into SQL, trims columns for KPI
' and List styles, runs it and returns the DataRows. Serialize and Deserialize round-trip
' QueryItems as an XML string, and Clone reuses that round trip to copy a component.
Option Explicit On
Option Infer Off

Imports Act.Dashboard
Imports Act.WelvoVia.AdvancedQuery
Imports Act.WelvoVia.QueryFramework
Imports WelvoVia.Designer

''' <summary>
''' BaseTable and BaseTableDisplayName return empty strings here and are overridable, so the SQL
''' built in LoadMainEntityQueries only names a real table when a derived class overrides them.
''' </summary>
Public Class AdvancedQueryInfo
    Inherits BaseACTComponent

    ''' <summary>
    ''' Current query definition. It is replaced when the editor closes with OK or on Deserialize,
    ''' and Fields derives its columns from its BaseQuery.
    ''' </summary>
    Public QueryItems As New QueryItemsList
    ''' <summary>
    ''' SELECT template whose IN list ends in a literal " {0})" placeholder. LoadMainEntityQueries
    ''' fills it only while it is empty and reuses the same text for several base queries.
    ''' </summary>
    Protected ReturnSQL As String = ""

    'Name - Name of component
    Public Overrides ReadOnly Property Name() As String
        Get
            Name = "Advanced Query"
        End Get
    End Property


    'Description - Description of the query component
    Public Overrides ReadOnly Property Description() As String
        Get
            Description = "Basic Advanced Query"
        End Get
    End Property

    'A value specifying the base table that the advanced query will operate from
    Public Overridable ReadOnly Property BaseTable() As String
        Get
            BaseTable = ""
        End Get
    End Property

    'The display name of the base table
    Protected Overridable ReadOnly Property BaseTableDisplayName() As String
        Get
            BaseTableDisplayName = ""
        End Get
    End Property

    Public Overrides ReadOnly Property UsesDateFields() As Boolean
        Get
            UsesDateFields = False
        End Get
    End Property

    Public Overrides ReadOnly Property IsAllowed() As Boolean
        Get
            'This property is defined in the inherited classes.  
            'If they ever add it to the base class, this code will change to make a check against user defined base views
            IsAllowed = False
        End Get
    End Property

    'Print - print component to printer
    'e - PrintPageEventArgs
    'pa - PrintEventArgs
    Public Overrides Function Print(ByRef e As System.Drawing.Printing.PrintPageEventArgs, ByRef pa As PrintProvider.PrintEventArgs) As Boolean
        'No Printing available
        Return (False)

    End Function

    'GetNewReturnSQL - Creates a return SQL statement to select a record id from the main table
    'given a criteria on pulling that record id from the join table to the subtable.
    Private Function GetNewReturnSQL(ByVal SubTable As String, ByVal IsException As Boolean) As String
        ' The {0} inside the quoted part is filled with BaseTable; the trailing " {0})" is
        ' appended after formatting, so it survives as a placeholder. With BaseTable "CONTACT" and
        ' IsException True the result is SELECT "CONTACT".CONTACTID, "CONTACT".* FROM "CONTACT"
        ' WHERE NOT "CONTACT".CONTACTID IN ( {0}). The result depends only on BaseTable and
        ' IsException.
        GetNewReturnSQL = String.Format("SELECT ""{0}"".{0}ID, ""{0}"".* FROM ""{0}"" WHERE " & IIf(IsException, "NOT", "") & " ""{0}"".{0}ID IN (", BaseTable) & " {0})"
    End Function

    'LoadMainEntityQueries - Run queries that pertain to the main entity
    Protected Sub LoadMainEntityQueries()
        'Manipulate the return sql
        If ReturnSQL = "" Then
            ' Filled only when empty, so a derived class that sets ReturnSQL before calling keeps
            ' its own template, and every later query here that uses ReturnSQL uses it too.
            ReturnSQL = String.Format("SELECT ""{0}"".{0}ID, ""{0}"".* FROM ""{0}"" WHERE ""{0}"".{0}ID IN (", BaseTable) & " {0})"
        End If

        Dim NewReturnSQL As String = ""
        ' The unfiltered base query selects every ID of BaseTable, which is why its description
        ' promises all records when nothing further is filtered.
        Dim SQL As String = String.Format("SELECT ""{0}"".{0}ID FROM ""{0}""", BaseTable)
        Dim Desc As String = String.Format("Returns a list of {0}.  If you do not filter any further, you will receive a list of all of the {0} in the database.", BaseTableDisplayName)
        Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = BaseTableDisplayName, .Description = Desc, .ReturnEntity = BaseTable, .ReturnSQL = ReturnSQL, .QuerySQL = SQL})

        ' AndAlso binds tighter than OrElse, so this reads (Major = 12 AndAlso Minor >= 1) OrElse
        ' Major >= 13: version 12.0 is excluded, while 12.1 and 13.0 both pass. History, note,
        ' opportunity and custom-table queries below are added on any version.
        If GetType(ACT.Framework.ActFramework).Assembly.GetName.Version.Major = 12 AndAlso GetType(ACT.Framework.ActFramework).Assembly.GetName.Version.Minor >= 1 OrElse GetType(ACT.Framework.ActFramework).Assembly.GetName.Version.Major >= 13 Then

            'Do not use the Activity Table as a base for queries against activities.  
            'If used as the base, additional sql logic will be required for each sort of activity.
            '(Calls, Meetings, ToDos etc...)
            If BaseTable <> "ACTIVITY" Then
                ' Joins ACTIVITY to BaseTable through the link table named BaseTable_ACTIVITY. The
                ' "with" and "without" queries share this same QuerySQL and differ only in their
                ' ReturnSQL, where the "without" form adds NOT before the IN.
                SQL = String.Format("SELECT ""{0}"".{0}ID FROM ACTIVITY INNER JOIN {0}_ACTIVITY ON ACTIVITY.ACTIVITYID = {0}_ACTIVITY.ACTIVITYID INNER JOIN ""{0}"" ON {0}_ACTIVITY.{0}ID = ""{0}"".{0}ID", BaseTable)
                Desc = String.Format("Returns a list of {0}.  The {0} will be automatically filtered to show only {0} that have an activity associated with it.  You can further refine this list using the grid below.  For example, you can filter to show only {0} that have had an activity within the last 90 days by choosing TABLE=ACTIVITY, FIELD=Start Date/Time, OPERATOR=Within Last (Days), VALUE=90.", BaseTableDisplayName)
                NewReturnSQL = GetNewReturnSQL("ACTIVITY", False)
                Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = BaseTableDisplayName & " with Activities", .Description = Desc, .ReturnEntity = BaseTable, .ReturnSQL = NewReturnSQL, .QuerySQL = SQL})
                SQL = String.Format("SELECT ""{0}"".{0}ID FROM ACTIVITY INNER JOIN {0}_ACTIVITY ON ACTIVITY.ACTIVITYID = {0}_ACTIVITY.ACTIVITYID INNER JOIN ""{0}"" ON {0}_ACTIVITY.{0}ID = ""{0}"".{0}ID", BaseTable)
                Desc = String.Format("Returns a list of {0}.  The {0} will be automatically filtered to show only {0} that do not have an activity associated with it that meets the criteria that you specify below.  For example, you can filter to show only {0} that have not had an activity within the last 90 days by choosing TABLE=ACTIVITY, FIELD=Start Date/Time, OPERATOR=Within Last (Days), VALUE=90.", BaseTableDisplayName)
                NewReturnSQL = GetNewReturnSQL("ACTIVITY", True)
                ' Only the "without" variants set QueryEntities, naming the table whose criteria
                ' the NOT IN excludes.
                Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = BaseTableDisplayName & " without Activities", .Description = Desc, .ReturnEntity = BaseTable, .ReturnSQL = NewReturnSQL, .QuerySQL = SQL, .QueryEntities = New String() {"ACTIVITY"}})
            End If
        End If

        ' Each related-table block is skipped when BaseTable is that table itself. A table never
        ' needs to join to itself through a link table such as HISTORY_HISTORY.
        If BaseTable <> "HISTORY" Then
            SQL = String.Format("SELECT ""{0}"".{0}ID FROM HISTORY INNER JOIN {0}_HISTORY ON HISTORY.HISTORYID = {0}_HISTORY.HISTORYID INNER JOIN ""{0}"" ON {0}_HISTORY.{0}ID = ""{0}"".{0}ID", BaseTable)
            Desc = String.Format("Returns a list of {0}.  The {0} will be automatically filtered to show only {0} that have an HISTORY associated with it.  You can further refine this list using the grid below.  For example, you can filter to show only {0} that have had an HISTORY within the last 90 days by choosing TABLE=HISTORY, FIELD=Start Date/Time, OPERATOR=Within Last (Days), VALUE=90.", BaseTableDisplayName)
            NewReturnSQL = GetNewReturnSQL("HISTORY", False)
            Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = BaseTableDisplayName & " with Histories", .Description = Desc, .ReturnEntity = BaseTable, .ReturnSQL = NewReturnSQL, .QuerySQL = SQL})
            SQL = String.Format("SELECT ""{0}"".{0}ID FROM HISTORY INNER JOIN {0}_HISTORY ON HISTORY.HISTORYID = {0}_HISTORY.HISTORYID INNER JOIN ""{0}"" ON {0}_HISTORY.{0}ID = ""{0}"".{0}ID", BaseTable)
            Desc = String.Format("Returns a list of {0}.  The {0} will be automatically filtered to show only {0} that do not have an HISTORY associated with it that meets the criteria that you specify below.  For example, you can filter to show only {0} that have not had an HISTORY within the last 90 days by choosing TABLE=HISTORY, FIELD=Start Date/Time, OPERATOR=Within Last (Days), VALUE=90.", BaseTableDisplayName)
            NewReturnSQL = GetNewReturnSQL("HISTORY", True)
            Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = BaseTableDisplayName & " without Histories", .Description = Desc, .ReturnEntity = BaseTable, .ReturnSQL = NewReturnSQL, .QuerySQL = SQL, .QueryEntities = New String() {"HISTORY"}})
        End If

        If BaseTable <> "NOTE" Then
            SQL = String.Format("SELECT ""{0}"".{0}ID FROM NOTE INNER JOIN {0}_NOTE ON NOTE.NOTEID = {0}_NOTE.NOTEID INNER JOIN ""{0}"" ON {0}_NOTE.{0}ID = ""{0}"".{0}ID", BaseTable)
            Desc = String.Format("Returns a list of {0}.  The {0} will be automatically filtered to show only {0} that have an NOTE associated with it.  You can further refine this list using the grid below.  For example, you can filter to show only {0} that have had an NOTE within the last 90 days by choosing TABLE=NOTE, FIELD=Start Date/Time, OPERATOR=Within Last (Days), VALUE=90.", BaseTableDisplayName)
            NewReturnSQL = GetNewReturnSQL("NOTE", False)
            Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = BaseTableDisplayName & " with Notes", .Description = Desc, .ReturnEntity = BaseTable, .ReturnSQL = NewReturnSQL, .QuerySQL = SQL})
            SQL = String.Format("SELECT ""{0}"".{0}ID FROM NOTE INNER JOIN {0}_NOTE ON NOTE.NOTEID = {0}_NOTE.NOTEID INNER JOIN ""{0}"" ON {0}_NOTE.{0}ID = ""{0}"".{0}ID", BaseTable)
            Desc = String.Format("Returns a list of {0}.  The {0} will be automatically filtered to show only {0} that do not have an NOTE associated with it that meets the criteria that you specify below.  For example, you can filter to show only {0} that have not had an NOTE within the last 90 days by choosing TABLE=NOTE, FIELD=Start Date/Time, OPERATOR=Within Last (Days), VALUE=90.", BaseTableDisplayName)
            NewReturnSQL = GetNewReturnSQL("NOTE", True)
            Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = BaseTableDisplayName & " without Notes", .Description = Desc, .ReturnEntity = BaseTable, .ReturnSQL = NewReturnSQL, .QuerySQL = SQL, .QueryEntities = New String() {"NOTE"}})
        End If


        If BaseTable <> "OPPORTUNITY" Then
            ' Same join as the other blocks but written from BaseTable outward. The "with
            ' Opportunities" query passes the shared ReturnSQL rather than a GetNewReturnSQL
            ' result.
            SQL = String.Format("SELECT ""{0}"".{0}ID FROM ""{0}"" INNER JOIN {0}_OPPORTUNITY ON ""{0}"".{0}ID = {0}_OPPORTUNITY.{0}ID INNER JOIN OPPORTUNITY ON {0}_OPPORTUNITY.OPPORTUNITYID = OPPORTUNITY.OPPORTUNITYID", BaseTable)
            Desc = String.Format("Returns a list of {0}.  The {0} will be automatically filtered to show only {0} that have an opportunity associated with it.  You can further refine this list using the grid below.  For example, you can filter to show only {0} that have " & _
                                 "an opportunity that was created within the last 30 days by choosing TABLE=OPPORTUNITY, FIELD=Created On, OPERATOR=Within Last (Days), Value=30.", BaseTableDisplayName)
            Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = BaseTableDisplayName & " with Opportunities", .Description = Desc, .ReturnEntity = BaseTable, .ReturnSQL = ReturnSQL, .QuerySQL = SQL})
            SQL = String.Format("SELECT ""{0}"".{0}ID FROM ""{0}"" INNER JOIN {0}_OPPORTUNITY ON ""{0}"".{0}ID = {0}_OPPORTUNITY.{0}ID INNER JOIN OPPORTUNITY ON {0}_OPPORTUNITY.OPPORTUNITYID = OPPORTUNITY.OPPORTUNITYID", BaseTable)
            Desc = String.Format("Returns a list of {0}.  The {0} will be automatically filtered to show only {0} that do not have an opportunity associated with it that meets the criteria that you specify below.  For " & _
                                 "example, you can filter to show only {0} that do not have an opportunity that was created within the last 30 days by choosing TABLE=OPPORTUNITY, FIELD=Created On, OPERATOR=Within Last (Days), Value=30.", BaseTableDisplayName)
            NewReturnSQL = GetNewReturnSQL("OPPORTUNITY", True)
            Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = BaseTableDisplayName & " without Opportunities", .Description = Desc, .ReturnEntity = BaseTable, .ReturnSQL = NewReturnSQL, .QuerySQL = SQL, .QueryEntities = New String() {"OPPORTUNITY"}})
        End If

        'Add queries for any additional tables
        Try
            ' Adds a with/without pair for each custom table that may link to BaseTable. Only
            ' CONTACT, COMPANY, GROUP and OPPORTUNITY map to a link flag, so any other BaseTable
            ' gets no custom-table queries.
            For Each ctt As WelvoVia.Designer.CustomTable In Globals.Designer.CTM.CustomTables

                'Determine if this custom table is allowed to link to the current BaseTable
                Dim Allowed As Boolean = False
                Select Case BaseTable
                    Case "CONTACT"
                        Allowed = ctt.AllowedLinkToContact
                    Case "COMPANY"
                        Allowed = ctt.AllowedLinkToCompany
                    Case "GROUP"
                        Allowed = ctt.AllowedLinkToGroup
                    Case "OPPORTUNITY"
                        Allowed = ctt.AllowedLinkToOpportunity
                    Case Else
                        Allowed = False
                End Select

                If Allowed Then
                    ' For a custom table named "Sales Lead" with BaseTable "CONTACT": TableName is
                    ' "SALES LEAD" (spaces kept), DisplayName "SALESLEAD", IDFieldName
                    ' "SALESLEADID" and SubTableName "CONTACT_SALESLEAD".
                    Dim TableName As String = ctt.Name.ToUpper
                    Dim DisplayName As String = TableName.Replace(" ", "")
                    Dim IDFieldName As String = DisplayName & "ID"
                    Dim SubTableName As String = String.Format("{1}_{0}", DisplayName, BaseTable)
                    ' The link-table name is cut to at most 27 characters. "CONTACT_" plus a
                    ' 25-character name gives 33 characters, of which the first 27 are kept.
                    SubTableName = SubTableName.Substring(0, Math.Min(27, SubTableName.Length))
                    ' Placeholders are {0} TableName, {1} SubTableName, {2} IDFieldName and {3}
                    ' BaseTable. The query joins BaseTable to the link table on BaseTableID, then
                    ' the link table to the custom table on the custom ID field.
                    Dim SQL2 As String = String.Format("SELECT ""{3}"".""{3}ID"" FROM ""{3}"" INNER JOIN ""{1}"" ON ""{3}"".""{3}ID"" = ""{1}"".{3}ID INNER JOIN ""{0}"" ON ""{1}"".{2} = ""{0}"".{2}", TableName, SubTableName, IDFieldName, BaseTable)

                    'Loop through all of the relationships.
                    For Each rel As Relationship In ctt.Relationships

                        'Discard any relationships that pertain to a field that is not a child field
                        If rel.ChildTableField IsNot Nothing Then
                            'The child table field is indeed a child.  Check if the parent is not the current Entity
                            If rel.ParentTableName.ToUpper <> TableName Then
                                'The child table links to another entity.  Join it in
                                Dim NewIDFieldName As String = rel.ParentTableName.ToUpper.Replace(" ", "") & "ID"
                                Dim NewChildTableField As String = rel.ChildTableFieldName.ToUpper
                                Dim NewParentTableName As String = rel.ParentTableName.ToUpper
                                ' The custom table holds the child field pointing at another
                                ' entity, so that parent table is joined under an alias equal to
                                ' the child field name. This keeps two relationships to the same
                                ' parent table distinct.
                                SQL2 &= String.Format(" LEFT OUTER JOIN ""{0}"" AS ""{1}"" ON ""{2}"".""{1}"" = ""{1}"".""{3}""", NewParentTableName, NewChildTableField, TableName, NewIDFieldName)
                            Else
                                'The child table field is in this table
                                Dim NewChildTableName As String = rel.ChildTableName.ToUpper
                                Dim NewChildTableField As String = rel.ChildTableFieldName.ToUpper
                                ' Here the custom table is the parent, so the child table is
                                ' joined on its child field matching the custom table's ID field.
                                ' LEFT OUTER joins keep custom-table rows that have no related
                                ' record.
                                SQL2 &= String.Format(" LEFT OUTER JOIN ""{0}"" ON ""{0}"".""{1}"" = ""{2}"".""{3}""", NewChildTableName, NewChildTableField, TableName, IDFieldName)

                            End If
                        End If
                    Next

                    Desc = String.Format("Returns a list of {0}.  The {0} will be automatically filtered to show {0} that have a {1} record associated with it.  You can further refine this list by using the grid below.  For " & _
                                          "example, you can filter to show only {0} that have a {1} record that was created within the last 30 days by choosing TABLE={1}, FIELD=Created On, OPERATOR=Within Last (Days), Value=30.", BaseTableDisplayName, TableName)
                    ' The "with" query reuses the shared ReturnSQL; QuerySQL carries the
                    ' custom-table joins.
                    Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = BaseTableDisplayName & " with " & ctt.DisplayName, .Description = Desc, .ReturnEntity = BaseTable, .ReturnSQL = ReturnSQL, .QuerySQL = SQL2})

                    Desc = String.Format("Returns a list of {0}.  The {0} will be automatically filtered to show {0} that do not have a {1} record associated with it.  You can further refine this list by using the grid below.  For" & _
                                         " example, you can filter to show only {0} that do not have a {1} record that was created within the last 30 days by choosing TABLE={1}, FIELD=Created On, OPERATOR=Within Last (Days), Value=30.", BaseTableDisplayName, TableName)
                    ' Replace turns every "WHERE" in ReturnSQL into "WHERE NOT". With the default
                    ' template there is one WHERE, so the result matches GetNewReturnSQL with
                    ' IsException True.
                    NewReturnSQL = ReturnSQL.Replace("WHERE", "WHERE NOT")
                    Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = BaseTableDisplayName & " without " & ctt.DisplayName, .Description = Desc, .ReturnEntity = BaseTable, .ReturnSQL = NewReturnSQL, .QuerySQL = SQL2})
                End If
            Next
        Catch ex As Exception
            ' Any failure while reading custom tables ends the loop and is only logged. Queries
            ' already added to BaseQueries, including earlier custom tables, stay registered.
            Logging.WriteToLog("There was an error loading custom entities.", Logging.DiagnosticLevel.Normal, ex)
        End Try

    End Sub

    Public Overrides ReadOnly Property PropertiesForm() As System.Windows.Forms.Form
        Get
            ' Each read builds a new editor form around the current QueryItems. When the version
            ' is not allowed it shows a message box and returns Nothing, so callers must handle a
            ' null form.
            If IsVersionAllowed Then
                Dim aq As New Act.WelvoVia.AdvancedQuery.AdvancedQuery(Globals.QueryEngine)
                aq.QueryItems = QueryItems
                ' The Closing handler is how the editor's result gets back into this component.
                ' Without it, OK in the editor would change nothing here.
                AddHandler aq.Closing, AddressOf aq_Closing
                PropertiesForm = aq
            Else
                MsgBox("This feature is not available in this version of ACT!", , "Feature Not Available.")
                PropertiesForm = Nothing
            End If
        End Get
    End Property

    Private Sub aq_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' Detaching first means the handler runs once per form and the form no longer refers back
        ' to this component.
        RemoveHandler CType(sender, System.Windows.Forms.Form).Closing, AddressOf aq_Closing

        Dim frm As Act.WelvoVia.AdvancedQuery.AdvancedQuery = CType(sender, Act.WelvoVia.AdvancedQuery.AdvancedQuery)
        If frm.DialogResult = Windows.Forms.DialogResult.OK Then
            ' Only OK adopts the editor's items; any other result keeps the previous QueryItems.
            QueryItems = frm.QueryItems
        End If
    End Sub

    Public Overrides ReadOnly Property fdRecordManager() As WelvoVia.IField
        Get
            ' Fields is rebuilt from QueryItems.BaseQuery on each read. The first field whose name
            ' contains "RECORD_MANAGER" wins, and Nothing is returned when none does.
            For Each ofld As OLEDBField In Fields
                If ofld.Name.Contains("RECORD_MANAGER") Then
                    Return ofld
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property Fields() As System.Collections.ICollection
        Get
            ' Columns depend on the current QueryItems, so replacing QueryItems changes Fields,
            ' fdRecordManager and GetField results.
            Return ACTComponentController.GetAdvancedQueryColumns(QueryItems.BaseQuery)
        End Get
    End Property

    ''' <summary>
    ''' Match needs both the table and the display name to be equal (case-sensitive string
    ''' comparison). Returns Nothing when no field matches.
    ''' </summary>
    Protected Function GetField(ByVal Table As String, ByVal DisplayName As String) As OLEDBField
        For Each fld As OLEDBField In Me.Fields
            If fld.Table = Table AndAlso fld.DisplayName = DisplayName Then
                Return fld
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes &lt;ACTComponent Type="n"&gt;&lt;ComponentTypeName .../&gt;&lt;/ACTComponent&gt;. The
    ''' query items travel as one serialized string in the XML attribute, and the inner element gets
    ''' no child content, which Deserialize relies on to find where to stop.
    ''' </summary>
    Public Overrides Sub Serialize(ByRef xw As System.Xml.XmlWriter)
        xw.WriteStartElement("ACTComponent")
        xw.WriteAttributeString("Type", CInt(Me.ComponentType))
        xw.WriteStartElement(Me.ComponentType.ToString)
        If SelectedMultiName IsNot Nothing Then
            xw.WriteAttributeString("SelectedMultiName.Name", SelectedMultiName.Name)
            xw.WriteAttributeString("SelectedMultiName.Description", SelectedMultiName.Description)
        End If
        ' The optional SelectedMultiName attributes come before this one; Deserialize reads them
        ' and the XML attribute all from the same element.
        xw.WriteAttributeString("XML", Globals.QueryEngine.SerializeQueryItems(QueryItems))
        xw.WriteEndElement()
        xw.WriteEndElement()
    End Sub

    Public Overrides Sub Deserialize(ByVal reader As System.Xml.XmlReader)
        ' Reads node by node until positioned on a node named after ComponentType. The outer
        ' ACTComponent element is passed over, and non-element nodes such as the indentation
        ' whitespace written by Clone are ignored.
        Do
            reader.Read()
            If reader.NodeType = Xml.XmlNodeType.Element Then
                Select Case reader.LocalName
                    Case "ACTComponent"

                    Case Me.ComponentType.ToString
                        ' The XmlReader indexer returns Nothing for a missing attribute, so
                        ' SelectedMultiName is only replaced when a non-empty name was written.
                        Dim sNSN As String = reader("SelectedMultiName.Name")
                        Dim sNSD As String = reader("SelectedMultiName.Description")
                        If Not String.IsNullOrEmpty(sNSN) Then
                            Dim nsn As New WelvoVia.NameDescriptionPair
                            nsn.Name = sNSN
                            nsn.Description = sNSD
                            Me.SelectedMultiName = nsn
                        End If
                        Dim xml As String = reader("XML")
                        QueryItems = Globals.QueryEngine.DeserializeQueryItems(xml)
                End Select
            End If
        Loop While reader.LocalName <> Me.ComponentType.ToString

    End Sub

    ''' <summary>
    ''' Keeps the select-list text up to the first comma plus two characters (the comma and one
    ''' space) untouched, then keeps only the later comma-separated items that mention a column
    ''' name. Returns Nothing if no later item matches, or the whole upper-cased SQL when the select
    ''' list has no comma.
    ''' </summary>
    Private Function RemoveUnusedColumnsFromSQL(ByVal SQL As String, ByVal Columns As ArrayList) As String
        Dim C As String = UCase(SQL)
        ' Everything from FromStartPos on is later taken from C, the upper-cased copy, so the
        ' FROM/WHERE part of the result is upper case while kept fields keep their case.
        Dim FromStartPos As Integer = QueryTools.GetFROMLocation(SQL)
        SQL = SQL.Substring(0, FromStartPos)

        ' IndexOf returns -1 when there is no comma, giving 1, which is what the check below tests
        ' for.
        Dim SearchLocation As Integer = SQL.IndexOf(",") + 2
        Dim NewSQL As String = ""
        If SearchLocation <> 1 Then
            'We have a list of fields in the select
            Dim Done As Boolean = False
            While Not (Done)
                ' FieldEnd is the length up to the next comma. With no further comma, IndexOf
                ' gives -1 and FieldEnd goes negative, so the rest of the select list becomes the
                ' last item. A comma right at SearchLocation also ends the loop.
                Dim FieldEnd As Integer = SQL.IndexOf(",", SearchLocation) - SearchLocation
                If FieldEnd <= 0 Then
                    Done = True
                    FieldEnd = SQL.Length - SearchLocation
                End If
                Dim Fld As String = SQL.Substring(SearchLocation, FieldEnd)
                ' Items containing " ASD " match on the bare column name and have every "ASD"
                ' turned into "AS"; other items must contain the column name in double quotes.
                If Fld.ToUpper.Contains(" ASD ") Then
                    For Each lc As ListColumn In Columns
                        If lc.Field Is Nothing Then Continue For
                        If Fld.ToUpper.Contains(String.Format("{0}", lc.Field.Name.ToUpper)) Then
                            NewSQL &= Fld.Replace("ASD", "AS") & ", "
                            Exit For
                        End If
                    Next
                Else
                    For Each lc As ListColumn In Columns
                        If lc.Field Is Nothing Then Continue For
                        If Fld.ToUpper.Contains(String.Format("""{0}""", lc.Field.Name.ToUpper)) Then
                            NewSQL &= Fld & ", "
                            Exit For
                        End If
                    Next

                End If
                ' Skips the item length plus the comma and the space that ", " separators are
                ' assumed to have.
                SearchLocation += FieldEnd + 2
            End While

            If NewSQL.Length > 0 Then
                ' Drops the trailing ", " left by the last kept item.
                NewSQL = NewSQL.Substring(0, NewSQL.Length - 2)
            Else
                'We couldn't find a single valid field, abort
                Return Nothing
            End If

            SearchLocation = SQL.IndexOf(",") + 2
            ' For SELECT "C".CID, "C"."NAME", "C"."CITY" FROM "C" with only a NAME column, the
            ' result is SELECT "C".CID, "C"."NAME" FROM "C". The leading item survives whatever
            ' the columns are.
            SQL = C.Substring(0, SearchLocation) & NewSQL & " " & C.Substring(FromStartPos)
            Return SQL
        Else
            Return C
        End If
    End Function

    Protected Function GetSelectedRecordIDs(ByVal DataRows As ICollection) As List(Of Guid)
        Dim IDs As New List(Of Guid)
        For Each r As DataRow In GetSelectedComponents(DataRows)
            ' Each selected item's Tag must be a DataRow whose first column holds a Guid; CType
            ' throws otherwise.
            IDs.Add(CType(r(0), Guid))
        Next
        Return IDs
    End Function

    ''' <summary>
    ''' Collects the non-null Tags of the selected list items; items without a Tag are skipped. Each
    ''' element of SelectedObjects must be a ListViewItem.
    ''' </summary>
    Protected Overridable Function GetSelectedComponents(ByVal SelectedObjects As ICollection) As ArrayList
        Dim Columns As New ArrayList
        For Each lvi As ListViewItem In SelectedObjects
            If lvi.Tag IsNot Nothing Then
                Columns.Add(lvi.Tag)
            End If
        Next
        Return Columns
    End Function

    ''' <summary>
    ''' Returns Nothing here; overridable so a derived class can map a record ID to its own object.
    ''' </summary>
    Public Overridable Function GetComponent(ID As Guid) As Object
        Return Nothing
    End Function

    Public Overrides Property Components As System.Collections.ICollection
        Get
            ' The query branch runs only while _Components is Nothing, and its result is returned
            ' without being stored. Each read therefore builds and runs the SQL again until a
            ' caller assigns Components.
            If _Components Is Nothing Then
                If Globals.QueryEngine IsNot Nothing Then
                    onRetrieveDataBegin(Me, New EventArgs())

                    Dim sSQL As String = ""
                    Try
                        'Remove unused columns

                        If ParentPanel Is Nothing OrElse ParentPanel.DisplayStyle Is Nothing OrElse ParentPanel.DisplayStyle.StyleType <> "KPI" Then
                            ' Default path when no panel or style is set or the style is not
                            ' "KPI": the full query with all its columns.
                            sSQL = Globals.QueryEngine.BuildSQLFromQueryItems(QueryItems)
                        Else
                            ' KPI path: prune the query to the KPI's columns, then wrap it as a
                            ' subquery T grouped by the group-by fields. When the KPI has no
                            ' columns, sSQL stays empty and no query runs.
                            With CType(ParentPanel.DisplayStyle, UltraACTAQKPI)
                                'KPI
                                Dim tmpSQL As String = Globals.QueryEngine.BuildSQLFromQueryItems(QueryItems)
                                Dim lcs As List(Of ListColumn) = .Columns
                                If lcs IsNot Nothing AndAlso lcs.Count > 0 Then
                                    tmpSQL = RemoveUnusedColumnsFromSQL(tmpSQL, New ArrayList(lcs))

                                    'Create group by fields
                                    Dim gf As New List(Of String)
                                    For Each fld As OLEDBField In .GroupByFields
                                        gf.Add(fld.Name)
                                    Next
                                    Dim GroupByList As String = String.Join(",", gf.ToArray)

                                    If .FunctionType = "Count" Then
                                        ' With GroupByList "CITY" this yields SELECT CITY,
                                        ' Count(*) AS [Count] FROM (<pruned SQL>) AS T GROUP BY
                                        ' CITY. BaseTable is passed as {1} but never used by the
                                        ' format.
                                        sSQL = String.Format("SELECT {2}, Count(*) AS [Count] FROM ({0}) AS T GROUP BY {2}", tmpSQL, BaseTable, GroupByList)
                                    Else
                                        ' The aggregated column is the KPI column at index
                                        ' NumKPIFields (List indexes start at 0). With
                                        ' FunctionType "Sum" and that column "AMOUNT" the select
                                        ' becomes SELECT CITY, Sum(AMOUNT) AS [Sum] ...
                                        Dim includedfield As String = .Columns(.NumKPIFields).Field.Name
                                        sSQL = String.Format("SELECT {2}, {3}({4}) AS [{3}] FROM ({0}) AS T GROUP BY {2}", tmpSQL, BaseTable, GroupByList, .FunctionType, includedfield)
                                    End If

                                End If
                            End With
                        End If
                    Catch ex As Exception
                        ' Matched by exact message text: this one failure leaves sSQL empty so the
                        ' getter returns Nothing. Any other exception propagates.
                        If ex.Message = "Your query is not valid." Then
                            'This query is invalid, return nothing
                        Else
                            Throw
                        End If
                    End Try

                    If sSQL <> "" Then
                        ' List style prunes the built SQL to the list's visible columns before
                        ' running it.
                        If ParentPanel IsNot Nothing AndAlso ParentPanel.DisplayStyle IsNot Nothing AndAlso ParentPanel.DisplayStyle.StyleType = "List" Then
                            With CType(ParentPanel.DisplayStyle, UltraList)
                                sSQL = RemoveUnusedColumnsFromSQL(sSQL, .Columns)
                            End With
                        End If

                        Dim dt As DataTable = Nothing
                        Try
                            ' A parse failure is reported to the user and leaves dt as Nothing,
                            ' which falls through to the Nothing return below. Other exceptions
                            ' from ExecuteSQL propagate.
                            dt = Globals.QueryEngine.ExecuteSQL(sSQL)
                        Catch ex As Act.WelvoVia.QueryFramework.FailedToParseSQLException
                            ErrorController.HandleError(ex, "This dashboard cannot be shown because it contains fields that do not exist.  It may have been created using another database.", False)
                        End Try


                        ' Rows are copied into an ArrayList, so callers receive DataRows.
                        ' GetSelectedRecordIDs reads those same DataRows back from the list item
                        ' Tags.
                        If dt IsNot Nothing Then
                            Dim oal As New ArrayList
                            For Each row As DataRow In dt.Rows
                                oal.Add(row)
                            Next
                            onRetrieveDataComplete(Me, New EventArgs())
                            Return (oal)
                        End If
                    End If
                End If

                ' Reached for an empty or invalid SQL, a failed parse or a missing query engine.
                ' In the last case the complete event fires without a preceding begin event.
                onRetrieveDataComplete(Me, New EventArgs())
                Return Nothing
            End If

            Return _Components
        End Get
        Set(value As System.Collections.ICollection)
            _Components = value
        End Set
    End Property

    ''' <summary>
    ''' Copies a component by serializing it to a string and deserializing into a new instance of
    ''' the same runtime type. Only what Serialize writes is carried over, so cached Components are
    ''' not copied.
    ''' </summary>
    Public Overrides Function Clone() As WelvoVia.IDataComponent
        'Serialize the current component
        Dim wr_settings As New System.Xml.XmlWriterSettings
        wr_settings.NewLineChars = vbCrLf
        wr_settings.Indent = True
        wr_settings.IndentChars = ControlChars.Tab
        Dim sb As New System.Text.StringBuilder
        Dim writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(sb, wr_settings)
        Me.Serialize(writer)
        ' Flush pushes the buffered XML into sb before it is read back; without it the reader
        ' could see incomplete XML.
        writer.Flush()

        'Deserialize to a second component
        Dim NewComponent As WelvoVia.IDataComponent = Activator.CreateInstance(Me.[GetType]())
        Dim reader_settings As New System.Xml.XmlReaderSettings
        Dim reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(New System.IO.StringReader(sb.ToString), reader_settings)
        ' Deserialize skips the whitespace nodes produced by the Indent setting, so the indented
        ' output reads back the same as compact XML.
        NewComponent.Deserialize(reader)
        Return NewComponent
    End Function

End Class
