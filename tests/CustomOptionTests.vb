Imports WelvoVia.ACTPanels12

''' <summary>
''' Customer options come with the activation, as the edition does: a host argument turns none on, so the
''' unregistered product does not offer Membership Renewals; only a test's own call turns its option on.
''' </summary>
<Collection("WelvoVia.Globals")>
Public Class CustomOptionTests
    Implements IClassFixture(Of PanelsFixture)

    Private ReadOnly Fx As PanelsFixture

    Public Sub New(ByVal fixture As PanelsFixture)
        Fx = fixture
    End Sub

    Private Shared Sub SetCustomOptions(ByVal ParamArray Options As String())
        GetType(WelvoVia.Globals).GetMethod("SetCustomOptions", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, {Options})
    End Sub

    <Fact>
    Public Sub MembershipRenewalsIsOfferedOnlyWithItsCustomerOption()
        Dim Renewals = Fx.NewComponent(Of JalbeDorAdvancedQueryInfo)()
        WelvoVia.Globals.Args("CustomOptions") = "jalbedor"         ' as the host puts a command-line pair
        Try
            Assert.False(Renewals.IsAllowed)
            SetCustomOptions("jalbedor")
            Assert.True(Renewals.IsAllowed)
        Finally
            SetCustomOptions()
            WelvoVia.Globals.Args.Remove("CustomOptions")
        End Try
    End Sub
End Class
