' Finds plugin types in the DLLs of Globals.PluginsFolder and serves them to the rest of the
' program. LoadPanelTypes loads each DLL whose name contains "Panels" and sorts its public,
' non-abstract types: BasePanel descendants are keyed by their shared PanelName into PanelTypes,
' and other types are checked by interface name to become drivers, data components or display
' types. The query methods then read PanelTypes and the shared properties PanelName, DisplayGroup
' and SecurityLevel through reflection. LoadPanelTypes has to run first; before that, the lookups
' find nothing and the lists are empty.
Imports System.Reflection
Imports System.IO

Public Class PluginController

    ' Holds on to all the found IPluginDriver objects.
    Private Drivers As New ArrayList
    ' All the panel Types in plugin assemblies are added here, keyed off of the panel name
    Private _PanelTypes As Hashtable
    ' Holds on to all the found IDataComponent objects.
    Private _Components As New ArrayList
    ''' <summary>
    ''' Types implementing an interface named IDisplayType; unlike data components, these are kept
    ''' whether or not their DLL held a driver.
    ''' </summary>
    Private _DisplayTypes As New ArrayList

    ''' <summary>
    ''' Created lazily, so the lookups below work before any loading and simply find no panels.
    ''' </summary>
    Private ReadOnly Property PanelTypes() As Hashtable
        Get
            If _PanelTypes Is Nothing Then _PanelTypes = New Hashtable()
            Return _PanelTypes
        End Get
    End Property

    Friend ReadOnly Property Components() As ArrayList
        Get
            Return _Components
        End Get
    End Property

    Friend ReadOnly Property DisplayTypes() As ArrayList
        Get
            Return _DisplayTypes
        End Get
    End Property

    ''' <summary>
    ''' Keys come back in Hashtable order, not the order the panels were found, in a 1-based Visual
    ''' Basic Collection.
    ''' </summary>
    Public Function GetPanelTypeNames() As Collection
        Dim lists As New Collection

        For Each key As String In PanelTypes.Keys
            lists.Add(key)
        Next
        Return lists
    End Function
    ''' <summary>
    ''' Returns Nothing for a name never registered, for example when its DLL failed to load or its
    ''' LoadCondition returned False.
    ''' </summary>
    Public Function GetPanelType(ByVal PanelName As String) As Type
        If PanelTypes.ContainsKey(PanelName) Then
            Return DirectCast(PanelTypes(PanelName), Type)
        Else
            Return Nothing
        End If
    End Function
    Public Function GetComponentTypes() As ArrayList
        Return Components
    End Function
    ''' <summary>
    ''' An unknown name yields Nothing from the Hashtable, so the result falls through to an empty
    ''' string, as it does for a panel with no DisplayGroup property.
    ''' </summary>
    Public Function GetPanelDisplayGroup(ByVal PanelName As String) As String
        Dim PanelType As Type = DirectCast(PanelTypes(PanelName), Type)
        If PanelType IsNot Nothing Then
            Dim props As PropertyInfo() = PanelType.GetProperties
            If System.Array.Exists(props, New System.Predicate(Of PropertyInfo)(AddressOf predicateDisplayGroup)) Then
                ' The target is Nothing, so DisplayGroup must be a shared property; its value is
                ' converted to String implicitly.
                Dim PanelDisplayGroup As String = PanelType.InvokeMember("DisplayGroup", BindingFlags.GetProperty, Nothing, Nothing, Nothing)
                Return PanelDisplayGroup
            End If
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Reads the same shared PanelName that LoadPanelTypes used as the key, so for a registered
    ''' type this returns its key in PanelTypes.
    ''' </summary>
    Public Function GetPanelName(ByVal PanelType As Type) As String
        If PanelType IsNot Nothing Then
            Dim props As PropertyInfo() = PanelType.GetProperties
            If System.Array.Exists(props, New System.Predicate(Of PropertyInfo)(AddressOf predicatePanelName)) Then
                Dim PanelName As String = PanelType.InvokeMember("PanelName", BindingFlags.GetProperty, Nothing, Nothing, Nothing)
                Return PanelName
            End If
        End If
        Return ""
    End Function
    Public Function GetNewInstance(ByVal PanelType As Type, ByVal ID As String) As BasePanel
        Dim ass As Assembly = PanelType.Assembly

        ' The type is looked up again by full name, ignoring case, and must have a constructor
        ' that takes the single ID string.
        Return CType(ass.CreateInstance(PanelType.FullName, True, 0, Nothing, New Object() {ID}, Nothing, Nothing), BasePanel)
    End Function
    Public Function IsAllowed(ByVal Panel As Type) As Boolean
        ' Edition "None" lets every panel through, whatever its SecurityLevel.
        If Globals.Edition = "None" Then
            Return True
        End If
        Dim SecurityLevel As String
        Try
            Dim props As PropertyInfo() = Panel.GetProperties
            ' A type with no SecurityLevel property, or one whose read throws, is treated as
            ' "Express"; for example, such a panel is allowed only when Globals.IsExpressEdition
            ' is True.
            If System.Array.Exists(props, New System.Predicate(Of PropertyInfo)(AddressOf predicateSecurityLevel)) Then
                SecurityLevel = Panel.InvokeMember("SecurityLevel", BindingFlags.GetProperty, Nothing, Nothing, Nothing)
            Else
                SecurityLevel = "Express"
            End If
        Catch ex As Exception
            SecurityLevel = "Express"
        End Try

        Dim result As Boolean = False
        ' Any level not listed below leaves result False, so the panel is refused. Matching is
        ' exact, including case and the space in "WelvoVia Results".
        Select Case SecurityLevel
            Case "Express"
                If Globals.IsExpressEdition Then result = True
            Case "Personal"
                If Globals.IsPersonalEdition Then result = True
            Case "Manager"
                If Globals.IsManagerEdition Then result = True
            Case "Admin"
                If Globals.IsAdminEdition Then result = True
            Case "Alerts"
                If Globals.IsAlertsEdition Then result = True
            Case "WelvoVia Results"
                If Globals.IsWelvoViaEdition Then result = True
        End Select
        Return result
    End Function
    Public Sub LoadPanelTypes()
        Logging.WriteToLog("Loading Plugins", Logging.DiagnosticLevel.InfoLog)
        Logging.WriteToLog("Plugin Folder: " & Globals.PluginsFolder, Logging.DiagnosticLevel.InfoLog)
        Dim PluginsFolder As String = Globals.PluginsFolder
        Dim ass As [Assembly]

        If Not Directory.Exists(PluginsFolder) Then
            Logging.WriteToLog("Cannot find plugins folder", Logging.DiagnosticLevel.ErrorLog)
            Return
        End If

        ass = Nothing
        ' Only the top level of the folder is searched, not subfolders.
        Dim files() As String = Directory.GetFileSystemEntries(PluginsFolder, "*.dll")
        Logging.WriteToLog("Found " & files.Length & " dll files in the plugins folder", Logging.DiagnosticLevel.InfoLog)
        For i As Integer = 0 To files.Length - 1
            Try
                Logging.WriteToLog("Checking " & files(i) & " to see if it is valid.", Logging.DiagnosticLevel.InfoLog)
                ' The match is case-sensitive, so SalesPanels.dll is loaded and salespanels.dll or
                ' Sales.dll is ignored.
                If System.IO.Path.GetFileName(files(i)).IndexOf("Panels") >= 0 Then
                    Logging.WriteToLog("Found a Panels dll file " & files(i), Logging.DiagnosticLevel.InfoLog)
                    ' A file that is not a .NET assembly makes LoadFrom throw; the outer catch
                    ' logs it as "Ex1" and the loop moves to the next file.
                    ass = Assembly.LoadFrom(files(i))
                    Dim types As Type() = Nothing
                    ' If GetTypes throws a ReflectionTypeLoadException, the loader errors are
                    ' logged and the types that did load are still scanned.
                    Try
                        types = ass.GetTypes()
                    Catch ex As ReflectionTypeLoadException
                        Logging.WriteToLog("Some types could not be loaded from " & files(i), Logging.DiagnosticLevel.ErrorLog, ex)
                        If ex.LoaderExceptions IsNot Nothing Then
                            For Each LE As Exception In ex.LoaderExceptions
                                If LE IsNot Nothing Then Logging.WriteToLog("Some types could not be loaded from " & files(i), Logging.DiagnosticLevel.ErrorLog, LE)
                            Next
                        End If
                        ' Types holds Nothing for every type that failed to load, which is why
                        ' each type is checked for Nothing below.
                        types = ex.Types
                        If ex.LoaderExceptions IsNot Nothing AndAlso ex.LoaderExceptions(0).Message.Contains("Could not load file or assembly 'Act.Framework") Then
                        End If
                    End Try

                    If types IsNot Nothing Then
                        'loop through types
                        Dim IsPlugin As Boolean = False
                        Dim typeList As New ArrayList
                        For Each type As Type In types
                            Try
                                ' Interfaces carry the Abstract attribute, so this test also keeps
                                ' them out of the base-class walk and the interface scan.
                                If type IsNot Nothing AndAlso type.IsPublic AndAlso (type.Attributes And TypeAttributes.Abstract) <> TypeAttributes.Abstract Then
                                    If IsOfTypeBaseControl(type) Then
                                        Try
                                            ' AllowedToUse, if present, is read as a shared
                                            ' property and a False value drops the panel before
                                            ' LoadCondition is ever called.
                                            If System.Array.Exists(type.GetMembers, New System.Predicate(Of MemberInfo)(AddressOf predicateAllowedToUse)) Then
                                                'check to see if the panel is allowed to be used
                                                If type.InvokeMember("AllowedToUse", BindingFlags.GetProperty, Nothing, Nothing, Nothing) = True Then
                                                    If System.Array.Exists(type.GetMembers, New System.Predicate(Of MemberInfo)(AddressOf predicateLoadCondition)) Then
                                                        ' LoadCondition, if present, is called as a shared
                                                        ' method with no arguments; only a True result
                                                        ' registers the panel.
                                                        If type.InvokeMember("LoadCondition", BindingFlags.InvokeMethod, Nothing, Nothing, Nothing) = True Then
                                                            Logging.WriteToLog("Found valid panel - " & type.InvokeMember("PanelName", BindingFlags.GetProperty, Nothing, Nothing, Nothing), Logging.DiagnosticLevel.InfoLog)
                                                            ' Add throws on a PanelName already in the table;
                                                            ' the catch below logs it, and the type registered
                                                            ' first keeps the name.
                                                            PanelTypes.Add(type.InvokeMember("PanelName", BindingFlags.GetProperty, Nothing, Nothing, Nothing), type)
                                                        End If
                                                    Else
                                                        Logging.WriteToLog("Found valid panel - " & type.InvokeMember("PanelName", BindingFlags.GetProperty, Nothing, Nothing, Nothing), Logging.DiagnosticLevel.InfoLog)
                                                        PanelTypes.Add(type.InvokeMember("PanelName", BindingFlags.GetProperty, Nothing, Nothing, Nothing), type)
                                                    End If
                                                End If
                                            Else
                                                ' Without AllowedToUse the panel is gated by
                                                ' LoadCondition alone, and with neither member it is
                                                ' always registered.
                                                If System.Array.Exists(type.GetMembers, New System.Predicate(Of MemberInfo)(AddressOf predicateLoadCondition)) Then
                                                    If type.InvokeMember("LoadCondition", BindingFlags.InvokeMethod, Nothing, Nothing, Nothing) = True Then
                                                        Logging.WriteToLog("Found valid panel - " & type.InvokeMember("PanelName", BindingFlags.GetProperty, Nothing, Nothing, Nothing), Logging.DiagnosticLevel.InfoLog)
                                                        PanelTypes.Add(type.InvokeMember("PanelName", BindingFlags.GetProperty, Nothing, Nothing, Nothing), type)
                                                    End If
                                                Else
                                                    Logging.WriteToLog("Found valid panel - " & type.InvokeMember("PanelName", BindingFlags.GetProperty, Nothing, Nothing, Nothing), Logging.DiagnosticLevel.InfoLog)
                                                    PanelTypes.Add(type.InvokeMember("PanelName", BindingFlags.GetProperty, Nothing, Nothing, Nothing), type)
                                                End If
                                            End If
                                        Catch ex As Exception
                                            Logging.WriteToLog("There was an error evaluating potential plugins.", Logging.DiagnosticLevel.ErrorLog, ex)
                                        End Try
                                    Else
                                        ' Interfaces are matched by simple name only, and a type
                                        ' that implements several of them is handled for each one.
                                        For Each FaceType As Type In type.GetInterfaces
                                            If FaceType.Name = "IPluginDriver" Then
                                                'found a Driver
                                                Dim tempdriver As IPluginDriver = DirectCast(System.Activator.CreateInstance(type), IPluginDriver)
                                                Logging.WriteToLog("Found plugin driver in " & files(i), Logging.DiagnosticLevel.InfoLog)
                                                ' A driver whose Init returns False is dropped and
                                                ' does not enable its DLL's data components.
                                                If (tempdriver.Init() = True) Then
                                                    Drivers.Add(tempdriver)
                                                    IsPlugin = True
                                                End If
                                            ElseIf FaceType.Name = "IDataComponent" Then
                                                'found a datacomponent
                                                Logging.WriteToLog("Found data component " & type.Name, Logging.DiagnosticLevel.InfoLog)
                                                ' Held back in typeList rather than added at once,
                                                ' because a driver found later in the same DLL still
                                                ' counts.
                                                typeList.Add(type)
                                            ElseIf FaceType.Name = "IDisplayType" Then
                                                Logging.WriteToLog("Found display type " & type.Name, Logging.DiagnosticLevel.InfoLog)
                                                DisplayTypes.Add(type)
                                            End If
                                        Next
                                    End If
                                End If
                            Catch rtle As ReflectionTypeLoadException
                                For Each TLE As Exception In rtle.LoaderExceptions
                                    Logging.WriteToLog("RTLE", Logging.DiagnosticLevel.ErrorLog, TLE)
                                Next
                            Catch tle As TypeLoadException
                                Logging.WriteToLog("TLE", Logging.DiagnosticLevel.ErrorLog, tle)
                                If tle.InnerException IsNot Nothing Then
                                    Logging.WriteToLog("TLE Inner: " & tle.InnerException.ToString, Logging.DiagnosticLevel.ErrorLog, tle.InnerException)
                                End If
                            Catch ex As Exception
                                Logging.WriteToLog("", Logging.DiagnosticLevel.ErrorLog, ex)
                            End Try
                        Next
                        ' A DLL's data components become available only when that same DLL held a
                        ' driver whose Init returned True.
                        For Each typeToAdd As Object In typeList
                            If IsPlugin Then Components.Add(typeToAdd)
                        Next
                    End If
                End If
            Catch rtle As ReflectionTypeLoadException
                ' These catches cover one whole file, so a failure here abandons the rest of that
                ' DLL but not the remaining files.
                Logging.WriteToLog("RTLE1", Logging.DiagnosticLevel.ErrorLog, rtle)
                For Each TLE As Exception In rtle.LoaderExceptions
                    Logging.WriteToLog("RTLE1", Logging.DiagnosticLevel.ErrorLog, TLE)
                    If TLE.InnerException IsNot Nothing Then Logging.WriteToLog("TLE1 Inner", Logging.DiagnosticLevel.ErrorLog, TLE.InnerException)
                Next
            Catch tle As TypeLoadException
                Logging.WriteToLog("TLE1", Logging.DiagnosticLevel.ErrorLog, tle)
                If tle.InnerException IsNot Nothing Then Logging.WriteToLog("TLE1 Inner", Logging.DiagnosticLevel.ErrorLog, tle.InnerException)
            Catch ex As Exception
                Logging.WriteToLog("Ex1", Logging.DiagnosticLevel.ErrorLog, ex)
            End Try
        Next i
    End Sub
    ''' <summary>
    ''' Matches any member kind named exactly AllowedToUse; the comparison is case-sensitive.
    ''' </summary>
    Private Function predicateAllowedToUse(Of T As MemberInfo)(ByVal item As T) As Boolean
        If item.Name = "AllowedToUse" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' As with AllowedToUse, the check is only on the name, so a LoadCondition property or field
    ''' would pass this test as well.
    ''' </summary>
    Private Function predicateLoadCondition(Of T As MemberInfo)(ByVal item As T) As Boolean
        If item.Name = "LoadCondition" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Used with GetProperties, so only a property, of any access the reflection call returns,
    ''' named exactly SecurityLevel counts.
    ''' </summary>
    Private Function predicateSecurityLevel(Of T As PropertyInfo)(ByVal item As T) As Boolean
        If item.Name = "SecurityLevel" Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function predicateDisplayGroup(Of T As PropertyInfo)(ByVal item As T) As Boolean
        If item.Name = "DisplayGroup" Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function predicatePanelName(Of T As PropertyInfo)(ByVal item As T) As Boolean
        If item.Name = "PanelName" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Walks up the base-type chain until it reaches BasePanel or Object; for MyPanel inheriting
    ''' ChartPanel inheriting BasePanel, the second step returns True, while BasePanel itself
    ''' returns False.
    ''' </summary>
    Private Function IsOfTypeBaseControl(ByVal Type As Type) As Boolean
        If Type.BaseType Is GetType(BasePanel) Then
            Return True
        ElseIf Not Type.BaseType Is GetType(Object) Then
            Return IsOfTypeBaseControl(Type.BaseType)
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Follows the same walk as IsOfTypeBaseControl but returns the BasePanel type reached, or
    ''' Nothing when the chain ends at Object.
    ''' </summary>
    Private Function GetInnerBaseControl(ByVal Type As Type) As Type
        If Type.BaseType Is GetType(BasePanel) Then
            Return Type.BaseType
        ElseIf Not Type.BaseType Is GetType(Object) Then
            Return GetInnerBaseControl(Type.BaseType)
        Else
            Return Nothing
        End If
    End Function
End Class
