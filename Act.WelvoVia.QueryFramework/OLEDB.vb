''' <summary>
''' Reads ACT!'s reporting views for the query framework through the logged-on framework's data layer.
''' </summary>
Public Class OLEDB

    ''' <summary>Provides the connection to the ACT! database.</summary>
    Public Property ActFwk As Act.Framework.ActFramework

    ''' <summary>Runs a SELECT and returns its rows; a statement the database rejects raises FailedToParseSQLException.</summary>
    Public Function GetData(ByVal SQL As String) As DataTable
        Dim DB As New ACTDB(ActFwk)
        Dim ConnectionString As String = DB.CommandLoader.ConnectionString
        Try
            Return DB.CommandProcessor.ExecuteQuery(ConnectionString, SQL)
        Catch ex As Exception
            Throw New FailedToParseSQLException("The query could not be run: " & ex.Message & vbCrLf & SQL, ex)
        End Try
    End Function

    ''' <summary>The column's value as text; "" for a missing column or a null.</summary>
    Public Function GetValue(ByVal Row As DataRow, ByVal Column As String) As String
        If Row Is Nothing OrElse Not Row.Table.Columns.Contains(Column) Then Return ""
        Dim v As Object = Row(Column)
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        Return v.ToString()
    End Function

End Class
