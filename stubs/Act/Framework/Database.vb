' Stand-in for the ACT! framework's data layer (Act.Framework.Database): the session's command loader and the
' command processor, over the SQLite demo database (Mono.Data.Sqlite). T-SQL-only forms are turned into SQLite here.
Imports Mono.Data.Sqlite

Namespace Act.Framework.Database

    Public Class CommandLoader
        Private ReadOnly _file As String
        Friend Sub New(databaseFile As String)
            _file = databaseFile
        End Sub
        ''' <summary>A Mono.Data.Sqlite connection string to the logged-on database.</summary>
        Public ReadOnly Property ConnectionString As String
            Get
                Return "Data Source=" & _file & ";Version=3;Pooling=False;FailIfMissing=True;DateTimeFormat=ISO8601;BinaryGUID=False;Synchronous=Normal;Default Timeout=30"
            End Get
        End Property
        Friend ReadOnly Property DatabaseFile As String
            Get
                Return _file
            End Get
        End Property
    End Class

    Public Class CommandProcessor
        Public Sub New()
        End Sub

        Public Function ExecuteNonQuery(connectionString As String, sql As String) As Integer
            If IsProcedureCall(sql) Then Return 0
            Using cn As New SqliteConnection(connectionString)
                cn.Open()
                Using cmd As New SqliteCommand(TranslateSql(sql), cn)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        End Function

        ''' <summary>Runs a SELECT (after translation) and returns its rows; column names are the SQL aliases.</summary>
        Public Function ExecuteQuery(connectionString As String, sql As String) As DataTable
            Dim dt As New DataTable("Result")
            If IsProcedureCall(sql) Then Return dt
            Using cn As New SqliteConnection(connectionString)
                cn.Open()
                Using cmd As New SqliteCommand(TranslateSql(sql), cn)
                    Using r = cmd.ExecuteReader()
                        FillTable(dt, r)
                    End Using
                End Using
            End Using
            Return dt
        End Function

        Friend Shared Function IsProcedureCall(sql As String) As Boolean
            Return Regex.IsMatch(sql, "^\s*EXEC(UTE)?\s", RegexOptions.IgnoreCase)
        End Function

        Friend Shared Sub FillTable(dt As DataTable, r As SqliteDataReader)
            Dim n = r.FieldCount
            Dim rows As New List(Of Object())
            Dim isBool(n - 1) As Boolean
            For i = 0 To n - 1
                isBool(i) = String.Equals(r.GetDataTypeName(i), "TRUEFALSE", StringComparison.OrdinalIgnoreCase)
            Next
            While r.Read()
                Dim vals(n - 1) As Object
                For i = 0 To n - 1
                    Dim v As Object
                    Try
                        v = r.GetValue(i)
                    Catch ex As Exception
                        v = DBNull.Value
                    End Try
                    If isBool(i) AndAlso TypeOf v Is String Then v = String.Equals(CStr(v), "True", StringComparison.OrdinalIgnoreCase) OrElse CStr(v) = "1"
                    vals(i) = v
                Next
                rows.Add(vals)
            End While
            For i = 0 To n - 1
                Dim t As Type = If(isBool(i), GetType(Boolean), r.GetFieldType(i))
                If String.IsNullOrEmpty(r.GetDataTypeName(i)) OrElse t Is Nothing OrElse t Is GetType(Object) Then
                    t = Nothing
                    For Each row In rows
                        If row(i) Is DBNull.Value Then Continue For
                        If t Is Nothing Then
                            t = row(i).GetType()
                        ElseIf t IsNot row(i).GetType() Then
                            t = GetType(Object)
                            Exit For
                        End If
                    Next
                    If t Is Nothing Then t = GetType(String)
                End If
                Dim name = r.GetName(i)
                If String.IsNullOrEmpty(name) Then name = "Column" & (i + 1)
                Dim unique = name, k = 1
                While dt.Columns.Contains(unique)
                    unique = name & k
                    k += 1
                End While
                dt.Columns.Add(unique, t)
            Next
            dt.BeginLoadData()
            For Each row In rows
                For i = 0 To n - 1
                    If row(i) IsNot DBNull.Value AndAlso dt.Columns(i).DataType IsNot GetType(Object) AndAlso row(i).GetType() IsNot dt.Columns(i).DataType Then
                        Try
                            row(i) = Convert.ChangeType(row(i), dt.Columns(i).DataType, CultureInfo.InvariantCulture)
                        Catch ex As Exception
                            row(i) = DBNull.Value
                        End Try
                    End If
                Next
                dt.Rows.Add(row)
            Next
            dt.EndLoadData()
            dt.AcceptChanges()
        End Sub

        Private Shared ReadOnly DateFormats As String() = {"M/d/yyyy", "M/d/yyyy h:mm:ss tt", "M/d/yyyy H:mm:ss", "M/d/yyyy h:mm tt", "M/d/yyyy H:mm", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff", "yyyyMMdd HH:mm:ss"}
        Private Shared ReadOnly DateParts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"d", "%d"}, {"dd", "%d"}, {"day", "%d"}, {"m", "%m"}, {"mm", "%m"}, {"month", "%m"}, {"yy", "%Y"}, {"yyyy", "%Y"}, {"year", "%Y"},
            {"hh", "%H"}, {"hour", "%H"}, {"mi", "%M"}, {"n", "%M"}, {"minute", "%M"}, {"s", "%S"}, {"ss", "%S"}, {"second", "%S"},
            {"dy", "%j"}, {"dayofyear", "%j"}, {"wk", "%W"}, {"ww", "%W"}, {"week", "%W"}}

        ''' <summary>Turns the T-SQL forms the project sends into SQLite: [brackets], DATEPART, GETUTCDATE() +/- days, ISNULL,
        ''' N'' literals, dbo., the " ASD " function-column marker, unquoted GROUP as a table name, and M/d/yyyy or yyyyMMdd date literals.</summary>
        Public Shared Function TranslateSql(sql As String) As String
            Dim lits As New List(Of String)
            Dim sb As New StringBuilder()
            Dim i = 0
            While i < sql.Length
                Dim c = sql(i)
                If c = "'"c Then
                    Dim j = i + 1
                    While j < sql.Length
                        If sql(j) = "'"c Then
                            If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then
                                j += 2
                                Continue While
                            End If
                            Exit While
                        End If
                        j += 1
                    End While
                    lits.Add(NormalizeLiteral(sql.Substring(i, Math.Min(j, sql.Length - 1) - i + 1)))
                    sb.Append(ChrW(1)).Append(lits.Count - 1).Append(ChrW(2))
                    i = j + 1
                Else
                    sb.Append(c)
                    i += 1
                End If
            End While
            Dim s = sb.ToString()
            s = Regex.Replace(s, "\bN(?=\x01)", "")
            s = Regex.Replace(s, "\[([^\]]*)\]", """$1""")
            s = Regex.Replace(s, "\bASD\b", "AS")
            s = Regex.Replace(s, "\bdbo\.", "", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bGETUTCDATE\s*\(\s*\)\s*([+-])\s*(\d+(?:\.\d+)?)", "datetime('now','$1$2 days')", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bGETUTCDATE\s*\(\s*\)", "datetime('now')", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bGETDATE\s*\(\s*\)\s*([+-])\s*(\d+(?:\.\d+)?)", "datetime('now','localtime','$1$2 days')", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bGETDATE\s*\(\s*\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "(?<![""\w.])GROUP(?=\s*\.)", """GROUP""", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "(?<=\b(?:FROM|JOIN)\s+)GROUP\b(?!\s+BY)", """GROUP""", RegexOptions.IgnoreCase)
            s = ReplaceDatePart(s)
            ' restore literals
            s = Regex.Replace(s, "\x01(\d+)\x02", Function(m) lits(Integer.Parse(m.Groups(1).Value)))
            Return s
        End Function

        Private Shared Function NormalizeLiteral(lit As String) As String
            If lit.Length < 3 Then Return lit
            Dim inner = lit.Substring(1, lit.Length - 2).Trim()
            Dim d As DateTime
            If inner.Length >= 8 AndAlso Char.IsDigit(inner(0)) AndAlso (inner.Contains("/") OrElse inner.Contains("T") OrElse inner.Contains(":")) AndAlso
               DateTime.TryParseExact(inner, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then
                Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            End If
            Return lit
        End Function

        Private Shared Function ReplaceDatePart(s As String) As String
            Dim rx As New Regex("\bDATEPART\s*\(\s*(\w+)\s*,", RegexOptions.IgnoreCase)
            Dim m = rx.Match(s)
            While m.Success
                Dim depth = 1, j = m.Index + m.Length
                While j < s.Length AndAlso depth > 0
                    If s(j) = "("c Then depth += 1
                    If s(j) = ")"c Then depth -= 1
                    j += 1
                End While
                Dim arg = s.Substring(m.Index + m.Length, j - 1 - (m.Index + m.Length))
                Dim part = m.Groups(1).Value, repl As String
                If part.Equals("q", StringComparison.OrdinalIgnoreCase) OrElse part.Equals("qq", StringComparison.OrdinalIgnoreCase) OrElse part.Equals("quarter", StringComparison.OrdinalIgnoreCase) Then
                    repl = "((CAST(strftime('%m'," & arg & ") AS INTEGER)+2)/3)"
                ElseIf part.Equals("dw", StringComparison.OrdinalIgnoreCase) OrElse part.Equals("weekday", StringComparison.OrdinalIgnoreCase) Then
                    repl = "(CAST(strftime('%w'," & arg & ") AS INTEGER)+1)"
                ElseIf DateParts.ContainsKey(part) Then
                    repl = "CAST(strftime('" & DateParts(part) & "'," & arg & ") AS INTEGER)"
                Else
                    Throw New ArgumentException("DATEPART: unknown date part " & part)
                End If
                s = s.Substring(0, m.Index) & repl & s.Substring(j)
                m = rx.Match(s, m.Index + repl.Length)
            End While
            Return s
        End Function
    End Class

End Namespace
