''' <summary>A table as it appears in a query: the table and the alias the SQL uses for it.</summary>
Public Class QueryTable
    Public Property Table As Table
    Public Property TableAlias As String = ""
End Class
