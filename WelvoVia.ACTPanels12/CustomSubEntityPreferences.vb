''' <summary>
''' Settings of a custom sub-entity list: its table, the date filter with its field and range, the
''' shared record managers and group, and one field condition.
''' </summary>
Public Class CustomSubEntityPreferences

    Public Overrides Sub SetComponent(ByVal Component As ACTEntityComponent)
        Dim cse As CustomSubEntityInfo = CType(Component, CustomSubEntityInfo)
        If Globals.ACTApp IsNot Nothing Then
            For Each d As Act.Framework.CustomEntities.CustomEntityDescriptor In Globals.ACTApp.CustomEntities.GetCustomSubEntities()
                cboTable.Items.Add(d.DisplayName)
            Next
        End If
        ' Choosing the table fills the date and filter field lists (cboTable_SelectedIndexChanged).
        cboTable.SelectedItem = cse.SubEntityName
        chkFilterByDate.Checked = cse.FilterByDate
        MyBase.SetComponent(Component)
        ' The range can be ticked on at any time, so its boxes and defaults are always there.
        pnlDates.Visible = True
        SelectDateField(cse.DateField)
        If cse.Field IsNot Nothing Then
            For Each f As Object In cboField.Items
                If TypeOf f Is ACTField AndAlso CType(f, ACTField).Name = cse.Field.Name Then cboField.SelectedItem = f
            Next
        End If
        cboOperator.SelectedItem = If(cse.Operator, "Contains")
        txtValue.Text = cse.Value
    End Sub

    ''' <summary>Offers the date and filter fields of the table chosen.</summary>
    Private Sub cboTable_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboTable.SelectedIndexChanged
        Dim chosen As New CustomSubEntityInfo
        chosen.SubEntityName = CStr(cboTable.SelectedItem)
        cboDateField.Items.Clear()
        cboField.Items.Clear()
        For Each f As ACTField In ACTComponentController.GetCustomSubEntityFields(chosen.SubEntityManager)
            If f.IsDate Then cboDateField.Items.Add(f)
        Next
        cboField.Items.Add("")
        If chosen.SubEntityManager IsNot Nothing Then
            For Each f As Object In chosen.Fields
                If TypeOf f Is ACTField Then cboField.Items.Add(f)
            Next
        End If
        SelectDateField(chosen.DateField)
    End Sub

    ''' <summary>Shows the date field the list filters on (the table's Create Date until another is chosen).</summary>
    Private Sub SelectDateField(ByVal DateField As ACTField)
        For Each f As ACTField In cboDateField.Items
            If DateField IsNot Nothing AndAlso f.Name = DateField.Name Then cboDateField.SelectedItem = f
        Next
    End Sub

    Protected Overrides Sub Apply()
        Dim cse As CustomSubEntityInfo = CType(Entity, CustomSubEntityInfo)
        If cboTable.SelectedItem IsNot Nothing Then cse.SubEntityName = CStr(cboTable.SelectedItem)
        cse.FilterByDate = chkFilterByDate.Checked
        cse.SetDateField(TryCast(cboDateField.SelectedItem, ACTField))
        MyBase.Apply()
        cse.Field = TryCast(cboField.SelectedItem, ACTField)
        cse.Operator = CStr(cboOperator.SelectedItem)
        cse.Value = txtValue.Text
    End Sub
End Class
