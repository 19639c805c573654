' Provides a grid-based "ACTList" display style for ACT panels, excluding contact details,
' calendar and custom OLE DB query components. Selecting a row resolves the matching contact and
' pushes it into the host dashboard's "Contact Details" panel, if that panel exists. Export to
' Excel runs only when the current user's role grants the list-view export feature.
Partial Public Class ACTUltraListControl
    Inherits UltraList

    Public Overrides ReadOnly Property StyleType() As String
        Get
            Return "List"
        End Get
    End Property

    Public Overrides ReadOnly Property StyleName() As String
        Get
            Return "ACTList"
        End Get
    End Property

    Public Overrides Function IsDisplayStyleAllowed(ByVal Panel As BasePanel) As Boolean
        If Not Globals.IsVersionAllowed Then
            Return False
        End If

        ' Each of the three excluded component types rejects the style, even when the panel type
        ' matches.
        If Not Panel.Component Is Nothing AndAlso Panel.Component.PanelType = "ACT Panel" AndAlso _
                CType(Panel.Component, BaseACTComponent).ComponentType <> Globals.ComponentTypes.ContactDetails _
                        AndAlso CType(Panel.Component, BaseACTComponent).ComponentType <> Globals.ComponentTypes.ACTCalendar _
                        AndAlso CType(Panel.Component, BaseACTComponent).ComponentType <> Globals.ComponentTypes.CustomOLEDBQuery Then
            Return True
        End If

        Return False
    End Function

    Private Sub lstList_SelectedIndexChanged(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.AfterSelectChangeEventArgs) Handles grdData.AfterSelectChange
        ' Reacts only to row selection, so cell or column selection changes are ignored.
        If e.Type.Name = "UltraGridRow" Then
            If grdData.Selected.Rows.Count > 0 Then
                Dim cDetailsPanel As ContactDetails = CType(ParentPanel.HostDashboard.CellPanel("Contact Details"), ContactDetails)

                If Not cDetailsPanel Is Nothing Then
                    Dim ptrCurrent As Object

                    ' For components whose direct base type is AdvancedQueryInfo, the first column
                    ' of the row holds a Guid that must be resolved through GetComponent before
                    ' the contact lookup.
                    If CType(Me.Component, BaseACTComponent).GetType.BaseType Is GetType(AdvancedQueryInfo) Then
                        Dim rowCurrent As System.Data.DataRow = CType(grdData.Selected.Rows(0).ListObject, System.Data.DataRow)

                        ptrCurrent = CType(Me.Component, AdvancedQueryInfo).GetComponent(CType(rowCurrent(0), Guid))
                        If Not ptrCurrent Is Nothing Then
                            ' TryCast yields Nothing when the sub-component is not a Contact, so
                            ' SetContact may receive Nothing.
                            cDetailsPanel.SetContact(TryCast(ACTComponentController.GetSubComponent(Nothing, ptrCurrent, Globals.ComponentTypes.Contact, "Contact", Nothing), Act.Framework.Contacts.Contact))
                        End If
                    Else
                        ' Other component types hand the bound row object straight to the contact
                        ' lookup.
                        cDetailsPanel.SetContact(TryCast(ACTComponentController.GetSubComponent(Nothing, CType(grdData.Selected.Rows(0).ListObject, Object), Globals.ComponentTypes.Contact, "Contact", Nothing), Act.Framework.Contacts.Contact))
                    End If
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub ExportToExcel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Checks the permission before delegating to the base export, so unauthorised users get a
        ' message instead of a file.
        If Globals.ACTApp.CurrentUser.Role.CanI(Globals.ACTApp.CurrentUser, Act.Framework.Features.FeatureManager.DataExchange_ExportToExcel_ListViewsOnly) Then
            MyBase.ExportToExcel_Click(sender, e)
        Else
            MsgBox("You do not have permissions to export to excel", MsgBoxStyle.Information, "Access Denied")
        End If

    End Sub

End Class
