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
        cboTable.SelectedItem = cse.SubEntityName
        chkFilterByDate.Checked = cse.FilterByDate
        MyBase.SetComponent(Component)
        ' The range can be ticked on at any time, so its boxes and defaults are always there.
        pnlDates.Visible = True
        For Each f As ACTField In ACTComponentController.GetCustomSubEntityFields(cse.SubEntityManager)
            If f.IsDate Then cboDateField.Items.Add(f)
        Next
        For Each f As ACTField In cboDateField.Items
            If cse.DateField IsNot Nothing AndAlso f.Name = cse.DateField.Name Then cboDateField.SelectedItem = f
        Next
        cboField.Items.Add("")
        If cse.SubEntityManager IsNot Nothing Then
            For Each f As Object In cse.Fields
                If TypeOf f Is ACTField Then cboField.Items.Add(f)
            Next
        End If
        If cse.Field IsNot Nothing Then
            For Each f As Object In cboField.Items
                If TypeOf f Is ACTField AndAlso CType(f, ACTField).Name = cse.Field.Name Then cboField.SelectedItem = f
            Next
        End If
        cboOperator.SelectedItem = If(cse.Operator, "Contains")
        txtValue.Text = cse.Value
    End Sub

    Protected Overrides Sub Apply()
        Dim cse As CustomSubEntityInfo = CType(Entity, CustomSubEntityInfo)
        ' The date and filter fields offered are those of the table the form opened with: another table starts without them.
        Dim otherTable As Boolean = cboTable.SelectedItem IsNot Nothing AndAlso CStr(cboTable.SelectedItem) <> cse.SubEntityName
        If otherTable Then cse.SubEntityName = CStr(cboTable.SelectedItem)
        cse.FilterByDate = chkFilterByDate.Checked
        cse.SetDateField(If(otherTable, Nothing, TryCast(cboDateField.SelectedItem, ACTField)))
        MyBase.Apply()
        cse.Field = If(otherTable, Nothing, TryCast(cboField.SelectedItem, ACTField))
        cse.Operator = CStr(cboOperator.SelectedItem)
        cse.Value = txtValue.Text
    End Sub
End Class
