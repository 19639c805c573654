' Stand-in for the ACT! 12 SDK object-model base: entities over rows of the demo database, field descriptors
' (PropertyDescriptor), filter and sort criteria, entity lists (non-generic ICollection).

Namespace Act.Shared.Collections
    Public Interface IData
    End Interface
    Public Class SortCriteria
        Friend ReadOnly Field As Act.Framework.ComponentModel.DBFieldDescriptor
        Friend ReadOnly Direction As ListSortDirection
        Public Sub New(field As Act.Framework.ComponentModel.DBFieldDescriptor, direction As ListSortDirection)
            Me.Field = field
            Me.Direction = direction
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Database
    Public Enum FieldDataType
        Character = 0
        [String] = 1
        Memo = 2
        Phone = 3
        Email = 4
        URL = 5
        Initials = 6
        [Integer] = 7
        [Boolean] = 8
        [Decimal] = 9
        [Date] = 10
        Time = 11
        [Double] = 12
        AnnualEvent = 13
        Blob = 14
        Unknown = 15
        Uppercase = 16
        DateTime = 17
        Currency = 18
        Guid = 19
    End Enum
    Public Class PickListAttribute
        Inherits Attribute
        Friend ReadOnly ListName As String
        Private ReadOnly _limit As Boolean
        Public Sub New(listName As String, limitToList As Boolean)
            Me.ListName = listName
            _limit = limitToList
        End Sub
        Public ReadOnly Property IsLimitToList As Boolean
            Get
                Return _limit
            End Get
        End Property
    End Class
End Namespace

Namespace Act.Framework.MutableEntities
    Public Class DecimalPrecisionAttribute
        Inherits Attribute
        Private ReadOnly _l, _r As Integer
        Public Sub New(left As Integer, right As Integer)
            _l = left
            _r = right
        End Sub
        Public ReadOnly Property Left As Integer
            Get
                Return _l
            End Get
        End Property
        Public ReadOnly Property Right As Integer
            Get
                Return _r
            End Get
        End Property
    End Class

    ''' <summary>A record of one base table; values are the columns of its kind's SELECT, changes are written by Update.</summary>
    Public MustInherit Class MutableEntity
        Friend Fw As ActFramework
        Friend Kind As EntityKind
        Friend Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Dirty As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property ID As Guid
            Get
                Return CType(Values(Kind.IdCol), Guid)
            End Get
        End Property
        Friend Function V(col As String) As Object
            Dim o As Object = Nothing
            If Values.TryGetValue(col, o) AndAlso o IsNot DBNull.Value Then Return o
            Return Nothing
        End Function
        Friend Function S(col As String) As String
            Return If(V(col) Is Nothing, "", CStr(V(col)))
        End Function
        Friend Function D(col As String) As DateTime
            Return If(V(col) Is Nothing, DateTime.MinValue, CDate(V(col)))
        End Function
        Friend Function Dec(col As String) As Decimal
            Return If(V(col) Is Nothing, 0D, Convert.ToDecimal(V(col), CultureInfo.InvariantCulture))
        End Function
        Friend Sub SetV(col As String, value As Object)
            Values(col) = If(value, DBNull.Value)
            Dirty.Add(col)
        End Sub
        ''' <summary>Writes the changed columns to the record's table.</summary>
        Public Overridable Sub Update()
            Kind.Save(Me)
        End Sub
        Public Overrides Function ToString() As String
            Return S(Kind.TitleCol)
        End Function
    End Class

    ''' <summary>A record linked to contacts, companies, groups and opportunities (histories and notes).</summary>
    Public MustInherit Class LinkedEntity
        Inherits MutableEntity
        Public ReadOnly Property ContactList As Contacts.ContactList
            Get
                Return Fw.Contacts.ByIds(Fw.Links.Owners(Kind.Name, ID, "CONTACT"))
            End Get
        End Property
        Public ReadOnly Property CompanyList As Companies.CompanyList
            Get
                Return Fw.Companies.GetCompaniesByID(Nothing, Fw.Links.Owners(Kind.Name, ID, "COMPANY").ToArray())
            End Get
        End Property
        Public ReadOnly Property GroupList As Groups.GroupList
            Get
                Return Fw.Groups.GetGroupsByID(Nothing, Fw.Links.Owners(Kind.Name, ID, "GROUP").ToArray())
            End Get
        End Property
        Public ReadOnly Property OpportunityList As Opportunities.OpportunityList
            Get
                Return Fw.Opportunities.GetOpportunitiesByID(Nothing, Fw.Links.Owners(Kind.Name, ID, "OPPORTUNITY").ToArray())
            End Get
        End Property
    End Class

    ''' <summary>Base of the entity lists: non-generic ICollection over the entities.</summary>
    Public Class MutableEntityList
        Implements ICollection
        Friend ReadOnly Items As New List(Of Object)
        Public ReadOnly Property Count As Integer Implements ICollection.Count
            Get
                Return Items.Count
            End Get
        End Property
        Public Function GetMutableEntity(index As Integer) As Object
            Return Items(index)
        End Function
        Public Sub CopyTo(array As Array, index As Integer) Implements ICollection.CopyTo
            CType(Items, ICollection).CopyTo(array, index)
        End Sub
        Public ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
            Get
                Return Items
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    ''' <summary>Typed entity list: default Item(Integer) and IEnumerable(Of T).</summary>
    Public Class MutableEntityList(Of T)
        Inherits MutableEntityList
        Implements IEnumerable(Of T)
        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return CType(Items(index), T)
            End Get
        End Property
        Public Function ToArray() As T()
            Return Items.Cast(Of T)().ToArray()
        End Function
        Private Function GetTypedEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Items.Cast(Of T)().GetEnumerator()
        End Function
        Friend Shared Function From(Of L As {MutableEntityList(Of T), New})(src As IEnumerable) As L
            Dim r As New L()
            If src IsNot Nothing Then
                For Each o In src
                    r.Items.Add(o)
                Next
            End If
            Return r
        End Function
    End Class
End Namespace

Namespace Act.Framework.ComponentModel
    Public Enum AggregationType
        None = 0
        Contact = 1
        Company = 2
        Group = 3
    End Enum

    ''' <summary>A field of an entity kind: reads and writes the entity's column (or a computed value).</summary>
    Public Class DBFieldDescriptor
        Inherits PropertyDescriptor
        Friend Kind As EntityKind
        Friend Column As String
        Friend FType As Database.FieldDataType
        Friend RO As Boolean
        Friend PType As Type
        Friend Getter As Func(Of MutableEntities.MutableEntity, Object)
        Friend Setter As Action(Of MutableEntities.MutableEntity, Object)
        Private _display As String

        Friend Sub New(name As String, display As String, attrs As Attribute())
            MyBase.New(name, attrs)
            _display = display
        End Sub
        Friend Sub Init(kind As EntityKind, column As String, ftype As Database.FieldDataType, ro As Boolean)
            Me.Kind = kind
            Me.Column = column
            Me.FType = ftype
            Me.RO = ro
            Select Case ftype
                Case Database.FieldDataType.Date, Database.FieldDataType.DateTime, Database.FieldDataType.Time, Database.FieldDataType.AnnualEvent : PType = GetType(DateTime)
                Case Database.FieldDataType.Integer : PType = GetType(Integer)
                Case Database.FieldDataType.Decimal, Database.FieldDataType.Currency : PType = GetType(Decimal)
                Case Database.FieldDataType.Double : PType = GetType(Double)
                Case Database.FieldDataType.Boolean : PType = GetType(Boolean)
                Case Database.FieldDataType.Guid : PType = GetType(Guid)
                Case Else : PType = GetType(String)
            End Select
        End Sub
        Friend Sub CopyFrom(o As DBFieldDescriptor)
            Init(o.Kind, o.Column, o.FType, o.RO)
            PType = o.PType
            Getter = o.Getter
            Setter = o.Setter
        End Sub

        Public Overrides ReadOnly Property DisplayName As String
            Get
                Return _display
            End Get
        End Property
        Public ReadOnly Property ACTFieldType As Database.FieldDataType
            Get
                Return FType
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return If(Kind Is Nothing, GetType(Object), Kind.EntityType)
            End Get
        End Property
        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return RO
            End Get
        End Property
        Public Overrides ReadOnly Property PropertyType As Type
            Get
                Return PType
            End Get
        End Property
        Private Function Entity(component As Object) As MutableEntities.MutableEntity
            Dim e = TryCast(component, MutableEntities.MutableEntity)
            If e Is Nothing OrElse Kind Is Nothing OrElse e.Kind IsNot Kind Then Throw New ArgumentException("The field " & Name & " does not belong to " & If(component Is Nothing, "Nothing", component.GetType().Name) & ".")
            Return e
        End Function
        Public Overrides Function GetValue(component As Object) As Object
            Dim e = Entity(component)
            Dim v = If(Getter IsNot Nothing, Getter(e), e.V(Column))
            If v IsNot Nothing AndAlso PType IsNot GetType(String) AndAlso PType IsNot GetType(Object) AndAlso TypeOf v Is IConvertible AndAlso v.GetType() IsNot PType AndAlso Not v.GetType().IsEnum Then
                Try
                    v = Convert.ChangeType(v, PType, CultureInfo.InvariantCulture)
                Catch ex As Exception
                End Try
            End If
            Return v
        End Function
        Public Overrides Sub SetValue(component As Object, value As Object)
            Dim e = Entity(component)
            If Setter IsNot Nothing Then
                Setter(e, value)
                Return
            End If
            If RO Then Throw New InvalidOperationException("The field " & Name & " is read-only.")
            If value Is Nothing OrElse value Is DBNull.Value OrElse (TypeOf value Is String AndAlso CStr(value) = "" AndAlso PType IsNot GetType(String)) Then
                e.SetV(Column, Nothing)
            ElseIf PType Is GetType(DateTime) Then
                e.SetV(Column, CDate(value))
            Else
                e.SetV(Column, Convert.ChangeType(value, PType, CultureInfo.CurrentCulture))
            End If
        End Sub
        Public Overrides Function CanResetValue(component As Object) As Boolean
            Return False
        End Function
        Public Overrides Sub ResetValue(component As Object)
        End Sub
        Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
            Return False
        End Function
    End Class
End Namespace

Namespace Act.Framework

    Public Enum RecordType
        Contact = 0
        Company = 1
        Group = 2
        Opportunity = 3
    End Enum

    Public Interface IFilterCriteria
    End Interface

    ''' <summary>Base of the criteria: evaluates itself against an entity through its field descriptor.</summary>
    Public MustInherit Class FilterCriteriaBase
        Implements IFilterCriteria
        Friend Field As ComponentModel.DBFieldDescriptor
        Friend MustOverride Function Matches(e As MutableEntities.MutableEntity) As Boolean

        ''' <summary>Compares a field value with a criteria value: dates, numbers, booleans and enums by value, text case-insensitively.</summary>
        Friend Shared Function CompareValues(a As Object, b As Object) As Integer?
            If a Is DBNull.Value Then a = Nothing
            If b Is DBNull.Value Then b = Nothing
            If a Is Nothing OrElse b Is Nothing Then
                If a Is Nothing AndAlso (b Is Nothing OrElse b.ToString() = "") Then Return 0
                If b Is Nothing AndAlso a.ToString() = "" Then Return 0
                Return Nothing
            End If
            Dim d As DateTime
            If TypeOf a Is DateTime Then
                If TypeOf b Is DateTime Then Return CDate(a).CompareTo(CDate(b))
                If DateTime.TryParse(b.ToString(), CultureInfo.CurrentCulture, DateTimeStyles.None, d) OrElse DateTime.TryParse(b.ToString(), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return CDate(a).CompareTo(d)
                Return Nothing
            End If
            If TypeOf a Is Boolean Then
                Dim bb As Boolean
                If TypeOf b Is Boolean Then Return CBool(a).CompareTo(CBool(b))
                If Boolean.TryParse(b.ToString(), bb) Then Return CBool(a).CompareTo(bb)
                Return Nothing
            End If
            If a.GetType().IsEnum AndAlso Not IsNumber(b) Then Return String.Compare(a.ToString(), b.ToString(), StringComparison.OrdinalIgnoreCase)
            If (IsNumber(a) OrElse a.GetType().IsEnum) AndAlso (IsNumber(b) OrElse b.GetType().IsEnum OrElse IsNumeric(b)) Then
                Return Convert.ToDecimal(a).CompareTo(Convert.ToDecimal(b))
            End If
            Return String.Compare(a.ToString(), b.ToString(), StringComparison.OrdinalIgnoreCase)
        End Function
        Private Shared Function IsNumber(o As Object) As Boolean
            Return TypeOf o Is Integer OrElse TypeOf o Is Long OrElse TypeOf o Is Decimal OrElse TypeOf o Is Double OrElse TypeOf o Is Single OrElse TypeOf o Is Short OrElse TypeOf o Is Byte
        End Function
    End Class

    Public Class ComparisonFilterCriteria
        Inherits FilterCriteriaBase
        Public Enum Operation
            EqualTo = 0
            [Equals] = 0
            NotEqualTo = 1
            GreaterThan = 2
            GreaterThanOrEquals = 3
            LessThan = 4
            LessThanOrEquals = 5
            Contains = 6
            StartsWith = 7
        End Enum
        Friend ReadOnly Op As Operation
        Friend ReadOnly Value As Object
        Public Sub New(field As ComponentModel.DBFieldDescriptor, op As Operation, value As Object)
            Me.Field = field
            Me.Op = op
            Me.Value = value
        End Sub
        Friend Overrides Function Matches(e As MutableEntities.MutableEntity) As Boolean
            Dim v = Field.GetValue(e)
            If Op = Operation.Contains Then Return v IsNot Nothing AndAlso v.ToString().IndexOf(If(Value, "").ToString(), StringComparison.OrdinalIgnoreCase) >= 0
            If Op = Operation.StartsWith Then Return v IsNot Nothing AndAlso v.ToString().StartsWith(If(Value, "").ToString(), StringComparison.OrdinalIgnoreCase)
            Dim c = CompareValues(v, Value)
            If Not c.HasValue Then Return Op = Operation.NotEqualTo
            Select Case Op
                Case Operation.EqualTo : Return c.Value = 0
                Case Operation.NotEqualTo : Return c.Value <> 0
                Case Operation.GreaterThan : Return c.Value > 0
                Case Operation.GreaterThanOrEquals : Return c.Value >= 0
                Case Operation.LessThan : Return c.Value < 0
                Case Else : Return c.Value <= 0
            End Select
        End Function
    End Class

    Public Class InFilterCriteria
        Inherits FilterCriteriaBase
        Friend ReadOnly Values As New List(Of Object)
        Public Sub New(field As ComponentModel.DBFieldDescriptor, values As IEnumerable)
            Me.Field = field
            If values IsNot Nothing Then
                For Each o In values
                    Me.Values.Add(o)
                Next
            End If
        End Sub
        Friend Overrides Function Matches(e As MutableEntities.MutableEntity) As Boolean
            If Values.Count = 0 Then Return True ' an empty list restricts nothing
            Dim v = Field.GetValue(e)
            For Each o In Values
                Dim c = CompareValues(v, o)
                If c.HasValue AndAlso c.Value = 0 Then Return True
            Next
            Return False
        End Function
    End Class

    ''' <summary>Inclusive date range; an empty bound is open, a bound without time of day covers that whole day.</summary>
    Public Class DateFilterCriteria
        Inherits FilterCriteriaBase
        Friend ReadOnly FromDate, ToDate As DateTime?
        Public Sub New(field As ComponentModel.DBFieldDescriptor, fromDate As Object, toDate As Object)
            Me.Field = field
            Me.FromDate = ToDateOrNothing(fromDate)
            Me.ToDate = ToDateOrNothing(toDate)
        End Sub
        Friend Shared Function ToDateOrNothing(o As Object) As DateTime?
            If o Is Nothing OrElse o Is DBNull.Value Then Return Nothing
            If TypeOf o Is DateTime Then Return If(CDate(o) = DateTime.MinValue, CType(Nothing, DateTime?), CDate(o))
            Dim d As DateTime
            If DateTime.TryParse(o.ToString(), d) Then Return d
            Return Nothing
        End Function
        Friend Overrides Function Matches(e As MutableEntities.MutableEntity) As Boolean
            Dim v = Field.GetValue(e)
            If v Is Nothing Then Return Not FromDate.HasValue AndAlso Not ToDate.HasValue
            Dim d = CDate(v)
            If FromDate.HasValue AndAlso d < FromDate.Value Then Return False
            If ToDate.HasValue Then
                Dim upper = If(ToDate.Value.TimeOfDay = TimeSpan.Zero, ToDate.Value.AddDays(1), ToDate.Value.AddTicks(1))
                If d >= upper Then Return False
            End If
            Return True
        End Function
    End Class

    ''' <summary>An entity kind: its base table, the SELECT giving its values, and its field catalogue.</summary>
    Friend NotInheritable Class EntityKind
        Friend Name, Table, IdCol, TitleCol, SelectSql As String
        Friend EntityType As Type
        Friend Factory As Func(Of MutableEntities.MutableEntity)
        Friend ReadOnly Fields As New List(Of ComponentModel.DBFieldDescriptor)
        Private _tableCols As HashSet(Of String)

        Friend Sub New(name As String, table As String, idCol As String, titleCol As String, selectSql As String, entityType As Type, factory As Func(Of MutableEntities.MutableEntity))
            Me.Name = name
            Me.Table = table
            Me.IdCol = idCol
            Me.TitleCol = titleCol
            Me.SelectSql = selectSql
            Me.EntityType = entityType
            Me.Factory = factory
        End Sub

        Friend Function Add(Of TD As ComponentModel.DBFieldDescriptor)(fd As TD, column As String, ftype As Database.FieldDataType, ro As Boolean) As TD
            fd.Init(Me, column, ftype, ro)
            Fields.Add(fd)
            Return fd
        End Function
        Friend Function Field(name As String) As ComponentModel.DBFieldDescriptor
            For Each f In Fields
                If String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase) OrElse f.Name.EndsWith("." & name, StringComparison.OrdinalIgnoreCase) Then Return f
            Next
            Return Nothing
        End Function

        ''' <summary>Loads the records (all, or those with the given IDs in the given order).</summary>
        Friend Function Load(fw As ActFramework, Optional ids As IEnumerable(Of Guid) = Nothing) As List(Of MutableEntities.MutableEntity)
            Dim t = fw.Data.Query(SelectSql)
            Dim all As New List(Of MutableEntities.MutableEntity)
            For Each r As DataRow In t.Rows
                Dim e = Factory()
                e.Fw = fw
                e.Kind = Me
                For Each c As DataColumn In t.Columns
                    e.Values(c.ColumnName) = r(c)
                Next
                all.Add(e)
            Next
            If ids Is Nothing Then Return all
            Dim byId = all.ToDictionary(Function(x) x.ID)
            Dim res As New List(Of MutableEntities.MutableEntity)
            For Each id In ids.Distinct()
                Dim e As MutableEntities.MutableEntity = Nothing
                If byId.TryGetValue(id, e) Then res.Add(e)
            Next
            Return res
        End Function

        Friend Shared Function Apply(list As List(Of MutableEntities.MutableEntity), filters As IEnumerable, sorts As IEnumerable) As List(Of MutableEntities.MutableEntity)
            Dim res = list
            If filters IsNot Nothing Then
                For Each f In filters
                    Dim fc = TryCast(f, FilterCriteriaBase)
                    If fc IsNot Nothing Then res = res.Where(Function(x) fc.Matches(x)).ToList()
                Next
            End If
            If sorts IsNot Nothing Then
                Dim ordered As IOrderedEnumerable(Of MutableEntities.MutableEntity) = Nothing
                For Each s In sorts
                    Dim sc = TryCast(s, Act.Shared.Collections.SortCriteria)
                    If sc Is Nothing OrElse sc.Field Is Nothing Then Continue For
                    Dim key As Func(Of MutableEntities.MutableEntity, Object) = Function(x) sc.Field.GetValue(x)
                    Dim cmp As New ValueComparer()
                    If ordered Is Nothing Then
                        ordered = If(sc.Direction = ListSortDirection.Ascending, res.OrderBy(key, cmp), res.OrderByDescending(key, cmp))
                    Else
                        ordered = If(sc.Direction = ListSortDirection.Ascending, ordered.ThenBy(key, cmp), ordered.ThenByDescending(key, cmp))
                    End If
                Next
                If ordered IsNot Nothing Then res = ordered.ToList()
            End If
            Return res
        End Function

        Private Class ValueComparer
            Implements IComparer(Of Object)
            Public Function Compare(x As Object, y As Object) As Integer Implements IComparer(Of Object).Compare
                If x Is Nothing Then Return If(y Is Nothing, 0, -1)
                If y Is Nothing Then Return 1
                Return If(FilterCriteriaBase.CompareValues(x, y), 0)
            End Function
        End Class

        Private Function TableColumns(fw As ActFramework) As HashSet(Of String)
            If _tableCols Is Nothing Then
                Dim t = fw.Data.Query("PRAGMA table_info(" & Table & ")")
                _tableCols = New HashSet(Of String)(t.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("name"))), StringComparer.OrdinalIgnoreCase)
            End If
            Return _tableCols
        End Function

        ''' <summary>Writes the changed table columns (and EDITDATE, and EDITUSERID as the logged-on user), then reloads the computed values.</summary>
        Friend Sub Save(e As MutableEntities.MutableEntity)
            Dim cols = TableColumns(e.Fw)
            Dim sets As New List(Of String), args As New List(Of Object)
            For Each c In e.Dirty
                If cols.Contains(c) Then
                    sets.Add(c & " = @p" & args.Count)
                    args.Add(e.V(c))
                End If
            Next
            If sets.Count > 0 AndAlso cols.Contains("EDITDATE") AndAlso Not e.Dirty.Contains("EDITDATE") Then
                sets.Add("EDITDATE = @p" & args.Count)
                args.Add(DateTime.Now)
            End If
            If sets.Count > 0 AndAlso cols.Contains("EDITUSERID") Then
                sets.Add("EDITUSERID = @p" & args.Count)
                args.Add(e.Fw.CurrentUser.ID)
            End If
            e.Dirty.Clear()
            If sets.Count = 0 Then Return
            args.Add(e.ID)
            e.Fw.Data.Exec("UPDATE " & Table & " SET " & String.Join(", ", sets) & " WHERE " & IdCol & " = @p" & (args.Count - 1), args.ToArray())
            Dim fresh = Load(e.Fw, {e.ID})
            If fresh.Count = 1 Then e.Values = fresh(0).Values
        End Sub

        ''' <summary>Deletes the record and its links.</summary>
        Friend Sub Delete(e As MutableEntities.MutableEntity)
            e.Fw.Data.Exec("DELETE FROM " & Table & " WHERE " & IdCol & " = @p0", e.ID)
            e.Fw.Data.Exec("DELETE FROM TBL_LINK WHERE OWNERID = @p0 OR ITEMID = @p0", e.ID)
        End Sub
    End Class

End Namespace
