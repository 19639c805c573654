' Stand-in for the ACT! 12 framework entry point (Act.Framework.ActFramework) and its session (Act.Framework.Security):
' logs a user on to the SQLite demo database, which is created from the embedded script ActDemo.sql when missing.
Imports Mono.Data.Sqlite

Namespace Act.Framework

    Partial Public Class ActFramework
        Private _session As Security.SessionManager
        Private _user As Users.User

        Public Sub New()
        End Sub

        ''' <summary>Opens (or first creates) the demo database and logs the user on. Throws on an unknown user or a wrong password.</summary>
        Public Sub LogOn(databaseFile As String, userName As String, password As String)
            If IsLoggedOn Then LogOff()
            Dim file = Path.GetFullPath(databaseFile)
            If Not System.IO.File.Exists(file) Then CreateDatabase(file)
            Dim loader As New Database.CommandLoader(file)
            Dim db As New Db(loader.ConnectionString)
            Dim t = db.Query("SELECT USERID, PASSWORD FROM TBL_USER WHERE LOGONNAME = @p0 OR DISPLAYNAME = @p0", userName)
            If t.Rows.Count = 0 Then Throw New Security.InvalidLogonException("Unknown user: " & userName)
            If Not String.Equals(If(TryCast(t.Rows(0)("PASSWORD"), String), ""), If(password, "")) Then Throw New Security.InvalidLogonException("Wrong password for user " & userName)
            Dim id = CType(t.Rows(0)("USERID"), Guid)
            db.Exec("UPDATE TBL_USER SET LASTLOGON = @p0 WHERE USERID = @p1", Db.DateText(DateTime.Now), id)
            _session = New Security.SessionManager(loader, db, id)
            OnLoggedOn()
        End Sub

        Public Sub LogOff()
            _session = Nothing
            _user = Nothing
            ResetManagers()
        End Sub

        Public ReadOnly Property IsLoggedOn As Boolean
            Get
                Return _session IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property SessionManager As Security.SessionManager
            Get
                Return _session
            End Get
        End Property

        Friend ReadOnly Property Data As Db
            Get
                If _session Is Nothing Then Throw New InvalidOperationException("Not logged on.")
                Return _session.Data
            End Get
        End Property

        Private Shared Sub CreateDatabase(file As String)
            Dim dir = Path.GetDirectoryName(file)
            If dir <> "" Then Directory.CreateDirectory(dir)
            Dim script As String
            Using s = GetType(ActFramework).Assembly.GetManifestResourceStream("Act.Framework.ActDemo.sql"), rd As New StreamReader(s)
                script = rd.ReadToEnd()
            End Using
            Dim tmp = file & ".tmp"
            If System.IO.File.Exists(tmp) Then System.IO.File.Delete(tmp)
            Dim loader As New Database.CommandLoader(tmp)
            Using cn As New SqliteConnection(loader.ConnectionString.Replace("FailIfMissing=True", "FailIfMissing=False"))
                cn.Open()
                Using tr = cn.BeginTransaction(), cmd = cn.CreateCommand()
                    cmd.Transaction = tr
                    cmd.CommandText = script
                    cmd.ExecuteNonQuery()
                    ' link views <owner>_<item> over TBL_LINK, each also a row of the metadata tables
                    For Each owner In {"CONTACT", "COMPANY", "GROUP", "OPPORTUNITY"}
                        For Each item In {"ACTIVITY", "HISTORY", "NOTE", "OPPORTUNITY"}
                            If owner = item Then Continue For
                            Dim v = owner & "_" & item
                            cmd.CommandText = String.Format("CREATE VIEW {0} AS SELECT OWNERID AS {1}ID, ITEMID AS {2}ID FROM TBL_LINK WHERE OWNERTYPE = '{1}' AND ITEMTYPE = '{2}';" &
                                "INSERT INTO ACT_TABLES VALUES ('{0}','{3} {4}','Link','True');" &
                                "INSERT INTO ACT_PRIMARY_KEYS VALUES ('{0}','{1}ID',1),('{0}','{2}ID',2);" &
                                "INSERT INTO ACT_COLUMNS VALUES ('{0}','{1}','{3} ID','KeyID','UNIQUEIDENTIFIER','{1}ID','TBL_LINK.OWNERID'),('{0}','{2}','{4} ID','KeyID','UNIQUEIDENTIFIER','{2}ID','TBL_LINK.ITEMID');",
                                v, owner, item, StrConv(owner, VbStrConv.ProperCase), StrConv(item, VbStrConv.ProperCase))
                            cmd.ExecuteNonQuery()
                        Next
                    Next
                    tr.Commit()
                End Using
            End Using
            SqliteConnection.ClearAllPools()
            System.IO.File.Move(tmp, file)
        End Sub
    End Class

End Namespace

Namespace Act.Framework.Security

    Public Class SessionManager
        Private ReadOnly _loader As Database.CommandLoader
        Private ReadOnly _db As Db
        Private ReadOnly _userId As Guid
        Friend Sub New(loader As Database.CommandLoader, db As Db, userId As Guid)
            _loader = loader
            _db = db
            _userId = userId
        End Sub
        ''' <summary>Non-public on purpose: callers reach it by reflection.</summary>
        Friend ReadOnly Property CommandLoader As Database.CommandLoader
            Get
                Return _loader
            End Get
        End Property
        Friend ReadOnly Property Data As Db
            Get
                Return _db
            End Get
        End Property
        Friend ReadOnly Property UserId As Guid
            Get
                Return _userId
            End Get
        End Property
    End Class

    Public Class InvalidLogonException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace

Namespace Act.Framework

    ''' <summary>Small parameterised SQL helper used by the object model (parameters @p0, @p1, ...).</summary>
    Friend Class Db
        Private ReadOnly _cs As String
        Friend Sub New(connectionString As String)
            _cs = connectionString
        End Sub
        Friend Shared Function DateText(d As DateTime) As String
            Return d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function
        Private Shared Function ToParam(v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is Guid Then Return v.ToString()
            If TypeOf v Is DateTime Then Return DateText(CDate(v))
            If TypeOf v Is Boolean Then Return If(CBool(v), "True", "False")
            If v.GetType().IsEnum Then Return Convert.ToInt32(v)
            Return v
        End Function
        Private Function Cmd(cn As SqliteConnection, sql As String, args As Object()) As SqliteCommand
            Dim c As New SqliteCommand(sql, cn)
            For i = 0 To args.Length - 1
                c.Parameters.AddWithValue("@p" & i, ToParam(args(i)))
            Next
            Return c
        End Function
        Friend Function Query(sql As String, ParamArray args As Object()) As DataTable
            Dim dt As New DataTable()
            Using cn As New SqliteConnection(_cs)
                cn.Open()
                Using c = Cmd(cn, sql, args), r = c.ExecuteReader()
                    Database.CommandProcessor.FillTable(dt, r)
                End Using
            End Using
            Return dt
        End Function
        Friend Function Exec(sql As String, ParamArray args As Object()) As Integer
            Using cn As New SqliteConnection(_cs)
                cn.Open()
                Using c = Cmd(cn, sql, args)
                    Return c.ExecuteNonQuery()
                End Using
            End Using
        End Function
    End Class

End Namespace
