''' <summary>
''' One criteria row of an advanced query: [(] [NOT] table.field operator value [)] AND/OR.
''' </summary>
Public Class QueryItem

    Public Property Index As Integer
    Public Property LParenthesis As String = ""
    Public Property RParenthesis As String = ""
    Public Property Table As QueryTable
    Public Property Field As Field
    Public Property [Operator] As QueryOperator
    Public Property Value As String = ""
    Public Property [Not] As Boolean
    ''' <summary>How this row joins the next one: "AND" or "OR".</summary>
    Public Property NextOperation As String = "AND"

    ''' <summary>
    ''' The row as one SQL condition, built from the operator's Syntax with the quoted alias and column
    ''' and the value in a form the database reads. "" for an incomplete row or a value that does not fit.
    ''' </summary>
    Default Public ReadOnly Property SQL(ByVal Engine As QueryEngine) As String
        Get
            If Not IsComplete Then Return ""
            Dim v2 As String = "", v3 As String = ""
            If Not TryGetSQLValues(v2, v3) Then Return ""
            Dim cond As String = String.Format([Operator].Syntax, """" & Table.TableAlias & """", """" & Field.FunctionColumn & """", v2, v3)
            Return LParenthesis & If([Not], "NOT ", "") & "(" & cond & ")" & RParenthesis
        End Get
    End Property

    ''' <summary>True when table, field and operator are chosen.</summary>
    <XmlIgnore()> _
    Public ReadOnly Property IsComplete As Boolean
        Get
            Return Table IsNot Nothing AndAlso Table.Table IsNot Nothing AndAlso Field IsNot Nothing AndAlso [Operator] IsNot Nothing
        End Get
    End Property

    ''' <summary>True when the operator's Syntax takes a value ({2}).</summary>
    <XmlIgnore()> _
    Public ReadOnly Property NeedsValue As Boolean
        Get
            Return [Operator] IsNot Nothing AndAlso [Operator].Syntax.Contains("{2}")
        End Get
    End Property

    ''' <summary>
    ''' Turns Value into the text for {2} and {3}: quoted values get their quotes doubled, dates inside
    ''' quotes become yyyy-MM-dd HH:mm:ss ({2}/{3} = start/end of the day when the template has {3}),
    ''' values outside quotes must be numbers. False when a needed value is missing or does not parse.
    ''' </summary>
    Friend Function TryGetSQLValues(ByRef v2 As String, ByRef v3 As String) As Boolean
        v2 = ""
        v3 = ""
        If Not NeedsValue Then Return True
        Dim val As String = If(Value, "").Trim()
        If val = "" Then Return False
        Dim syntax As String = [Operator].Syntax
        If syntax.Substring(0, syntax.IndexOf("{2}")).Count(Function(c) c = "'"c) Mod 2 = 1 Then
            If IsDateType(Field.PhysicalDataType) Then
                Dim d As DateTime
                If Not DateTime.TryParse(val, CultureInfo.CurrentCulture, DateTimeStyles.None, d) AndAlso _
                   Not DateTime.TryParse(val, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return False
                If syntax.Contains("{3}") Then
                    v2 = d.Date.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                    v3 = d.Date.AddDays(1).AddSeconds(-1).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                Else
                    v2 = d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                End If
            Else
                v2 = Value.Replace("'", "''")
            End If
        Else
            Dim n As Decimal
            If Not Decimal.TryParse(val, NumberStyles.Number, CultureInfo.InvariantCulture, n) AndAlso _
               Not Decimal.TryParse(val, NumberStyles.Number, CultureInfo.CurrentCulture, n) Then Return False
            v2 = n.ToString(CultureInfo.InvariantCulture)
        End If
        Return True
    End Function

    Private Shared Function IsDateType(ByVal DataType As String) As Boolean
        Select Case QueryOperator.NormalizeDataType(DataType)
            Case "DATE", "DATETIME", "SMALLDATETIME", "DATETIME2", "TIME"
                Return True
        End Select
        Return False
    End Function

End Class
