' Edits the KPI settings of an UltraACTAQKPI through a properties panel. On Load it fills the
' function, function-field and grouping dropdowns from the component's fields and selects the
' values already stored on the parent control. The option-button handlers then enable, hide and
' relabel controls as the user changes choices. When the panel leaves its container, ParentChanged
' writes the grouping fields, KPI field count, columns and function type back to the parent and
' flags the change.
Imports WelvoVia.ACTPanels12.My

Public Class UltraAQKPIPropertiesControl
    Inherits BaseDisplayStyleProperties

    Private _Component As IDataComponent
    Private _ParentControl As UltraACTAQKPI

    Public Sub New(ByVal ParentControl As UltraACTAQKPI, _
                    ByVal Component As IDataComponent)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        _ParentControl = ParentControl
        _Component = Component
    End Sub


#Region "Properties"

    Public Property Component() As IDataComponent
        Get
            Return _Component
        End Get
        Set(ByVal value As IDataComponent)
            _Component = value
        End Set
    End Property

    Public ReadOnly Property ParentControl() As UltraACTAQKPI
        Get
            Return _ParentControl
        End Get
    End Property

#End Region

    Private Sub ContactDetailsPropertiesControl_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' First, pre-populate somme of the drop-down fields
        cboFunctions.Items.Clear()
        cboFunctions.Items.Add("Sum")
        cboFunctions.Items.Add("Avg")
        cboFunctions.Items.Add("Min")
        cboFunctions.Items.Add("Max")

        cboFunctionField.Items.Clear()
        ' Only Currency, Decimal and Integer fields reach the Add; the empty first branch falls
        ' through to it, and every other type is skipped.
        For Each fld As IField In Component.Fields
            ' We can only do functions on measurable fields
            If fld.DataType = IField.DataTypes.Currency OrElse fld.DataType = IField.DataTypes.Decimal Then
            ElseIf fld.DataType <> IField.DataTypes.Integer Then
                Continue For
            End If

            cboFunctionField.Items.Add(fld)
        Next

        If ParentControl.FunctionType = "Count" Then
            optCount.Checked = True
            ' Index 3 is "Max" in the list built above; the box is disabled while Count is chosen.
            cboFunctions.SelectedIndex = 3
        Else
            optOtherFunction.Checked = True
            ' Checking optOtherFunction fires its handler, which selects "Sum"; this line then
            ' replaces that with the stored function.
            cboFunctions.SelectedItem = ParentControl.FunctionType
            ' The function's field is stored in Columns right after the grouping columns, so with
            ' two grouping fields it sits at Columns(2).
            If Not cboFunctions.SelectedItem Is Nothing AndAlso Not ParentControl.Columns(ParentControl.NumKPIFields).Field Is Nothing Then
                ' Matched by Name, not by reference, so a stored field selects the listed item
                ' with the same name.
                For Each f As IField In cboFunctionField.Items
                    If f.Name = ParentControl.Columns(ParentControl.NumKPIFields).Field.Name Then
                        cboFunctionField.SelectedItem = f
                    End If
                Next
            Else
                ' With no stored function or field, the panel falls back to Count.
                optCount.Checked = True
                cboFunctions.SelectedIndex = -1
            End If
        End If

        Dim cols As List(Of OLEDBField) = ParentControl.GroupByFields
        Dim col1 As String = ""
        Dim col2 As String = ""

        ' One grouping field selects the single layout, and exactly two switch to the two-field
        ' layout; with more than two, only the first is preselected.
        If Not cols Is Nothing AndAlso cols.Count > 0 Then
            col1 = cols.Item(0).Name
            optSingleField.Checked = True
            If cols.Count = 2 Then
                col2 = cols.Item(1).Name
                optTwoFields.Checked = True
            End If
        ElseIf Not Component.DefaultGraphCategoryField Is Nothing Then
            col1 = Component.DefaultGraphCategoryField.Name
        End If

        PopulateDropdown(cboField1, Component.Fields, col1)
        PopulateDropdown(cboField2, Component.Fields, col2)
    End Sub

    Private Sub ContactDetailsPropertiesControl_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ParentChanged
        ' Parent becomes Nothing when the panel is detached, which is the point at which
        ' selections are saved.
        If Me.Parent Is Nothing AndAlso Not ParentControl Is Nothing Then
            ' This will cause the system to save the dropdown selections back to the object
            ' This is done in the Parent Changed event handler so that we know that the dropdown
            ' is not going to be disposed of (i.e. we can run a control refresh if necessary)
            Dim fields As New List(Of OLEDBField)

            ' The blank first entry added by PopulateDropdown has an empty ToString, so it counts
            ' as no selection.
            If Not cboField1.SelectedItem Is Nothing AndAlso cboField1.SelectedItem.ToString <> "" Then
                Dim f1 As OLEDBField = cboField1.SelectedItem
                fields.Add(f1)

                ' A date function is stored only when the first field is date-like.
                If f1.DataType = IField.DataTypes.Date OrElse f1.DataType = IField.DataTypes.DateTime OrElse f1.DataType = IField.DataTypes.Deleted Then
                    ParentControl.F1DateFunction = cboDateFunction.SelectedItem
                End If

                ParentControl.NumKPIFields = 1
            Else
                ' Without a first field nothing else is saved, and SetHasChanged is not called.
                ParentControl.NumKPIFields = 0
                Return
            End If

            ' In the single-field layout cboField2 was cleared by its option handler, so no second
            ' field is saved.
            If Not cboField2.SelectedItem Is Nothing AndAlso cboField2.SelectedItem.ToString <> "" Then
                fields.Add(cboField2.SelectedItem)
                ParentControl.NumKPIFields = 2
            End If
            ParentControl.GroupByFields = fields
            ' Columns is rebuilt with grouping columns first and the function column last, at
            ' index NumKPIFields, which is where Load reads it back.
            ParentControl.Columns = New List(Of ListColumn)
            For Each col As OLEDBField In fields
                ParentControl.Columns.Add(New ListColumn(col, 100))
            Next

            ' If neither option is checked, FunctionType keeps its previous value.
            If optCount.Checked Then
                ParentControl.FunctionType = "Count"
            ElseIf optOtherFunction.Checked Then
                If Not cboFunctionField.SelectedItem Is Nothing Then
                    ParentControl.FunctionType = cboFunctions.SelectedItem

                    ' Preload the selected column for inheriting the number format
                    ParentControl.Columns.Add(New ListColumn(cboFunctionField.SelectedItem, 100))
                Else
                    ParentControl.FunctionType = "Count"
                End If
            End If
            SetHasChanged(True)
        End If
    End Sub

    ''' <summary>
    ''' Adds a blank first entry so "no field" can be chosen, then selects the item whose Name
    ''' equals DefaultItem; if several match, the last one wins, and if none match, nothing is
    ''' selected.
    ''' </summary>
    Private Sub PopulateDropdown(ByVal DD As ComboBox, _
                                 ByVal Items As ArrayList, _
                                 ByVal DefaultItem As String)

        DD.Items.Clear()
        DD.Items.Add("")

        For Each itm As OLEDBField In Items
            DD.Items.Add(itm)

            If itm.Name = DefaultItem Then
                DD.SelectedItem = itm
            End If
        Next
    End Sub

    Private Sub optCount_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optCount.CheckedChanged
        cboFunctions.Enabled = False
        cboFunctionField.Enabled = False
    End Sub

    Private Sub optOtherFunction_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optOtherFunction.CheckedChanged
        cboFunctions.Enabled = True
        cboFunctionField.Enabled = True
        ' Selecting "Sum" also fires cboFunctions_SelectedIndexChanged, which sets the field
        ' label.
        cboFunctions.SelectedItem = "Sum"
    End Sub

    Private Sub optSingleField_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optSingleField.CheckedChanged
        picExample.Image = My.Resources.UltraKPISingle
        lblField2.Visible = False
        cboField2.Visible = False
        ' Clearing the second dropdown keeps a hidden selection from being saved as a second
        ' field.
        cboField2.SelectedIndex = -1
        lblField1.Text = "KPI Field"
    End Sub

    Private Sub optTwoFields_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optTwoFields.CheckedChanged
        picExample.Image = My.Resources.UltraKPITwo
        lblField2.Visible = True
        cboField2.Visible = True
        lblField1.Text = "Left Column"
    End Sub

    Private Sub cboFunctions_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboFunctions.SelectedIndexChanged
        ' Any item other than the four listed leaves the label text unchanged.
        Select Case cboFunctions.SelectedItem
            Case "Sum"
                lblFunctionField.Text = "Choose the field to sum"
            Case "Avg"
                lblFunctionField.Text = "Choose the field to average"
            Case "Min"
                lblFunctionField.Text = "Choose the field to find the minimum of"
            Case "Max"
                lblFunctionField.Text = "Choose the field to find the maximum of"
        End Select
    End Sub

End Class
