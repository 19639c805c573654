''' <summary>
''' The control ACT! shows as the "WelvoVia Dash" view: it holds the dashboard, made for the
''' logged-on user's contact and the ACT! version. Created once, through Globals.DashboardForm.
''' </summary>
Public Class DashboardForm
    Inherits UserControl

    Public WithEvents Dashboard1 As WelvoVia.Dashboard

    Public Sub New()
        Dim contact As Object = Nothing
        If Globals.ACTApp IsNot Nothing AndAlso Globals.ACTApp.CurrentUser IsNot Nothing Then contact = Globals.ACTApp.CurrentUser.Contact
        Dashboard1 = New WelvoVia.Dashboard(contact, GetType(Act.Framework.ActFramework).Assembly.GetName.Version.Major)
        Dashboard1.Dock = DockStyle.Fill
        Me.Name = "DashboardForm"
        Me.Text = InterfaceDisplayName
        Me.Controls.Add(Dashboard1)
    End Sub

    ''' <summary>The view's name in ACT!.</summary>
    Public ReadOnly Property InterfaceDisplayName() As String
        Get
            Return "WelvoVia Dash"
        End Get
    End Property

    ''' <summary>The command bars ACT! shows with this view: the main window's own.</summary>
    Public Function GetCommandBarCollection() As Act.UI.Core.CommandBarCollection
        If Globals.ACTUI Is Nothing Then Return Nothing
        Return Globals.ACTUI.Explorer.CommandBarCollection
    End Function
End Class
