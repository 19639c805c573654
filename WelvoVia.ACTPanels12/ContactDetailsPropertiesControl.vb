' Properties editor for a ContactDetails style. It lists the contact detail layouts available in
' the ACT UI layout designer and selects the one the parent currently uses. The choice is
' committed only when this control is taken off its parent. At that point a changed selection is
' written to ParentControl.LayoutName, whose setter applies the layout.
Imports Act.UI.LayoutDesigner
Public Class ContactDetailsPropertiesControl
    Inherits BaseDisplayStyleProperties
    Private _Component As IDataComponent
    Private _ParentControl As ContactDetails
    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub
    ''' <summary>
    ''' ParentControl supplies the current layout on Load and receives the chosen one when the
    ''' control is removed.
    ''' </summary>
    Sub New(ByVal ParentControl As ContactDetails, ByVal Component As IDataComponent)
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
    Public ReadOnly Property ParentControl() As ContactDetails
        Get
            Return _ParentControl
        End Get
        
    End Property
    Private Sub ContactDetailsPropertiesControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim LayoutFiles() As LayoutFileInfo = Globals.ACTUI.UILayoutDesignerManager.GetAvailableLayouts(LayoutType.ContactDetail)
        Dim ParentControlLayout As String = ParentControl.LayoutName
        Dim i As Integer
        ' Names are added in the order returned. If several match the parent's layout, the last
        ' match stays selected.
        For Each Layout As LayoutFileInfo In LayoutFiles
            i = lstLayouts.Items.Add(Layout.layoutName)
            If Layout.layoutName = ParentControlLayout Then
                lstLayouts.SelectedIndex = i
            End If
        Next
    End Sub

    Private Sub ContactDetailsPropertiesControl_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ParentChanged
        ' A Nothing parent means this control was removed from its host, which is when the
        ' selection is saved.
        If Me.Parent Is Nothing AndAlso Not ParentControl Is Nothing Then
            ' Text is the selected item's name. Nothing is written when no item is selected or the
            ' name is unchanged.
            If lstLayouts.SelectedIndex >= 0 AndAlso ParentControl.LayoutName <> lstLayouts.Text Then ParentControl.LayoutName = lstLayouts.Text

        End If
    End Sub
End Class
