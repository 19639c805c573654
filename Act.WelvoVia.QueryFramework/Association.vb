''' <summary>A relation between two tables. The metadata loaded here holds none; the lists stay empty.</summary>
Public Class Association
End Class
