' Exposes each designer-defined custom table as a selectable advanced-query component. MultiNames
' lists one entry per custom table, and the chosen entry, held in SelectedMultiName, decides which
' table the private CustomTable property resolves; every other member reads the table through it.
' When the properties form is requested, LoadQueries refills the shared query engine's base query
' list with SQL text built by GetBaseQuery, CreateQuery and the three join helpers. Result rows
' then drive grid defaults, double-click opening, and right-click actions. Those actions reload
' the selected records through the table's manager by ID and pass them on to navigation, deletion,
' merge or field replacement. Clone copies the component by round-tripping it through its own XML
' serialization.
Imports System.Xml
Imports Act.Framework
Imports Act.Shared
Imports Act.Framework.MutableEntities
Imports Act.Framework.Contacts
Imports Act.Framework.Companies
Imports Act.Framework.Groups
Imports Act.Framework.Opportunities
Imports Act.Shared.Collections
Imports Act.UI
Imports Act.UI.Core
Imports WelvoVia.Designer
Imports ACTPanels.Helpers
Imports Act.Framework.Notes
Imports Act.Framework.CustomEntities
Imports Act.WelvoVia.QueryFramework


Public Class CustomSubEntityAdvancedQueryInfo
	Inherits AdvancedQueryInfo

	Private mmeExceptionShown As Boolean

#Region "Constructors"

	Public Sub New()
	End Sub

#End Region

#Region "Attributes/Properties"

	Public Overrides ReadOnly Property Name() As String
		Get
			Return "Advanced Query - Custom Sub Entities"
		End Get
	End Property

	Public Overrides ReadOnly Property Description() As String
		Get
			Return ""
		End Get
	End Property

	Public Overrides ReadOnly Property DisplayGroup() As String
		Get
			Return "Solution"
		End Get
	End Property

	Public Overrides ReadOnly Property MultiNames() As List(Of NameDescriptionPair)
		Get
			Dim objNameDescriptionPairs As New List(Of NameDescriptionPair)

			' When the designer has no CTM, the list comes back empty rather than Nothing, so
			' callers can iterate the result without a null check.
			If Globals.Designer.CTM Is Nothing = False Then
				Dim strDescription As String = ""

				For Each objCustomTable As WelvoVia.Designer.CustomTable In Globals.Designer.CTM.CustomTables
					strDescription = ""
					' The lower-cased display name fills both {0} slots; a table shown as
					' "Invoices" reads "advanced query on invoices" and "all of the invoices
					' records".
					strDescription = String.Format("Selecting this will allow you to perform an advanced query on {0}.  This will allow you to take all of the {0} records in the database and filter them to show only the information that you're need to see.", objCustomTable.DisplayName.ToLower)
					' The pair's Name is the table's display name, and CustomTable later looks the
					' table up by exactly this Name, so the two must stay in step.
					objNameDescriptionPairs.Add(New NameDescriptionPair With {.Name = objCustomTable.DisplayName, .Description = strDescription})
				Next
			End If

			Return objNameDescriptionPairs
		End Get
	End Property

	Private ReadOnly Property CustomTable() As WelvoVia.Designer.CustomTable
		Get
			' The table is looked up on every access rather than cached, so changing
			' SelectedMultiName immediately retargets every query, action and double-click; it
			' yields Nothing until a name is selected.
			If Me.SelectedMultiName Is Nothing = False Then Return Globals.Designer.CTM.CustomTable(SelectedMultiName.Name)
			Return Nothing
		End Get
	End Property

	Dim _SelectedMultiName As NameDescriptionPair
	Public Overrides Property SelectedMultiName() As NameDescriptionPair
		Get
			Return _SelectedMultiName
		End Get
		Set(ByVal value As NameDescriptionPair)
			_SelectedMultiName = value
		End Set
	End Property

	Public Overrides ReadOnly Property ComponentType() As WelvoVia.ACTPanels12.Globals.ComponentTypes
		Get
			Return Globals.ComponentTypes.CustomSubEntityAdvancedQuery
		End Get
	End Property

	Public Overrides ReadOnly Property IsAllowed() As Boolean
		Get
			' Short-circuit order matters: CustomTables is read only after both the designer and
			' its CTM are known to exist. The component is offered only when at least one custom
			' table is defined.
			If Globals.Designer Is Nothing OrElse Globals.Designer.CTM Is Nothing OrElse Globals.Designer.CTM.CustomTables.Count <= 0 Then Return False
			Return True
		End Get
	End Property

#End Region

#Region "Queryable"

	''' <summary>
	''' Rebuilds the engine's base query list from scratch for the current table. First come the
	''' queries for each entity the table may link to, in contact, company, group, opportunity
	''' order; the table-only query is appended last.
	''' </summary>
	Protected Sub LoadQueries()
		Globals.QueryEngine.BaseQueries.Clear()

		If Me.CustomTable Is Nothing = False AndAlso Globals.QueryEngine Is Nothing = False Then
			Globals.QueryEngine.BaseQueries.Clear()
			Dim strDescription As String
			' This upper-cased name is used only for the description text of the table-only query,
			' where it is lowered again.
			Dim strCustomTableName As String = Me.CustomTable.Name.ToUpper

			' The entity keys passed here become SQL table names and ID column prefixes in
			' CreateQuery's joins; "CONTACT" yields the column "CONTACTID" and a join table named
			' "CONTACT_" followed by the table name without spaces.
			If Me.CustomTable.AllowedLinkToContact Then CreateQuery("CONTACT", "Contacts")
			If Me.CustomTable.AllowedLinkToCompany Then CreateQuery("COMPANY", "Companies")
			If Me.CustomTable.AllowedLinkToGroup Then CreateQuery("GROUP", "Groups")
			If Me.CustomTable.AllowedLinkToOpportunity Then CreateQuery("OPPORTUNITY", "Opportunities")

			strDescription = String.Format("This query will return a list of all of the {0} records in the database.  You will be able to query and use fields in this table only.  You can further refine this list by using the grid below.", strCustomTableName.ToLower)
			' The "base" option makes GetBaseQuery skip every parent-child join. With no "LINK"
			' option it also skips every join-table join, so this query reads from the custom
			' table alone.
			Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = Me.CustomTable.DisplayName, .Description = strDescription, .ReturnEntity = Me.CustomTable.DisplayName, .QuerySQL = GetBaseQuery("base")})
		End If
	End Sub

	''' <summary>
	''' Queries are reloaded on every request so they match the currently selected table. With no
	''' table or no engine, Nothing is returned and the base form is never built.
	''' </summary>
	Public Overrides ReadOnly Property PropertiesForm() As System.Windows.Forms.Form
		Get
			If Me.CustomTable Is Nothing = False AndAlso Globals.QueryEngine Is Nothing = False Then
				LoadQueries()

				Return MyBase.PropertiesForm
			Else
				Return Nothing
			End If
		End Get
	End Property

	''' <summary>
	''' Detaches itself before anything else, so the handler is not left on the closed form.
	''' QueryItems are copied back only when the dialog closed with OK, so a cancel leaves them
	''' unchanged.
	''' </summary>
	Private Sub aq_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
		RemoveHandler CType(sender, Windows.Forms.Form).Closing, AddressOf aq_Closing

		Dim objAdvancedQuery As Act.WelvoVia.AdvancedQuery.AdvancedQuery = CType(sender, Act.WelvoVia.AdvancedQuery.AdvancedQuery)
		If CType(objAdvancedQuery, Windows.Forms.Form).DialogResult = Windows.Forms.DialogResult.OK Then
			Me.QueryItems = objAdvancedQuery.QueryItems
		End If
	End Sub

	''' <summary>
	''' Builds a SELECT returning the table's ID column first, then all of its columns, then all
	''' columns of any joined tables. Options is a flag string matched by substring. "base"
	''' suppresses parent-child joins, "NO X" suppresses joins to table X, and "LINK X" is required
	''' before X is joined through its join table.
	''' </summary>
	Private Function GetBaseQuery(ByVal Options As String) As String
		Dim strMainTable As String = Me.CustomTable.Name.ToUpper
		Dim strMainTableNoSpaces As String = strMainTable.Replace(" ", "")
		' The ID column is the upper-cased table name with spaces removed plus "ID". Table
		' "Service Call" gives "SERVICECALLID", while the FROM clause still quotes the spaced name
		' "SERVICE CALL".
		Dim strMainTableID As String = strMainTableNoSpaces & "ID"
		Dim strJoins As String = ""
		Dim objExtraFields As New List(Of String)

		For Each objRelationship As WelvoVia.Designer.Relationship In Me.CustomTable.Relationships
			' Relationships that carry a child field link two custom tables by a field. Those
			' without one are joined to an entity through a join table in the Else branch.
			If objRelationship.ChildTableField Is Nothing = False Then
				If Options.Contains("base") = False Then
					' Here another table is the parent, so the main table holds a field pointing
					' at it. The parent is joined under an alias equal to that field name, which
					' keeps several references to one parent table apart.
					If objRelationship.ParentTableName.ToUpper <> strMainTable Then
						Dim ParentTableNoSpaces As String = objRelationship.ParentTableName.ToUpper.Replace(" ", "") & "ID"
						Dim strFieldName As String = objRelationship.ChildTableFieldName.ToUpper
						Dim strParentTableName As String = objRelationship.ParentTableName.ToUpper
						If Options.Contains("NO " & strParentTableName) = False Then
							objExtraFields.Add(strFieldName)
							' Example: parent "Project", field "PROJECTREF", main "SERVICE CALL"
							' gives LEFT OUTER JOIN "PROJECT" AS "PROJECTREF" ON "SERVICE
							' CALL"."PROJECTREF" = "PROJECTREF"."PROJECTID". The outer join keeps
							' records whose field is empty.
							strJoins &= String.Format(" LEFT OUTER JOIN ""{0}"" AS ""{1}"" ON ""{2}"".""{1}"" = ""{1}"".""{3}""", strParentTableName, strFieldName, strMainTable, ParentTableNoSpaces)
						End If
					Else
						' Here the main table is the parent, so the child table is joined where
						' its field equals the main ID. No child columns are added to the select
						' list, and a record with several children appears once per child row.
						Dim strChildTableName As String = objRelationship.ChildTableName.ToUpper
						Dim strFieldName As String = objRelationship.ChildTableFieldName.ToUpper
						If Options.Contains("NO " & strChildTableName) = False Then strJoins &= String.Format(" LEFT OUTER JOIN ""{0}"" ON ""{0}"".""{1}"" = ""{2}"".""{3}""", strChildTableName, strFieldName, strMainTable, strMainTableID)
					End If
				End If
			Else
				Dim strChildTableName As String = objRelationship.ChildTableName.ToUpper
				Dim strChildTableNameNoSpaces As String = strChildTableName.Replace(" ", "")
				Dim strChildTableID As String = strChildTableNameNoSpaces & "ID"
				Dim strParentTableName As String = objRelationship.ParentTableName.ToUpper
				Dim strParentTableID As String = strParentTableName & "ID"
				Dim strJoinTable As String = String.Format("{0}_{1}", strParentTableName, strChildTableNameNoSpaces)
				' The join table name is the parent name, an underscore and the child name without
				' spaces, cut to at most 27 characters; "OPPORTUNITY_SERVICECALLRECORDS" (30)
				' becomes "OPPORTUNITY_SERVICECALLRECO". GetParentTableSQLJoin applies the same
				' cut, so both build the same name.
				strJoinTable = strJoinTable.Substring(0, Math.Min(strJoinTable.Length, 27))

				' The join-table join is added only when the caller asked for this entity with
				' "LINK X" and did not exclude it with "NO X". Its inner joins drop records with
				' no link, and the entity's columns are selected by table name.
				If Options.Contains("NO " & strParentTableName) = False AndAlso Options.Contains("LINK " & strParentTableName) Then
					strJoins &= String.Format(" INNER JOIN ""{5}"" ON ""{5}"".""{3}"" = ""{4}"".""{3}"" INNER JOIN ""{0}"" ON ""{0}"".""{2}"" = ""{5}"".""{2}""", strParentTableName, strChildTableNameNoSpaces, strParentTableID, strChildTableID, strChildTableName, strJoinTable)
					objExtraFields.Add(strParentTableName)
				End If
			End If
		Next

		Dim strFields As String = ""
		For Each strNewField As String In objExtraFields
			' Each extra name becomes ', "NAME".*'; extras CONTACT and PROJECTREF give ',
			' "CONTACT".*, "PROJECTREF".*', appended after the main table's columns.
			strFields &= String.Format(", ""{0}"".*", strNewField)
		Next

		' With no extras, table "SERVICE CALL" gives SELECT "SERVICE CALL"."SERVICECALLID",
		' "SERVICE CALL".* FROM "SERVICE CALL". Putting the ID at column 0 matters because
		' DoubleClickAction reads Item(0) as the record ID.
		Return String.Format("SELECT ""{0}"".""{1}"", ""{0}"".*{2} FROM ""{0}""{3}", strMainTable, strMainTableID, strFields, strJoins)
	End Function

	''' <summary>
	''' Adds the queries for one linkable entity. MainEntity serves as both table name and ID prefix
	''' in the SQL, while the plural form is display text only. Relationships without a child field
	''' add nothing beyond the first "linked to" query.
	''' </summary>
	Private Sub CreateQuery(ByVal MainEntity As String, ByVal MainEntityDisplayPlurl As String)
		'** Create all of the queries
		Dim strMainTable As String = Me.CustomTable.Name.ToUpper
		Dim strDescription As String = ""

		strDescription = String.Format("This query will return a list of all of the {0} records that are linked to {1}.  You will be able to query and use fields in the {0} table and the {2} table.  You can further refine this list by using the grid below.", strMainTable.ToLower, MainEntityDisplayPlurl.ToLower, MainEntity.ToLower)
		' "LINK X base" turns off parent-child joins and turns on the join-table join to X. It
		' returns only custom records linked to at least one X record, with X's columns included.
		Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = Me.CustomTable.DisplayName & " linked to " & MainEntityDisplayPlurl.ToLower, .Description = strDescription, .ReturnEntity = Me.CustomTable.DisplayName, .QuerySQL = GetBaseQuery("LINK " & MainEntity & " base")})

		For Each objRelationship As WelvoVia.Designer.Relationship In Me.CustomTable.Relationships
			'** Parent Child
			If objRelationship.ChildTableField Is Nothing = False Then
				Dim MainTableNoSpaces As String = strMainTable.Replace(" ", "")

				' The main table references another custom table through a field, giving two
				' queries: records with the field filled, and records without it.
				If objRelationship.ParentTableName.ToUpper <> strMainTable Then
					Dim strQuery As String
					Dim strSubQuery As String
					Dim strQueryNOT As String

					Dim strChildTableFieldName As String = ""
					' The field alias is preferred when present, with the raw field name as
					' fallback, matching the column choice GetParentCustomTableSQLJoin makes.
					If objRelationship.ChildTableField Is Nothing = False AndAlso objRelationship.ChildTableField.FieldAlias Is Nothing = False Then
						strChildTableFieldName = objRelationship.ChildTableField.FieldAlias.ToUpper
					Else
						strChildTableFieldName = objRelationship.ChildTableFieldName.ToUpper
					End If

					Dim strChildTableFieldNameLower As String = objRelationship.ChildTableFieldName.ToLower
					strDescription = String.Format("This query will return a list of all of the {0} records that are linked to {1} and also have the {2} field filled in.  You will be able to query and use fields in the {0}, {4} (via the {2} field), and {3} tables.  You can further refine this list by using the grid below.", strMainTable.ToLower, MainEntityDisplayPlurl.ToLower, strChildTableFieldNameLower, MainEntity.ToLower, objRelationship.ParentTableName.ToLower)
					' Inner joins to the referenced table and to the entity keep only records that
					' have the field filled and at least one link. The result selects the ID plus
					' the main, referenced-alias and entity columns.
					strQuery = String.Format("SELECT ""{0}"".""{5}ID"", ""{0}"".*, ""{2}"".*, ""{4}"".* FROM ""{0}"" {1} {3}", strMainTable, GetParentCustomTableSQLJoin(objRelationship), strChildTableFieldNameLower, GetParentTableSQLJoin(MainEntity), MainEntity, MainTableNoSpaces)
					Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = String.Format("{0} linked to {1} and a {2} record", Me.CustomTable.DisplayName, MainEntityDisplayPlurl.ToLower, strChildTableFieldNameLower), .Description = strDescription, .ReturnEntity = Me.CustomTable.DisplayName, .QuerySQL = strQuery})

					strDescription = String.Format("This query will return a list of all of the {0} records that are linked to {1} and also do not have the {2} field filled in.  You will be able to query and use fields in the {0}, {4} (via the {2} field), and {3} tables.  You can further refine this list by using the grid below.", strMainTable.ToLower, MainEntityDisplayPlurl.ToLower, strChildTableFieldNameLower, MainEntity.ToLower, objRelationship.ParentTableName.ToLower)
					' QuerySQL here returns only the IDs of linked records that do have the field
					' filled.
					strQuery = String.Format("SELECT ""{0}"".""{5}ID"" FROM ""{0}"" {1} {3}", strMainTable, GetParentCustomTableSQLJoin(objRelationship), strChildTableFieldName, GetParentTableSQLJoin(MainEntity), MainEntity, MainTableNoSpaces)
					' ReturnSQL selects every record linked to the entity and ends in NOT IN with
					' a literal {0} placeholder, where a list of IDs is meant to go; records with
					' the field filled are thereby excluded.
					strSubQuery = String.Format("SELECT ""{0}"".""{3}ID"", ""{0}"".*, ""{2}"".* FROM ""{0}"" {1} WHERE ""{0}"".""{3}ID"" NOT IN ", strMainTable, GetParentTableSQLJoin(MainEntity), MainEntity, MainTableNoSpaces)
					strQueryNOT = strSubQuery & "({0})"
					Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = String.Format("{0} linked to {1} and are not linked to a {2} record", Me.CustomTable.DisplayName, MainEntityDisplayPlurl.ToLower, strChildTableFieldNameLower), .Description = strDescription, .ReturnEntity = Me.CustomTable.DisplayName, .QuerySQL = strQuery, .ReturnSQL = strQueryNOT})
				Else
					Dim strChildTable As String = objRelationship.ChildTableName.ToUpper
					Dim strQuery As String
					Dim strSubQuery As String
					Dim strQueryNOT As String

					strDescription = String.Format("This query will return a list of all of the {0} records that are linked to {1} and also have {2} records linked to them.  You will be able to query and use fields in the {0}, {3}, and {2} tables.  You can further refine this list by using the grid below.", strMainTable.ToLower, MainEntityDisplayPlurl.ToLower, strChildTable.ToLower, MainEntity.ToLower)
					' The main table is the parent here. ReturnSQL selects entity-linked records
					' whose ID is IN a list, again leaving the literal {0} for that list.
					strSubQuery = String.Format("SELECT ""{0}"".""{3}ID"", ""{0}"".*, ""{2}"".* FROM ""{0}"" {1} WHERE ""{0}"".""{3}ID"" IN ", strMainTable, GetParentTableSQLJoin(MainEntity), MainEntity, MainTableNoSpaces)
					strQueryNOT = strSubQuery & "({0})"
					' GetChildCustomTableSQLJoin inner-joins the child table, so this ID query
					' yields only records that have at least one child row.
					strQuery = String.Format("SELECT ""{0}"".""{5}ID"" FROM ""{0}"" {1} {3}", strMainTable, GetChildCustomTableSQLJoin(objRelationship), strChildTable, GetParentTableSQLJoin(MainEntity), MainEntity, MainTableNoSpaces)
					Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = String.Format("{0} linked to {1} and contains {2} records", Me.CustomTable.DisplayName, MainEntityDisplayPlurl.ToLower, strChildTable.ToLower), .Description = strDescription, .ReturnEntity = Me.CustomTable.DisplayName, .QuerySQL = strQuery, .ReturnSQL = strQueryNOT})
				End If
			End If
		Next
	End Sub

	''' <summary>
	''' Joins the main table to an entity through their join table. "CONTACT" with "SERVICE CALL"
	''' gives INNER JOIN "CONTACT_SERVICECALL" ON "CONTACT_SERVICECALL"."SERVICECALLID" = "SERVICE
	''' CALL"."SERVICECALLID" INNER JOIN "CONTACT" ON "CONTACT"."CONTACTID" =
	''' "CONTACT_SERVICECALL"."CONTACTID".
	''' </summary>
	Private Function GetParentTableSQLJoin(ByVal ParentTable As String) As String
		Dim strMainTable As String = Me.CustomTable.Name.ToUpper
		Dim strMainTableNoSpaces As String = strMainTable.Replace(" ", "")
		Dim strMainTableID As String = strMainTableNoSpaces & "ID"
		Dim strParentTableID As String = ParentTable & "ID"
		Dim strJoinTable As String = String.Format("{0}_{1}", ParentTable, strMainTableNoSpaces)
		strJoinTable = strJoinTable.Substring(0, Math.Min(strJoinTable.Length, 27))

		Return String.Format(" INNER JOIN ""{5}"" ON ""{5}"".""{3}"" = ""{4}"".""{3}"" INNER JOIN ""{0}"" ON ""{0}"".""{2}"" = ""{5}"".""{2}""", ParentTable, strMainTableNoSpaces, strParentTableID, strMainTableID, strMainTable, strJoinTable)
	End Function

	''' <summary>
	''' Although named strMainTableID, this holds the parent's ID column. With field "ProjectRef"
	''' and no alias, the result is INNER JOIN "PROJECT" AS "ProjectRef" ON "SERVICE
	''' CALL"."ProjectRef" = "ProjectRef"."PROJECTID".
	''' </summary>
	Private Function GetParentCustomTableSQLJoin(ByVal objRelationship As WelvoVia.Designer.Relationship) As String
		Dim strMainTableID As String = objRelationship.ParentTableName.ToUpper.Replace(" ", "") & "ID"
		Dim strParentTableField As String
		If objRelationship.ChildTableField Is Nothing = False AndAlso objRelationship.ChildTableField.FieldAlias Is Nothing = False Then
			strParentTableField = objRelationship.ChildTableField.FieldAlias.ToUpper
		Else
			strParentTableField = objRelationship.ChildTableFieldName
		End If
		Dim strParentTable As String = objRelationship.ParentTableName.ToUpper

		Return String.Format(" INNER JOIN ""{0}"" AS ""{4}"" ON ""{2}"".""{1}"" = ""{4}"".""{3}""", strParentTable, strParentTableField, Me.CustomTable.Name.ToUpper, strMainTableID, objRelationship.ChildTableFieldName)
	End Function

	''' <summary>
	''' Joins the child table where its field equals the parent's ID column. Callers reach this only
	''' when the main table is the parent, so {4} names the main table.
	''' </summary>
	Private Function GetChildCustomTableSQLJoin(ByVal objRelationship As WelvoVia.Designer.Relationship) As String
		Dim strMainTableID As String = objRelationship.ParentTableName.ToUpper.Replace(" ", "") & "ID"
		Dim strChildTableField As String = objRelationship.ChildTableFieldName.ToUpper
		Dim strChildTable As String = objRelationship.ChildTableName.ToUpper

		Return String.Format(" INNER JOIN ""{0}"" ON ""{0}"".""{1}"" = ""{4}"".""{3}""", strChildTable, strChildTableField, Me.CustomTable.Name.ToUpper, strMainTableID, objRelationship.ParentTableName.ToUpper)
	End Function

#End Region

#Region "Graphable"

	Public Overrides ReadOnly Property fdRecordManager() As WelvoVia.IField
		Get
			' Fields is cast to ArrayList and each item to OLEDBField, so any other type there
			' throws InvalidCastException. The first name containing RECORD_MANAGER wins; if none
			' matches, Nothing is returned.
			For Each objField As OLEDBField In CType(Me.Fields, ArrayList)
				If objField.Name.Contains("RECORD_MANAGER") Then Return objField
			Next

			Return Nothing
		End Get
	End Property

	''' <summary>
	''' The record manager column comes first when present, followed by at most five other fields,
	''' each 100 wide, for a maximum of six columns.
	''' </summary>
	Public Overrides ReadOnly Property DefaultFields() As System.Collections.ICollection
		Get
			Dim objDefaultFields As New ArrayList
			Dim objRecordManagerField As OLEDBField = fdRecordManager

			If objRecordManagerField Is Nothing = False Then objDefaultFields.Add(New WelvoVia.ListColumn(fdRecordManager, 100))

			Dim intCount As Integer = 0
			For Each objField As OLEDBField In CType(Me.Fields, ArrayList)
				' Audit, private and manager fields are skipped by substring, but "Manager" only
				' on an exact match, so "Account Manager" stays. The record manager field was
				' already added above by column name.
				If objField.DisplayName.Contains("Create Date") = False AndAlso objField.DisplayName.Contains("Record Creator") = False AndAlso objField.DisplayName.Contains("Edit Date") = False AndAlso objField.DisplayName.Contains("Last Edited By") = False AndAlso objField.DisplayName.Contains("Record Manager") = False AndAlso objField.DisplayName = "Manager" = False AndAlso objField.DisplayName.Contains("Private") = False Then
					objDefaultFields.Add(New WelvoVia.ListColumn(objField, 100))
					intCount += 1
					' Stops once five fields beyond the record manager have been added.
					If intCount >= 5 Then Exit For
				End If
			Next

			Return objDefaultFields
		End Get
	End Property

	''' <summary>
	''' No default category or group field is offered, so graphs start without a preset field.
	''' </summary>
	Public Overrides ReadOnly Property DefaultGraphCategoryField() As WelvoVia.IField
		Get
			Return Nothing
		End Get
	End Property

	Public Overrides ReadOnly Property DefaultGraphGroupField() As WelvoVia.IField
		Get
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Component is a DataRow whose column 0 holds the record ID, either as a String or as a Guid.
	''' Any other type leaves the default value from New Guid, which is passed to the lookup
	''' unchanged. The record opens at index 0 of the fetched list.
	''' </summary>
	Public Overrides Sub DoubleClickAction(ByVal Component As Object)
		If Globals.ACTUI Is Nothing = False Then
			If Me.CustomTable Is Nothing = False Then
				Dim objWelvoViaUIHelper As New UIHelper(Globals.Designer)
				Dim objUniqueIDValue As Object = CType(Component, DataRow).Item(0)
				Dim objGuid As New Guid

				If objUniqueIDValue.GetType Is GetType(String) Then
					' A string that is not in Guid format makes the Guid constructor throw
					' FormatException.
					objGuid = New Guid(objUniqueIDValue.ToString)
				ElseIf objUniqueIDValue.GetType Is GetType(System.Guid) Then
					objGuid = CType(objUniqueIDValue, System.Guid)
				End If

				Dim objCustomSubEntities As CustomEntityList(Of CustomSubEntity) = CustomTable.Manager.GetCustomEntitiesByID(Nothing, objGuid)
				objWelvoViaUIHelper.OpenRecord(CustomTable, objCustomSubEntities, 0)
			End If
		End If
	End Sub

#End Region

#Region "Right-Click Actions"

	''' <summary>
	''' Menu order is delete, a separator, the go-to items for each allowed link (only when the ACT
	''' UI exists), a second separator, then merge, email and replace. CustomTable is read directly,
	''' so a table must be selected first.
	''' </summary>
	Default Public Overrides ReadOnly Property RightClickActions(ByVal SampleData As System.Collections.ICollection) As System.Collections.Generic.List(Of WelvoVia.RightClickAction)
		Get
			Dim actions As New List(Of RightClickAction)

			actions.Add(New RightClickAction("Delete " & Me.CustomTable.DisplayName, My.Resources.Delete, AddressOf DeleteCustomSubEntity))
			actions.Add(New RightClickAction("-", Nothing))
			If Globals.ACTUI Is Nothing = False Then
				If Me.CustomTable.AllowedLinkToContact Then actions.Add(New RightClickAction("Go to Contact", My.Resources.ACTContact, AddressOf GoToContact))
				If Me.CustomTable.AllowedLinkToCompany Then actions.Add(New RightClickAction("Go to Company", My.Resources.ACTCompany, AddressOf GoToCompany))
				If Me.CustomTable.AllowedLinkToGroup Then actions.Add(New RightClickAction("Go to Groups", My.Resources.ACTGroup, AddressOf GoToGroup))
				If Me.CustomTable.AllowedLinkToOpportunity Then actions.Add(New RightClickAction("Go to Opportunities", My.Resources.ACTOpportunity, AddressOf GoToOpportunity))
			End If
			actions.Add(New RightClickAction("-", Nothing))
			actions.Add(New RightClickAction("Merge to Word", My.Resources.WordExport, AddressOf MergeToWord))
			actions.Add(New RightClickAction("Send Email Merge", My.Resources.Mail, AddressOf SendEmail))
			actions.Add(New RightClickAction("Replace Field Values", AddressOf ReplaceFieldValues))

			Return actions
		End Get
	End Property

	''' <summary>
	''' Asks for confirmation, loads the selected records by ID and deletes each one. Nothing
	''' entries are skipped, and a failure is reported per record while the loop continues with the
	''' rest.
	''' </summary>
	Private Sub DeleteCustomSubEntity(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
		If Me.GetSelectedComponents(e.SelectedObjects).Count > 0 Then
			If MsgBox("Warning: This will delete all selected " & Me.CustomTable.DisplayName & ".  Are you sure that you want to continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
				Dim objSelectedRecordIDs As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)

				For Each objCustomSubEntity As CustomSubEntity In CustomTable.Manager.GetCustomEntitiesByID(Nothing, objSelectedRecordIDs.ToArray)
					If objCustomSubEntity Is Nothing = False Then
						Try
							CustomTable.Manager.DeleteCustomEntity(objCustomSubEntity)
						Catch ex As Exception
							ErrorController.HandleError(ex, "Could not delete item")
						End Try
					End If
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' Gathers each contact ID once across all selected records, then loads them as the current
	''' contact list. More than one opens the list view, exactly one the detail view, and none
	''' leaves the view unchanged while still replacing the current list.
	''' </summary>
	Private Sub GoToContact(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
		If Me.GetSelectedComponents(e.SelectedObjects).Count > 0 Then
			Dim objContactList As ContactList
			Dim objContacts As New ArrayList
			Dim objSelectedRecordIDs As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)

			For Each objCustomSubEntity As CustomSubEntity In CustomTable.Manager.GetCustomEntitiesByID(Nothing, objSelectedRecordIDs.ToArray)
				If objCustomSubEntity Is Nothing = False Then
					If objCustomSubEntity.GetContacts(Nothing) Is Nothing = False Then
						For Each objContact As Contact In objCustomSubEntity.GetContacts(Nothing)
							If objContacts.Contains(objContact.ID) = False Then objContacts.Add(objContact.ID)
						Next
					End If
				End If
			Next

			objContactList = Globals.ACTApp.Contacts.GetContactsByID(Nothing, objContacts.ToArray(GetType(Guid)))

			Globals.ACTUI.ApplicationState.SetCurrentContactList(objContactList, Globals.ACTApp.Lookups.LookupContacts(objContactList))

			If objContacts.Count > 1 Then
				Globals.ACTUI.UIContactManager.ShowListView()
			ElseIf objContacts.Count = 1 Then
				Globals.ACTUI.UIContactManager.ShowDetailView()
			End If
		End If
	End Sub

	''' <summary>
	''' Collects company IDs without duplicates. Zero companies changes nothing, more than one shows
	''' the list view, and exactly one opens that company's detail view.
	''' </summary>
	Private Sub GoToCompany(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
		If Me.GetSelectedComponents(e.SelectedObjects).Count > 0 Then
			Dim objCompanyList As CompanyList
			Dim objCompanies As New ArrayList
			Dim objSelectedRecordIDs As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)

			For Each objCustomSubEntity As CustomSubEntity In CustomTable.Manager.GetCustomEntitiesByID(Nothing, objSelectedRecordIDs.ToArray)
				If objCustomSubEntity Is Nothing = False Then
					If objCustomSubEntity.GetCompanies(Nothing) Is Nothing = False Then
						For Each objCompany As Company In objCustomSubEntity.GetCompanies(Nothing)
							If objCompanies.Contains(objCompany.ID) = False Then objCompanies.Add(objCompany.ID)
						Next
					End If
				End If
			Next

			objCompanyList = Globals.ACTApp.Companies.GetCompaniesByID(Nothing, objCompanies.ToArray(GetType(Guid)))

			If objCompanies.Count = 0 Then
			ElseIf objCompanies.Count > 1 Then
				Globals.ACTUI.ApplicationState.CurrentCompanyList = objCompanyList
				Globals.ACTUI.UICompanyManager.ShowListView()
			ElseIf objCompanies.Count = 1 Then
				Globals.ACTUI.UICompanyManager.ShowCompany(objCompanyList(0))
				Globals.ACTUI.UICompanyManager.ShowDetailView()
			End If
		End If
	End Sub

	''' <summary>
	''' Same pattern for groups: more than one replaces the current group list and shows the list
	''' view, while a single group is shown in the detail view.
	''' </summary>
	Private Sub GoToGroup(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
		If Me.GetSelectedComponents(e.SelectedObjects).Count > 0 Then
			Dim objGroupList As GroupList
			Dim objGroups As New ArrayList
			Dim objSelectedRecordIDs As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)

			For Each objCustomSubEntity As CustomSubEntity In CustomTable.Manager.GetCustomEntitiesByID(Nothing, objSelectedRecordIDs.ToArray)
				If objCustomSubEntity Is Nothing = False Then
					If objCustomSubEntity.GetGroups(Nothing) Is Nothing = False Then
						For Each objGroup As Group In objCustomSubEntity.GetGroups(Nothing)
							If objGroups.Contains(objGroup.ID) = False Then objGroups.Add(objGroup.ID)
						Next
					End If
				End If
			Next

			objGroupList = Globals.ACTApp.Groups.GetGroupsByID(Nothing, objGroups.ToArray(GetType(Guid)))

			If objGroups.Count > 1 Then
				Globals.ACTUI.ApplicationState.CurrentGroupList = objGroupList
				Globals.ACTUI.UIGroupManager.ShowListView()
			ElseIf objGroups.Count = 1 Then
				Globals.ACTUI.UIGroupManager.ShowGroup(objGroupList(0))
				Globals.ACTUI.UIGroupManager.ShowDetailView()
			End If
		End If
	End Sub

	''' <summary>
	''' Same pattern for opportunities, with one opportunity shown in the detail view and several
	''' shown in the list view.
	''' </summary>
	Private Sub GoToOpportunity(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
		If Me.GetSelectedComponents(e.SelectedObjects).Count > 0 Then
			Dim objOpportunityList As OpportunityList
			Dim objOpportunities As New ArrayList
			Dim objSelectedRecordIDs As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)

			For Each objCustomSubEntity As CustomSubEntity In CustomTable.Manager.GetCustomEntitiesByID(Nothing, objSelectedRecordIDs.ToArray)
				If objCustomSubEntity Is Nothing = False Then
					If objCustomSubEntity.GetOpportunities(Nothing) Is Nothing = False Then
						For Each objOpportunity As Opportunity In objCustomSubEntity.GetOpportunities(Nothing)
							If objOpportunities.Contains(objOpportunity.ID) = False Then objOpportunities.Add(objOpportunity.ID)
						Next
					End If
				End If
			Next

			objOpportunityList = Globals.ACTApp.Opportunities.GetOpportunitiesByID(Nothing, objOpportunities.ToArray(GetType(Guid)))

			If objOpportunities.Count > 1 Then
				Globals.ACTUI.ApplicationState.CurrentOpportunities = objOpportunityList
				Globals.ACTUI.UIOpportunityManager.ShowListView()
			ElseIf objOpportunities.Count = 1 Then
				Globals.ACTUI.UIOpportunityManager.ShowOpportunity(objOpportunityList(0))
				Globals.ACTUI.UIOpportunityManager.ShowDetailView()
			End If
		End If
	End Sub

	''' <summary>
	''' The fetched records are copied into an ArrayList and passed, with the table, to the
	''' designer's merge using the Word merge type.
	''' </summary>
	Private Sub MergeToWord(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
		Dim objSelectedRecordIDs As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)
		Dim objCustomSubEntities As CustomEntityList(Of CustomSubEntity) = CustomTable.Manager.GetCustomEntitiesByID(Nothing, objSelectedRecordIDs.ToArray)
		Dim objCustomSubEntitiesArray As New ArrayList

		For Each objCustomSubEntity As CustomSubEntity In objCustomSubEntities
			objCustomSubEntitiesArray.Add(objCustomSubEntity)
		Next

		Dim objMergeOptions As New WelvoVia.Designer.MergeToWord(Globals.Designer)
		objMergeOptions.MergeToWord(objCustomSubEntitiesArray, Me.CustomTable, "", WelvoVia.Designer.MergeToWord.MergeTypes.Word)
	End Sub

	''' <summary>
	''' Follows the same path as MergeToWord, differing only in the Email merge type.
	''' </summary>
	Private Sub SendEmail(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
		Dim objSelectedRecordIDs As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)
		Dim objCustomSubEntities As CustomEntityList(Of CustomSubEntity) = CustomTable.Manager.GetCustomEntitiesByID(Nothing, objSelectedRecordIDs.ToArray)
		Dim objCustomSubEntitiesArray As New ArrayList

		For Each objCustomSubEntity As CustomSubEntity In objCustomSubEntities
			objCustomSubEntitiesArray.Add(objCustomSubEntity)
		Next

		Dim objMergeOptions As New WelvoVia.Designer.MergeToWord(Globals.Designer)
		objMergeOptions.MergeToWord(objCustomSubEntitiesArray, Me.CustomTable, "", WelvoVia.Designer.MergeToWord.MergeTypes.Email)
	End Sub

	''' <summary>
	''' The dialog receives the table and the fetched records before ShowDialog, which blocks until
	''' the user closes it.
	''' </summary>
	Private Sub ReplaceFieldValues(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
		Dim objSelectedRecordIDs As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)
		Dim objCustomSubEntities As CustomEntityList(Of CustomSubEntity) = CustomTable.Manager.GetCustomEntitiesByID(Nothing, objSelectedRecordIDs.ToArray)
		Dim objReplaceFields As New WelvoVia.Designer.ReplaceField(Globals.Designer)
		objReplaceFields.CustomTable = Me.CustomTable
		objReplaceFields.Entities = objCustomSubEntities
		objReplaceFields.ShowDialog()
	End Sub

#End Region

	''' <summary>
	''' Copies only what Serialize writes. The copy is built with Activator.CreateInstance on the
	''' runtime type, so subclasses clone as themselves and need a parameterless constructor.
	''' </summary>
	Public Overrides Function Clone() As WelvoVia.IDataComponent
		'** Serialize the item
		Dim xs As XmlWriterSettings = New XmlWriterSettings
		xs.NewLineChars = vbCrLf
		xs.Indent = True
		xs.IndentChars = ControlChars.Tab

		Dim strXML As New System.Text.StringBuilder
		Dim xw As XmlWriter = XmlWriter.Create(strXML, xs)
		Serialize(xw)
		' Flushing ensures the StringBuilder holds the complete XML before it is read back.
		xw.Flush()

		'** Deserialize into a new object.
		Dim objDataComponent As IDataComponent = Activator.CreateInstance(Me.GetType)

		Dim xrs As XmlReaderSettings = New XmlReaderSettings
		Dim xr As XmlReader = XmlReader.Create(New System.IO.StringReader(strXML.ToString), xrs)
		objDataComponent.Deserialize(xr)

		Return objDataComponent
	End Function

End Class
