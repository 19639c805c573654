''' <summary>
''' Orders two objects for a sort by reading OriginalValue from each through late binding. The
''' comparison is then delegated to the Compare method of MyField on the stored descriptor, which
''' must cast to Field.
''' </summary>
Public Class PropertyComparer
    Implements System.Collections.IComparer

    Private _property As System.ComponentModel.PropertyDescriptor
    Private _direction As System.ComponentModel.ListSortDirection

    Public Sub New(ByVal [property] As System.ComponentModel.PropertyDescriptor,
                   ByVal direction As System.ComponentModel.ListSortDirection)
        _property = [property]
        _direction = direction
    End Sub
    ''' <summary>
    ''' Running total of the milliseconds spent reading OriginalValue across all calls.
    ''' </summary>
    Dim Time As Long = 0
    Public Function Compare(ByVal xWord As Object, ByVal yWord As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim T As Integer = Environment.TickCount
        ' This is a late-bound call, so both objects must expose OriginalValue at run time.
        Dim x As Object = xWord.OriginalValue

        Dim y As Object = yWord.OriginalValue

        Time += Environment.TickCount - T
        Return DirectCast(_property, Field).MyField.Compare(Nothing, x, y)

    End Function

    ''' <summary>
    ''' Substitutes 0 when the cell has no original value.
    ''' </summary>
    Private Function GetPropertyValue(ByVal value As Infragistics.Win.UltraWinGrid.UltraGridCell, ByVal [property] As String) As Object

        Dim ORIG As Object = value.OriginalValue
        If ORIG Is Nothing Then ORIG = 0
        Return ORIG
    End Function

End Class
