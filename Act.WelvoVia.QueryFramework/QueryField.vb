''' <summary>
''' Pairs a QueryTable with a Field and supplies the field's alias. A non-empty assigned alias wins;
''' Nothing counts as empty in VB comparison. Otherwise the alias is the field's FunctionColumn, or
''' an empty string when Field is Nothing.
''' </summary>
Public Class QueryField
    Public Property QueryTable As QueryTable
    Public Property Field As Field
    Private _FieldAlias As String
    Public Property FieldAlias As String
        Get
            If _FieldAlias <> "" Then
                Return _FieldAlias
            Else
                If Not Field Is Nothing Then
                    Return Field.FunctionColumn
                Else
                    Return ""
                End If
            End If
        End Get
        Set(ByVal value As String)
            _FieldAlias = value
        End Set
    End Property

End Class
