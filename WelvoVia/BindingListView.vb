' Keeps a visible, bindable list of items alongside a second, unfiltered copy in insertion order,
' so that a filtered or sorted view can always be rebuilt. Items that are added, removed or
' replaced through the base list are mirrored into that copy, except while the filtering flag is
' raised. Sorting reorders the inner list in place with PropertyComparer and raises one Reset.
' Removing the filter refills the view from the copy and then reapplies the last sort. NumCompare,
' DateCompare and StringCompare each test a value against another using an operator string.
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Windows.Forms

Public Class BindingListView(Of T)
    Inherits System.ComponentModel.BindingList(Of T)
    Implements IBindingListView, ITypedList
#Region "Private Variables"
    ''' <summary>
    ''' Set to True only when ApplySortCore succeeds and cleared by RemoveSortCore. RemoveFilter
    ''' checks it to decide whether the restored list must be sorted again.
    ''' </summary>
    Dim m_bIsSorted As Boolean = False
    Dim m_bIsFiltered As Boolean = False
    Dim m_SortDirection As ListSortDirection
    Dim m_SortProperty As PropertyDescriptor
    Dim m_strFilter As String
#End Region

#Region "Misc Private"
    ''' <summary>
    ''' Mirror of every item in insertion order, whatever the current filter or sort. RemoveFilter
    ''' hands it to FillList to bring back the full list.
    ''' </summary>
    Dim m_lstOrginal As New List(Of T)
    ''' <summary>
    ''' Raised by FillList for the length of its rebuild. InsertItem and RemoveItem skip the mirror
    ''' while it is True.
    ''' </summary>
    Dim filtering As Boolean = False
    ''' <summary>
    ''' An upper bound of -1 makes a zero-length array, so this collection has no descriptors.
    ''' GetItemProperties returns it.
    ''' </summary>
    Private pdc As PropertyDescriptorCollection = New PropertyDescriptorCollection(New PropertyDescriptor(-1) {})
#End Region
    ''' <summary>
    ''' While the list is filtered or sorted, the visible index means nothing in the mirror, so the
    ''' item is appended at the mirror's end. Otherwise both lists share their order and the same
    ''' index is used. For example, inserting at index 1 into an unfiltered list of 3 also inserts
    ''' at mirror index 1, but when filtered it lands at mirror index 3.
    ''' </summary>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
        MyBase.InsertItem(index, item)
        If filtering = False Then _
            m_lstOrginal.Insert(If(m_bIsFiltered OrElse m_bIsSorted, m_lstOrginal.Count, index), item)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        ' The item is captured before the base removal because afterwards the index points to a
        ' different item. The mirror is searched by value, so the first equal item there is the
        ' one taken out.
        Dim removed As T = Items(index)
        MyBase.RemoveItem(index)
        If filtering = False Then m_lstOrginal.Remove(removed)
    End Sub

    Protected Overrides Sub SetItem(ByVal index As Integer, ByVal item As T)

        Dim origitem As T = Items(index)
        MyBase.SetItem(index, item)
        ' Locates the replaced item in the mirror by value, so the new item takes the same slot
        ' and the mirror keeps its order.
        Dim pos As Integer = m_lstOrginal.IndexOf(origitem)
        m_lstOrginal(pos) = item


    End Sub


#Region "Single Column Sorting"
    Protected Overrides ReadOnly Property SupportsSortingCore() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property IsSortedCore() As Boolean
        Get
            Return m_bIsSorted
        End Get
    End Property

    ''' <summary>
    ''' Clears the flag only. The items stay in their sorted order until the next refill.
    ''' </summary>
    Protected Overrides Sub RemoveSortCore()
        m_bIsSorted = False
    End Sub

    Protected Overrides Sub ApplySortCore(ByVal prop As System.ComponentModel.PropertyDescriptor, ByVal direction As System.ComponentModel.ListSortDirection)
        ' The sort works directly on the inner list. If that list is not a List(Of T), nothing is
        ' reordered and the list is reported as unsorted.
        Dim items As List(Of T) = TryCast(Me.Items, List(Of T))

        If items IsNot Nothing Then
            m_SortDirection = direction
            m_SortProperty = prop

            Dim pc As New PropertyComparer(prop, direction)
            items.Sort(pc)
            m_bIsSorted = True
        Else
            m_bIsSorted = False
        End If

        ' Raised in both branches, so bound controls re-read the whole list.
        OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
    End Sub

    Protected Overrides ReadOnly Property SortPropertyCore() As System.ComponentModel.PropertyDescriptor
        Get
            Return m_SortProperty
        End Get
    End Property

    Protected Overrides ReadOnly Property SortDirectionCore() As System.ComponentModel.ListSortDirection
        Get
            Return m_SortDirection
        End Get
    End Property
#End Region

#Region "Multi Column Sorting"
    Public Sub ApplySort(ByVal sorts As System.ComponentModel.ListSortDescriptionCollection) Implements System.ComponentModel.IBindingListView.ApplySort

    End Sub

#End Region

#Region "List Filtering"
    ''' <summary>
    ''' A null or empty value restores the full list. Any other value filters the items that are
    ''' visible now, so a second filter set without clearing only narrows the result of the first.
    ''' </summary>
    Public Property Filter() As String Implements System.ComponentModel.IBindingListView.Filter
        Get
            Return m_strFilter
        End Get
        Set(ByVal value As String)
            m_strFilter = value

            If String.IsNullOrEmpty(value) Then
                RemoveFilter()
            Else
                DoFilter()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The mirror holds insertion order, so after the refill the sort is applied again to keep the
    ''' view ordered.
    ''' </summary>
    Public Sub RemoveFilter() Implements System.ComponentModel.IBindingListView.RemoveFilter
        m_bIsFiltered = False
        FillList(m_lstOrginal)
        If m_bIsSorted Then ApplySortCore(m_SortProperty, m_SortDirection)
    End Sub

    Public ReadOnly Property SortDescriptions() As System.ComponentModel.ListSortDescriptionCollection Implements System.ComponentModel.IBindingListView.SortDescriptions
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property SupportsAdvancedSorting() As Boolean Implements System.ComponentModel.IBindingListView.SupportsAdvancedSorting
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsFiltering() As Boolean Implements System.ComponentModel.IBindingListView.SupportsFiltering
        Get
            Return True
        End Get
    End Property

#End Region

#Region "Private Sub"

    ''' <summary>
    ''' Clears the visible items and then copies lst in order. Because it works on the inner Items
    ''' list, bound controls see one Reset at the end instead of an event for each item.
    ''' </summary>
    Private Sub FillList(ByVal lst As List(Of T))
        filtering = True
        ' Removing from the end keeps each remaining index valid as the loop goes on.
        For i = Items.Count - 1 To 0 Step -1
            Items.RemoveAt(i)
        Next
        For Each item As T In lst
            Items.Add(item)
        Next
        filtering = False
        OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
    End Sub

    Private Sub DoFilter()
        m_bIsFiltered = True
        ' FindAll builds a new list of matches before FillList empties Items, so the source is
        ' fully read before it is cleared.
        FillList(DirectCast(Items, List(Of T)).FindAll(AddressOf FindFilter))

    End Sub
#End Region

    Private Function FindFilter(ByVal value As T) As Boolean

    End Function

    ''' <summary>
    ''' Any operator that is not listed falls back to equality. "contains" compares the text forms:
    ''' 123.5 with 23 checks "123.5" for "23" and returns True.
    ''' </summary>
    Public Function NumCompare(ByVal strType As String, ByVal propval As Double, ByVal compareval As Double) As Boolean
        Select Case strType
            Case "contains"
                Return propval.ToString.Contains(compareval.ToString)
            Case ">"
                Return propval > compareval
            Case "<"
                Return propval < compareval
            Case ">="
                Return propval >= compareval
            Case "<="
                Return propval <= compareval
            Case "<>"
                Return propval <> compareval
            Case Else
                Return propval = compareval
        End Select
    End Function
#Region "Date Comparison"
    ''' <summary>
    ''' Any operator that is not listed returns False. "like" and "contains" convert both dates to
    ''' text through Visual Basic conversion. If the Like pattern throws, the method falls back to
    ''' exact equality.
    ''' </summary>
    Public Function DateCompare(ByVal strtype As String, ByVal propval As Date, ByVal compareval As Date) As Boolean
        Select Case strtype
            Case "="
                Return Date.Compare(propval, compareval) = 0
            Case "like"
                Try
                    Return propval Like compareval
                Catch
                    Return Date.Compare(propval, compareval) = 0
                End Try
            Case "contains"
                Return LCase(propval).Contains(LCase(compareval))
            Case ">"
                Return Date.Compare(propval, compareval) > 0
            Case "<"
                Return Date.Compare(propval, compareval) < 0
            Case ">="
                Return Date.Compare(propval, compareval) >= 0
            Case "<="
                Return Date.Compare(propval, compareval) <= 0
            Case "<>"
                Return Date.Compare(propval, compareval) <> 0
            Case Else
                Return False
        End Select

    End Function
#End Region
    ''' <summary>
    ''' The relational operators use Visual Basic string comparison. "contains" lowercases both
    ''' sides, so "Apple" with "pp" returns True. If the Like pattern throws, the method falls back
    ''' to plain equality.
    ''' </summary>
    Public Function StringCompare(ByVal strtype As String, ByVal propval As String, ByVal compareval As String) As Boolean
        Select Case strtype
            Case "="
                Return propval = compareval
            Case "like"
                Try
                    Return propval Like compareval
                Catch
                    Return propval = compareval
                End Try
            Case "contains"
                If (propval IsNot Nothing) Then
                    Return LCase(propval).Contains(LCase(compareval))
                Else : Return False ' if doing a contains, and the cell was blank, it cannot contain it.
                End If

            Case ">"
                Return propval > compareval
            Case "<"
                Return propval < compareval
            Case ">="
                Return propval >= compareval
            Case "<="
                Return propval <= compareval
            Case "<>"
                Return propval <> compareval
            Case Else
                Return False
        End Select
    End Function


#Region "Property Comparison"

    ''' <summary>
    ''' Returns the same empty collection whatever accessors are passed in.
    ''' </summary>
    Public Function GetItemProperties(ByVal listAccessors() As System.ComponentModel.PropertyDescriptor) As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ITypedList.GetItemProperties
        Return pdc
    End Function

    Public Function GetListName(ByVal listAccessors() As System.ComponentModel.PropertyDescriptor) As String Implements System.ComponentModel.ITypedList.GetListName
        Return "Smart List"
    End Function
#End Region
End Class
