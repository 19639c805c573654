''' <summary>Base of every display style (list, graph, KPI ...) shown inside a panel.</summary>
Public Class BaseDisplayStyle
    Inherits UserControl
    Implements IDisplayType

    Private _Component As IDataComponent
    Private _ParentPanel As BasePanel

    ''' <summary>The panel hosting this style; set by BasePanel.DisplayStyle.</summary>
    Public ReadOnly Property ParentPanel() As BasePanel
        Get
            Return _ParentPanel
        End Get
    End Property
    Friend Sub SetParentPanel(ByVal Panel As BasePanel)
        _ParentPanel = Panel
    End Sub

    Public Overridable Property Component() As IDataComponent
        Get
            Return _Component
        End Get
        Set(ByVal value As IDataComponent)
            _Component = value
        End Set
    End Property

    Public Overridable ReadOnly Property StyleType() As String Implements IDisplayType.StyleType
        Get
            Return ""
        End Get
    End Property
    Public Overridable ReadOnly Property StyleName() As String Implements IDisplayType.StyleName
        Get
            Return Me.GetType.Name
        End Get
    End Property
    ''' <summary>The style's settings page, hosted by the panel's setup dialog; Nothing when it has none.</summary>
    Public Overridable ReadOnly Property PropertiesControl() As Control
        Get
            Return Nothing
        End Get
    End Property
    Public Overridable Function IsDisplayStyleAllowed(ByVal Panel As BasePanel) As Boolean
        Return True
    End Function

    Public Overridable Sub RefreshDisplay(ByVal Components As ICollection)
    End Sub
    ''' <summary>Called before the style leaves its panel.</summary>
    Public Overridable Sub Close()
    End Sub
    ''' <summary>Draws the style at pa.PrintPosition; True when the page is full and printing goes on on the next page.</summary>
    Public Overridable Function Print(ByRef e As System.Drawing.Printing.PrintPageEventArgs, ByRef pa As PrintProvider.PrintEventArgs) As Boolean
        Return False
    End Function

    Protected Overridable Sub InnerSerialize(ByRef xw As XmlWriter)
    End Sub
    ''' <summary>Called with the reader on the style's first own element.</summary>
    Protected Overridable Sub InnerDeserialize(ByVal reader As XmlReader)
    End Sub

    ''' <summary>Writes &lt;DisplayStyle Type="..."&gt; with the style's own settings inside.</summary>
    Public Sub Serialize(ByVal xw As XmlWriter)
        xw.WriteStartElement("DisplayStyle")
        xw.WriteAttributeString("Type", Me.GetType.FullName)
        InnerSerialize(xw)
        xw.WriteEndElement()
    End Sub

    ''' <summary>Accepts a reader before, on, or just inside the DisplayStyle element.</summary>
    Public Sub Deserialize(ByVal reader As XmlReader)
        If reader.ReadState = ReadState.Initial Then reader.Read()
        While reader.NodeType <> XmlNodeType.Element AndAlso Not reader.EOF
            If reader.NodeType = XmlNodeType.EndElement Then Return
            reader.Read()
        End While
        If reader.EOF Then Return
        If reader.LocalName = "DisplayStyle" Then
            If reader.IsEmptyElement Then Return
            Do
                reader.Read()
            Loop Until reader.NodeType = XmlNodeType.Element OrElse reader.NodeType = XmlNodeType.EndElement OrElse reader.EOF
            If reader.NodeType <> XmlNodeType.Element Then Return
        End If
        InnerDeserialize(reader)
    End Sub

    Public Function SerializeToString() As String
        Dim sb As New StringBuilder
        Using xw As XmlWriter = XmlWriter.Create(sb, New XmlWriterSettings With {.OmitXmlDeclaration = True})
            Serialize(xw)
        End Using
        Return sb.ToString
    End Function

    Public Sub DeserializeFromString(ByVal Xml As String)
        If String.IsNullOrEmpty(Xml) Then Return
        Using reader As XmlReader = XmlReader.Create(New StringReader(Xml), New XmlReaderSettings With {.IgnoreWhitespace = True})
            Deserialize(reader)
        End Using
    End Sub
End Class

''' <summary>Base of a display style's settings page; settings are applied when the page leaves its parent.</summary>
Public Class BaseDisplayStyleProperties
    Inherits UserControl

    Private _HasChanged As Boolean
    Public ReadOnly Property HasChanged() As Boolean
        Get
            Return _HasChanged
        End Get
    End Property
    Public Sub SetHasChanged(ByVal Value As Boolean)
        _HasChanged = Value
    End Sub
End Class
