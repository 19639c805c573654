''' <summary>Settings shared by the ACT! record lists: date range, record managers and group.</summary>
Public Class ACTEntityPreferencesForm

    Protected Entity As ACTEntityComponent

    Public Overridable Sub SetComponent(ByVal Component As ACTEntityComponent)
        Entity = Component
        Me.Text = Component.Name & " Preferences"
        pnlDates.Visible = Component.UsesDateFields
        txtDateFrom.Text = Component.DateFromText
        txtDateTo.Text = Component.DateToText
        ' Component.UserNames lists every user when no filter is set, so with no filter every box
        ' starts ticked.
        Dim chosen As New List(Of String)(Component.UserNames)
        For Each u As Act.Framework.Users.User In Globals.ACTUsers
            lstUsers.Items.Add(u.DisplayName, chosen.Contains(u.DisplayName))
        Next
        Dim offersGroups As Boolean = Component.ShowSelectGroupButton AndAlso Globals.ACTApp IsNot Nothing
        pnlGroup.Visible = offersGroups
        If offersGroups Then
            ' The blank ID stands for "all contacts" and stays selected unless a listed group's ID
            ' matches the stored GroupID, compared without case.
            cboGroup.Items.Add(New NameDescriptionPair("", "(all contacts)"))
            cboGroup.SelectedIndex = 0
            ' If listing fails, the failure is logged, and whatever items were added before it
            ' stay in the list.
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

    ''' <summary>
    ''' Reads the first column of every row in the GROUP table as a Guid, and returns an empty array
    ''' when there is no query engine.
    ''' </summary>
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
            ' Trimmed text that ends up empty gives the open bound for that end of the range.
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
