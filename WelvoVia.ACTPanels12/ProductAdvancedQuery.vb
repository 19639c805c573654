' Defines an advanced-query type over product/service records reached through the opportunities
' they belong to, by overriding AdvancedQueryInfo's properties. Reading PropertiesForm first runs
' LoadQueries, which replaces the shared query engine's base queries with three SQL templates;
' each joins products to opportunities and then to contacts, companies or groups. The field-list
' properties resolve display names mostly against the OPPORTUNITY table, and the Fields getter
' gives the opportunity stage field a comparer that orders by stage number. The right-click
' actions treat the selected record IDs as opportunity IDs and pass the related opportunities,
' contacts, companies or groups to the ACT UI managers.
Imports Act.WelvoVia.QueryFramework
Imports Act.WelvoVia.AdvancedQuery
Imports System.ComponentModel
Imports Act.Shared.Collections
Imports Act.Framework

Public Class ProductAdvancedQuery
    Inherits AdvancedQueryInfo

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Product Query"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Returns a list of products that are linked to opportunities using advanced querying.  Get special lists of opportunities such as opportunities with history, or opportunities without history."
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayGroup() As String
        Get
            Return "Opportunity"
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.ProductAdvancedQuery
        End Get
    End Property

    Public Overrides ReadOnly Property BaseTable() As String
        Get
            Return "PRODUCT_SERVICE"
        End Get
    End Property

    Protected Overrides ReadOnly Property BaseTableDisplayName() As String
        Get
            Return "Products"
        End Get
    End Property

    Public Overrides ReadOnly Property IsAllowed() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Clears Globals.QueryEngine.BaseQueries, which is shared state, before adding this type's
    ''' three templates. Because of the Clear, repeated reads of PropertiesForm leave exactly these
    ''' three entries rather than piling up copies, and no base queries from another query type
    ''' remain.
    ''' </summary>
    Protected Sub LoadQueries()
        Globals.QueryEngine.BaseQueries.Clear()
        Dim NewQuerySQL As String
        Dim NewQueryDescription As String

        ' The LEFT OUTER JOIN to CONTACT_OPPORTUNITY is followed by an INNER JOIN to CONTACT, so
        ' opportunities with no linked contact drop out. The result has one row per product,
        ' opportunity and contact. For example, a product on one opportunity that has two contacts
        ' yields two rows.
        NewQuerySQL = String.Format("SELECT OPPORTUNITY.OPPORTUNITYID, PRODUCT_SERVICE.*, OPPORTUNITY.*, CONTACT.* FROM PRODUCT_SERVICE INNER JOIN OPPORTUNITY_PRODUCTSERVICE ON PRODUCT_SERVICE.PRODUCTSERVICEID = OPPORTUNITY_PRODUCTSERVICE.PRODUCTSERVICEID INNER JOIN OPPORTUNITY ON OPPORTUNITY_PRODUCTSERVICE.OPPORTUNITYID = OPPORTUNITY.OPPORTUNITYID LEFT OUTER JOIN CONTACT_OPPORTUNITY ON OPPORTUNITY.OPPORTUNITYID = CONTACT_OPPORTUNITY.OPPORTUNITYID INNER JOIN CONTACT ON CONTACT.CONTACTID = CONTACT_OPPORTUNITY.CONTACTID", Me.BaseTable)
        ' With BaseTableDisplayName being "Products", {0} expands to text such as "Returns a list
        ' of Products."
        NewQueryDescription = String.Format("Returns a list of {0}.  The {0} will be automatically filtered to show only {0} that are linked to opportunities which have a contact associated with it that meets the criteria that you specify below.  If more than one contact is linked to an opportunity, the opportunity and product info will be listed more than once.", BaseTableDisplayName)
        ' The entry's name becomes "Products linked to Contacts". ReturnEntity is the product
        ' table, and QueryEntities names the three tables the SQL selects from.
        Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = BaseTableDisplayName & " linked to Contacts",
                                                                .Description = NewQueryDescription,
                                                                .ReturnEntity = Me.BaseTable,
                                                                .QuerySQL = NewQuerySQL,
                                                                .QueryEntities = New String() {"PRODUCT_SERVICE", "OPPORTUNITY", "CONTACT"}})

        ' Same shape as the contact template, with COMPANY_OPPORTUNITY and COMPANY in place of the
        ' contact tables. It likewise repeats rows for each linked company.
        NewQuerySQL = String.Format("SELECT OPPORTUNITY.OPPORTUNITYID, PRODUCT_SERVICE.*, OPPORTUNITY.*, COMPANY.* FROM PRODUCT_SERVICE INNER JOIN OPPORTUNITY_PRODUCTSERVICE ON PRODUCT_SERVICE.PRODUCTSERVICEID = OPPORTUNITY_PRODUCTSERVICE.PRODUCTSERVICEID INNER JOIN OPPORTUNITY ON OPPORTUNITY_PRODUCTSERVICE.OPPORTUNITYID = OPPORTUNITY.OPPORTUNITYID LEFT OUTER JOIN COMPANY_OPPORTUNITY ON OPPORTUNITY.OPPORTUNITYID = COMPANY_OPPORTUNITY.OPPORTUNITYID INNER JOIN COMPANY ON COMPANY.COMPANYID = COMPANY_OPPORTUNITY.COMPANYID", Me.BaseTable)
        NewQueryDescription = String.Format("Returns a list of {0}.  The {0} will be automatically filtered to show only {0} that are linked to opportunities which have a company associated with it that meets the criteria that you specify below.  If more than one company is linked to an opportunity, the opportunity and product info will be listed more than once.", BaseTableDisplayName)
        Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = BaseTableDisplayName & " linked to Companies",
                                                                .Description = NewQueryDescription,
                                                                .ReturnEntity = Me.BaseTable,
                                                                .QuerySQL = NewQuerySQL,
                                                                .QueryEntities = New String() {"PRODUCT_SERVICE", "OPPORTUNITY", "COMPANY"}})

        ' GROUP is an SQL reserved word, so the table name is double-quoted (doubled quotes inside
        ' the VB literal) everywhere it appears as a table.
        NewQuerySQL = String.Format("SELECT OPPORTUNITY.OPPORTUNITYID, PRODUCT_SERVICE.*, OPPORTUNITY.*, ""GROUP"".* FROM PRODUCT_SERVICE INNER JOIN OPPORTUNITY_PRODUCTSERVICE ON PRODUCT_SERVICE.PRODUCTSERVICEID = OPPORTUNITY_PRODUCTSERVICE.PRODUCTSERVICEID INNER JOIN OPPORTUNITY ON OPPORTUNITY_PRODUCTSERVICE.OPPORTUNITYID = OPPORTUNITY.OPPORTUNITYID LEFT OUTER JOIN GROUP_OPPORTUNITY ON OPPORTUNITY.OPPORTUNITYID = GROUP_OPPORTUNITY.OPPORTUNITYID INNER JOIN ""GROUP"" ON ""GROUP"".GROUPID = GROUP_OPPORTUNITY.GROUPID", Me.BaseTable)
        NewQueryDescription = String.Format("Returns a list of {0}.  The {0} will be automatically filtered to show only {0} that are linked to opportunities which have a group associated with it that meets the criteria that you specify below.  If more than one group is linked to an opportunity, the opportunity and product info will be listed more than once.", BaseTableDisplayName)
        Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = BaseTableDisplayName & " linked to Groups",
                                                                .Description = NewQueryDescription,
                                                                .ReturnEntity = Me.BaseTable,
                                                                .QuerySQL = NewQuerySQL,
                                                                .QueryEntities = New String() {"PRODUCT_SERVICE", "OPPORTUNITY", "GROUP"}})
    End Sub

    ''' <summary>
    ''' LoadQueries must run before the base form is built so that the form offers this type's base
    ''' queries rather than whatever another query type last loaded.
    ''' </summary>
    Public Overrides ReadOnly Property PropertiesForm() As System.Windows.Forms.Form
        Get
            LoadQueries()
            Return MyBase.PropertiesForm
        End Get
    End Property


    ''' <summary>
    ''' Removes itself from the form's Closing event first, so one subscription handles only one
    ''' close. QueryItems are copied back only when the dialog closed with OK; any other result
    ''' keeps the previous items.
    ''' </summary>
    Private Sub aq_Closing(ByVal sender As Object, ByVal e As CancelEventArgs)
        RemoveHandler CType(sender, System.Windows.Forms.Form).Closing, AddressOf aq_Closing
        Dim aq As Act.WelvoVia.AdvancedQuery.AdvancedQuery = CType(sender, Act.WelvoVia.AdvancedQuery.AdvancedQuery)

        If aq.DialogResult = System.Windows.Forms.DialogResult.OK Then
            Me.QueryItems = aq.QueryItems
        End If
    End Sub

    Public Overrides ReadOnly Property GraphShortFieldList() As System.Collections.ICollection
        Get
            Dim ShortFieldList As New ArrayList
            ' Field display names are resolved against the opportunity table, except Create Date and
            ' Record Manager, which the product base table holds. These are the fields offered for
            ' graphing.
            ShortFieldList.Add(Me.GetField("OPPORTUNITY", "Actual Close Date"))
            ShortFieldList.Add(Me.GetField("OPPORTUNITY", "Competitor"))
            ShortFieldList.Add(Me.GetField(Me.BaseTable, "Create Date"))
            ShortFieldList.Add(Me.GetField("OPPORTUNITY", "Estimated Close Date"))
            ShortFieldList.Add(Me.GetField(Me.BaseTable, "Record Manager"))
            ShortFieldList.Add(Me.GetField("OPPORTUNITY", "Process"))
            ShortFieldList.Add(Me.GetField("OPPORTUNITY", "Stage"))
            ShortFieldList.Add(Me.GetField("OPPORTUNITY", "Status"))
            Return ShortFieldList
        End Get
    End Property

    ''' <summary>
    ''' Seven default list columns, each 100 wide. Each one is looked up by display name through
    ''' GetField against the opportunity, contact or product table.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultFields() As System.Collections.ICollection
        Get
            Dim sf As New ArrayList
            sf.Add(New ListColumn(Me.GetField("OPPORTUNITY", "Estimated Close Date"), 100))
            sf.Add(New ListColumn(Me.GetField("CONTACT", "Company"), 100))
            sf.Add(New ListColumn(Me.GetField("CONTACT", "Contact"), 100))
            sf.Add(New ListColumn(Me.GetField("OPPORTUNITY", "Stage"), 100))
            sf.Add(New ListColumn(Me.GetField("OPPORTUNITY", "Total"), 100))
            sf.Add(New ListColumn(Me.GetField("CONTACT", "ID/Status"), 100))
            sf.Add(New ListColumn(Me.GetField(Me.BaseTable, "Record Manager"), 100))
            Return sf
        End Get
    End Property
    ''' <summary>
    ''' By default, graphs are categorised by the product record's Record Manager.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultGraphCategoryField() As WelvoVia.IField
        Get
            Return Me.GetField(Me.BaseTable, "Record Manager")
        End Get
    End Property
    ''' <summary>
    ''' Returning Nothing supplies no default group field for graphs.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultGraphGroupField() As WelvoVia.IField
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Every item in the base collection is cast to OLEDBField, so any other field type would throw
    ''' here. The stage field is named table, double underscore, field. The comparer is attached
    ''' again on each read of this property.
    ''' </summary>
    Public Overrides ReadOnly Property Fields() As System.Collections.ICollection
        Get
            Dim flds As ICollection = MyBase.Fields
            Dim fld As OLEDBField
            For Each fld In flds
                Select Case fld.Name
                    Case "OPPORTUNITY__STAGE"
                        ' Without this comparer the stage column would sort by the stage name
                        ' text. With it, the column follows the numeric stage order defined in the
                        ' sales processes.
                        fld.SetCompareDelegate(AddressOf sStageSort)
                End Select
            Next
            Return flds
        End Get
    End Property
    ''' <summary>
    ''' Looks up both values by stage name, ignoring case, across every process's stages, and
    ''' compares their stage Number values. A name that matches no stage keeps -1, so it sorts
    ''' before every known stage, and two unknown names compare as equal. Example: "Qualify" with
    ''' number 2 against "Close" with number 5 returns -1.
    ''' </summary>
    Private Shared Function sStageSort(Component As IDataComponent, Field As IField, First As Object, Second As Object) As Integer
        Dim FirstStageNum As Integer = -1
        Dim SecondStageNum As Integer = -1

        Try
            ' Both loops stop as soon as both names are found. A name that occurs in several
            ' processes therefore takes the number from the first process searched that holds it,
            ' unless both names were already matched.
            For Each p As Act.Framework.Opportunities.Process In Globals.ACTApp.StageManager.Processes
                For Each st As Act.Framework.Opportunities.Stage In p.Stages
                    If st.Name.ToUpper = First.ToString().ToUpper Then
                        FirstStageNum = st.Number
                    End If
                    If st.Name.ToUpper = Second.ToString().ToUpper Then
                        SecondStageNum = st.Number
                    End If
                    If FirstStageNum <> -1 AndAlso SecondStageNum <> -1 Then Exit For
                Next
                If FirstStageNum <> -1 AndAlso SecondStageNum <> -1 Then Exit For
            Next
        Catch
            ' Any exception during the lookup, such as First or Second being Nothing when ToString
            ' is called, makes the pair compare as equal.
            Return 0
        End Try
        If FirstStageNum > SecondStageNum Then
            Return 1
        ElseIf SecondStageNum > FirstStageNum Then
            Return -1
        ElseIf FirstStageNum = SecondStageNum Then
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Double-clicking a row does nothing for this query type.
    ''' </summary>
    Public Overrides Sub DoubleClickAction(ByVal Component As Object)
    End Sub

    ''' <summary>
    ''' The actions are added only when Globals.ACTUI exists, since every handler drives the UI.
    ''' Otherwise the menu list is empty.
    ''' </summary>
    Public Overrides ReadOnly Property RightClickActions(ByVal SampleData As System.Collections.ICollection) As System.Collections.Generic.List(Of WelvoVia.RightClickAction)
        Get
            Dim miActions As New List(Of RightClickAction)
            If Not Globals.ACTUI Is Nothing Then
                miActions.Add(New RightClickAction("Go To Opportunity", My.Resources.ACTOpportunity, AddressOf GoToOpportunity))
                miActions.Add(New RightClickAction("-", Nothing))
                miActions.Add(New RightClickAction("Go To Contact", My.Resources.ACTContact, AddressOf GoToContact))
                miActions.Add(New RightClickAction("Go To Company", My.Resources.ACTCompany, AddressOf GoToCompany))
                miActions.Add(New RightClickAction("Go To Group", My.Resources.ACTGroup, AddressOf GoToGroup))
            End If
            Return miActions
        End Get
    End Property

    ''' <summary>
    ''' One opportunity can appear on several rows because of the joins, so its IDs are
    ''' de-duplicated before they become the current opportunity list. More than one opportunity
    ''' opens the list view and exactly one opens the detail view. With none, the current list is
    ''' still set but the view is not changed.
    ''' </summary>
    Private Sub GoToOpportunity(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        Dim oppList As New ArrayList
        Dim RecordIDs As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)

        ' The first fetch keeps only IDs that resolve to opportunities. The second fetch, on the
        ' next line, builds the list from that de-duplicated set.
        For Each opp As Act.Framework.Opportunities.Opportunity In Globals.ACTApp.Opportunities.GetOpportunitiesByID(Nothing, RecordIDs.ToArray)
            If Not oppList.Contains(opp.ID) Then oppList.Add(opp.ID)
        Next
        Globals.ACTUI.ApplicationState.SetCurrentOpportunityList(Globals.ACTApp.Opportunities.GetOpportunitiesByID(Nothing, CType(oppList.ToArray(GetType(Guid)), Guid())), Nothing)

        If oppList.Count > 1 Then
            Globals.ACTUI.UIOpportunityManager.ShowListView()
        ElseIf oppList.Count = 1 Then
            Globals.ACTUI.UIOpportunityManager.ShowDetailView()
        End If
    End Sub
    ''' <summary>
    ''' Collects the contacts of every selected opportunity, de-duplicated by ID. It sets them,
    ''' together with a contact lookup, as the current contact list, then opens the list or detail
    ''' view by count. Any exception is swallowed, so a failure shows no message.
    ''' </summary>
    Private Sub GoToContact(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        Try
            Dim contList As New ArrayList
            Dim conts As Act.Framework.Contacts.ContactList
            Dim RecordIDs As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)

            For Each opp As Act.Framework.Opportunities.Opportunity In Globals.ACTApp.Opportunities.GetOpportunitiesByID(Nothing, RecordIDs.ToArray)
                For Each cont As Act.Framework.Contacts.Contact In opp.GetContacts(Nothing)
                    If Not contList.Contains(cont.ID) Then contList.Add(cont.ID)
                Next
            Next
            conts = Globals.ACTApp.Contacts.GetContactsByID(Nothing, CType(contList.ToArray(GetType(Guid)), Guid()))
            Globals.ACTUI.ApplicationState.SetCurrentContactList(conts, Globals.ACTApp.Lookups.LookupContacts(conts))
            If contList.Count > 1 Then
                Globals.ACTUI.UIContactManager.ShowListView()
            ElseIf contList.Count = 1 Then
                Globals.ACTUI.UIContactManager.ShowDetailView()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Collects the distinct companies of the selected opportunities and makes them the current
    ''' company list. It then shows the first company and opens the list view, or the detail view
    ''' when there is only one. The companies are fetched again in each branch before indexing (0).
    ''' Exceptions are swallowed silently.
    ''' </summary>
    Private Sub GoToCompany(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        Try
            Dim companyList As New ArrayList
            Dim RecordIDs As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)

            For Each opp As Act.Framework.Opportunities.Opportunity In Globals.ACTApp.Opportunities.GetOpportunitiesByID(Nothing, RecordIDs.ToArray)
                For Each comp As Act.Framework.Companies.Company In opp.GetCompanies(Nothing)
                    If Not companyList.Contains(comp.ID) Then companyList.Add(comp.ID)
                Next
            Next
            Globals.ACTUI.ApplicationState.CurrentCompanyList = Globals.ACTApp.Companies.GetCompaniesByID(Nothing, CType(companyList.ToArray(GetType(Guid)), Guid()))
            If companyList.Count > 1 Then
                Globals.ACTUI.UICompanyManager.ShowCompany(Globals.ACTApp.Companies.GetCompaniesByID(Nothing, CType(companyList.ToArray(GetType(Guid)), Guid()))(0))
                Globals.ACTUI.UICompanyManager.ShowListView()
            ElseIf companyList.Count = 1 Then
                Globals.ACTUI.UICompanyManager.ShowCompany(Globals.ACTApp.Companies.GetCompaniesByID(Nothing, CType(companyList.ToArray(GetType(Guid)), Guid()))(0))
                Globals.ACTUI.UICompanyManager.ShowDetailView()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Shows the first distinct group linked to the selected opportunities and then always opens
    ''' the list view. Unlike the other actions, it sets no current list. Indexing (0) needs at
    ''' least one group, and any exception, including one from an empty result, is swallowed, so
    ''' nothing visible happens.
    ''' </summary>
    Private Sub GoToGroup(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        Try
            Dim groupList As New ArrayList
            Dim RecordIDs As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)

            For Each opp As Act.Framework.Opportunities.Opportunity In Globals.ACTApp.Opportunities.GetOpportunitiesByID(Nothing, RecordIDs.ToArray)
                For Each grp As Act.Framework.Groups.Group In opp.GetGroups(Nothing)
                    If Not groupList.Contains(grp.ID) Then groupList.Add(grp.ID)
                Next
            Next
            Globals.ACTUI.UIGroupManager.ShowGroup(Globals.ACTApp.Groups.GetGroupsByID(Nothing, CType(groupList.ToArray(GetType(Guid)), Guid()))(0))
            Globals.ACTUI.UIGroupManager.ShowListView()
        Catch ex As Exception

        End Try
    End Sub

End Class
