' Specializes the generic graph control for panels backed by this library's data components. It
' reports a fixed style identity, limits which panels may show it, and rebuilds fields from saved
' XML. When the grouping or category field is the Opportunity table's "Stage" field, GroupSort and
' CategorySort swap the base ordering for StageSort, which ranks stage names by the stage
' manager's numbers instead of text. ComponentType and DeserializeField expect Component, and
' ParentPanel when present, to hold this library's component types.
Imports WelvoVia
Imports System.Windows.Forms
Imports System.Xml
Imports Act.Framework.Opportunities
Partial Public Class ACTGraphControl
    Inherits GraphControl

    ''' <summary>
    ''' Sorts by Stage Sequence
    ''' </summary>
    Public Class StageSort
        Implements IComparer

        Private _SortOrder As Integer
        Private _Field As IField
        Private _Component As IDataComponent
        Public Sub New(ByVal Component As IDataComponent, ByVal Field As IField, ByVal SortOrder As SortOrder)
            _SortOrder = SortOrder
            _Component = Component
            _Field = Field
        End Sub
        ''' <summary>
        ''' 1 - Ascending Order
        ''' 2 - Descending Order
        ''' </summary>
        Public ReadOnly Property SortOrder() As SortOrder
            Get
                Return _SortOrder
            End Get
        End Property
        Protected ReadOnly Property Component() As IDataComponent
            Get
                Return _Component
            End Get
        End Property
        Protected ReadOnly Property Field() As IField
            Get
                Return _Field
            End Get
        End Property
        ''' <summary>
        ''' Maps each argument's ToString to a stage Number by scanning every stage of every
        ''' process, ignoring case. A name matching no stage keeps 0, so it sorts before stages
        ''' numbered above 0. If the same name appears in several processes, the last one scanned
        ''' wins. Example: with stages "Lead"=1 and "Closed"=5, Compare("closed", "Lead") becomes
        ''' CompareNum(5, 1) and returns 1.
        ''' </summary>
        Public Overridable Function Compare(ByVal First As Object, ByVal Second As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim lngFirst As Integer = 0
            Dim lngSecond As Integer = 0
            For Each prcItem As Process In Globals.ACTApp.StageManager.Processes
                ' loop through each stage
                For Each stgItem As Stage In prcItem.Stages
                    If stgItem.Name.ToLower = First.ToString.ToLower Then lngFirst = stgItem.Number
                    If stgItem.Name.ToLower = Second.ToString.ToLower Then lngSecond = stgItem.Number
                Next
            Next
            Return CompareNum(lngFirst, lngSecond)
        End Function
        ''' <summary>
        ''' The Integer stage numbers widen to Double here. The final Return 0 is reached only when
        ''' no comparison holds, as with NaN.
        ''' </summary>
        Protected Function CompareNum(ByVal x As Double, ByVal y As Double) As Integer
            If x < y Then
                Return -1
            ElseIf x = y Then
                Return 0
            ElseIf x > y Then
                Return 1
            End If
            Return 0
        End Function
        ''' <summary>
        ''' Swaps 1 and -1 to reverse a comparison result; 0 and any other value pass through
        ''' unchanged.
        ''' </summary>
        Protected Function Flip(ByVal Num As Integer) As Integer
            If Num = 1 Then Num = -1 Else If Num = -1 Then Num = 1
            Return Num
        End Function
    End Class
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Public Overrides ReadOnly Property StyleType() As String
        Get
            Return "Graph"
        End Get
    End Property
    Public Overrides ReadOnly Property StyleName() As String
        Get
            Return "ACTGraph"
        End Get
    End Property
    ''' <summary>
    ''' A Component that is not an IACTDataComponent makes the cast throw, and a Nothing Component
    ''' gives a NullReferenceException.
    ''' </summary>
    Public ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return CType(Component, IACTDataComponent).ComponentType
        End Get
    End Property
    ''' <summary>
    ''' Graphs can not be used in Contact Details or Calendar Panels
    ''' </summary>
    Public Overrides Function IsDisplayStyleAllowed(ByVal Panel As BasePanel) As Boolean
        ' Besides the two panel kinds in the summary, CustomOLEDBQuery components are refused.
        ' Every panel is refused unless IsVersionAllowed is true and its component's PanelType is
        ' "ACT Panel".
        If Globals.IsVersionAllowed Then
            If Not Panel.Component Is Nothing AndAlso (Panel.Component.PanelType = "ACT Panel") Then
                ' The cast to BaseACTComponent is reached only after the PanelType check has
                ' passed.
                If CType(Panel.Component, BaseACTComponent).ComponentType <> Globals.ComponentTypes.ContactDetails AndAlso _
                CType(Panel.Component, BaseACTComponent).ComponentType <> Globals.ComponentTypes.ACTCalendar AndAlso CType(Panel.Component, BaseACTComponent).ComponentType <> Globals.ComponentTypes.CustomOLEDBQuery Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' An empty element returns Nothing at once. Otherwise the reader moves to the first
    ''' ACTFieldDescriptor or SQLFieldDescriptor node. The field is built against ParentPanel's
    ''' component when there is one. Without a parent panel, only an ACT descriptor is built, with
    ''' no component, and an SQL descriptor gives Nothing. When Component is set, the field is built
    ''' again against it, and that result replaces the earlier one.
    ''' </summary>
    Protected Overrides Function DeserializeField(ByVal reader As System.Xml.XmlReader) As IField
        Dim Field As IField
        If Not reader.IsEmptyElement Then
            While reader.LocalName <> "ACTFieldDescriptor" AndAlso reader.LocalName <> "SQLFieldDescriptor"
                reader.Read()
            End While
            Field = Nothing
            If Not ParentPanel Is Nothing Then
                If reader.LocalName = "ACTFieldDescriptor" Then
                    Field = ACTField.Deserialize(reader, ComponentType, ParentPanel.Component)
                ElseIf reader.LocalName = "SQLFieldDescriptor" Then
                    Field = OLEDBField.DeserializeField(reader, CType(ParentPanel.Component, BaseACTComponent))
                End If
            Else
                If reader.LocalName = "ACTFieldDescriptor" Then
                    Field = ACTField.Deserialize(reader, ComponentType, Nothing)
                End If
            End If
            If Not Component Is Nothing Then
                If reader.LocalName = "ACTFieldDescriptor" Then
                    Field = ACTField.Deserialize(reader, ComponentType, Component)
                ElseIf reader.LocalName = "SQLFieldDescriptor" Then
                    Field = OLEDBField.DeserializeField(reader, CType(Component, BaseACTComponent))
                End If
            End If
            Return Field
        End If
        Return Nothing
    End Function
    Protected Overrides Sub GroupSort(ByVal list As System.Collections.ArrayList)
        ' Detection relies on the Table and DisplayName text, so any other display name falls back
        ' to the base sort.
        If Not GroupField Is Nothing AndAlso GroupField.Table = "Opportunity" AndAlso GroupField.DisplayName = "Stage" Then
            list.Sort(New StageSort(Me.Component, GroupField, SortOrder.Ascending))
        Else
            MyBase.GroupSort(list)
        End If
    End Sub

    Protected Overrides Sub CategorySort(ByVal list As System.Collections.ArrayList)
        ' Same rule as GroupSort, applied to the category axis.
        If Not CategoryField Is Nothing AndAlso CategoryField.Table = "Opportunity" AndAlso CategoryField.DisplayName = "Stage" Then
            list.Sort(New StageSort(Me.Component, CategoryField, SortOrder.Ascending))
        Else
            MyBase.CategorySort(list)
        End If
    End Sub
End Class
