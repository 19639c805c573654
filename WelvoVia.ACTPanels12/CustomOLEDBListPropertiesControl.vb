''' <summary>
''' Settings page for the custom OLE DB list. CustomOLEDBListControl creates it with the
''' parameterless constructor, so ParentControl and Component stay Nothing there.
''' </summary>
Public Class CustomOLEDBListPropertiesControl
    Inherits BaseDisplayStyleProperties
    Private _Component As IDataComponent
    Private _ParentControl As CustomOLEDBInfo
    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub
    Sub New(ByVal ParentControl As CustomOLEDBInfo, ByVal Component As IDataComponent)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me._ParentControl = ParentControl
        Me._Component = Component
    End Sub

    Public Property Component() As IDataComponent
        Get
            Return _Component
        End Get
        Set(ByVal value As IDataComponent)
            _Component = value
        End Set
    End Property
    Public ReadOnly Property ParentControl() As CustomOLEDBInfo
        Get
            Return _ParentControl
        End Get

    End Property
    Private Sub ContactDetailsPropertiesControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    
    End Sub

    Private Sub ContactDetailsPropertiesControl_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ParentChanged
        If Me.Parent Is Nothing AndAlso Not ParentControl Is Nothing Then
            
        End If
    End Sub
End Class
