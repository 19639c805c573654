Imports QF = Act.WelvoVia.QueryFramework

Namespace Global.Act.WelvoVia.AdvancedQuery

    ''' <summary>One criteria row of the advanced-query editor: a few combo boxes, a check box and a text box.</summary>
    Friend Class CriteriaRow

        Public Event Changed As EventHandler
        Public Event RemoveClicked As EventHandler

        Private ReadOnly _Engine As QF.QueryEngine

        Public Sub New(ByVal Engine As QF.QueryEngine)

            ' This call is required by the Windows Form Designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            _Engine = Engine
            cboL.SelectedIndex = 0
            cboR.SelectedIndex = 0
            cboNext.SelectedIndex = 0
        End Sub

        ''' <summary>
        ''' Replaces the table list but tries to keep the table chosen before, matching it first by
        ''' alias and then by view name through SelectTable.
        ''' </summary>
        Public Sub SetTables(ByVal Tables As List(Of QF.QueryTable))
            Dim prev As QF.QueryTable = TryCast(cboTable.SelectedItem, QF.QueryTable)
            cboTable.Items.Clear()
            cboTable.Items.AddRange(Tables.ToArray())
            If prev IsNot Nothing Then SelectTable(prev.TableAlias, prev.Table.ProviderViewName)
            ' When no table ends up selected, FillFields is called directly, so the field and
            ' operator lists are emptied instead of keeping the old table's entries.
            If cboTable.SelectedIndex < 0 Then FillFields()
        End Sub

        ''' <summary>
        ''' An alias match always wins over a view-name match, and both ignore case. For example, if
        ''' alias "C2" is gone but another alias of the same view exists, that one is chosen. If
        ''' nothing matches, the selection is left as it was.
        ''' </summary>
        Private Sub SelectTable(ByVal TableAlias As String, ByVal ViewName As String)
            For Each t As QF.QueryTable In cboTable.Items
                If String.Equals(t.TableAlias, TableAlias, StringComparison.OrdinalIgnoreCase) Then
                    cboTable.SelectedItem = t
                    Return
                End If
            Next
            For Each t As QF.QueryTable In cboTable.Items
                If String.Equals(t.Table.ProviderViewName, ViewName, StringComparison.OrdinalIgnoreCase) Then
                    cboTable.SelectedItem = t
                    Return
                End If
            Next
        End Sub

        ''' <summary>
        ''' Second step of the table, field and operator cascade. The previous field is looked up
        ''' again in the new table by display name. Selecting it fires
        ''' cboField_SelectedIndexChanged, and that handler refills the operators.
        ''' </summary>
        Private Sub FillFields()
            Dim prev As QF.Field = TryCast(cboField.SelectedItem, QF.Field)
            cboField.Items.Clear()
            Dim t As QF.QueryTable = TryCast(cboTable.SelectedItem, QF.QueryTable)
            If t IsNot Nothing Then cboField.Items.AddRange(t.Table.Fields.ToArray())
            If prev IsNot Nothing AndAlso t IsNot Nothing Then cboField.SelectedItem = t.Table.GetField(prev.DisplayName)
            ' If no field is selected, the selection handler does not refill the operator list, so
            ' FillOperators is called here to clear it.
            If cboField.SelectedIndex < 0 Then FillOperators()
        End Sub

        ''' <summary>
        ''' Lists only the engine's operators that are valid for the field's physical data type, in
        ''' the engine's order. It keeps the previous operator by name, or else picks the first one.
        ''' It always ends in OperatorChanged, so Changed is raised even when no field is selected.
        ''' </summary>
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
            ' The value box is enabled only when the operator's syntax contains the "{2}"
            ' placeholder. An operator whose syntax lacks it takes no value.
            txtValue.Enabled = op IsNot Nothing AndAlso op.Syntax.Contains("{2}")
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' The order matters here. Selecting the table first refills the field list through its
        ''' selection handler before the field is looked up. Likewise, the field is selected before
        ''' its operator is looked up by name.
        ''' </summary>
        Public Sub LoadItem(ByVal Item As QF.QueryItem)
            If Item.Table IsNot Nothing AndAlso Item.Table.Table IsNot Nothing Then SelectTable(Item.Table.TableAlias, Item.Table.Table.ProviderViewName)
            Dim t As QF.QueryTable = TryCast(cboTable.SelectedItem, QF.QueryTable)
            If t IsNot Nothing AndAlso Item.Field IsNot Nothing Then cboField.SelectedItem = t.Table.GetField(Item.Field.DisplayName)
            Dim f As QF.Field = TryCast(cboField.SelectedItem, QF.Field)
            If f IsNot Nothing AndAlso Item.Operator IsNot Nothing Then cboOperator.SelectedItem = _Engine.GetOperator(f, Item.Operator.Name)
            ' The stored value is loaded even when the chosen operator leaves the box disabled.
            txtValue.Text = Item.Value
            chkNot.Checked = Item.Not
            cboL.SelectedItem = If(Item.LParenthesis, "")
            cboR.SelectedItem = If(Item.RParenthesis, "")
            ' Any NextOperation other than "OR", compared ignoring case, loads as "AND". Nothing
            ' also loads as "AND".
            cboNext.SelectedItem = If(String.Equals(Item.NextOperation, "OR", StringComparison.OrdinalIgnoreCase), "OR", "AND")
        End Sub

        Public Function ToItem() As QF.QueryItem
            Dim item As New QF.QueryItem
            item.Table = TryCast(cboTable.SelectedItem, QF.QueryTable)
            item.Field = TryCast(cboField.SelectedItem, QF.Field)
            item.Operator = TryCast(cboOperator.SelectedItem, QF.QueryOperator)
            ' A disabled value box contributes an empty value, so leftover text is not carried
            ' into the item.
            item.Value = If(txtValue.Enabled, txtValue.Text, "")
            item.Not = chkNot.Checked
            item.LParenthesis = CStr(cboL.SelectedItem)
            item.RParenthesis = CStr(cboR.SelectedItem)
            item.NextOperation = CStr(cboNext.SelectedItem)
            Return item
        End Function

        Private Sub cboTable_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboTable.SelectedIndexChanged
            FillFields()
        End Sub

        Private Sub cboField_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboField.SelectedIndexChanged
            FillOperators()
        End Sub

        Private Sub cboOperator_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboOperator.SelectedIndexChanged
            OperatorChanged()
        End Sub

        ''' <summary>
        ''' The parenthesis and AND/OR boxes are drop-down lists: their change is the selection's, which Mono
        ''' does not report as TextChanged.
        ''' </summary>
        Private Sub Criterion_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles cboL.SelectedIndexChanged, cboR.SelectedIndexChanged, cboNext.SelectedIndexChanged, txtValue.TextChanged, chkNot.CheckedChanged
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' The row does not remove itself; it only raises RemoveClicked with itself as the sender.
        ''' </summary>
        Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRemove.Click
            RaiseEvent RemoveClicked(Me, EventArgs.Empty)
        End Sub

    End Class

End Namespace
