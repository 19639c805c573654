''' <summary>
''' The data layer of the logged-on ACT! session: the session's command loader (its connection string)
''' and a command processor that runs statements against it.
''' </summary>
Public Class ACTDB

    Private ReadOnly _ActFwk As Act.Framework.ActFramework
    Private ReadOnly _CommandProcessor As New Act.Framework.Database.CommandProcessor()

    Public Sub New(ByVal ActFwk As Act.Framework.ActFramework)
        _ActFwk = ActFwk
    End Sub

    ''' <summary>The session manager's command loader, which ACT! does not make public.</summary>
    Public ReadOnly Property CommandLoader As Act.Framework.Database.CommandLoader
        Get
            If _ActFwk Is Nothing OrElse _ActFwk.SessionManager Is Nothing Then Throw New InvalidOperationException("No ACT! database is logged on.")
            Dim pi As PropertyInfo = GetType(Act.Framework.Security.SessionManager).GetProperty("CommandLoader", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            Return CType(pi.GetValue(_ActFwk.SessionManager, Nothing), Act.Framework.Database.CommandLoader)
        End Get
    End Property

    Public ReadOnly Property CommandProcessor As Act.Framework.Database.CommandProcessor
        Get
            Return _CommandProcessor
        End Get
    End Property

End Class
