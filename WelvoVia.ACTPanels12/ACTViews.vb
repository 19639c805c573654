''' <summary>
''' Reaches ACT!'s contact detail view (the control named "ContactDetailView" in the ACT! window)
''' so that the Contact Details display style can host it, and changes its layout.
''' </summary>
Public Class ACTViews
    Public Const ContactDetailViewName As String = "ContactDetailView"
    Private Shared _ContactDetailsView As Control

    ''' <summary>The ACT! contact detail view, or Nothing outside ACT!. Once found it is kept, also while hosted elsewhere.</summary>
    Public Shared Function GetContactDetailsView(ByVal Create As Boolean) As Object
        If _ContactDetailsView IsNot Nothing AndAlso Not _ContactDetailsView.IsDisposed Then Return _ContactDetailsView
        If Globals.ACTUI Is Nothing Then Return Nothing
        Dim found As Control() = Globals.ACTUI.Controls.Find(ContactDetailViewName, True)
        If found.Length = 0 Then Return Nothing
        _ContactDetailsView = found(0)
        Return _ContactDetailsView
    End Function

    ''' <summary>Loads the named ACT! contact layout into the view the target hosts.</summary>
    Public Shared Sub ChangeLayout(ByVal Target As ContactDetails, ByVal LayoutName As String)
        Dim view As Object = GetContactDetailsView(False)
        If view Is Nothing OrElse String.IsNullOrEmpty(LayoutName) Then Exit Sub
        Try
            view.LoadLayout(LayoutName)
        Catch ex As MissingMemberException
            Logging.WriteToLog("The ACT! contact view cannot change its layout.", Logging.DiagnosticLevel.WarningLog, ex)
        End Try
        If Target IsNot Nothing Then Target.Refresh()
    End Sub
End Class
