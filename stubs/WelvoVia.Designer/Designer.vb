' Stands in for the maker's separate custom-tables product: its host object (custom table manager, relationships,
' personal settings), its custom tables and relationships read from the ACT! stand-in's database, and its add-in entry.
Imports Act.Framework
Imports Act.Framework.ComponentModel
Imports Act.Framework.CustomEntities

Namespace WelvoVia.Designer

    ''' <summary>The product's host object over a logged-on ACT! framework.</summary>
    Public Class Designer
        Private ReadOnly _fw As ActFramework
        Private _ctm As CustomTableManager

        Public Sub New(framework As ActFramework)
            _fw = framework
            Settings("MergeFolder") = Path.Combine(Path.GetTempPath(), "WelvoVia Designer", "Merge")
            Settings("OpenMergedFiles") = "True"
        End Sub

        Public ReadOnly Property ActFwk As ActFramework
            Get
                Return _fw
            End Get
        End Property

        ''' <summary>The custom tables, read from the database on first use (the framework must be logged on by then).</summary>
        Public ReadOnly Property CTM As CustomTableManager
            Get
                If _ctm Is Nothing AndAlso _fw IsNot Nothing AndAlso _fw.IsLoggedOn Then _ctm = New CustomTableManager(Me)
                Return _ctm
            End Get
        End Property

        ''' <summary>Every relationship of every custom table.</summary>
        Public ReadOnly Property Relationships As List(Of Relationship)
            Get
                If CTM Is Nothing Then Return New List(Of Relationship)
                Return CTM.AllRelationships
            End Get
        End Property

        ''' <summary>Personal settings (name, value); MergeFolder and OpenMergedFiles are used by the merge.</summary>
        Public ReadOnly Property Settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub SavePersonalSettingsToFile(fileName As String)
            Dim dir = Path.GetDirectoryName(fileName)
            If dir <> "" Then Directory.CreateDirectory(dir)
            Using w = XmlWriter.Create(fileName, New XmlWriterSettings With {.Indent = True})
                w.WriteStartElement("DesignerPersonalSettings")
                w.WriteAttributeString("Database", If(_fw Is Nothing, "", _fw.CurrentDatabase))
                If _fw IsNot Nothing AndAlso _fw.CurrentUser IsNot Nothing Then w.WriteAttributeString("User", _fw.CurrentUser.UserLogOn)
                For Each kv In Settings
                    w.WriteStartElement("Setting")
                    w.WriteAttributeString("Name", kv.Key)
                    w.WriteAttributeString("Value", kv.Value)
                    w.WriteEndElement()
                Next
                If _ctm IsNot Nothing Then
                    For Each t In _ctm.CustomTables
                        w.WriteStartElement("CustomTable")
                        w.WriteAttributeString("Name", t.Name)
                        w.WriteAttributeString("DisplayName", t.DisplayName)
                        w.WriteEndElement()
                    Next
                End If
                w.WriteEndElement()
            End Using
        End Sub

        ''' <summary>Runs a query on the logged-on database through ACT!'s command loader and processor.</summary>
        Friend Function Query(sql As String) As DataTable
            Dim sm = _fw.SessionManager
            Dim loader = DirectCast(sm.GetType().GetProperty("CommandLoader", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).GetValue(sm, Nothing), Act.Framework.Database.CommandLoader)
            Return New Act.Framework.Database.CommandProcessor().ExecuteQuery(loader.ConnectionString, sql)
        End Function
    End Class

    ''' <summary>The custom tables of the database and their relationships.</summary>
    Public Class CustomTableManager
        Private ReadOnly _tables As New CustomTableCollection()
        Friend ReadOnly AllRelationships As New List(Of Relationship)

        Friend Sub New(designer As Designer)
            Dim fw = designer.ActFwk
            ' the custom tables and the entities they may be linked to, as the database records them
            Dim defs As New List(Of KeyValuePair(Of CustomEntityDescriptor, String))
            Try
                For Each r As DataRow In designer.Query("SELECT NAME, PARENTS FROM TBL_SYSENTITY WHERE ISCUSTOM = 1").Rows
                    Dim d = fw.CustomEntities.GetCustomEntityDescriptor(CStr(r("NAME")))
                    If d IsNot Nothing Then defs.Add(New KeyValuePair(Of CustomEntityDescriptor, String)(d, If(TryCast(r("PARENTS"), String), "")))
                Next
            Catch ex As Exception
                For Each d In fw.CustomEntities.GetCustomSubEntities()
                    defs.Add(New KeyValuePair(Of CustomEntityDescriptor, String)(d, ""))
                Next
            End Try
            For Each kv In defs
                Dim parents = kv.Key.ParentEntity
                For Each p In kv.Value.Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Select Case p.Trim().ToUpperInvariant()
                        Case "CONTACT" : parents = parents Or ParentEntity.Contacts
                        Case "COMPANY" : parents = parents Or ParentEntity.Companies
                        Case "GROUP" : parents = parents Or ParentEntity.Groups
                        Case "OPPORTUNITY" : parents = parents Or ParentEntity.Opportunities
                    End Select
                Next
                _tables.Add(New CustomTable(kv.Key, fw.CustomEntities.GetSubEntityManager(Of CustomSubEntity)(kv.Key), parents))
            Next
            ' links to the ACT! entities (through the <ENTITY>_<TABLE> link tables)
            For Each t In _tables
                For Each p In {ParentEntity.Contacts, ParentEntity.Companies, ParentEntity.Groups, ParentEntity.Opportunities}
                    If (t.Parents And p) <> p Then Continue For
                    Dim ent = ACTEntity.ForParent(fw, p)
                    Dim parentName = ent.DisplayName.ToUpperInvariant()
                    AllRelationships.Add(New Relationship With {.RelationshipName = parentName & "_" & t.Name.ToUpperInvariant().Replace(" ", ""),
                        .ChildTableName = t.Name, .ParentTableName = ent.DisplayName, .ParentTable = ent, .ChildTableFieldName = parentName & "ID"})
                Next
            Next
            ' lookup fields of a custom table pointing at another table: its key columns of another view ("FIELD>PARENT")
            Try
                For Each r As DataRow In designer.Query("SELECT Provider_ViewName, FunctionColumn || '>' || ViewName FROM ACT_COLUMNS WHERE ActDataType = 'KeyID' AND ViewName <> Provider_ViewName").Rows
                    Dim child = _tables(CStr(r(0)))
                    If child Is Nothing Then Continue For
                    Dim parts = CStr(r(1)).Split(">"c)
                    Dim fd = child.FindField(parts(0))
                    If fd Is Nothing OrElse parts(0).Equals(child.Name.Replace(" ", "") & "ID", StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim parentTable = _tables(parts(1))
                    Dim ent = If(parentTable IsNot Nothing, ACTEntity.ForCustomTable(parentTable), ACTEntity.ForName(fw, parts(1)))
                    If ent Is Nothing Then Continue For
                    AllRelationships.Add(New Relationship With {.RelationshipName = child.Name & "." & parts(0), .ChildTableName = child.Name,
                        .ParentTableName = If(parentTable IsNot Nothing, parentTable.Name, ent.DisplayName), .ParentTable = ent, .ChildTableFieldName = parts(0),
                        .ChildTableField = New Field With {.FieldName = parts(0), .FieldDescriptor = New ACTFieldDescriptor(fd)}})
                Next
            Catch ex As Exception
                Trace.WriteLine("Custom table lookup fields were not read: " & ex.Message)
            End Try
            For Each t In _tables
                Dim n = t.Name
                t.Relationships.AddRange(AllRelationships.Where(Function(r) String.Equals(r.ChildTableName, n, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(r.ParentTableName, n, StringComparison.OrdinalIgnoreCase)))
            Next
        End Sub

        Public ReadOnly Property CustomTables As CustomTableCollection
            Get
                Return _tables
            End Get
        End Property

        ''' <summary>The table with this display name (or name); Nothing if there is none.</summary>
        Public Function CustomTable(name As String) As CustomTable
            Return _tables(name)
        End Function
    End Class

    Public Class CustomTableCollection
        Implements IEnumerable(Of CustomTable)
        Private ReadOnly _items As New List(Of CustomTable)
        Friend Sub Add(t As CustomTable)
            _items.Add(t)
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property
        ''' <summary>By display name or name, case-insensitive; Nothing if unknown (the only indexer: callers pass names, also Nothing).</summary>
        Default Public ReadOnly Property Item(name As String) As CustomTable
            Get
                Return If(_items.FirstOrDefault(Function(t) String.Equals(t.DisplayName, name, StringComparison.OrdinalIgnoreCase)),
                    _items.FirstOrDefault(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(t.Name.Replace(" ", ""), name, StringComparison.OrdinalIgnoreCase)))
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of CustomTable) Implements IEnumerable(Of CustomTable).GetEnumerator
            Return _items.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    ''' <summary>A custom sub-entity table: its ACT! manager, the entities it may link to, its relationships and screens.</summary>
    Public Class CustomTable
        Private ReadOnly _desc As CustomEntityDescriptor
        Private ReadOnly _manager As CustomSubEntityManager(Of CustomSubEntity)
        Friend ReadOnly Parents As ParentEntity

        Friend Sub New(desc As CustomEntityDescriptor, manager As CustomSubEntityManager(Of CustomSubEntity), parents As ParentEntity)
            _desc = desc
            _manager = manager
            Me.Parents = parents
            Screens.Add(New Screen(Me))
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return _desc.Name
            End Get
        End Property
        Public ReadOnly Property DisplayName As String
            Get
                Return _desc.DisplayName
            End Get
        End Property
        Public ReadOnly Property AllowedLinkToContact As Boolean
            Get
                Return (Parents And ParentEntity.Contacts) = ParentEntity.Contacts
            End Get
        End Property
        Public ReadOnly Property AllowedLinkToCompany As Boolean
            Get
                Return (Parents And ParentEntity.Companies) = ParentEntity.Companies
            End Get
        End Property
        Public ReadOnly Property AllowedLinkToGroup As Boolean
            Get
                Return (Parents And ParentEntity.Groups) = ParentEntity.Groups
            End Get
        End Property
        Public ReadOnly Property AllowedLinkToOpportunity As Boolean
            Get
                Return (Parents And ParentEntity.Opportunities) = ParentEntity.Opportunities
            End Get
        End Property
        ''' <summary>The ACT! manager of the table's records.</summary>
        Public ReadOnly Property Manager As CustomSubEntityManager(Of CustomSubEntity)
            Get
                Return _manager
            End Get
        End Property
        Public ReadOnly Property Relationships As New List(Of Relationship)
        Public ReadOnly Property Screens As New List(Of Screen)

        Friend Function FindField(column As String) As DBFieldDescriptor
            Return _manager.GetCustomEntityFieldDescriptors().FirstOrDefault(Function(f) f.Name.Equals(column, StringComparison.OrdinalIgnoreCase) OrElse f.Name.EndsWith("." & column, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
    End Class

    ''' <summary>An entry screen of a custom table.</summary>
    Public Class Screen
        Private ReadOnly _table As CustomTable
        Friend Sub New(table As CustomTable)
            _table = table
        End Sub
        ''' <summary>A new record form of the table each time.</summary>
        Public ReadOnly Property EntityForm As SubEntityForm
            Get
                Return New SubEntityForm(_table)
            End Get
        End Property
    End Class

    ''' <summary>A link between a custom table (child) and its parent entity, by link table (ChildTableField Nothing) or by a lookup field.</summary>
    Public Class Relationship
        Public Property RelationshipName As String
        Public Property ChildTableField As Field
        Public Property ChildTableFieldName As String
        Public Property ChildTableName As String
        Public Property ParentTableName As String
        Public Property ParentTable As ACTEntity
    End Class

    ''' <summary>A field of an entity; FieldDescriptor is an ACTFieldDescriptor for custom-table fields, else ACT!'s own descriptor.</summary>
    Public Class Field
        Public Property FieldName As String
        Public Property FieldAlias As String
        Public Property FieldDescriptor As Object
        Public Property IsContactField As Boolean
        Public Property IsCompanyField As Boolean
        Public Property IsGroupField As Boolean
    End Class

    Public Class ACTFieldDescriptor
        Public Sub New(fd As DBFieldDescriptor)
            FieldDescriptor = fd
        End Sub
        Public ReadOnly Property FieldDescriptor As DBFieldDescriptor
    End Class

    ''' <summary>An entity that a relationship points at, with its fields.</summary>
    Public Class ACTEntity
        Public Property DisplayName As String
        Public Property EntityType As MetaDataManager.EntityTypes
        Public ReadOnly Property FieldDescriptors As New List(Of Field)

        Friend Shared Function ForParent(fw As ActFramework, p As ParentEntity) As ACTEntity
            Select Case p
                Case ParentEntity.Contacts : Return Make("Contact", MetaDataManager.EntityTypes.Contacts, fw.Contacts.GetContactFieldDescriptors())
                Case ParentEntity.Companies : Return Make("Company", MetaDataManager.EntityTypes.Companies, fw.Companies.GetFieldDescriptors())
                Case ParentEntity.Groups : Return Make("Group", MetaDataManager.EntityTypes.Groups, fw.Groups.GetFieldDescriptors())
                Case Else : Return Make("Opportunity", MetaDataManager.EntityTypes.Opportunities, fw.Opportunities.GetFieldDescriptors())
            End Select
        End Function
        Friend Shared Function ForName(fw As ActFramework, name As String) As ACTEntity
            Select Case name.Trim().ToUpperInvariant()
                Case "CONTACT" : Return ForParent(fw, ParentEntity.Contacts)
                Case "COMPANY" : Return ForParent(fw, ParentEntity.Companies)
                Case "GROUP" : Return ForParent(fw, ParentEntity.Groups)
                Case "OPPORTUNITY" : Return ForParent(fw, ParentEntity.Opportunities)
                Case "ACTIVITY" : Return Make("Activity", MetaDataManager.EntityTypes.Activities, fw.Activities.GetFieldDescriptors())
            End Select
            Return Nothing
        End Function
        Friend Shared Function ForCustomTable(t As CustomTable) As ACTEntity
            Dim e As New ACTEntity With {.DisplayName = t.DisplayName, .EntityType = MetaDataManager.EntityTypes.CustomTables}
            For Each fd In t.Manager.GetCustomEntityFieldDescriptors()
                e.FieldDescriptors.Add(New Field With {.FieldName = fd.Name, .FieldDescriptor = New ACTFieldDescriptor(fd)})
            Next
            Return e
        End Function
        Private Shared Function Make(name As String, type As MetaDataManager.EntityTypes, fds As DBFieldDescriptor()) As ACTEntity
            Dim e As New ACTEntity With {.DisplayName = name, .EntityType = type}
            For Each fd In fds
                e.FieldDescriptors.Add(New Field With {.FieldName = fd.Name, .FieldDescriptor = fd})
            Next
            Return e
        End Function
    End Class

    Public Class MetaDataManager
        Public Enum EntityTypes
            Activities
            Contacts
            Companies
            Groups
            Opportunities
            CustomTables
        End Enum
    End Class

    ''' <summary>The ACT! add-in entry of the product: creates the Designer over the host's framework.</summary>
    Public Class DesignerAddIn
        Implements Act.UI.IPlugin
        Public Property Designer As Designer

        Public Sub OnLoad(application As Act.UI.ActApplication) Implements Act.UI.IPlugin.OnLoad
            Designer = New Designer(application.ActFramework)
        End Sub
        Public Sub OnUnLoad() Implements Act.UI.IPlugin.OnUnLoad
            Designer = Nothing
        End Sub
    End Class

End Namespace
