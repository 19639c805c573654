''' <summary>Raised when the database rejects a statement, e.g. because it names fields or tables that do not exist.</summary>
Public Class FailedToParseSQLException
    Inherits Exception

    Public Sub New()
        MyBase.New("The SQL statement could not be parsed.")
    End Sub

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub

End Class
