''' <summary>
''' Shared by the KPI styles: the component's KPIs as a table, one row per key (e.g. user) and one column per KPI,
''' with a total row. Only counts ("# ...") and amounts ("$ ...") add up over the rows; any other KPI (an average,
''' a ratio) has no total.
''' </summary>
Friend Module KPITable
    Public Function Build(ByVal Component As IDataComponent, ByVal Sender As Object) As DataTable
        Dim dt As New DataTable("KPI")
        dt.Columns.Add("Name", GetType(String))
        If Component Is Nothing OrElse Component.KPIs Is Nothing Then Return dt
        Dim Rows As New Dictionary(Of String, DataRow)
        Dim Totals As New List(Of Object)
        For Each k As KPI In Component.KPIs
            Dim col As DataColumn = dt.Columns.Add(k.Name, GetType(Double))
            Dim rs As KPI.KPIReturnSet = k.GetValues(Sender)
            Dim Sum As Double = 0
            If rs IsNot Nothing AndAlso rs.Values IsNot Nothing Then
                For Each kv As KeyValuePair(Of String, Double) In rs.Values
                    If Not Rows.ContainsKey(kv.Key) Then
                        Rows(kv.Key) = dt.NewRow
                        Rows(kv.Key)("Name") = kv.Key
                        dt.Rows.Add(Rows(kv.Key))
                    End If
                    Rows(kv.Key)(col) = kv.Value
                    Sum += kv.Value
                Next
            End If
            If AddsUp(k) Then
                Totals.Add(Sum)
            Else
                Totals.Add(DBNull.Value)
            End If
        Next
        If Component.KPIs.Count > 0 Then
            Dim TotalRow As DataRow = dt.NewRow
            TotalRow("Name") = "Total"
            For i As Integer = 0 To Totals.Count - 1
                TotalRow(i + 1) = Totals(i)
            Next
            dt.Rows.Add(TotalRow)
        End If
        Return dt
    End Function

    ''' <summary>True for a KPI whose values are counts or amounts, named "# ..." or "$ ..." as the components name them.</summary>
    Private Function AddsUp(ByVal k As KPI) As Boolean
        Return k.Name.StartsWith("#") OrElse k.Name.StartsWith("$")
    End Function
End Module
