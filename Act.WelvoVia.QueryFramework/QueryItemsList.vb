''' <summary>
''' The criteria rows of an advanced query and the base query they filter. Serialized by XmlSerializer as
''' ArrayOfQueryItem (items only; QueryEngine writes the BaseQuery separately).
''' </summary>
Public Class QueryItemsList
    Inherits List(Of QueryItem)

    <XmlIgnore()> _
    Public Property BaseQuery As BaseQuery

    ''' <summary>
    ''' True when a base query is set and every row is complete, joined to the next by AND/OR, and has a
    ''' value that fits its operator where one is needed.
    ''' </summary>
    Public Function IsQueryValid() As Boolean
        If BaseQuery Is Nothing Then Return False
        For i As Integer = 0 To Count - 1
            Dim qi As QueryItem = Me(i)
            If qi Is Nothing OrElse Not qi.IsComplete Then Return False
            Dim op As String = If(qi.NextOperation, "").Trim().ToUpperInvariant()
            If i < Count - 1 AndAlso op <> "AND" AndAlso op <> "OR" Then Return False
            Dim v2 As String = "", v3 As String = ""
            If Not qi.TryGetSQLValues(v2, v3) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Every ")" closes an earlier "(", read row by row, and all are closed at the end.</summary>
    Public Function AreParenthesisBalanced() As Boolean
        Dim depth As Integer = 0
        For Each qi As QueryItem In Me
            If qi Is Nothing Then Continue For
            depth += CountOf(qi.LParenthesis, "("c)
            depth -= CountOf(qi.RParenthesis, ")"c)
            If depth < 0 Then Return False
        Next
        Return depth = 0
    End Function

    ''' <summary>Drops rows without a table, field or operator and renumbers the rest.</summary>
    Public Sub RemoveEmptyQueryItems()
        RemoveAll(Function(qi) qi Is Nothing OrElse Not qi.IsComplete)
        For i As Integer = 0 To Count - 1
            Me(i).Index = i
        Next
    End Sub

    Private Shared Function CountOf(ByVal s As String, ByVal c As Char) As Integer
        If s Is Nothing Then Return 0
        Return s.Count(Function(x) x = c)
    End Function

End Class
