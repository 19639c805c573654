''' <summary>
''' A criteria verb. Syntax is a String.Format template: {0} table alias, {1} column, {2} value,
''' {3} second value. TextConversion formats the value for the plain-text description.
''' </summary>
Public Class QueryOperator

    Private ReadOnly _ValidDataTypes As New List(Of String)

    Public Property Name As String = ""
    Public Property Syntax As String = ""
    Public Property TextConversion As String = ""

    ''' <summary>Upper-case SQL type names the operator applies to; "*" means any type.</summary>
    Public ReadOnly Property ValidDataTypes As List(Of String)
        Get
            Return _ValidDataTypes
        End Get
    End Property

    ''' <summary>True for "*" or when the type, without case or a "(n)" size, is listed.</summary>
    Public Function IsValidDataType(ByVal DataType As String) As Boolean
        Dim t As String = NormalizeDataType(DataType)
        For Each v As String In ValidDataTypes
            If v = "*" OrElse String.Equals(v, t, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Friend Shared Function NormalizeDataType(ByVal DataType As String) As String
        If DataType Is Nothing Then Return ""
        Dim t As String = DataType.Trim()
        If t.IndexOf("("c) >= 0 Then t = t.Substring(0, t.IndexOf("("c)).Trim()
        Return t.ToUpperInvariant()
    End Function

End Class
