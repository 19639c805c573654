Imports System.Drawing
Imports System.Windows.Forms
Imports QF = Act.WelvoVia.QueryFramework

Namespace Global.Act.WelvoVia.AdvancedQuery

    ''' <summary>
    ''' Editor for the criteria of an advanced query: the user picks one of the engine's base queries and,
    ''' per row, table, field, an operator valid for the field, value, parentheses, NOT and AND/OR.
    ''' QueryItems gives the rows back with the chosen BaseQuery set and blank rows removed.
    ''' </summary>
    Public Class AdvancedQuery
        Inherits Form

        Private ReadOnly _Engine As QF.QueryEngine
        Private ReadOnly _Rows As New List(Of CriteriaRow)
        Private ReadOnly cboBaseQuery As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(80, 8), .Width = 770, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Private ReadOnly lblDescription As New Label With {.Location = New Point(8, 36), .Size = New Size(842, 40), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Private ReadOnly pnlRows As New FlowLayoutPanel With {.Location = New Point(8, 98), .Size = New Size(844, 250), .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True, .BorderStyle = BorderStyle.FixedSingle, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Private ReadOnly lblText As New Label With {.Location = New Point(8, 354), .Size = New Size(842, 44), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Private ReadOnly btnAdd As New Button With {.Text = "Add Row", .Location = New Point(8, 404), .Width = 90, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        Private ReadOnly btnOK As New Button With {.Text = "OK", .Location = New Point(688, 404), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        Private ReadOnly btnCancel As New Button With {.Text = "Cancel", .Location = New Point(772, 404), .DialogResult = DialogResult.Cancel, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}

        Public Sub New(ByVal QueryEngine As QF.QueryEngine)
            _Engine = QueryEngine
            Text = "Advanced Query"
            ClientSize = New Size(860, 436)
            StartPosition = FormStartPosition.CenterParent
            Controls.Add(New Label With {.Text = "Query:", .Location = New Point(8, 11), .AutoSize = True})
            Controls.AddRange(New Control() {cboBaseQuery, lblDescription, pnlRows, lblText, btnAdd, btnOK, btnCancel})
            Dim headers As String() = {"(", "Not", "Table", "Field", "Operator", "Value", ")", "And/Or"}
            For i As Integer = 0 To headers.Length - 1
                Controls.Add(New Label With {.Text = headers(i), .Location = New Point(CriteriaRow.Widths.Take(i).Sum() + i * 4 + 10, 80), .AutoSize = True})
            Next
            AcceptButton = btnOK
            CancelButton = btnCancel
            cboBaseQuery.DisplayMember = "Name"
            If _Engine IsNot Nothing Then cboBaseQuery.Items.AddRange(_Engine.BaseQueries.ToArray())
            If cboBaseQuery.Items.Count > 0 Then cboBaseQuery.SelectedIndex = 0
            AddHandler cboBaseQuery.SelectedIndexChanged, AddressOf BaseQueryChanged
            AddHandler btnAdd.Click, Sub() AddRow(Nothing)
            AddHandler btnOK.Click, AddressOf OKClick
            QueryItems = New QF.QueryItemsList
        End Sub

        ''' <summary>The criteria: set to show a query, read to get the edited one.</summary>
        Public Property QueryItems As QF.QueryItemsList
            Get
                Dim list As New QF.QueryItemsList With {.BaseQuery = SelectedBaseQuery}
                For Each r As CriteriaRow In _Rows
                    list.Add(r.ToItem())
                Next
                list.RemoveEmptyQueryItems()
                Return list
            End Get
            Set(ByVal value As QF.QueryItemsList)
                If value Is Nothing Then value = New QF.QueryItemsList
                If value.BaseQuery IsNot Nothing Then
                    Dim found As QF.BaseQuery = Nothing
                    For Each bq As QF.BaseQuery In cboBaseQuery.Items
                        If bq.Name = value.BaseQuery.Name Then found = bq : Exit For
                    Next
                    If found Is Nothing Then found = value.BaseQuery : cboBaseQuery.Items.Add(found)
                    cboBaseQuery.SelectedItem = found
                End If
                For Each r As CriteriaRow In _Rows.ToArray()
                    RemoveRow(r)
                Next
                For Each qi As QF.QueryItem In value
                    AddRow(qi)
                Next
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
            If bq Is Nothing OrElse _Engine Is Nothing Then Return New List(Of QF.QueryTable)
            Dim tables As List(Of QF.QueryTable) = QF.QueryTools.GetQueryTablesFromSQL(_Engine, bq.QuerySQL)
            If bq.QueryEntities IsNot Nothing AndAlso bq.QueryEntities.Length > 0 Then
                tables = tables.FindAll(Function(t) bq.QueryEntities.Any(Function(e) String.Equals(e, t.Table.ProviderViewName, StringComparison.OrdinalIgnoreCase)))
            End If
            Return tables
        End Function

        Private Sub AddRow(ByVal Item As QF.QueryItem)
            Dim r As New CriteriaRow(_Engine)
            r.SetTables(AvailableTables())
            If Item IsNot Nothing Then r.Load(Item)
            AddHandler r.Changed, Sub() UpdateTexts()
            AddHandler r.RemoveClicked, Sub()
                                            RemoveRow(r)
                                            UpdateTexts()
                                        End Sub
            _Rows.Add(r)
            pnlRows.Controls.Add(r)
        End Sub

        Private Sub RemoveRow(ByVal r As CriteriaRow)
            _Rows.Remove(r)
            pnlRows.Controls.Remove(r)
            r.Dispose()
        End Sub

        Private Sub BaseQueryChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim tables As List(Of QF.QueryTable) = AvailableTables()
            For Each r As CriteriaRow In _Rows
                r.SetTables(tables)
            Next
            UpdateTexts()
        End Sub

        Private Sub UpdateTexts()
            lblDescription.Text = If(SelectedBaseQuery Is Nothing, "", SelectedBaseQuery.Description)
            Dim list As QF.QueryItemsList = QueryItems
            lblText.Text = If(_Engine IsNot Nothing AndAlso list.IsQueryValid, _Engine.BuildPlainTextFromQuery(list), "")
        End Sub

        Private Sub OKClick(ByVal sender As Object, ByVal e As EventArgs)
            Dim list As QF.QueryItemsList = QueryItems
            If Not list.IsQueryValid Then
                MsgBox("Your query is not complete. Choose a query and give every row a value that fits its operator.", MsgBoxStyle.Exclamation, "Validation")
            ElseIf Not list.AreParenthesisBalanced Then
                MsgBox("Parenthesis are not balanced.  Make sure you have an equal number of left and right parenthesis.", MsgBoxStyle.Exclamation, "Validation")
            Else
                DialogResult = DialogResult.OK
                If Not Modal Then Close()
            End If
        End Sub

        ''' <summary>One criteria row: a few combo boxes, a check box and a text box.</summary>
        Private Class CriteriaRow
            Inherits Panel

            Friend Shared ReadOnly Widths As Integer() = {50, 40, 130, 160, 150, 120, 50, 60, 24}
            Public Event Changed()
            Public Event RemoveClicked()

            Private ReadOnly _Engine As QF.QueryEngine
            Private ReadOnly cboL As ComboBox = NewCombo(0, "", "(", "((", "(((")
            Private ReadOnly chkNot As New CheckBox
            Private ReadOnly cboTable As ComboBox = NewCombo(2)
            Private ReadOnly cboField As ComboBox = NewCombo(3)
            Private ReadOnly cboOperator As ComboBox = NewCombo(4)
            Private ReadOnly txtValue As New TextBox
            Private ReadOnly cboR As ComboBox = NewCombo(6, "", ")", "))", ")))")
            Private ReadOnly cboNext As ComboBox = NewCombo(7, "AND", "OR")
            Private ReadOnly btnRemove As New Button With {.Text = "X"}

            Public Sub New(ByVal Engine As QF.QueryEngine)
                _Engine = Engine
                Size = New Size(Widths.Sum() + Widths.Length * 4 + 4, 27)
                Place(chkNot, 1) : Place(txtValue, 5) : Place(btnRemove, 8)
                Controls.AddRange(New Control() {cboL, chkNot, cboTable, cboField, cboOperator, txtValue, cboR, cboNext, btnRemove})
                cboTable.DisplayMember = "TableAlias"
                cboField.DisplayMember = "DisplayName"
                cboOperator.DisplayMember = "Name"
                cboL.SelectedIndex = 0 : cboR.SelectedIndex = 0 : cboNext.SelectedIndex = 0
                AddHandler cboTable.SelectedIndexChanged, Sub() FillFields()
                AddHandler cboField.SelectedIndexChanged, Sub() FillOperators()
                AddHandler cboOperator.SelectedIndexChanged, Sub() OperatorChanged()
                For Each c As Control In New Control() {cboL, cboR, cboNext, txtValue}
                    AddHandler c.TextChanged, Sub() RaiseEvent Changed()
                Next
                AddHandler chkNot.CheckedChanged, Sub() RaiseEvent Changed()
                AddHandler btnRemove.Click, Sub() RaiseEvent RemoveClicked()
            End Sub

            Private Shared Sub Place(ByVal c As Control, ByVal Column As Integer)
                c.Location = New Point(Widths.Take(Column).Sum() + Column * 4 + 2, 2)
                c.Width = Widths(Column)
            End Sub

            Private Shared Function NewCombo(ByVal Column As Integer, ByVal ParamArray Items As String()) As ComboBox
                Dim c As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                Place(c, Column)
                c.Items.AddRange(Items)
                Return c
            End Function

            Public Sub SetTables(ByVal Tables As List(Of QF.QueryTable))
                Dim prev As QF.QueryTable = TryCast(cboTable.SelectedItem, QF.QueryTable)
                cboTable.Items.Clear()
                cboTable.Items.AddRange(Tables.ToArray())
                If prev IsNot Nothing Then SelectTable(prev.TableAlias, prev.Table.ProviderViewName)
                If cboTable.SelectedIndex < 0 Then FillFields()
            End Sub

            Private Sub SelectTable(ByVal TableAlias As String, ByVal ViewName As String)
                For Each t As QF.QueryTable In cboTable.Items
                    If String.Equals(t.TableAlias, TableAlias, StringComparison.OrdinalIgnoreCase) Then cboTable.SelectedItem = t : Return
                Next
                For Each t As QF.QueryTable In cboTable.Items
                    If String.Equals(t.Table.ProviderViewName, ViewName, StringComparison.OrdinalIgnoreCase) Then cboTable.SelectedItem = t : Return
                Next
            End Sub

            Private Sub FillFields()
                Dim prev As QF.Field = TryCast(cboField.SelectedItem, QF.Field)
                cboField.Items.Clear()
                Dim t As QF.QueryTable = TryCast(cboTable.SelectedItem, QF.QueryTable)
                If t IsNot Nothing Then cboField.Items.AddRange(t.Table.Fields.ToArray())
                If prev IsNot Nothing AndAlso t IsNot Nothing Then cboField.SelectedItem = t.Table.GetField(prev.DisplayName)
                If cboField.SelectedIndex < 0 Then FillOperators()
            End Sub

            Private Sub FillOperators()
                Dim prev As QF.QueryOperator = TryCast(cboOperator.SelectedItem, QF.QueryOperator)
                cboOperator.Items.Clear()
                Dim f As QF.Field = TryCast(cboField.SelectedItem, QF.Field)
                If f IsNot Nothing AndAlso _Engine IsNot Nothing Then
                    For Each op As QF.QueryOperator In _Engine.Operators
                        If op.IsValidDataType(f.PhysicalDataType) Then cboOperator.Items.Add(op)
                    Next
                    If prev IsNot Nothing Then cboOperator.SelectedItem = _Engine.GetOperator(f, prev.Name)
                    If cboOperator.SelectedIndex < 0 AndAlso cboOperator.Items.Count > 0 Then cboOperator.SelectedIndex = 0
                End If
                OperatorChanged()
            End Sub

            Private Sub OperatorChanged()
                Dim op As QF.QueryOperator = TryCast(cboOperator.SelectedItem, QF.QueryOperator)
                txtValue.Enabled = op IsNot Nothing AndAlso op.Syntax.Contains("{2}")
                RaiseEvent Changed()
            End Sub

            Public Sub Load(ByVal Item As QF.QueryItem)
                If Item.Table IsNot Nothing AndAlso Item.Table.Table IsNot Nothing Then SelectTable(Item.Table.TableAlias, Item.Table.Table.ProviderViewName)
                Dim t As QF.QueryTable = TryCast(cboTable.SelectedItem, QF.QueryTable)
                If t IsNot Nothing AndAlso Item.Field IsNot Nothing Then cboField.SelectedItem = t.Table.GetField(Item.Field.DisplayName)
                Dim f As QF.Field = TryCast(cboField.SelectedItem, QF.Field)
                If f IsNot Nothing AndAlso Item.Operator IsNot Nothing Then cboOperator.SelectedItem = _Engine.GetOperator(f, Item.Operator.Name)
                txtValue.Text = Item.Value
                chkNot.Checked = Item.Not
                cboL.SelectedItem = If(Item.LParenthesis, "")
                cboR.SelectedItem = If(Item.RParenthesis, "")
                cboNext.SelectedItem = If(String.Equals(Item.NextOperation, "OR", StringComparison.OrdinalIgnoreCase), "OR", "AND")
            End Sub

            Public Function ToItem() As QF.QueryItem
                Return New QF.QueryItem With {
                    .Table = TryCast(cboTable.SelectedItem, QF.QueryTable),
                    .Field = TryCast(cboField.SelectedItem, QF.Field),
                    .Operator = TryCast(cboOperator.SelectedItem, QF.QueryOperator),
                    .Value = If(txtValue.Enabled, txtValue.Text, ""),
                    .Not = chkNot.Checked,
                    .LParenthesis = CStr(cboL.SelectedItem),
                    .RParenthesis = CStr(cboR.SelectedItem),
                    .NextOperation = CStr(cboNext.SelectedItem)}
            End Function

        End Class

    End Class

End Namespace
