''' <summary>
''' A preset query offered by the advanced-query editor. QuerySQL is the inner SELECT the criteria filter;
''' ReturnSQL, when set, wraps it through its {0} placeholder.
''' </summary>
Public Class BaseQuery

    Public Property Name As String = ""
    Public Property Description As String = ""
    ''' <summary>The view (or custom table) whose records the query returns.</summary>
    Public Property ReturnEntity As String = ""
    Public Property ReturnSQL As String = ""
    Public Property QuerySQL As String = ""
    ''' <summary>The views whose fields the editor offers for criteria; Nothing means all tables of QuerySQL.</summary>
    Public Property QueryEntities As String()

    ''' <summary>QuerySQL placed into ReturnSQL, or QuerySQL alone when there is no ReturnSQL.</summary>
    <XmlIgnore()> _
    Public ReadOnly Property FinalSQL As String
        Get
            If String.IsNullOrEmpty(ReturnSQL) Then Return QuerySQL
            Return String.Format(ReturnSQL, QuerySQL)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
