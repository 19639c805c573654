''' <summary>
''' Base of the components' small settings forms: a table of labelled editors above OK/Cancel.
''' OK writes the editors back into the component (Apply) and closes with DialogResult.OK.
''' </summary>
Public Class ACTPreferencesForm
    Inherits Form

    Protected ReadOnly tblLayout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True, .Padding = New Padding(6)}
    Protected WithEvents btnOK As New Button With {.Text = "OK", .Width = 80}
    Protected WithEvents btnCancel As New Button With {.Text = "Cancel", .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Me.Text = "Preferences"
        Me.Size = New Size(460, 420)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MinimizeBox = False : Me.MaximizeBox = False
        tblLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
        tblLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
        buttons.Controls.Add(btnCancel)
        buttons.Controls.Add(btnOK)
        Me.Controls.Add(tblLayout)
        Me.Controls.Add(buttons)
        Me.AcceptButton = btnOK : Me.CancelButton = btnCancel
    End Sub

    Protected Function AddRow(ByVal Caption As String, ByVal Editor As Control) As Control
        tblLayout.Controls.Add(New Label With {.Text = Caption, .AutoSize = True, .Anchor = AnchorStyles.Left})
        Editor.Dock = DockStyle.Fill
        tblLayout.Controls.Add(Editor)
        Return Editor
    End Function

    ''' <summary>Writes the editors' values into the component.</summary>
    Protected Overridable Sub Apply()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Try
            Apply()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End Try
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class

''' <summary>Settings shared by the ACT! record lists: date range, record managers and group.</summary>
Public Class ACTEntityPreferencesForm
    Inherits ACTPreferencesForm

    Protected Entity As ACTEntityComponent
    Protected txtDateFrom As New TextBox
    Protected txtDateTo As New TextBox
    Protected lstUsers As New CheckedListBox With {.CheckOnClick = True, .Height = 100}
    Protected cboGroup As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}

    Public Overridable Sub SetComponent(ByVal Component As ACTEntityComponent)
        Entity = Component
        Me.Text = Component.Name & " Preferences"
        If Component.UsesDateFields Then
            AddRow("From (date or Today)", txtDateFrom).Text = Component.DateFromText
            AddRow("To (date or Today)", txtDateTo).Text = Component.DateToText
        End If
        AddRow("Record managers", lstUsers)
        Dim chosen As New List(Of String)(Component.UserNames)
        For Each u As Act.Framework.Users.User In Globals.ACTUsers
            lstUsers.Items.Add(u.DisplayName, chosen.Contains(u.DisplayName))
        Next
        If Component.ShowSelectGroupButton AndAlso Globals.ACTApp IsNot Nothing Then
            AddRow("Group", cboGroup)
            cboGroup.Items.Add(New NameDescriptionPair("", "(all contacts)"))
            cboGroup.SelectedIndex = 0
            Try
                For Each g As Act.Framework.Groups.Group In Globals.ACTApp.Groups.GetGroupsByID(Nothing, GroupIDs())
                    Dim item As New NameDescriptionPair(g.ID.ToString, g.Name)
                    cboGroup.Items.Add(item)
                    If String.Equals(item.Name, Component.GroupID, StringComparison.OrdinalIgnoreCase) Then cboGroup.SelectedItem = item
                Next
            Catch ex As Exception
                Logging.WriteToLog("Could not list the groups.", Logging.DiagnosticLevel.WarningLog, ex)
            End Try
        End If
    End Sub

    Private Shared Function GroupIDs() As Guid()
        Dim ids As New List(Of Guid)
        If Globals.QueryEngine Is Nothing Then Return ids.ToArray
        For Each row As DataRow In Globals.QueryEngine.ExecuteSQL("SELECT GROUPID FROM ""GROUP""").Rows
            ids.Add(New Guid(row(0).ToString))
        Next
        Return ids.ToArray
    End Function

    Protected Overrides Sub Apply()
        If Entity.UsesDateFields Then
            Entity.DateFromText = txtDateFrom.Text.Trim
            Entity.DateToText = txtDateTo.Text.Trim
        End If
        Dim names As New List(Of String)
        For Each n As String In lstUsers.CheckedItems
            names.Add(n)
        Next
        ' Every user ticked means no user filter.
        If names.Count = lstUsers.Items.Count Then names.Clear()
        Entity.UserNames = names.ToArray
        If cboGroup.SelectedItem IsNot Nothing Then Entity.GroupID = CType(cboGroup.SelectedItem, NameDescriptionPair).Name
        Entity.Components = Nothing
    End Sub
End Class

Public Class NoteListPreferences
    Inherits ACTEntityPreferencesForm
End Class

Public Class OpportunityListPreferences
    Inherits ACTEntityPreferencesForm

    Private WithEvents cboProcess As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private lstStages As New CheckedListBox With {.CheckOnClick = True, .Height = 90}
    Private chkOpen As New CheckBox With {.Text = "Open"}
    Private chkWon As New CheckBox With {.Text = "Won"}
    Private chkLost As New CheckBox With {.Text = "Lost"}

    Public Overrides Sub SetComponent(ByVal Component As ACTEntityComponent)
        MyBase.SetComponent(Component)
        Dim opp As OpportunityInfo = CType(Component, OpportunityInfo)
        AddRow("Process", cboProcess)
        AddRow("Stages", lstStages)
        AddRow("Status", chkOpen) : AddRow("", chkWon) : AddRow("", chkLost)
        chkOpen.Checked = opp.ShowOpen : chkWon.Checked = opp.ShowWon : chkLost.Checked = opp.ShowLost
        cboProcess.Items.Add("")
        If Globals.ACTApp IsNot Nothing Then
            For Each p As Act.Framework.Opportunities.Process In Globals.ACTApp.StageManager.Processes
                cboProcess.Items.Add(p.Name)
            Next
        End If
        cboProcess.SelectedItem = If(opp.Process, "")
        FillStages(opp.Stages)
    End Sub

    Private Sub FillStages(ByVal Chosen As String())
        lstStages.Items.Clear()
        If Globals.ACTApp Is Nothing Then Exit Sub
        For Each p As Act.Framework.Opportunities.Process In Globals.ACTApp.StageManager.Processes
            If p.Name = CStr(cboProcess.SelectedItem) Then
                For Each s As Act.Framework.Opportunities.Stage In p.Stages
                    lstStages.Items.Add(s.Name, Array.IndexOf(Chosen, s.Name) >= 0)
                Next
            End If
        Next
    End Sub

    Private Sub cboProcess_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboProcess.SelectedIndexChanged
        FillStages(New String() {})
    End Sub

    Protected Overrides Sub Apply()
        MyBase.Apply()
        Dim opp As OpportunityInfo = CType(Entity, OpportunityInfo)
        opp.ShowOpen = chkOpen.Checked : opp.ShowWon = chkWon.Checked : opp.ShowLost = chkLost.Checked
        opp.Process = CStr(cboProcess.SelectedItem)
        Dim stages As New List(Of String)
        For Each s As String In lstStages.CheckedItems
            stages.Add(s)
        Next
        opp.Stages = stages.ToArray
    End Sub
End Class

Public Class CustomSubEntityPreferences
    Inherits ACTEntityPreferencesForm

    Private cboTable As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private chkFilterByDate As New CheckBox With {.Text = "Filter by date"}
    Private cboOperator As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private cboField As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private txtValue As New TextBox

    Public Overrides Sub SetComponent(ByVal Component As ACTEntityComponent)
        Dim cse As CustomSubEntityInfo = CType(Component, CustomSubEntityInfo)
        AddRow("Table", cboTable)
        If Globals.ACTApp IsNot Nothing Then
            For Each d As Act.Framework.CustomEntities.CustomEntityDescriptor In Globals.ACTApp.CustomEntities.GetCustomSubEntities()
                cboTable.Items.Add(d.DisplayName)
            Next
        End If
        cboTable.SelectedItem = cse.SubEntityName
        AddRow("", chkFilterByDate).Enabled = True
        chkFilterByDate.Checked = cse.FilterByDate
        MyBase.SetComponent(Component)
        AddRow("Filter field", cboField)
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
        AddRow("Operator", cboOperator)
        cboOperator.Items.AddRange(New Object() {"Contains", "=", "<", ">"})
        cboOperator.SelectedItem = If(cse.Operator, "Contains")
        AddRow("Value", txtValue).Text = cse.Value
    End Sub

    Protected Overrides Sub Apply()
        Dim cse As CustomSubEntityInfo = CType(Entity, CustomSubEntityInfo)
        If cboTable.SelectedItem IsNot Nothing AndAlso CStr(cboTable.SelectedItem) <> cse.SubEntityName Then cse.SubEntityName = CStr(cboTable.SelectedItem)
        cse.FilterByDate = chkFilterByDate.Checked
        MyBase.Apply()
        cse.Field = TryCast(cboField.SelectedItem, ACTField)
        cse.Operator = CStr(cboOperator.SelectedItem)
        cse.Value = txtValue.Text
    End Sub
End Class

Public Class CustomOLEDBPreferences
    Inherits ACTPreferencesForm

    Private Component As CustomOLEDBInfo
    Private txtSQL As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Both, .Height = 260, .Font = New Font(FontFamily.GenericMonospace, 9)}

    Public Sub SetComponent(ByVal Component As CustomOLEDBInfo)
        Me.Component = Component
        Me.Text = Component.Name & " Preferences"
        AddRow("SQL", txtSQL).Text = Component.SQL
    End Sub

    Protected Overrides Sub Apply()
        Component.SQL = txtSQL.Text
        Component.Components = Nothing
    End Sub
End Class

Public Class JalbeDorAdvancedQueryPreferences
    Inherits ACTPreferencesForm

    Private Component As JalbeDorAdvancedQueryInfo
    Private numMonth As New NumericUpDown With {.Minimum = 0, .Maximum = 12}
    Private dtpStart As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private dtpEnd As New DateTimePicker With {.Format = DateTimePickerFormat.Short}

    Public Sub SetComponent(ByVal Component As JalbeDorAdvancedQueryInfo)
        Me.Component = Component
        Me.Text = Component.Name & " Preferences"
        AddRow("Join month", numMonth)
        numMonth.Value = Math.Min(12, Math.Max(0, CInt(Component.JoinDateMonth)))
        AddRow("Paid after", dtpStart)
        dtpStart.Value = Component.StartDate
        AddRow("Paid before", dtpEnd)
        dtpEnd.Value = Component.EndDate
    End Sub

    Protected Overrides Sub Apply()
        Component.JoinDateMonth = CInt(numMonth.Value)
        Component.StartDate = dtpStart.Value.Date
        Component.EndDate = dtpEnd.Value.Date
    End Sub
End Class
