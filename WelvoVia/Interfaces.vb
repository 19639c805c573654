''' <summary>One field of a data component: name, type, value of a record, ordering and XML persistence.</summary>
Public Interface IField
    ''' <summary>
    ''' Several names share each value, so they are aliases: Text, StringData and dtString all equal
    ''' [String] = 0. Comparisons see only the value, and ToString of such a value may give any of
    ''' its names.
    ''' </summary>
    Enum DataTypes
        Unknown = -1
        [String] = 0
        Text = 0
        StringData = 0
        CharText = 0
        dtString = 0
        [Date] = 1
        DateOnly = 1
        dtDate = 1
        dtOleDate = 1
        FreeFormDate = 1
        [DateTime] = 2
        dtDateTime = 2
        dtOleDateTime = 2
        Time = 3
        TimeOnly = 3
        dtTime = 3
        dtOleTime = 3
        Number = 4
        [Integer] = 4
        Whole = 4
        dtInteger2 = 4
        BigNumber = 4
        DecimalNumber = 5
        [Decimal] = 5
        Decimal_ = 5
        Currency = 6
        [Boolean] = 7
        Bool = 7
        Logic = 7
        YesNo = 7
        Memo = 8
        Link = 9
        KeyID = 10
        Annual_Event = 11
        Mixed = 12
        Deleted = 13
    End Enum

    ''' <summary>Returns -2 when it has no own ordering for the two values.</summary>
    Delegate Function dCompare(ByVal Component As IDataComponent, ByVal Field As IField, ByVal First As Object, ByVal Second As Object) As Integer

    ReadOnly Property Name() As String
    ReadOnly Property DisplayName() As String
    ReadOnly Property Table() As String
    ReadOnly Property DataType() As DataTypes
    ReadOnly Property FieldType() As DataTypes
    ReadOnly Property IsDate() As Boolean
    ReadOnly Property IsNumeric() As Boolean
    ReadOnly Property Value(ByVal Obj As Object) As Object
    ReadOnly Property PropertyType() As Type
    ReadOnly Property PrecisionLeft() As Integer
    ReadOnly Property PrecisionRight() As Integer
    Property DisplayCategory() As String
    Property Tag() As Object
    ''' <summary>
    ''' Compare and the delegate given to SetCompareDelegate both receive the component, so an
    ''' ordering may depend on the data source as well as on the two values.
    ''' </summary>
    Function Compare(ByVal Component As IDataComponent, ByVal First As Object, ByVal Second As Object) As Integer
    Sub SetCompareDelegate(ByVal CompareMethod As dCompare)
    Sub Serialize(ByVal xw As XmlWriter)
    ''' <summary>
    ''' Returns the field it reads instead of filling the object it is called on.
    ''' </summary>
    Function Deserialize(ByVal reader As XmlReader) As IField
End Interface

''' <summary>The data source of a panel: its records (Components), fields, defaults, actions and XML persistence.</summary>
Public Interface IDataComponent
    ReadOnly Property Name() As String
    ReadOnly Property Description() As String
    ReadOnly Property DisplayGroup() As String
    ReadOnly Property PanelType() As String
    ReadOnly Property IsAllowed() As Boolean
    ReadOnly Property PropertiesForm() As Form
    Property ParentPanel() As BasePanel
    Property Components() As ICollection
    ReadOnly Property Fields() As ICollection
    ReadOnly Property DefaultFields() As ICollection
    ReadOnly Property GraphShortFieldList() As ICollection
    ReadOnly Property DefaultGraphCategoryField() As IField
    ReadOnly Property DefaultGraphGroupField() As IField
    ReadOnly Property DefaultGraphValueField() As IField
    ReadOnly Property DefaultListControl() As Type
    ReadOnly Property KPIs() As List(Of KPI)
    ''' <summary>
    ''' As the Default property, component(SampleData) gives these actions without naming the
    ''' property, with the sample data as its index.
    ''' </summary>
    Default ReadOnly Property RightClickActions(ByVal SampleData As ICollection) As List(Of RightClickAction)
    Sub DoubleClickAction(ByVal Component As Object)
    Function DeserializeField(ByVal reader As XmlReader) As IField
    Function Clone() As IDataComponent
    Sub Serialize(ByRef xw As XmlWriter)
    Sub Deserialize(ByVal reader As XmlReader)
End Interface

''' <summary>A plug-in's driver: created and initialised by PluginController when its Panels dll is loaded.</summary>
Public Interface IPluginDriver
    Function Init() As Boolean
End Interface

''' <summary>Marks a display style type for PluginController.</summary>
Public Interface IDisplayType
    ''' <summary>
    ''' KPIControl, for one, answers "KPI" and "KPIControl"; PanelSetup shows a style as "StyleType
    ''' (StyleName)", or as StyleName alone when StyleType is empty.
    ''' </summary>
    ReadOnly Property StyleType() As String
    ReadOnly Property StyleName() As String
End Interface

Public Class NameDescriptionPair
    Public Property Name As String
    Public Property Description As String
    Public Sub New()
    End Sub
    Public Sub New(ByVal Name As String, ByVal Description As String)
        Me.Name = Name
        Me.Description = Description
    End Sub
    Public Overrides Function ToString() As String
        ' The description is shown when there is one; an empty or Nothing description falls back
        ' to the name.
        Return If(String.IsNullOrEmpty(Description), Name, Description)
    End Function
End Class

''' <summary>A key figure a component offers: a name and the handler that computes its values.</summary>
Public Class KPI
    Public Class KPIEventHandlerEventArgs
        Inherits EventArgs
        Public Property KPIName As String
        Public Sub New(ByVal KPIName As String)
            Me.KPIName = KPIName
        End Sub
    End Class
    Public Class KPIReturnSet
        ''' <summary>
        ''' Keyed by row label, for instance a user name; KPITable.Build makes each distinct key a
        ''' row and each KPI a column.
        ''' </summary>
        Public Property Values As Dictionary(Of String, Double)
        Public Sub New(ByVal Values As Dictionary(Of String, Double))
            Me.Values = Values
        End Sub
    End Class
    ''' <summary>
    ''' The handler receives the KPI's name, so one handler can serve several KPIs.
    ''' </summary>
    Public Delegate Function KPIEventHandler(ByVal sender As Object, ByVal e As KPIEventHandlerEventArgs) As KPIReturnSet

    Public Property Name As String
    Public Property IsCurrency As Boolean
    Private _Handler As KPIEventHandler

    Public Sub New(ByVal Name As String, ByVal Handler As KPIEventHandler)
        ' Without the flag, a KPI is not a currency.
        Me.New(Name, False, Handler)
    End Sub
    Public Sub New(ByVal Name As String, ByVal IsCurrency As Boolean, ByVal Handler As KPIEventHandler)
        Me.Name = Name
        Me.IsCurrency = IsCurrency
        _Handler = Handler
    End Sub
    ''' <summary>Runs the handler; Nothing when there is none.</summary>
    Public Function GetValues(ByVal sender As Object) As KPIReturnSet
        ' With no handler, KPITable.Build finds no values: the KPI's column stays empty, and its
        ' total is 0 or DBNull.
        If _Handler Is Nothing Then Return Nothing
        ' A fresh argument object on each call carries this KPI's name.
        Return _Handler(sender, New KPIEventHandlerEventArgs(Name))
    End Function
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
