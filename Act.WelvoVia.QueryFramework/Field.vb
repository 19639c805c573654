''' <summary>
''' One column of an ACT! reporting view, as listed in ACT_COLUMNS. Text members default to "" because
''' callers upper-case them without checking for Nothing.
''' </summary>
Public Class Field

    Public Sub New()
    End Sub

    Public Sub New(ByVal Table As Table)
        Me.Table = Table
    End Sub

    ''' <summary>The table (view) the field belongs to; rebound from live metadata when a query is loaded.</summary>
    <XmlIgnore()> _
    Public Property Table As Table

    Public Property DisplayName As String = ""
    ''' <summary>ACT!'s field type: KeyID, Character, Date, Datetime, Yes/No, Currency ...</summary>
    Public Property ActDataType As String = ""
    ''' <summary>The SQL type of the column (nvarchar, int, datetime ...); operators are chosen by it.</summary>
    Public Property PhysicalDataType As String = ""
    ''' <summary>The column name in the view.</summary>
    Public Property FunctionColumn As String = ""
    ''' <summary>The underlying table column, TBL_X.COL.</summary>
    Public Property PhysicalColumn As String = ""
    ''' <summary>The view the column comes from; empty for a function column.</summary>
    Public Property ViewName As String = ""

End Class
