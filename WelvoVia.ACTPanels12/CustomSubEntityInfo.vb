' Exposes one custom sub-entity table as a configurable list panel: the component is bound to a
' table by setting SubEntityName, which looks up the descriptor and manager that the field lists,
' filters, queries and right-click actions all use afterwards. Components builds the row set from
' the date-range and record-manager criteria in FilterCriteria, then optionally narrows it in
' memory with the single Field/Operator/Value filter. InnerSerialize and InnerDeserialize save and
' restore the table name, the date flag, the date field and that filter. Right-click and
' double-click handlers act on the rows carried in the selected list items' Tag values.
#Region " Namespace Imports "

Imports Act.Shared.Collections
Imports Act.Framework
Imports Act.Framework.CustomEntities
Imports Act.Framework.Groups
Imports Act.Framework.Lookups
Imports Act.Shared.Windows.Forms
Imports WelvoVia.Designer
Imports Act.Framework.MutableEntities
Imports System.Reflection

#End Region

Public Class CustomSubEntityInfo
    Inherits ACTEntityComponent

#Region " Public Properties "

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Custom Sub Entity"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Dim desc As String = _
                "Allows you to view data from custom tables." & _
                ControlChars.CrLf & _
                ControlChars.CrLf & _
                "Entities that can be shown: "

            ' Lists every custom sub-entity the application defines, not only the one this panel
            ' is bound to, so the text is the same for every instance.
            For Each sub_entitity As Act.Framework.CustomEntities.CustomEntityDescriptor In Globals.ACTApp.CustomEntities.GetCustomSubEntities
                desc &= vbCrLf & sub_entitity.DisplayName
            Next

            ' IsDepricated is overridden below to return False, so this class never appends the
            ' retirement sentence.
            If IsDepricated Then
                desc &= vbCrLf & vbCrLf & "This module has been retired and is only available for legacy reasons."
            End If

            Return desc
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayGroup() As String
        Get
            Return "Solution"
        End Get
    End Property

    Public Overrides ReadOnly Property ShowSelectGroupButton() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.CustomSubEntity
        End Get
    End Property

    ''' <summary>
    ''' The panel is offered only when the version check passes and at least one custom sub-entity
    ''' exists to choose from.
    ''' </summary>
    Public Overrides ReadOnly Property IsAllowed() As Boolean
        Get

            If Globals.IsVersionAllowed Then
                If Not Globals.ACTApp Is Nothing AndAlso Globals.ACTApp.CustomEntities.GetCustomSubEntities.Length > 0 Then
                    Return True
                End If
            End If

            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property UsesDateFields() As Boolean
        Get
            ' Mirrors FilterByDate, so date widgets appear exactly when the date range is added to
            ' FilterCriteria.
            Return _AllowFilterByDate
        End Get
    End Property

    Public Overrides ReadOnly Property PropertiesForm() As System.Windows.Forms.Form
        Get
            ' A new preferences form is built on every read and given this component, so changes
            ' made in it apply to this instance.
            Dim panel_properties As New CustomSubEntityPreferences
            panel_properties.SetComponent(Me)

            Return panel_properties
        End Get
    End Property

    Public ReadOnly Property CustomTable() As WelvoVia.Designer.CustomTable
        Get
            ' Looked up again by SubEntityName on each read, and Nothing when the designer
            ' framework is not loaded; Fields reads it several times per call.
            If Not Globals.Designer.ActFwk Is Nothing Then
                Return Globals.Designer.CTM.CustomTables(Me.SubEntityName)
            End If
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property fdRecordManager() As WelvoVia.IField
        Get
            ' The record-manager field is found by a substring match on the field's internal name,
            ' and the first match wins; Nothing when none matches.
            For Each Field As ACTField In ACTComponentController.GetCustomSubEntityFields(Me.SubEntityManager)
                If Field.Name.Contains("MANAGERUSERNAME") Then

                    Return Field
                End If
            Next

            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property Fields() As System.Collections.ICollection
        Get
            ' Order of the list: the sub-entity's own fields, then contact fields, then company
            ' and group fields only when the entity can link to them, then the parent-table fields
            ' from designer relationships.
            Dim out As New ArrayList
            out.AddRange(ACTComponentController.GetCustomSubEntityFields(Me.SubEntityManager))
            out.AddRange(ACTComponentController.GetContactFields())

            If AllowedLinkToCompany Then
                out.AddRange(ACTComponentController.GetCompanyFields())
            End If

            If AllowedLinkToGroup Then
                out.AddRange(ACTComponentController.GetGroupFields())
            End If

            'Custom Table Relationships
            Try
                If CustomTable IsNot Nothing Then
                    'Add links

                    For Each tableRelationship As Relationship In CustomTable.Relationships
                        ' Only relationships where this table is the child are used, matched
                        ' case-insensitively by name, and each needs both a parent table and a
                        ' child field before its parent's fields are added.
                        If LCase(tableRelationship.ChildTableName) = LCase(Me.SubEntityName) AndAlso tableRelationship.ParentTable IsNot Nothing Then
                            If tableRelationship.ChildTableField IsNot Nothing Then
                                out.AddRange(ACTComponentController.GetCustomSubEntityFields(tableRelationship, tableRelationship.ParentTable))
                            End If
                        End If
                    Next
                End If
            Catch e As MissingMethodException
                ' The upgrade message is shown at most once per component instance, and the fields
                ' gathered before the exception are still returned.
                If Not mmeExceptionShown Then
                    MsgBox("Your version of WelvoVia Designer is out of date.  You must upgrade to the latest version for this to work.  http://www.designer-vendor.example/products/downloads.htm", MsgBoxStyle.Information)
                    mmeExceptionShown = True
                End If
            End Try

            Return out
        End Get
    End Property

    ''' <summary>
    ''' Set once the out-of-date designer message has been shown, so later reads of Fields stay
    ''' silent.
    ''' </summary>
    Private mmeExceptionShown As Boolean

    Public Overrides ReadOnly Property DefaultFields() As System.Collections.ICollection
        Get
            Dim out As New ArrayList

            Dim fd As ACTField = fdRecordManager

            ' The record-manager column, when found, always comes first.
            If Not fd Is Nothing Then out.Add(New ListColumn(fdRecordManager, 100))

            ' At most five of the table's own fields follow, skipping audit and privacy fields by
            ' display name. Example: with fields A, Create Date, B, C, D, E, F the columns are A,
            ' B, C, D, E, and F is not reached.
            Dim rowCt As Integer = 0
            For Each subEntityField As ACTField In ACTComponentController.GetCustomSubEntityFields(Me.SubEntityManager)
                If Not subEntityField.DisplayName.Contains("Create Date") _
                   AndAlso Not subEntityField.DisplayName.Contains("Record Creator") _
                   AndAlso Not subEntityField.DisplayName.Contains("Edit Date") _
                   AndAlso Not subEntityField.DisplayName.Contains("Last Edited By") _
                   AndAlso Not subEntityField.DisplayName.Contains("Record Manager") _
                   AndAlso Not subEntityField.DisplayName.Contains("Private") Then
                    out.Add(New ListColumn(subEntityField, 100))

                    rowCt += 1
                    If rowCt >= 5 Then Exit For
                End If
            Next
            Return out
        End Get
    End Property

    Public Overrides ReadOnly Property GraphShortFieldList() As System.Collections.ICollection
        Get
            Dim list As New ArrayList
            Return list
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultGraphCategoryField() As WelvoVia.IField
        Get
            ' Charts default to grouping by record manager; Nothing when the table has no such
            ' field.
            Return Me.fdRecordManager
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultGraphGroupField() As WelvoVia.IField
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultGraphValueField() As WelvoVia.IField
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Field, Operator and Value together form the one optional in-memory filter applied in
    ''' Components; when Field is Nothing no filtering happens there.
    ''' </summary>
    Public Property Field() As ACTField
        Get
            Return _Field
        End Get
        Set(ByVal Value As ACTField)
            _Field = Value
        End Set
    End Property

    Public Property [Operator]() As String
        Get
            Return _Operator
        End Get
        Set(ByVal Value As String)
            _Operator = Value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal Value As String)
            _Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes a CustomSubEntity element holding the table name and date flag as attributes, an
    ''' optional FilterDateField child and an optional Filter child carrying the operator and value;
    ''' InnerDeserialize reads back this same shape.
    ''' </summary>
    Protected Overrides Sub InnerSerialize(ByRef xw As System.Xml.XmlWriter)
        MyBase.InnerSerialize(xw)

        xw.WriteStartElement("CustomSubEntity")
        xw.WriteAttributeString("SubEntityName", Me.SubEntityName)
        xw.WriteAttributeString("FilterByDate", CStr(Me.FilterByDate))
        ' DateField falls back to the "Create Date" field, so this writes that field too when no
        ' date field was chosen explicitly.
        If Not DateField Is Nothing Then
            xw.WriteStartElement("FilterDateField")
            DateField.Serialize(xw)
            xw.WriteEndElement()
        End If
        If Not Me.Field Is Nothing Then
            xw.WriteStartElement("Filter")
            xw.WriteAttributeString("FilterOperator", Me.Operator)
            xw.WriteAttributeString("FilterValue", Me.Value)
            Me.Field.Serialize(xw)
            xw.WriteEndElement()
        End If
        xw.WriteEndElement()
    End Sub

    Protected Overrides Sub InnerDeserialize(ByVal reader As System.Xml.XmlReader)
        MyBase.InnerDeserialize(reader)

        Dim localName As String
        ' Reads forward until the end of the CustomSubEntity element, or until the reader stands
        ' on an empty element.
        Do
            reader.Read()
            If reader.NodeType = System.Xml.XmlNodeType.Element Then
                localName = reader.LocalName
                Select Case localName
                    Case "CustomSubEntity"
                        Dim SubEntityName As String = reader("SubEntityName")
                        ' Must run before the child fields are read, because the setter resolves
                        ' the descriptor and manager that the rest of the panel depends on.
                        Me.SubEntityName = SubEntityName

                        ' The property is passed ByRef, so VB writes the result back into
                        ' FilterByDate: the parsed value, or False when the attribute is missing
                        ' or not a boolean.
                        If Boolean.TryParse(reader("FilterByDate"), FilterByDate) Then

                        End If

                        ' An empty CustomSubEntity element has no date field or filter to read.
                        If Not reader.IsEmptyElement Then
                            Do
                                reader.Read()
                                If reader.NodeType = System.Xml.XmlNodeType.Element Then

                                    Dim element As String = reader.Name

                                    Select Case element
                                        Case "FilterDateField"
                                            _DateField = ACTField.Deserialize(reader, -1, Me)
                                        Case "Filter"
                                            ' Operator and value come from the Filter element's
                                            ' attributes before the reader moves on into the
                                            ' nested field data.
                                            Me.Operator = reader("FilterOperator")
                                            Value = reader("FilterValue")

                                            _Field = ACTField.Deserialize(reader, -1, Me)
                                    End Select
                                End If
                            Loop Until reader.NodeType = System.Xml.XmlNodeType.EndElement AndAlso reader.Name = "CustomSubEntity"
                        End If
                End Select
            End If
        Loop Until reader.IsEmptyElement OrElse (reader.NodeType = System.Xml.XmlNodeType.EndElement AndAlso reader.LocalName = "CustomSubEntity")
    End Sub

#End Region

#Region " Protected Properties "

    Protected Overrides ReadOnly Property DefaultDateFrom() As String
        Get
            Return "Today"
        End Get
    End Property

    Public Overrides ReadOnly Property DateField() As ACTField
        Get
            ' With no field chosen, the first sub-entity field whose display name is exactly
            ' "Create Date" is used; Nothing if the table has none.
            If _DateField Is Nothing Then
                For Each Field As ACTField In ACTComponentController.GetCustomSubEntityFields(Me.SubEntityManager)
                    If Field.FieldDescriptor.DisplayName = "Create Date" Then Return Field
                Next
                Return Nothing
            Else
                Return _DateField
            End If
        End Get
    End Property

#End Region

#Region " Public Variables "

    Public Property SubEntityName() As String
        Get
            Return _SubEntityName
        End Get
        Set(ByVal Value As String)
            _SubEntityName = Value

            ' Needs Globals.ACTApp to be set. The descriptor is replaced on every assignment, even
            ' with Nothing, but the manager is assigned only when the descriptor is found.
            _SubEntityDescriptor = Globals.ACTApp.CustomEntities.GetCustomEntityDescriptor(Value)

            If Not _SubEntityDescriptor Is Nothing Then
                _SubEntityManager = Globals.ACTApp.CustomEntities.GetSubEntityManager(Of CustomSubEntity)(_SubEntityDescriptor)
            Else
                Logging.WriteToLog("Panel could not be loaded because sub-entity (" & Value & ") does not exist.", Logging.DiagnosticLevel.Warning, Nothing)
            End If
        End Set
    End Property

    Public ReadOnly Property SubEntityDescriptor() As CustomEntityDescriptor
        Get
            Return _SubEntityDescriptor
        End Get
    End Property

    Public ReadOnly Property SubEntityManager() As CustomSubEntityManager(Of CustomSubEntity)
        Get
            Return _SubEntityManager
        End Get
    End Property

    Public Property XML() As String
        Get
            Return _XML
        End Get
        Set(ByVal Value As String)
            _XML = Value
        End Set
    End Property

    Public Property Criteria() As Criteria()
        Get
            Return _Criteria
        End Get
        Set(ByVal Value() As Criteria)
            _Criteria = Value
        End Set
    End Property

    ''' <summary>
    ''' Backed by the same flag UsesDateFields reports.
    ''' </summary>
    Public Property FilterByDate() As Boolean
        Get
            Return _AllowFilterByDate
        End Get
        Set(ByVal Value As Boolean)
            _AllowFilterByDate = Value
        End Set
    End Property

    Public Overrides ReadOnly Property FilterCriteria() As Act.Framework.IFilterCriteria()
        Get
            ' A fresh list is built on every read, so the array reflects the current date range
            ' and user names.
            _FilterCriteria = New ArrayList

            If FilterByDate Then
                If Me.DateField IsNot Nothing Then
                    ' Date.Parse throws when DateFrom or DateTo cannot be parsed; both ends of the
                    ' range are inclusive.
                    Dim DateBegin As Date = Date.Parse(DateFrom)
                    Dim DateEnd As Date = Date.Parse(DateTo)

                    Dim criteriaFrom As New Act.Framework.ComparisonFilterCriteria(DateField.FieldDescriptor, Act.Framework.ComparisonFilterCriteria.Operation.GreaterThanOrEquals, DateBegin)
                    Dim criteriaTo As New Act.Framework.ComparisonFilterCriteria(DateField.FieldDescriptor, Act.Framework.ComparisonFilterCriteria.Operation.LessThanOrEquals, DateEnd)

                    _FilterCriteria.Add(criteriaFrom)
                    _FilterCriteria.Add(criteriaTo)
                End If
            End If

            '' restrict by user
            Dim userCriteria As New Act.Framework.InFilterCriteria(SubEntityManager.GetRecordManagerFieldDescriptor, UserNames)
            ' The record-manager restriction is added on every read, date filter or not, so rows
            ' are limited to records managed by UserNames.
            _FilterCriteria.Add(userCriteria)

            Return _FilterCriteria.ToArray(GetType(Act.Framework.IFilterCriteria))
        End Get
    End Property

    Public Overrides Property Components() As System.Collections.ICollection
        Get
            ' A collection already held by the base is returned as is; the query below runs only
            ' when none is held.
            If Not MyBase.Components Is Nothing Then
                Return MyBase.Components
            End If

            onRetrieveDataBegin(Me, New EventArgs)

            Dim list As CustomEntityList(Of CustomSubEntity) = Nothing
            Dim filteredSubEntities As New ArrayList

            ' The query and the in-memory filter run only when no Group is set.
            If Group Is Nothing Then
                Try
                    list = SubEntityManager.GetCustomEntities(Nothing, FilterCriteria)

                    ' Rows whose field value is Nothing are never kept, and an operator other than
                    ' the four cases, or a field-type code with no case, keeps no rows.
                    If Not Me.Field Is Nothing Then
                        For Each sub_entity As CustomSubEntity In list
                            Dim val As Object = Me.Field.FieldDescriptor.GetValue(sub_entity)

                            If Not val Is Nothing Then
                                Select Case Me.Operator
                                    Case "Contains"
                                        ' Case-insensitive substring test.
                                        If LCase(val.ToString).Contains(LCase(Value)) Then
                                            filteredSubEntities.Add(sub_entity)
                                        End If
                                    Case "=" 'equals
                                        Select Case CInt(Me.Field.FieldDescriptor.ACTFieldType)
                                            Case 1, 2, 3, 4, 5, 6, 16
                                                If LCase(val.ToString) = LCase(Value) Then
                                                    filteredSubEntities.Add(sub_entity)
                                                End If
                                            Case 10
                                                Dim ValueDateTime As DateTime
                                                If DateTime.TryParse(Value, ValueDateTime) Then
                                                    ' Only the short date strings are compared, so the
                                                    ' time of day is ignored.
                                                    If CDate(val).ToShortDateString = ValueDateTime.ToShortDateString Then
                                                        filteredSubEntities.Add(sub_entity)
                                                    End If
                                                End If
                                            Case 7, 9, 12
                                                ' These field-type codes compare the exact string
                                                ' with no case folding.
                                                If val.ToString = Value Then
                                                    filteredSubEntities.Add(sub_entity)
                                                End If
                                            Case 13
                                                Dim ValueDateTime As DateTime
                                                If DateTime.TryParse(Value, ValueDateTime) Then
                                                    'Need to compare month and date without year
                                                    ValueDateTime = ValueDateTime.AddYears(CDate(val).Year - ValueDateTime.Year)

                                                    If ValueDateTime.ToShortDateString = CDate(val).ToShortDateString Then
                                                        filteredSubEntities.Add(sub_entity)
                                                    End If
                                                End If
                                            Case 0
                                                If LCase(val.ToString) = LCase(Value) Then
                                                    filteredSubEntities.Add(sub_entity)
                                                End If

                                        End Select
                                    Case "<" 'less than
                                        Select Case CInt(Me.Field.FieldDescriptor.ACTFieldType)
                                            Case 10
                                                Dim ValueDateTime As DateTime
                                                If DateTime.TryParse(Value, ValueDateTime) Then
                                                    If CDate(val) < ValueDateTime Then
                                                        filteredSubEntities.Add(sub_entity)
                                                    End If
                                                End If
                                            Case 7, 9, 12
                                                ' Compared with VB's late-bound Object operators
                                                ' against the typed text.
                                                If val < Value Then
                                                    filteredSubEntities.Add(sub_entity)
                                                End If
                                            Case 13
                                                Dim ValueDateTime As DateTime
                                                If DateTime.TryParse(Value, ValueDateTime) Then
                                                    ValueDateTime = ValueDateTime.AddYears(CDate(val).Year - ValueDateTime.Year)

                                                    'If val is earlier than ValueDateTime
                                                    If DateTime.Compare(ValueDateTime, CDate(val)) > 0 Then
                                                        filteredSubEntities.Add(sub_entity)
                                                    End If
                                                End If
                                        End Select
                                    Case ">" 'greator than
                                        Select Case CInt(Me.Field.FieldDescriptor.ACTFieldType)
                                            Case 10
                                                Dim ValueDateTime As DateTime
                                                If DateTime.TryParse(Value, ValueDateTime) Then
                                                    If DateTime.Compare(CDate(val), ValueDateTime) > 0 Then
                                                        filteredSubEntities.Add(sub_entity)
                                                    End If
                                                End If
                                            Case 7, 9, 12
                                                If val > Value Then
                                                    filteredSubEntities.Add(sub_entity)
                                                End If
                                            Case 13
                                                Dim ValueDateTime As DateTime
                                                If DateTime.TryParse(Value, ValueDateTime) Then
                                                    ValueDateTime = ValueDateTime.AddYears(CDate(val).Year - ValueDateTime.Year)

                                                    'If val is after ValueDateTime
                                                    If DateTime.Compare(ValueDateTime, CDate(val)) < 0 Then
                                                        filteredSubEntities.Add(sub_entity)
                                                    End If
                                                End If
                                        End Select
                                End Select
                            End If
                        Next
                    Else
                    End If
                Catch ex As SqlClient.SqlException
                    Globals.ShowTimeoutError(ex, "CustomSubEntityInfo - No Group")
                Catch ex As Exception
                    ' Unknown errors, and any error raised while a retry is already running, are
                    ' logged and the row set stays empty.
                    If Not IsKnownError(ex) OrElse _RetryingComponents Then
                        Logging.WriteToLog("", Logging.DiagnosticLevel.Error, ex)
                    Else
                        Threading.Thread.Sleep(1000)
                        ' A known error pauses one second and then reads this property again,
                        ' which reruns the whole query. A failure during that retry is logged
                        ' instead of retried again.
                        _RetryingComponents = True
                        Try
                            ' The retried call raises its own begin and complete events and
                            ' returns straight away, so this call's onRetrieveDataComplete is
                            ' skipped.
                            Return Components
                        Finally
                            _RetryingComponents = False
                        End Try
                    End If
                End Try
            End If

            onRetrieveDataComplete(Me, New EventArgs)

            If Me.Field Is Nothing Then
                ' Unfiltered queries return the framework list itself; filtered ones return the
                ' ArrayList of kept rows.
                Return list
            Else
                Return filteredSubEntities
            End If
        End Get
        Set(ByVal Value As System.Collections.ICollection)
            MyBase.Components = Value
        End Set
    End Property

    Private Function IsKnownError(ByVal ex As Exception) As Boolean
        ' The only message treated as known is a duplicate-key dictionary error; any other message
        ' falls through and returns the default False.
        If ex.Message.Contains("Item has already been added. Key in dictionary:") Then
            Return True
        Else

        End If
    End Function

    Public Overrides Sub DoubleClickAction(ByVal Component As Object)
        If Not Globals.ACTUI Is Nothing Then
            ' Opens the first designer screen of the bound table. Nothing happens without the UI,
            ' without a designer table, or when the table has no screens.
            Dim designerTable As CustomTable = Globals.Designer.CTM.CustomTables(Me.SubEntityName)
            If designerTable IsNot Nothing Then
                'Look for default form
                Dim form As SubEntityForm = Nothing
                If designerTable IsNot Nothing AndAlso designerTable.Screens.Count > 0 Then
                    form = designerTable.Screens(0).EntityForm
                End If

                If form IsNot Nothing Then
                    ' The clicked row is fetched again by ID, and the form is handed that fresh
                    ' copy rather than the list row.
                    Dim list As CustomEntityList(Of CustomSubEntity) = SubEntityManager.GetCustomEntitiesByID(Nothing, New Guid() {CType(Component, CustomSubEntity).ID})
                    form.SubEntityList = list

                    For Each entity As CustomSubEntity In list
                        ' Matched by comparing ID strings; the form is shown only when the fetched
                        ' list held the clicked ID.
                        If CType(Component, CustomSubEntity).ID.ToString = entity.ID.ToString Then
                            form.SubEntity = entity
                        End If
                    Next

                    If Not form.SubEntity Is Nothing Then
                        form.Show()
                    End If
                End If
            End If
        End If
    End Sub

    Public Overloads Overrides ReadOnly Property RightClickActions(ByVal SampleData As System.Collections.ICollection) As System.Collections.Generic.List(Of RightClickAction)
        Get
            Dim list As New List(Of RightClickAction)

            ' Delete is offered when the sub-entity exists. The navigation actions need the UI to
            ' be present and the matching parent-entity flag.
            If Not Me.SubEntityDescriptor Is Nothing Then list.Add(New RightClickAction("Delete " & Me.SubEntityDescriptor.DisplayName, AddressOf DeleteCustomSubEntity))

            If Not Globals.ACTUI Is Nothing Then
                If AllowedLinkToContact Then
                    list.Add(New RightClickAction("Go to Contact", AddressOf GoToContact))
                End If

                If AllowedLinkToCompany Then
                    list.Add(New RightClickAction("Go to Company", AddressOf GoToCompany))
                End If

                If AllowedLinkToGroup Then
                    list.Add(New RightClickAction("Go to Groups", AddressOf GoToGroup))
                End If
            End If

            Return list
        End Get
    End Property

    Public ReadOnly Property AllowedLinkToContact() As Boolean
        Get
            ' ParentEntity is a set of flags. Example: a value of Contacts Or Companies makes this
            ' and AllowedLinkToCompany True and AllowedLinkToGroup False; with no descriptor the
            ' getter returns the default False.
            If Not Me.SubEntityDescriptor Is Nothing AndAlso (Me.SubEntityDescriptor.ParentEntity And CustomEntities.ParentEntity.Contacts) = CustomEntities.ParentEntity.Contacts Then
                Return True
            Else

            End If
        End Get
    End Property

    Public ReadOnly Property AllowedLinkToCompany() As Boolean
        Get
            If Not Me.SubEntityDescriptor Is Nothing AndAlso (Me.SubEntityDescriptor.ParentEntity And CustomEntities.ParentEntity.Companies) = CustomEntities.ParentEntity.Companies Then
                Return True
            Else

            End If
        End Get
    End Property

    Public ReadOnly Property AllowedLinkToGroup() As Boolean
        Get
            If Not Me.SubEntityDescriptor Is Nothing AndAlso (Me.SubEntityDescriptor.ParentEntity And CustomEntities.ParentEntity.Groups) = CustomEntities.ParentEntity.Groups Then
                Return True
            Else

            End If
        End Get
    End Property

    Private Sub UpdateFields(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
    End Sub

    Private Sub DeleteCustomSubEntity(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        ' One confirmation covers every selected row, and each delete failure is handled on its
        ' own so the remaining rows are still tried.
        If GetSelectedComponents(e.SelectedObjects).Count > 0 Then
            If MsgBox("Warning: This will delete all selected " & Me.SubEntityDescriptor.DisplayName & ".  Are you sure that you want to continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                For Each SubEntity As CustomSubEntity In GetSelectedComponents(e.SelectedObjects)
                    If Not SubEntity Is Nothing Then
                        Try
                            SubEntityManager.DeleteCustomEntity(SubEntity)
                        Catch ex As Exception
                            ErrorController.HandleError(ex, "Could not delete item")
                        End Try
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub GoToContact(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        If GetSelectedComponents(e.SelectedObjects).Count > 0 Then
            Dim selectedContactIDs As New ArrayList

            ' IDs are gathered across all selected rows without removing duplicates, so two rows
            ' linked to the same contact give a count of 2 and open the list view.
            For Each SubEntity As CustomSubEntity In GetSelectedComponents(e.SelectedObjects)
                If Not SubEntity Is Nothing Then
                    Dim listContacts As Contacts.ContactList = SubEntity.GetContacts(Nothing)

                    If Not listContacts Is Nothing Then
                        For Each contact As Contacts.Contact In SubEntity.GetContacts(Nothing)
                            selectedContactIDs.Add(contact.ID)
                        Next
                    End If
                End If
            Next

            ' Nothing happens when no selected row has a linked contact.
            If selectedContactIDs.Count = 0 Then Exit Sub

            '' get the contact list
            Dim list As Contacts.ContactList = Globals.ACTApp.Contacts.GetContactsByID(Nothing, selectedContactIDs.ToArray(GetType(Guid)))

            '' set the current list
            Globals.ACTUI.ApplicationState.SetCurrentContactList(list, Nothing)

            '' Show it
            If selectedContactIDs.Count > 1 Then
                Globals.ACTUI.UIContactManager.ShowListView()
            ElseIf selectedContactIDs.Count = 1 Then
                Globals.ACTUI.UIContactManager.ShowDetailView()
            End If
        End If
    End Sub

    Private Sub GoToCompany(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        If GetSelectedComponents(e.SelectedObjects).Count > 0 Then
            Dim selectedCompanyIDs As New ArrayList

            For Each SubEntity As CustomSubEntity In GetSelectedComponents(e.SelectedObjects)
                If Not SubEntity Is Nothing Then
                    Dim listCompanies As Companies.CompanyList = SubEntity.GetCompanies(Nothing)

                    If Not listCompanies Is Nothing Then
                        For Each company As Companies.Company In SubEntity.GetCompanies(Nothing)
                            selectedCompanyIDs.Add(company.ID)
                        Next
                    End If
                End If
            Next

            Dim list As Companies.CompanyList = Globals.ACTApp.Companies.GetCompaniesByID(Nothing, selectedCompanyIDs.ToArray(GetType(Guid)))

            If selectedCompanyIDs.Count = 0 Then
                Exit Sub
            ElseIf selectedCompanyIDs.Count > 1 Then
                ' Several companies become the current list and open in list view; a single one is
                ' shown directly in detail view.
                Globals.ACTUI.ApplicationState.CurrentCompanyList = list
                Globals.ACTUI.UICompanyManager.ShowListView()
            ElseIf selectedCompanyIDs.Count = 1 Then
                Globals.ACTUI.UICompanyManager.ShowCompany(list(0))
                Globals.ACTUI.UICompanyManager.ShowDetailView()
            End If
        End If
    End Sub

    Private Sub GoToGroup(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        If GetSelectedComponents(e.SelectedObjects).Count > 0 Then
            Dim selectedGroupIDs As New ArrayList

            For Each SubEntity As CustomSubEntity In GetSelectedComponents(e.SelectedObjects)
                If Not SubEntity Is Nothing Then
                    Dim listGroups As Groups.GroupList = SubEntity.GetGroups(Nothing)

                    If Not listGroups Is Nothing Then
                        For Each linkedGroup As Groups.Group In SubEntity.GetGroups(Nothing)
                            selectedGroupIDs.Add(linkedGroup.ID)
                        Next
                    End If
                End If
            Next

            Dim list As Groups.GroupList = Globals.ACTApp.Groups.GetGroupsByID(Nothing, selectedGroupIDs.ToArray(GetType(Guid)))

            ' The same count rule as for contacts: more than one collected ID opens list view,
            ' exactly one opens that group's detail view, and none does nothing.
            If selectedGroupIDs.Count > 1 Then
                Globals.ACTUI.ApplicationState.CurrentGroupList = list
                Globals.ACTUI.UIGroupManager.ShowListView()
            ElseIf selectedGroupIDs.Count = 1 Then
                Globals.ACTUI.UIGroupManager.ShowGroup(list(0))
                Globals.ACTUI.UIGroupManager.ShowDetailView()
            End If
        End If
    End Sub

    Protected Overridable Function GetSelectedComponents(ByVal SelectedObjects As System.Collections.ICollection) As ArrayList
        Dim list As New ArrayList

        ' Every selected object must be a ListViewItem; items with no Tag are skipped, and each
        ' Tag is expected to hold a CustomSubEntity for the handlers above.
        For Each item As Windows.Forms.ListViewItem In SelectedObjects
            If Not item.Tag Is Nothing Then
                list.Add(item.Tag)
            End If
        Next

        Return list
    End Function

    Public Overrides ReadOnly Property KPIs() As System.Collections.Generic.List(Of KPI)
        Get
            Dim list As New List(Of KPI)
            Return list
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Always False, so the panel is offered as a current module.
    ''' </summary>
    Public Overrides ReadOnly Property IsDepricated As Boolean
        Get
            Return False
        End Get
    End Property

#Region " Private Variables "

    Private _SubEntityName As String
    Private _SubEntityDescriptor As CustomEntityDescriptor
    ''' <summary>
    ''' Set only by the SubEntityName setter; Fields, FilterCriteria, Components and the actions all
    ''' query through it.
    ''' </summary>
    Private _SubEntityManager As CustomSubEntityManager(Of CustomSubEntity)
    Private _CustomTable As WelvoVia.Designer.CustomTable

    Private _Field As ACTField

    Private _Operator As String
    Private _Value As String

    Private _Criteria() As Criteria
    Private _XML As String = ""
    Private _AllowFilterByDate As Boolean
    ''' <summary>
    ''' True only while Components is retrying after a known error, which keeps the retry from
    ''' repeating more than once.
    ''' </summary>
    Private _RetryingComponents As Boolean

#End Region

End Class
