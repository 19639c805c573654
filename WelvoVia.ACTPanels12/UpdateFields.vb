' Lets the user change one field across a list of ACT activities, opportunities or histories in
' one step. On load, a sorted field list is filled from the framework's field descriptors for the
' kind of the first object. Fields are filtered by data type, writability and a per-kind exclusion
' list. Picking a field shows one of three overlapping groups (text entry, date change or user
' choice) and fills its choices. On OK, each object gets the new value according to whichever
' group is visible and is then saved; errors can be silenced for the rest of that run.
Imports Act.Framework
Imports Act.Framework.ComponentModel

Public Class UpdateFields
    ''' <summary>
    ''' The records being edited. Every kind check looks only at the first element, so the list is
    ''' treated as holding one kind of record.
    ''' </summary>
    Private _Objects As ArrayList
    ''' <summary>
    ''' The getter creates an empty list on demand, so it never returns Nothing, even after Nothing
    ''' has been assigned.
    ''' </summary>
    Property Objects() As ArrayList

        Get
            If _Objects Is Nothing Then _Objects = New ArrayList
            Return _Objects
        End Get
        Set(ByVal value As ArrayList)
            _Objects = value
        End Set

    End Property
    ''' <summary>
    ''' Name (not display name) of a field to preselect on load. An empty string means no
    ''' preselection.
    ''' </summary>
    Private _DefaultFieldName As String = ""
    Public Property DefaultFieldName() As String
        Get
            Return _DefaultFieldName
        End Get
        Set(ByVal value As String)
            _DefaultFieldName = value
        End Set
    End Property
    ''' <summary>
    ''' Builds the field list once. Selecting the default field here fires
    ''' lstFields_SelectedIndexChanged, which sets up the matching edit group.
    ''' </summary>
    Private Sub UpdateFields_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The three edit groups share one position and overlap, so lstFields_SelectedIndexChanged
        ' must keep at most one of them visible.
        grpCharacter.Top = 6
        grpCharacter.Left = 189

        grpDate.Top = 6
        grpDate.Left = 189

        grpUsers.Top = 6
        grpUsers.Left = 189

        ' Sorting makes the order shown independent of the descriptor order, and the default
        ' lookup below scans the sorted items.
        lstFields.Sorted = True

        If Not Objects Is Nothing AndAlso Objects.Count > 0 Then
            Dim fds() As DBFieldDescriptor = Nothing
            ' The kind comes from the runtime type of the first object. Any other kind leaves the
            ' list empty and skips the default selection.
            If GetObjectType() = Globals.ComponentTypes.Activity Then
                fds = Globals.ACTApp.Activities.GetFieldDescriptors
            ElseIf GetObjectType() = Globals.ComponentTypes.Opportunity Then
                fds = Globals.ACTApp.Opportunities.GetFieldDescriptors()
            ElseIf GetObjectType() = Globals.ComponentTypes.History Then
                fds = Globals.ACTApp.Histories().GetFieldDescriptors
            Else
                Exit Sub
            End If

            If Not fds Is Nothing Then
                lstFields.DisplayMember = "DisplayName"
                For Each field As DBFieldDescriptor In fds
                    ' A field is kept only if it has a display name and is writable; the
                    ' stage-process field is allowed even though it is read-only. Its type must be
                    ' character, date, date-time or one of the two further numeric type values
                    ' given here.
                    If field.DisplayName <> "" AndAlso (Not field.IsReadOnly OrElse field.Name = "VWT_OPPORTUNITY_STAGE_PROCESS.STAGE") AndAlso _
                        (field.ACTFieldType = Act.Framework.Database.FieldDataType.Character OrElse _
                         field.ACTFieldType = Act.Framework.Database.FieldDataType.Date OrElse field.ACTFieldType = Act.Framework.Database.FieldDataType.DateTime OrElse _
                         field.ACTFieldType = CType(7, Act.Framework.Database.FieldDataType) OrElse _
                         field.ACTFieldType = CType(9, Act.Framework.Database.FieldDataType)) Then
                        ' Drops fields that pass the type filter but are managed elsewhere or
                        ' shouldn't be bulk-edited for this record kind.
                        If Not IsOnForbiddenList(field) Then
                            lstFields.Items.Add(field)
                        End If
                    End If
                Next
            End If
            ' Only the first field whose Name matches is selected. If none matches, nothing is
            ' selected and no group is shown.
            If DefaultFieldName <> "" Then
                For Each field As DBFieldDescriptor In lstFields.Items
                    If field.Name = DefaultFieldName Then
                        lstFields.SelectedItem = field
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True for fields to hide from the list. Activity and opportunity fields are matched
    ''' by Name; history fields by DisplayName. Any other kind hides nothing.
    ''' </summary>
    Private Function IsOnForbiddenList(ByVal fd As DBFieldDescriptor) As Boolean
        Select Case GetObjectType()
            Case Globals.ComponentTypes.Activity
                Select Case fd.Name
                    Case "OccurEndTime", "OccurTime", "StartTime", "Type"
                        Return True
                End Select
            Case Globals.ComponentTypes.Opportunity
                Select Case fd.Name
                    Case "Creator", "Associates", "Contact", "Company", "CreateDate", "EditDate", "GrossMargin", _
                        "ProcessName", "ProductNames", "ProductTotal", "WeightedTotal", "Source"
                        Return True
                End Select
            Case Globals.ComponentTypes.History
                Select Case fd.DisplayName
                    Case "HistoryTypeID", "Regarding & Details", "Creation Date", "Created By", "Edited by", "Edit Date", "File Type", "File Extension", "Date Modified", _
                        "Name", "Path", "Attachment", "Contact", "Group/Company"
                        Return True
                End Select
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Compares the exact runtime type with Is, so a derived type is not recognised. An
    ''' unrecognised type returns -1, which matches none of the three kinds.
    ''' </summary>
    Private Function GetObjectType() As Globals.ComponentTypes
        If Objects(0).GetType Is GetType(Act.Framework.Activities.Activity) Then Return Globals.ComponentTypes.Activity
        If Objects(0).GetType Is GetType(Act.Framework.Opportunities.Opportunity) Then Return Globals.ComponentTypes.Opportunity
        If Objects(0).GetType Is GetType(Act.Framework.Histories.History) Then Return Globals.ComponentTypes.History

        Return -1
    End Function
    ''' <summary>
    ''' Besides showing or hiding the group, this always resets the three options to enabled and
    ''' makes the text box editable. That way each new field starts from the same state before a
    ''' branch restricts it.
    ''' </summary>
    Private Sub SetCharacterGroupVisible(ByVal Visible As Boolean)
        grpCharacter.Visible = Visible
        optCharAdd.Enabled = True
        optCharRemove.Enabled = True
        optCharReplace.Enabled = True
        txtCharText.DropDownStyle = ComboBoxStyle.DropDown
    End Sub
    ''' <summary>
    ''' Rebuilds the edit area for the chosen field. Special fields get fixed choice lists or the
    ''' user list; other character fields get their pick list, and date fields get the date group.
    ''' </summary>
    Private Sub lstFields_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstFields.SelectedIndexChanged
        Dim i As Act.Framework.PickLists.PickList
        Dim pli As Act.Framework.PickLists.PickListItem

        ' Hides everything first so that only the branch below decides which group shows.
        SetCharacterGroupVisible(False)
        grpDate.Visible = False
        grpUsers.Visible = False
        ' Cleared so that items without a DisplayMember, such as Stage wrappers and status
        ' strings, display through ToString.
        txtCharText.DisplayMember = ""
        ' Opportunity Status enters this branch even when its type is not Character, so it is
        ' handled as a fixed choice list.
        If GetSelectedField.ACTFieldType = Act.Framework.Database.FieldDataType.Character OrElse (GetObjectType() = Globals.ComponentTypes.Opportunity AndAlso GetSelectedField.DisplayName = "Status") Then
            If GetObjectType() = Globals.ComponentTypes.Opportunity AndAlso GetSelectedField.Name = "Manager" Then
                ' The user list is filled only once per dialog and then reused for both the
                ' opportunity Manager field and the history Record Manager field.
                If lstUsers.Items.Count = 0 Then
                    lstUsers.DisplayMember = "DisplayName"
                    For Each oUser As Act.Framework.Users.User In Globals.ACTUsers
                        lstUsers.Items.Add(oUser)
                    Next
                End If
                grpUsers.Visible = True
            ElseIf GetObjectType() = Globals.ComponentTypes.Opportunity AndAlso GetSelectedField.DisplayName = "Status" Then
                ' The order Open, Won, Lost, Inactive matters: btnOK_Click writes the selected
                ' index (0 to 3) straight into Status.
                txtCharText.Items.Clear()
                txtCharText.Items.Add("Open")
                txtCharText.Items.Add("Won")
                txtCharText.Items.Add("Lost")
                txtCharText.Items.Add("Inactive")
                SetCharacterGroupVisible(True)
                optCharAdd.Enabled = False
                optCharRemove.Enabled = False
                ' Only Replace stays enabled, and the value must come from the list.
                txtCharText.DropDownStyle = ComboBoxStyle.DropDownList
            ElseIf GetObjectType() = Globals.ComponentTypes.Opportunity AndAlso (GetSelectedField.Name = "Stage" OrElse GetSelectedField.Name = "VWT_OPPORTUNITY_STAGE_PROCESS.STAGE") Then
                txtCharText.Items.Clear()
                ' Stages from every process are listed together, so each one is wrapped to show
                ' its process name.
                For Each process As Act.Framework.Opportunities.Process In Globals.ACTApp.StageManager.Processes
                    For Each Stage As Act.Framework.Opportunities.Stage In process.Stages
                        txtCharText.Items.Add(New Stage(Stage))
                    Next
                Next
                SetCharacterGroupVisible(True)
                optCharAdd.Enabled = False
                optCharRemove.Enabled = False
                txtCharText.DropDownStyle = ComboBoxStyle.DropDownList
            ElseIf GetObjectType() = Globals.ComponentTypes.History AndAlso GetSelectedField.DisplayName = "Record Manager" Then
                If lstUsers.Items.Count = 0 Then
                    lstUsers.DisplayMember = "DisplayName"
                    For Each oUser As Act.Framework.Users.User In Globals.ACTUsers
                        lstUsers.Items.Add(oUser)
                    Next
                End If
                grpUsers.Visible = True
            ElseIf GetObjectType() = Globals.ComponentTypes.Activity AndAlso GetSelectedField.Name = "Priority" Then
                txtCharText.Items.Clear()
                ' Priorities are added as objects, and btnOK_Click assigns the selected object
                ' directly to Priority.
                txtCharText.DisplayMember = "Name"
                For Each Priority As Act.Framework.Activities.ActivityPriority In Globals.ACTApp.Activities.GetActivityPriorities(True)
                    txtCharText.Items.Add(Priority)
                Next
                SetCharacterGroupVisible(True)
                optCharAdd.Enabled = False
                optCharRemove.Enabled = False
                txtCharText.DropDownStyle = ComboBoxStyle.DropDownList
            Else
                ' With no pick list the combo box stays empty but free text can still be typed.
                i = Globals.ACTApp.PickLists().GetPickList(GetSelectedField)
                txtCharText.Items.Clear()
                If Not i Is Nothing Then
                    txtCharText.DisplayMember = "Value"
                    For Each pli In i.Items
                        txtCharText.Items.Add(pli)
                    Next
                End If

                ' The limit-to-list attribute lookup may fail or return Nothing for some
                ' descriptors. Any error is ignored and the box stays editable.
                Try
                    SetCharacterGroupVisible(True)
                    If Not i Is Nothing AndAlso Not GetSelectedField() Is Nothing Then
                        ' When the pick list is limited to its items, free text is blocked by
                        ' switching to DropDownList.
                        If DirectCast(CType(GetSelectedField, System.ComponentModel.MemberDescriptor).Attributes(GetType(Act.Framework.Database.PickListAttribute)), Act.Framework.Database.PickListAttribute).IsLimitToList Then
                            txtCharText.DropDownStyle = ComboBoxStyle.DropDownList
                        End If
                    End If

                Catch
                End Try


            End If
        Else
            SetCharacterGroupVisible(False)
        End If
        ' Checked separately, so a date field always ends with the date group shown regardless of
        ' the character branch.
        If GetSelectedField.ACTFieldType = Act.Framework.Database.FieldDataType.Date Or GetSelectedField.ACTFieldType = Act.Framework.Database.FieldDataType.DateTime Then
            grpDate.Visible = True
        Else
            grpDate.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Applies the chosen change to every object, using whichever group is visible in the order
    ''' character, date, users. Each object is then saved by the Try block at the end of the loop.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Local to one click. Answering Yes in any error box silences later error boxes only for
        ' the rest of this loop.
        Dim suppress As Boolean
        ' Holds an activity's end-minus-start duration for the current object. It stays zero for
        ' the other kinds, where it is not used.
        Dim span As TimeSpan = New TimeSpan()
        Dim Obj As Object
        If Objects.Count > 0 Then
            If Not GetSelectedField() Is Nothing Then
                For Each Obj In Objects
                    If grpCharacter.Visible Then
                        'Character field
                        If GetObjectType() = Globals.ComponentTypes.Opportunity AndAlso GetSelectedField.DisplayName = "Status" Then
                            ' With nothing selected, SelectedIndex is -1 and no value is
                            ' written.
                            If txtCharText.SelectedIndex >= 0 Then
                                ' Writes the list index as the status value, so Won (index 1) sets
                                ' Status to 1.
                                CType(Obj, Act.Framework.Opportunities.Opportunity).Status = txtCharText.SelectedIndex
                            End If
                        ElseIf GetObjectType() = Globals.ComponentTypes.Opportunity AndAlso (GetSelectedField.Name = "Stage" OrElse GetSelectedField.Name = "VWT_OPPORTUNITY_STAGE_PROCESS.STAGE") Then
                            With DirectCast(Obj, Opportunities.Opportunity)
                                If Not txtCharText.SelectedItem Is Nothing Then
                                    ' The wrapper's underlying framework stage is assigned, and
                                    ' the record is saved here as well as in the save step below.
                                    .Stage = DirectCast(txtCharText.SelectedItem, Stage).Stage()
                                    .Update()
                                End If
                            End With
                        ElseIf GetObjectType() = Globals.ComponentTypes.Activity AndAlso GetSelectedField.Name = "Priority" Then
                            CType(Obj, Act.Framework.Activities.Activity).Priority = txtCharText.SelectedItem
                        Else
                            ' Replace overwrites the field with the typed text. Add appends it:
                            ' "abc" plus "def" gives "abcdef".
                            If optCharReplace.Checked Then
                                GetSelectedField.SetValue(Obj, txtCharText.Text)
                            ElseIf optCharAdd.Checked Then
                                GetSelectedField.SetValue(Obj, GetSelectedField.GetValue(Obj) & txtCharText.Text)
                            ElseIf optCharRemove.Checked Then
                                Dim val As String
                                val = CStr(GetSelectedField.GetValue(Obj))
                                ' Remove deletes every occurrence: removing "-" from "a-b-c" gives
                                ' "abc". The empty cases are skipped, and String.Replace rejects
                                ' an empty search string.
                                If Not String.IsNullOrEmpty(val) AndAlso txtCharText.Text <> "" Then
                                    val = val.Replace(txtCharText.Text, "")
                                    GetSelectedField.SetValue(Obj, val)
                                End If
                            End If
                        End If
                    ElseIf grpDate.Visible Then
                        ' The duration is captured before the date changes, so the save step can
                        ' rebuild EndTime from the new StartTime.
                        If GetObjectType() = Globals.ComponentTypes.Activity Then
                            'Retrieve difference between start and end times.  We'll need to preserve that.
                            span = CType(Obj, Act.Framework.Activities.Activity).EndTime.Subtract(CType(Obj, Act.Framework.Activities.Activity).StartTime)

                        End If
                        ' Relative mode shifts the current value. Hours and days go through CDbl
                        ' and accept fractions, so 1.5 days adds 36 hours; months go through
                        ' Integer conversion.
                        If optRelative.Checked Then
                            If IsNumeric(txtAmount.Text) Then
                                Try
                                    Dim objVal As Date = CDate(GetSelectedField.GetValue(Obj))
                                    Dim newVal As DateTime
                                    If optHour.Checked Then
                                        newVal = objVal.AddHours(CDbl(txtAmount.Text))
                                    ElseIf optDay.Checked Then
                                        newVal = objVal.AddDays(CDbl(txtAmount.Text))
                                    ElseIf optMonth.Checked Then
                                        newVal = objVal.AddMonths(CType(txtAmount.Text, Integer))
                                    End If
                                    GetSelectedField.SetValue(Obj, newVal)
                                Catch ex As Exception
                                    ' A failed conversion or write skips only this object's date
                                    ' change, and the loop goes on to its save step.
                                    If suppress = False Then
                                        If MsgBox("An error occured while trying to update the date.  Do you want to suppress future errors?", vbYesNo Or vbCritical) = vbYes Then
                                            suppress = True
                                        End If
                                    End If
                                End Try
                            Else
                                'Invalid value in txtAmount
                                MsgBox("There is an invalid value in the Amount field.")
                                ' Leaves the dialog open if the button would otherwise close it.
                                ' Objects earlier in the list have already been changed and saved.
                                Me.DialogResult = Windows.Forms.DialogResult.None
                                Exit Sub
                            End If
                        ElseIf optFixedDate.Checked Then
                            Try
                                Dim objVal As Date = CDate(GetSelectedField.GetValue(Obj))
                                ' The date comes from the calendar, but the hour, minute and
                                ' second of the old value are kept: 14:30:00 stays 14:30:00 on the
                                ' chosen day.
                                GetSelectedField.SetValue(Obj, New Date(Me.Calendar.SelectionStart.Year, Me.Calendar.SelectionStart.Month, Me.Calendar.SelectionStart.Day, objVal.Hour, objVal.Minute, objVal.Second))
                            Catch ex As Exception
                                If suppress = False Then
                                    If MsgBox("An error occured while trying to update the date.  Do you want to suppress future errors?", vbYesNo Or vbCritical) = vbYes Then
                                        suppress = True
                                    End If
                                End If
                            End Try
                        End If
                    ElseIf grpUsers.Visible Then
                        'This field has multiple possible users
                        Select Case GetObjectType()
                            Case Globals.ComponentTypes.Opportunity
                                Dim strFieldName As String
                                strFieldName = CType(GetSelectedField, System.ComponentModel.MemberDescriptor).Name

                                ' Only the Manager field is handled for opportunities, through the
                                ' framework's SetRecordManager.
                                If strFieldName = "Manager" Then
                                    'Logic should be prebuilt into SetRecordManager
                                    CType(Obj, Opportunities.Opportunity).SetRecordManager(CType(lstUsers.SelectedItem, Act.Framework.Users.User))
                                End If
                            Case Globals.ComponentTypes.History
                                Dim strFieldName As String
                                strFieldName = CType(GetSelectedField, System.ComponentModel.MemberDescriptor).DisplayName
                                If strFieldName = "Record Manager" Then
                                    ' Without a selected user, the history is left unchanged and
                                    ' is not saved here.
                                    If Not lstUsers.SelectedItem Is Nothing Then
                                        CType(Obj, Act.Framework.Histories.History).ManageUserID = CType(lstUsers.SelectedItem, Act.Framework.Users.User).ID()
                                        CType(Obj, Act.Framework.Histories.History).Update()
                                    End If
                                End If
                        End Select
                    End If
                    ' Saves each object whatever group was used. Failures go through the same
                    ' suppressible error box.
                    Try
                        Select Case GetObjectType()
                            Case Globals.ComponentTypes.Activity
                                'If we update the enddate, it will roll into the startdate. We don't want that.
                                If GetSelectedField.Name <> "OccurEndDate" AndAlso grpDate.Visible Then
                                    ' The end is reset to the new start plus the saved duration.
                                    ' For example, a one-hour activity moved two days later still
                                    ' lasts one hour.
                                    CType(Obj, Act.Framework.Activities.Activity).EndTime = CType(Obj, Act.Framework.Activities.Activity).StartTime.Add(span)
                                End If
                                CType(Obj, Act.Framework.Activities.Activity).Update()
                            Case Globals.ComponentTypes.Opportunity
                                ' Looks up a non-public instance Update method by reflection and
                                ' calls it if one exists, before the public Update below.
                                Dim ufields As System.Reflection.MethodInfo = GetType(Act.Framework.Opportunities.Opportunity).GetMethod("Update", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                                If Not ufields Is Nothing Then
                                    ufields.Invoke(Obj, New Object() {})
                                End If
                                ' Errors from the public Update are swallowed here, so they never
                                ' reach the error box.
                                Try
                                    CType(Obj, Act.Framework.Opportunities.Opportunity).Update()
                                Catch
                                End Try
                            Case Globals.ComponentTypes.History
                                CType(Obj, Act.Framework.Histories.History).Update()
                        End Select
                    Catch ex As Exception
                        If suppress = False Then
                            If MsgBox("An error occured while trying to update the object.  Do you want to suppress future errors?" & vbNewLine & vbNewLine & ex.ToString, vbYesNo Or vbCritical) = vbYes Then
                                suppress = True
                            End If
                        End If
                    End Try
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing when no field is selected.
    ''' </summary>
    Private Function GetSelectedField() As Act.Framework.ComponentModel.DBFieldDescriptor
        Return CType(lstFields.SelectedItem, Act.Framework.ComponentModel.DBFieldDescriptor)
    End Function
    ''' <summary>
    ''' Relative mode enables the amount and unit options and disables the calendar.
    ''' optFixedDate_CheckedChanged does the reverse.
    ''' </summary>
    Private Sub optRelative_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optRelative.CheckedChanged
        Calendar.Enabled = False
        optDay.Enabled = True
        optMonth.Enabled = True
        txtAmount.Enabled = True
        pnlRelative.Visible = True
    End Sub
    Private Sub optFixedDate_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optFixedDate.CheckedChanged
        optDay.Enabled = False
        optMonth.Enabled = False
        txtAmount.Enabled = False
        Calendar.Enabled = True
        pnlRelative.Visible = False
    End Sub

    ''' <summary>
    ''' Wraps a framework stage for the combo box, so it displays as "process - stage" while still
    ''' carrying the stage object for btnOK_Click.
    ''' </summary>
    Private Class Stage
#Region " Code "
        Private _Stage As Act.Framework.Opportunities.Stage
        Public ReadOnly Property Stage() As Act.Framework.Opportunities.Stage
            Get
                Return _Stage
            End Get
        End Property

        ''' <summary>
        ''' For example, a stage "Closing" in process "Sales" shows "Sales - Closing". A Nothing
        ''' stage shows an empty string.
        ''' </summary>
        Public Overrides Function ToString() As String
            If Not _Stage Is Nothing Then
                Return _Stage.Process.Name & " - " & _Stage.Name
            End If
            Return ""
        End Function

#End Region
#Region " Code Not Requiring Localization "
        Public Sub New(ByVal stage As Act.Framework.Opportunities.Stage)
            _Stage = stage
        End Sub
#End Region
    End Class
End Class
