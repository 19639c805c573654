''' <summary>
''' A component listing ACT! records through the framework's managers, filtered by a date range on
''' DateField, by record managers (UserNames) and by a group.
''' Persists as &lt;ACTComponent Type="n"&gt;&lt;Filters .../&gt;...&lt;/ACTComponent&gt;.
''' </summary>
Public MustInherit Class ACTEntityComponent
    Inherits BaseACTComponent

    Protected _DateField As ACTField
    Protected _FilterCriteria As ArrayList
    Private _DateFromText As String = Nothing
    Private _DateToText As String = Nothing
    Private _UserNames As String() = Nothing
    Private _GroupID As String = ""

    ''' <summary>Date expression used while DateFrom was never set: "Today", "" (no bound) or a date.</summary>
    Protected Overridable ReadOnly Property DefaultDateFrom() As String
        Get
            Return ""
        End Get
    End Property

    Protected Overridable ReadOnly Property DefaultDateTo() As String
        Get
            Return ""
        End Get
    End Property

    Public Overridable ReadOnly Property ShowSelectGroupButton() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property IsDepricated() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property UsesDateFields() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property DateField() As ACTField
        Get
            Return _DateField
        End Get
    End Property

    Public Sub SetDateField(ByVal Field As ACTField)
        _DateField = Field
    End Sub

    ''' <summary>The text the user chose for the start of the range ("Today", a date, or "").</summary>
    Public Property DateFromText() As String
        Get
            If _DateFromText Is Nothing Then Return DefaultDateFrom
            Return _DateFromText
        End Get
        Set(ByVal value As String)
            _DateFromText = value
        End Set
    End Property

    Public Property DateToText() As String
        Get
            If _DateToText Is Nothing Then Return DefaultDateTo
            Return _DateToText
        End Get
        Set(ByVal value As String)
            _DateToText = value
        End Set
    End Property

    ''' <summary>The bounds used for an open end of the range (kept inside what SQL Server dates hold).</summary>
    Public Shared ReadOnly OpenStart As New Date(1753, 1, 1)
    Public Shared ReadOnly OpenEnd As New Date(9998, 12, 31)

    Public ReadOnly Property DateFrom() As Date
        Get
            Return ResolveDate(DateFromText, OpenStart, False)
        End Get
    End Property

    Public ReadOnly Property DateTo() As Date
        Get
            Return ResolveDate(DateToText, OpenEnd, True)
        End Get
    End Property

    ''' <summary>"Today" is the current day (its end for an upper bound); "" gives the open bound.</summary>
    Protected Shared Function ResolveDate(ByVal Text As String, ByVal OpenBound As Date, ByVal IsUpper As Boolean) As Date
        If String.IsNullOrEmpty(Text) Then Return OpenBound
        Dim d As Date
        If String.Equals(Text, "Today", StringComparison.OrdinalIgnoreCase) Then
            d = Date.Today
        ElseIf Not Date.TryParse(Text, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) AndAlso Not Date.TryParse(Text, d) Then
            Return OpenBound
        End If
        If IsUpper AndAlso d.TimeOfDay = TimeSpan.Zero Then d = d.AddDays(1).AddTicks(-1)
        Return d
    End Function

    ''' <summary>Display names of the record managers to list; empty means every user.</summary>
    Public Property UserNames() As String()
        Get
            If _UserNames Is Nothing OrElse _UserNames.Length = 0 Then
                Dim names As New List(Of String)
                For Each u As Act.Framework.Users.User In Globals.ACTUsers
                    names.Add(u.DisplayName)
                Next
                Return names.ToArray
            End If
            Return _UserNames
        End Get
        Set(ByVal value As String())
            _UserNames = value
        End Set
    End Property

    ''' <summary>True when the user chose record managers (UserNames then is that choice).</summary>
    Protected ReadOnly Property HasUserFilter() As Boolean
        Get
            Return _UserNames IsNot Nothing AndAlso _UserNames.Length > 0
        End Get
    End Property

    ''' <summary>The ACT! users named in UserNames.</summary>
    Public ReadOnly Property Users() As List(Of Act.Framework.Users.User)
        Get
            Dim list As New List(Of Act.Framework.Users.User)
            Dim names As New List(Of String)(UserNames)
            For Each u As Act.Framework.Users.User In Globals.ACTUsers
                If names.Contains(u.DisplayName) Then list.Add(u)
            Next
            Return list
        End Get
    End Property

    ''' <summary>ID of the group whose records are listed; "" for all.</summary>
    Public Property GroupID() As String
        Get
            Return _GroupID
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            _GroupID = value
        End Set
    End Property

    Public Overridable ReadOnly Property Group() As Act.Framework.Groups.Group
        Get
            If GroupID = "" OrElse Globals.ACTApp Is Nothing Then Return Nothing
            Dim list As Act.Framework.Groups.GroupList = Globals.ACTApp.Groups.GetGroupsByID(Nothing, New Guid() {New Guid(GroupID)})
            If list Is Nothing OrElse list.Count = 0 Then Return Nothing
            Return list(0)
        End Get
    End Property

    Public Overridable ReadOnly Property FilterCriteria() As Act.Framework.IFilterCriteria()
        Get
            _FilterCriteria = New ArrayList
            If DateField IsNot Nothing AndAlso DateField.FieldDescriptor IsNot Nothing Then
                _FilterCriteria.Add(New Act.Framework.DateFilterCriteria(DateField.FieldDescriptor, DateFrom, DateTo))
            End If
            Return CType(_FilterCriteria.ToArray(GetType(Act.Framework.IFilterCriteria)), Act.Framework.IFilterCriteria())
        End Get
    End Property

    Public Overrides Sub Serialize(ByRef xw As XmlWriter)
        xw.WriteStartElement("ACTComponent")
        xw.WriteAttributeString("Type", CInt(ComponentType).ToString)
        InnerSerialize(xw)
        xw.WriteEndElement()
    End Sub

    Public Overrides Sub Deserialize(ByVal reader As XmlReader)
        InnerDeserialize(reader)
    End Sub

    ''' <summary>Writes the common filters; subclasses add their own elements after calling this.</summary>
    Protected Overridable Sub InnerSerialize(ByRef xw As XmlWriter)
        xw.WriteStartElement("Filters")
        If _DateFromText IsNot Nothing Then xw.WriteAttributeString("DateFrom", _DateFromText)
        If _DateToText IsNot Nothing Then xw.WriteAttributeString("DateTo", _DateToText)
        xw.WriteAttributeString("GroupID", GroupID)
        If _UserNames IsNot Nothing Then
            For Each n As String In _UserNames
                xw.WriteStartElement("User")
                xw.WriteAttributeString("Name", n)
                xw.WriteEndElement()
            Next
        End If
        xw.WriteEndElement()
    End Sub

    ''' <summary>Reads the Filters element and leaves the reader on its end (or on it, when empty).</summary>
    Protected Overridable Sub InnerDeserialize(ByVal reader As XmlReader)
        Do
            If reader.NodeType = XmlNodeType.Element AndAlso reader.LocalName = "Filters" Then Exit Do
        Loop While reader.Read()
        If reader.EOF Then Exit Sub
        _DateFromText = reader("DateFrom")
        _DateToText = reader("DateTo")
        GroupID = reader("GroupID")
        Dim names As New List(Of String)
        If Not reader.IsEmptyElement Then
            Do While reader.Read()
                If reader.NodeType = XmlNodeType.Element AndAlso reader.LocalName = "User" Then names.Add(reader("Name"))
                If reader.NodeType = XmlNodeType.EndElement AndAlso reader.LocalName = "Filters" Then Exit Do
            Loop
        End If
        If names.Count > 0 Then _UserNames = names.ToArray Else _UserNames = Nothing
    End Sub
End Class
