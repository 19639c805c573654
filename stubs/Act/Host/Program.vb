' Stand-in for the ACT! host program. Usage (run from out/):
'   mono ActHost.exe [db=<file>] [user=<name>] [password=<pw>] [Key=Value ...] [<command id>]
' Logs the user on to the demo database, creates the main window, loads every public non-abstract Act.UI.IPlugin class
' found in the *.dll files of its own folder, calls OnLoad, raises AfterLogon, shows the window and, when an argument
' names a registered command, runs it once the add-ins' navigation-bar groups are in. Closing the window raises
' BeforeLogoff, then OnUnLoad.
Imports Act.Framework
Imports Act.UI
Imports Infragistics.Win.UltraWinExplorerBar

Namespace ActHost
    Public Module Program
        ''' <summary>The first user of the demo database (stubs/Act/Framework/ActDemo.sql), used when no user= is given.</summary>
        Private Const DemoUser As String = "Chris Huffman"
        Private startCommand As String
        ''' <summary>How long the start command waits for an add-in's navigation-bar group (the dashboard's comes 1 s after log-on).</summary>
        Private Const GroupWaitMs As Integer = 15000
        Private ReadOnly startTimer As New Timer With {.Interval = 250}
        Private mainWindow As ActApplication
        Private navigationBar As UltraExplorerBar
        Private hostGroups As Integer
        Private waitedMs As Integer

        <STAThread>
        Public Function Main(args As String()) As Integer
            Dim folder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
            Dim db = Path.Combine(folder, "ActDemo.db"), user As String = Nothing, password = ""
            For Each a In args
                Dim eq = a.IndexOf("="c)
                Dim name = If(eq > 0, a.Substring(0, eq).ToLowerInvariant(), "")
                Select Case name
                    Case "db" : db = Path.GetFullPath(a.Substring(eq + 1))
                    Case "user" : user = a.Substring(eq + 1)
                    Case "password" : password = a.Substring(eq + 1)
                    Case "" : startCommand = a
                End Select
            Next

            Application.EnableVisualStyles()
            ' Like the real host, an error in an add-in's window event is reported instead of ending the program.
            AddHandler Application.ThreadException, AddressOf ReportThreadException
            Dim framework As New ActFramework()
            Try
                framework.LogOn(db, If(user, DemoUser), password)
            Catch ex As Exception
                Console.Error.WriteLine("ActHost: logon failed: " & ex.Message)
                Return 1
            End Try

            Dim app As New ActApplication(framework)
            Dim plugins = app.PlugIns
            For Each file In Directory.GetFiles(folder, "*.dll").OrderBy(Function(f) f)
                For Each t In PluginTypes(file)
                    Try
                        plugins.Add(CType(Activator.CreateInstance(t), IPlugin))
                    Catch ex As Exception
                        Console.Error.WriteLine("ActHost: add-in " & t.FullName & " failed to load: " & ex.ToString())
                    End Try
                Next
            Next
            For Each plugin In plugins.ToArray()
                Try
                    plugin.OnLoad(app)
                    Console.WriteLine("ActHost: loaded add-in " & plugin.GetType().FullName)
                Catch ex As Exception
                    plugins.Remove(plugin)
                    Console.Error.WriteLine("ActHost: add-in " & plugin.GetType().FullName & " failed to load: " & ex.ToString())
                End Try
            Next
            app.OnAfterLogon()

            If startCommand IsNot Nothing Then
                mainWindow = app
                navigationBar = CType(app.Controls.Find("ultraExplorerBar1", True)(0), UltraExplorerBar)
                hostGroups = navigationBar.Groups.Count
                AddHandler app.Shown, AddressOf WaitForNavigationGroups
            End If
            Application.Run(app)

            For Each p In plugins
                Try
                    p.OnUnLoad()
                Catch ex As Exception
                    Console.Error.WriteLine("ActHost: add-in unload failed: " & ex.Message)
                End Try
            Next
            If framework.IsLoggedOn Then framework.LogOff()
            Return 0
        End Function

        Private Sub ReportThreadException(sender As Object, e As Threading.ThreadExceptionEventArgs)
            Console.Error.WriteLine("ActHost: " & e.Exception.ToString())
            MessageBox.Show(e.Exception.Message, "ACT!", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

        ''' <summary>The navigation bar is filled in after log-on and add-ins add their groups to it then (by polling), so the start command waits for them.</summary>
        Private Sub WaitForNavigationGroups(sender As Object, e As EventArgs)
            AddHandler startTimer.Tick, AddressOf RunStartCommand
            startTimer.Start()
        End Sub

        ''' <summary>Runs the command named on the command line once an add-in's group is in the navigation bar, or when none came in GroupWaitMs.</summary>
        Private Sub RunStartCommand(sender As Object, e As EventArgs)
            waitedMs += startTimer.Interval
            If navigationBar.Groups.Count = hostGroups AndAlso waitedMs < GroupWaitMs Then Return
            startTimer.Stop()
            If Not mainWindow.ExecuteCommand(startCommand) Then Console.Error.WriteLine("ActHost: no registered command " & startCommand)
        End Sub

        ''' <summary>The public non-abstract classes of the file that implement IPlugin (none if it is no .NET assembly).</summary>
        Private Function PluginTypes(file As String) As IEnumerable(Of Type)
            Try
                Dim asm = Assembly.LoadFrom(file)
                Dim types As Type()
                Try
                    types = asm.GetTypes()
                Catch ex As ReflectionTypeLoadException
                    types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
                End Try
                Return types.Where(Function(t) t.IsClass AndAlso t.IsPublic AndAlso Not t.IsAbstract AndAlso GetType(IPlugin).IsAssignableFrom(t)).ToList()
            Catch ex As Exception
                Return New Type() {}
            End Try
        End Function

    End Module
End Namespace
