''' <summary>
''' The add-in's entry class that the ACT! host loads: it puts the host's application, its framework and the
''' command line's Key=Value pairs into Globals.Args and has the plug-in loader load the plug-ins folder
''' (whose driver then hooks logon and logoff).
''' </summary>
Public Class DashboardAddIn
    Implements Act.UI.IPlugin

    Public Sub OnLoad(ByVal application As Act.UI.ActApplication) Implements Act.UI.IPlugin.OnLoad
        Logging.WriteToLog("Add-in loading", Logging.DiagnosticLevel.InfoLog)
        For Each Arg As String In Environment.GetCommandLineArgs()
            Dim i As Integer = Arg.IndexOf("="c)
            If i > 0 Then Globals.Args(Arg.Substring(0, i)) = Arg.Substring(i + 1)
        Next
        Globals.Args("ActApplication") = application
        If application IsNot Nothing Then
            Globals.Args("ActFramework") = application.ActFramework
            For Each AddIn As Act.UI.IPlugin In application.PlugIns
                If AddIn IsNot Me Then Globals.Args(AddIn.GetType.FullName) = AddIn
            Next
        End If
        Globals.Plugins.LoadPanelTypes()
    End Sub

    Public Sub OnUnLoad() Implements Act.UI.IPlugin.OnUnLoad
        Logging.WriteToLog("Add-in unloaded", Logging.DiagnosticLevel.InfoLog)
    End Sub
End Class
