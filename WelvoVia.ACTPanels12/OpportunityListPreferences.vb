''' <summary>Settings of the opportunity list: the shared filters plus process, stages and status.</summary>
Public Class OpportunityListPreferences

    ''' <summary>
    ''' Copies the component's show flags, process and stages into the controls; the process list
    ''' always starts with a blank entry so that "no process" can be chosen.
    ''' </summary>
    Public Overrides Sub SetComponent(ByVal Component As ACTEntityComponent)
        MyBase.SetComponent(Component)
        Dim opp As OpportunityInfo = CType(Component, OpportunityInfo)
        chkOpen.Checked = opp.ShowOpen
        chkWon.Checked = opp.ShowWon
        chkLost.Checked = opp.ShowLost
        cboProcess.Items.Add("")
        If Globals.ACTApp IsNot Nothing Then
            For Each p As Act.Framework.Opportunities.Process In Globals.ACTApp.StageManager.Processes
                cboProcess.Items.Add(p.Name)
            Next
        End If
        ' A Nothing process selects the blank entry. Setting SelectedItem raises
        ' SelectedIndexChanged, which empties the stage checks, so FillStages with the saved
        ' stages must come after this line.
        cboProcess.SelectedItem = If(opp.Process, "")
        FillStages(opp.Stages)
    End Sub

    ''' <summary>
    ''' Lists only the stages of the process whose name equals the selected item, checking each one
    ''' whose name is in Chosen; the blank entry matches no named process.
    ''' </summary>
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
        ' Stages belong to one process, so switching process starts with nothing checked.
        FillStages(New String() {})
    End Sub

    Protected Overrides Sub Apply()
        MyBase.Apply()
        Dim opp As OpportunityInfo = CType(Entity, OpportunityInfo)
        opp.ShowOpen = chkOpen.Checked
        opp.ShowWon = chkWon.Checked
        opp.ShowLost = chkLost.Checked
        ' The blank entry is stored as "" rather than Nothing.
        opp.Process = CStr(cboProcess.SelectedItem)
        Dim stages As New List(Of String)
        For Each s As String In lstStages.CheckedItems
            stages.Add(s)
        Next
        opp.Stages = stages.ToArray
    End Sub
End Class
