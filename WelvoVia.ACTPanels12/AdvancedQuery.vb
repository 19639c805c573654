Imports QF = Act.WelvoVia.QueryFramework

Namespace Global.Act.WelvoVia.AdvancedQuery

    ''' <summary>
    ''' Editor for the criteria of an advanced query: the user picks one of the engine's base queries and,
    ''' per row, table, field, an operator valid for the field, value, parentheses, NOT and AND/OR.
    ''' QueryItems gives the rows back with the chosen BaseQuery set and blank rows removed.
    ''' </summary>
    Public Class AdvancedQuery

        ''' <summary>
        ''' May be Nothing: then the base query list stays empty, AvailableTables gives no tables
        ''' and UpdateTexts leaves the plain-text preview blank.
        ''' </summary>
        Private ReadOnly _Engine As QF.QueryEngine
        ''' <summary>
        ''' Holds the same CriteriaRow controls that pnlRows shows, in the same order. AddRow and
        ''' RemoveRow always change both together, so the two never disagree.
        ''' </summary>
        Private ReadOnly _Rows As New List(Of CriteriaRow)

        Public Sub New(ByVal QueryEngine As QF.QueryEngine)

            ' This call is required by the Windows Form Designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            _Engine = QueryEngine
            If _Engine IsNot Nothing Then cboBaseQuery.Items.AddRange(_Engine.BaseQueries.ToArray())
            If cboBaseQuery.Items.Count > 0 Then cboBaseQuery.SelectedIndex = 0
            ' Going through the setter with an empty list leaves the first base query selected and
            ' adds one blank row, so the editor never opens without a row.
            QueryItems = New QF.QueryItemsList
        End Sub

        ''' <summary>The criteria: set to show a query, read to get the edited one.</summary>
        Public Property QueryItems As QF.QueryItemsList
            Get
                ' Builds a fresh list on each read, so reading never changes the rows. Because
                ' blank rows are dropped afterwards, a form holding only its single blank row
                ' yields an empty list.
                Dim list As New QF.QueryItemsList
                list.BaseQuery = SelectedBaseQuery
                For Each r As CriteriaRow In _Rows
                    list.Add(r.ToItem())
                Next
                list.RemoveEmptyQueryItems()
                Return list
            End Get
            Set(ByVal value As QF.QueryItemsList)
                If value Is Nothing Then value = New QF.QueryItemsList
                ' Base queries are matched by Name, not by reference, so a saved query selects the
                ' combo's own entry. A base query with an unknown name is added to the combo and
                ' then selected.
                If value.BaseQuery IsNot Nothing Then
                    Dim found As QF.BaseQuery = Nothing
                    For Each bq As QF.BaseQuery In cboBaseQuery.Items
                        If bq.Name = value.BaseQuery.Name Then
                            found = bq
                            Exit For
                        End If
                    Next
                    If found Is Nothing Then
                        found = value.BaseQuery
                        cboBaseQuery.Items.Add(found)
                    End If
                    cboBaseQuery.SelectedItem = found
                End If
                ' Iterates over a copy because RemoveRow takes rows out of _Rows, which cannot
                ' change while it is being enumerated.
                For Each r As CriteriaRow In _Rows.ToArray()
                    RemoveRow(r)
                Next
                For Each qi As QF.QueryItem In value
                    AddRow(qi)
                Next
                ' Keeps at least one row, for example when the given list has no items.
                If _Rows.Count = 0 Then AddRow(Nothing)
                UpdateTexts()
            End Set
        End Property

        Private ReadOnly Property SelectedBaseQuery As QF.BaseQuery
            Get
                Return TryCast(cboBaseQuery.SelectedItem, QF.BaseQuery)
            End Get
        End Property

        ''' <summary>The tables of the base query's SQL, narrowed to its QueryEntities when it names some.</summary>
        Private Function AvailableTables() As List(Of QF.QueryTable)
            Dim bq As QF.BaseQuery = SelectedBaseQuery
            ' With no selection or no engine there are no tables, and rows get an empty table
            ' list.
            If bq Is Nothing OrElse _Engine Is Nothing Then Return New List(Of QF.QueryTable)
            Dim tables As List(Of QF.QueryTable) = QF.QueryTools.GetQueryTablesFromSQL(_Engine, bq.QuerySQL)
            ' Filtering example: with QueryEntities {"contact"}, only tables whose
            ' ProviderViewName equals "CONTACT" (in any casing) are kept. When QueryEntities is
            ' Nothing or empty, every table parsed from the SQL stays.
            If bq.QueryEntities IsNot Nothing AndAlso bq.QueryEntities.Length > 0 Then
                tables = tables.FindAll(Function(t) bq.QueryEntities.Any(Function(e) String.Equals(e, t.Table.ProviderViewName, StringComparison.OrdinalIgnoreCase)))
            End If
            Return tables
        End Function

        ''' <summary>The rows are made at run time, one per criterion, in the rows panel.</summary>
        Private Sub AddRow(ByVal Item As QF.QueryItem)
            Dim r As New CriteriaRow(_Engine)
            ' The row receives the current base query's tables before any item is loaded into it.
            r.SetTables(AvailableTables())
            If Item IsNot Nothing Then r.LoadItem(Item)
            AddHandler r.Changed, AddressOf Row_Changed
            AddHandler r.RemoveClicked, AddressOf Row_RemoveClicked
            _Rows.Add(r)
            pnlRows.Controls.Add(r)
        End Sub

        Private Sub RemoveRow(ByVal r As CriteriaRow)
            _Rows.Remove(r)
            pnlRows.Controls.Remove(r)
            ' The row is removed from both the list and the panel before it is disposed, so
            ' nothing still shown or enumerated refers to a disposed control.
            r.Dispose()
        End Sub

        Private Sub Row_Changed(ByVal sender As Object, ByVal e As EventArgs)
            UpdateTexts()
        End Sub

        Private Sub Row_RemoveClicked(ByVal sender As Object, ByVal e As EventArgs)
            ' The sender is the row that raised RemoveClicked.
            RemoveRow(CType(sender, CriteriaRow))
            UpdateTexts()
        End Sub

        Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAdd.Click
            AddRow(Nothing)
        End Sub

        Private Sub cboBaseQuery_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboBaseQuery.SelectedIndexChanged
            ' A new base query changes which tables are valid, so every existing row is given the
            ' new table list.
            Dim tables As List(Of QF.QueryTable) = AvailableTables()
            For Each r As CriteriaRow In _Rows
                r.SetTables(tables)
            Next
            UpdateTexts()
        End Sub

        Private Sub UpdateTexts()
            lblDescription.Text = If(SelectedBaseQuery Is Nothing, "", SelectedBaseQuery.Description)
            ' Reading QueryItems rebuilds the list from the rows. The preview is only produced for
            ' a valid query and is otherwise left empty.
            Dim list As QF.QueryItemsList = QueryItems
            lblText.Text = If(_Engine IsNot Nothing AndAlso list.IsQueryValid, _Engine.BuildPlainTextFromQuery(list), "")
        End Sub

        Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
            Dim list As QF.QueryItemsList = QueryItems
            ' Validity is checked first, so the parenthesis message appears only for an otherwise
            ' complete query.
            If Not list.IsQueryValid Then
                MsgBox("Your query is not complete. Choose a query and give every row a value that fits its operator.", MsgBoxStyle.Exclamation, "Validation")
            ElseIf Not list.AreParenthesisBalanced Then
                MsgBox("Parenthesis are not balanced.  Make sure you have an equal number of left and right parenthesis.", MsgBoxStyle.Exclamation, "Validation")
            Else
                DialogResult = DialogResult.OK
                ' On a modal form, setting DialogResult already closes it; a non-modal form has to
                ' be closed explicitly.
                If Not Modal Then Close()
            End If
        End Sub

    End Class

End Namespace
