''' <summary>An ACT! data component: knows which kind of ACT! record or query it lists.</summary>
Public Interface IACTDataComponent
    ''' <summary>
    ''' BaseACTComponent returns -1 here when a subclass does not say otherwise.
    ''' </summary>
    ReadOnly Property ComponentType() As Globals.ComponentTypes
End Interface

''' <summary>
''' Base of every data component of the ACT! plug-in: the "ACT Panel" data source with its
''' fields, defaults, actions, KPIs and XML persistence
''' (&lt;ACTComponent Type="n"&gt;&lt;ComponentTypeName .../&gt;&lt;/ACTComponent&gt;).
''' </summary>
Public MustInherit Class BaseACTComponent
    Implements IDataComponent, IACTDataComponent

    ''' <summary>
    ''' Protected so that subclasses can fill the collection directly as well as through Components.
    ''' </summary>
    Protected _Components As ICollection
    Private _ParentPanel As BasePanel
    Private _SelectedMultiName As NameDescriptionPair

    ''' <summary>
    ''' Pairs with onRetrieveDataComplete: the controller cache is cleared before each retrieval so
    ''' that fresh data is read, and the panel status is shown only while a panel is attached.
    ''' </summary>
    Protected Sub onRetrieveDataBegin(ByVal sender As Object, ByVal e As EventArgs)
        ACTComponentController.ClearCache()
        If ParentPanel IsNot Nothing Then ParentPanel.StatusText = "Retrieving data..."
    End Sub

    Protected Sub onRetrieveDataComplete(ByVal sender As Object, ByVal e As EventArgs)
        If ParentPanel IsNot Nothing Then ParentPanel.StatusText = ""
    End Sub

    Public MustOverride ReadOnly Property Name() As String Implements IDataComponent.Name
    Public MustOverride ReadOnly Property Description() As String Implements IDataComponent.Description
    ''' <summary>The kind of records listed; -1 for none.</summary>
    Public Overridable ReadOnly Property ComponentType() As Globals.ComponentTypes Implements IACTDataComponent.ComponentType
        Get
            ' -1 matches no named member, so ComponentType.ToString gives "-1" and CInt gives -1.
            Return CType(-1, Globals.ComponentTypes)
        End Get
    End Property

    Public Overridable ReadOnly Property DisplayGroup() As String Implements IDataComponent.DisplayGroup
        Get
            Return "ACT!"
        End Get
    End Property

    Public ReadOnly Property PanelType() As String Implements IDataComponent.PanelType
        Get
            Return "ACT Panel"
        End Get
    End Property

    Public Overridable ReadOnly Property IsAllowed() As Boolean Implements IDataComponent.IsAllowed
        Get
            ' Both conditions must hold: the ACT! version must be allowed and an ACT! application
            ' must be present.
            Return Globals.IsVersionAllowed AndAlso Globals.ACTApp IsNot Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property UsesDateFields() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property PropertiesForm() As Form Implements IDataComponent.PropertiesForm
        Get
            Return Nothing
        End Get
    End Property

    Public Property ParentPanel() As BasePanel Implements IDataComponent.ParentPanel
        Get
            Return _ParentPanel
        End Get
        Set(ByVal value As BasePanel)
            _ParentPanel = value
        End Set
    End Property

    Public Overridable Property Components() As ICollection Implements IDataComponent.Components
        Get
            Return _Components
        End Get
        Set(ByVal value As ICollection)
            _Components = value
        End Set
    End Property

    Public MustOverride ReadOnly Property Fields() As ICollection Implements IDataComponent.Fields

    Public Overridable ReadOnly Property DefaultFields() As ICollection Implements IDataComponent.DefaultFields
        Get
            ' Returns a new empty list on each call, so a caller's changes never carry over to the
            ' next call.
            Return New ArrayList
        End Get
    End Property

    Public Overridable ReadOnly Property GraphShortFieldList() As ICollection Implements IDataComponent.GraphShortFieldList
        Get
            ' By default graphs offer the full field list.
            Return Fields
        End Get
    End Property

    Public Overridable ReadOnly Property DefaultGraphCategoryField() As IField Implements IDataComponent.DefaultGraphCategoryField
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property DefaultGraphGroupField() As IField Implements IDataComponent.DefaultGraphGroupField
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property DefaultGraphValueField() As IField Implements IDataComponent.DefaultGraphValueField
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>The record-manager field of the listed records, if they have one.</summary>
    Public Overridable ReadOnly Property fdRecordManager() As IField
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property DefaultListControl() As Type Implements IDataComponent.DefaultListControl
        Get
            Return GetType(ACTUltraListControl)
        End Get
    End Property

    Public Overridable ReadOnly Property KPIs() As List(Of KPI) Implements IDataComponent.KPIs
        Get
            Return New List(Of KPI)
        End Get
    End Property

    ''' <summary>Components that list one of several tables offer the choice here.</summary>
    Public Overridable ReadOnly Property MultiNames() As List(Of NameDescriptionPair)
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable Property SelectedMultiName() As NameDescriptionPair
        Get
            Return _SelectedMultiName
        End Get
        Set(ByVal value As NameDescriptionPair)
            _SelectedMultiName = value
        End Set
    End Property

    ''' <summary>
    ''' The default indexer receives sample data so that subclasses can tailor their actions to it.
    ''' The base class always returns a new empty list.
    ''' </summary>
    Default Public Overridable ReadOnly Property RightClickActions(ByVal SampleData As ICollection) As List(Of RightClickAction) Implements IDataComponent.RightClickActions
        Get
            Return New List(Of RightClickAction)
        End Get
    End Property

    Public Overridable Sub DoubleClickAction(ByVal Component As Object) Implements IDataComponent.DoubleClickAction
    End Sub

    ''' <summary>Lets a component draw its own page; False leaves printing to the display style.</summary>
    Public Overridable Function Print(ByRef e As System.Drawing.Printing.PrintPageEventArgs, ByRef pa As PrintProvider.PrintEventArgs) As Boolean
        ' Returning False means the component drew nothing.
        Return False
    End Function

    ''' <summary>Reads a saved field (ACT! or SQL descriptor) of this component; Nothing for an empty element.</summary>
    Public Overridable Function DeserializeField(ByVal reader As XmlReader) As IField Implements IDataComponent.DeserializeField
        ' An empty element other than a descriptor holds no field. Otherwise the loop reads
        ' forward until it reaches an ACTFieldDescriptor or SQLFieldDescriptor element, and
        ' returns Nothing if it hits the end of the input first. For example, a wrapper element
        ' that contains an ACTFieldDescriptor child is read up to that child, which is then passed
        ' to ACTField.Deserialize together with this component's type.
        If reader.IsEmptyElement AndAlso reader.LocalName <> "ACTFieldDescriptor" AndAlso reader.LocalName <> "SQLFieldDescriptor" Then Return Nothing
        Do Until reader.LocalName = "ACTFieldDescriptor" OrElse reader.LocalName = "SQLFieldDescriptor" OrElse reader.EOF
            reader.Read()
        Loop
        If reader.LocalName = "ACTFieldDescriptor" Then Return ACTField.Deserialize(reader, ComponentType, Me)
        If reader.LocalName = "SQLFieldDescriptor" Then Return OLEDBField.DeserializeField(reader, Me)
        Return Nothing
    End Function

    Public Overridable Sub Serialize(ByRef xw As XmlWriter) Implements IDataComponent.Serialize
        ' Writes an ACTComponent element whose Type attribute holds the numeric ComponentType and
        ' whose child is an empty element named after the enum member. For a member named X with
        ' value 3, the output is <ACTComponent Type="3"><X /></ACTComponent>.
        xw.WriteStartElement("ACTComponent")
        xw.WriteAttributeString("Type", CInt(ComponentType).ToString)
        xw.WriteStartElement(ComponentType.ToString)
        xw.WriteEndElement()
        xw.WriteEndElement()
    End Sub

    Public Overridable Sub Deserialize(ByVal reader As XmlReader) Implements IDataComponent.Deserialize
        ' Moves the reader to the element named after ComponentType; if there is none, it reads to
        ' the end. The base class reads nothing past that point, so subclasses can continue
        ' reading from there.
        Do
            If reader.NodeType = XmlNodeType.Element AndAlso reader.LocalName = ComponentType.ToString Then Exit Do
        Loop While reader.Read()
    End Sub

    ''' <summary>A copy made by writing this component to XML and reading it into a new instance.</summary>
    Public Overridable Function Clone() As IDataComponent Implements IDataComponent.Clone
        ' Clone works by round-tripping through XML. Whatever Serialize writes is carried over to
        ' the copy; anything it does not write, such as ParentPanel in the base class, is not.
        Dim sb As New System.Text.StringBuilder
        Dim xw As XmlWriter = XmlWriter.Create(sb)
        Me.Serialize(xw)
        ' The flush is needed so that everything written is in the StringBuilder before it is read
        ' back.
        xw.Flush()
        ' Activator.CreateInstance requires the runtime type to have a public parameterless
        ' constructor.
        Dim newComponent As IDataComponent = CType(Activator.CreateInstance(Me.GetType), IDataComponent)
        newComponent.Deserialize(XmlReader.Create(New System.IO.StringReader(sb.ToString)))
        Return newComponent
    End Function

    Public Overrides Function ToString() As String
        ' Lists and combo boxes show the component by its Name.
        Return Name
    End Function
End Class
