''' <summary>
''' The control ACT! shows as the "WelvoVia Dash" view: it holds the dashboard, made for the
''' logged-on user's contact and the ACT! version. Created once, through Globals.DashboardForm.
''' </summary>
Public Class DashboardForm

    ' What InitializeComponent makes the dashboard with: the logged-on user's contact and the ACT! version.
    Private _UserContact As Object
    Private _ActVersion As Integer

    Public Sub New()
        If Globals.ACTApp IsNot Nothing AndAlso Globals.ACTApp.CurrentUser IsNot Nothing Then _UserContact = Globals.ACTApp.CurrentUser.Contact
        _ActVersion = GetType(Act.Framework.ActFramework).Assembly.GetName.Version.Major

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Text = InterfaceDisplayName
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
