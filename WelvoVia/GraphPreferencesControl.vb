''' <summary>
''' A user control that edits a GraphControl's settings and writes them back. On load it copies the
''' graph's fields, value function, graph type, display flags, legend position, target and target
''' colour into combo boxes, radio buttons and check boxes. The graph type, display flags, legend,
''' target and colour handlers update the graph live and redraw it. The chosen fields and value
''' function are written back only when the control is removed from its parent, where SetHasChanged
''' records any change. LoadFields fills the combos from the component's full or short field list,
''' reusing the graph's own field objects when they match.
''' </summary>
Public Class GraphPreferencesControl
    Inherits BaseDisplayStyleProperties

    ''' <summary>
    ''' The graph being edited; set only by the two-argument constructor, and every handler below
    ''' reads or writes it.
    ''' </summary>
    Private _ParentGraphControl As GraphControl
    ''' <summary>
    ''' Source of the field lists and default fields; when Nothing, the load handler leaves every
    ''' control unfilled.
    ''' </summary>
    Private _Component As IDataComponent

    ''' <summary>
    ''' Designer constructor; both references stay Nothing, so the load step populates nothing.
    ''' </summary>
    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Constructor for real editing; both arguments are stored before Load fires, which depends on
    ''' them.
    ''' </summary>
    Sub New(ByVal ParentGraphControl As GraphControl, ByVal Component As IDataComponent)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        _ParentGraphControl = ParentGraphControl
        _Component = Component
    End Sub
    Public ReadOnly Property ParentGraphControl() As GraphControl
        Get
            Return _ParentGraphControl
        End Get
    End Property
    Private ReadOnly Property Component() As IDataComponent
        Get
            Return _Component
        End Get
    End Property
    Private Sub GraphPreferences_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Each combo shows the item property named by this string, so it must match a property of
        ' the field objects exactly as spelled.
        cboCategory.DisplayMember = "DiplayName"
        cboGroup.DisplayMember = "DiplayName"
        cboValue.DisplayMember = "DiplayName"

        If Not Component Is Nothing Then

            ' Fields are loaded before the options below are set, because setting some options
            ' fires handlers that read or reset the combos.
            LoadFields()

            'Select proper Value Function
            Select Case ParentGraphControl.ValueFunction
                ' Setting a radio button here fires its CheckedChanged handler, so Count also
                ' disables the value combo and clears its selection.
                Case GraphControl.ValueFunctions.Average
                    optAverage.Checked = True
                Case GraphControl.ValueFunctions.Count
                    optCount.Checked = True
                Case GraphControl.ValueFunctions.Sum
                    optSum.Checked = True
                ' Any unrecognised value function falls back to Count.
                Case Else
                    optCount.Checked = True
            End Select

            'Select proper GraphType
            If ParentGraphControl.GraphType = GraphControl.GraphTypes.Bar Then
                ' Checking a graph button fires optGraph_CheckedChanged, which writes the type
                ' back and swaps the preview image; if no type matches, no button is set.
                optBarGraph.Checked = True
            ElseIf ParentGraphControl.GraphType = GraphControl.GraphTypes.Pie Then
                optPieGraph.Checked = True
            ElseIf ParentGraphControl.GraphType = GraphControl.GraphTypes.Donut Then
                ' Donut has no button of its own and is shown as Pie; the Pie handler keeps it a Donut.
                optPieGraph.Checked = True
            ElseIf ParentGraphControl.GraphType = GraphControl.GraphTypes.Funnel Then
                optFunnelGraph.Checked = True
            ElseIf ParentGraphControl.GraphType = GraphControl.GraphTypes.Line Then
                optLineGraph.Checked = True
            End If

            'Set Display Options
            chkUseSmartBreaks.Checked = ParentGraphControl.UseSmartBreaks
            ' Each assignment fires a handler that writes the same value back and redraws, but
            ' only when Checked actually changes.
            chkShowValues.Checked = ParentGraphControl.ShowValues
            chkUse3D.Checked = ParentGraphControl.Use3D
            ' AndAlso binds more loosely than And, so this reads as list IsNot Nothing AndAlso
            ' (Count > 0 And flag), and Count is never read on a missing list; an empty list gives
            ' False even when the flag is True. Turning the box on fires its handler, which
            ' reloads the fields from the short list.
            chkUseShortFieldList.Checked = ParentGraphControl.Component.GraphShortFieldList IsNot Nothing AndAlso ParentGraphControl.Component.GraphShortFieldList.Count > 0 _
                    And ParentGraphControl.UseShortFieldList

            'Set legend position
            If ParentGraphControl.LegendPosition = GraphControl.LegendPositions.Bottom Then
                ' Each legend button's handler sets LegendPosition and redraws; when neither
                ' position matches, neither button is checked.
                optBottom.Checked = True
            ElseIf ParentGraphControl.LegendPosition = GraphControl.LegendPositions.TopRight Then
                optRight.Checked = True
            End If

            'Set Target Value
            txtTarget.Value = ParentGraphControl.Target

            'Set Target Color
            pnlTargetColor.BackColor = ParentGraphControl.TargetColor

            ToolTip1.SetToolTip(chkUseSmartBreaks, "Smart breaks will help to break up a bar chart that has as large range of data.  Your chart will skip a range of values in the middle so that your smaller bars are more visible.")

            ' The line graph tooltip states that this type expects a date Group field; nothing in
            ' this control enforces it.
            ToolTip1.SetToolTip(optLineGraph, "Line graphs are only available when the Group selection above is set to a Date field.")
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds all three combos and reselects the graph's current fields; runs at load and
    ''' whenever the short list box is toggled.
    ''' </summary>
    Private Sub LoadFields()
        Dim f As IField
        Dim comboItems As ICollection

        ' Clearing drops any selection the user made, so after a reload only the graph's saved
        ' fields, or the defaults, are selected again.
        cboCategory.Items.Clear()
        cboGroup.Items.Clear()
        cboValue.Items.Clear()

        ' Each combo gets a blank placeholder first, so index 0 means no field; on commit a group
        ' or value item with an empty Name becomes Nothing.
        cboCategory.Items.Add(New BlankField)
        cboGroup.Items.Add(New BlankField)
        cboValue.Items.Add(New BlankField)

        ' If the list member cannot be bound at run time, MissingMethodException is raised; the
        ' user sees a message and the combos keep only the placeholders.
        Try
            If chkUseShortFieldList.Checked Then
                comboItems = Component.GraphShortFieldList
            Else
                comboItems = Component.Fields
            End If
        Catch ex As MissingMethodException
            MsgBox("Your version of WelvoVia Designer is out of date.  You must upgrade to the latest version for this to work.  http://www.chartvendor.example/products/downloads.htm", MsgBoxStyle.Information)
            Return
        End Try

        ' A field matching the graph's current field by Table and DisplayName is replaced by the
        ' graph's own object, which is then selected. For example, if the graph holds an object
        ' for Orders/State and the list yields a different Orders/State object, the graph's object
        ' goes in, so the IsNot check on commit finds no change.
        If Not comboItems Is Nothing Then
            For Each f In comboItems
                If Not f Is Nothing Then
                    Try
                        If Not ParentGraphControl.CategoryField Is Nothing Then
                            If f.Table = ParentGraphControl.CategoryField.Table _
                                    AndAlso f.DisplayName = ParentGraphControl.CategoryField.DisplayName Then
                                cboCategory.Items.Add(ParentGraphControl.CategoryField)
                                cboCategory.SelectedItem = ParentGraphControl.CategoryField
                            Else
                                cboCategory.Items.Add(f)
                            End If
                        Else
                            cboCategory.Items.Add(f)
                        End If

                        If Not ParentGraphControl.GroupField Is Nothing Then
                            If f.Table = ParentGraphControl.GroupField.Table _
                                    AndAlso f.DisplayName = ParentGraphControl.GroupField.DisplayName Then
                                cboGroup.Items.Add(ParentGraphControl.GroupField)
                                cboGroup.SelectedItem = ParentGraphControl.GroupField
                            Else
                                cboGroup.Items.Add(f)
                            End If
                        Else
                            cboGroup.Items.Add(f)
                        End If
                    Catch ex As NullReferenceException
                        MsgBox("Invalid Field!", MsgBoxStyle.Critical)
                    End Try
                End If
            Next
        End If

        ' The value combo always uses the full field list, never the short one, and offers only
        ' numeric fields, matched to the graph's value field in the same way.
        For Each f In Component.Fields
            If f.IsNumeric Then
                If Not ParentGraphControl.ValueField Is Nothing Then
                    If f.Table = ParentGraphControl.ValueField.Table _
                            AndAlso f.DisplayName = ParentGraphControl.ValueField.DisplayName Then
                        cboValue.Items.Add(ParentGraphControl.ValueField)
                        cboValue.SelectedItem = ParentGraphControl.ValueField
                    Else
                        cboValue.Items.Add(f)
                    End If
                Else
                    cboValue.Items.Add(f)
                End If
            End If
        Next

        'Default the Category and Group fields
        If cboCategory.SelectedItem Is Nothing AndAlso _
                cboGroup.SelectedItem Is Nothing AndAlso _
                Not Component.DefaultGraphCategoryField Is Nothing Then
            ' Defaults apply only when neither the category nor the group matched the graph's
            ' current fields. The value combo is then defaulted too, even if a saved value field
            ' was selected.
            Dim defaultField As IField = Component.DefaultGraphCategoryField
            If Not defaultField Is Nothing Then
                ' The loop does not stop on a match, so if several items match, the last one stays
                ' selected; the blank placeholder at index 0 is also cast to IField here.
                For i As Integer = 0 To cboCategory.Items.Count - 1
                    Dim comboItem As IField = cboCategory.Items(i)
                    If comboItem.DisplayName = defaultField.DisplayName AndAlso comboItem.Table = defaultField.Table Then
                        cboCategory.SelectedItem = comboItem
                    End If
                Next
            End If

            ' The group default is checked for Nothing on each item, so a missing default simply
            ' leaves the group combo unselected.
            For i As Integer = 0 To cboGroup.Items.Count - 1
                Dim comboItem As IField = cboGroup.Items(i)
                If Not Component.DefaultGraphGroupField Is Nothing AndAlso comboItem.DisplayName = Component.DefaultGraphGroupField.DisplayName _
                        AndAlso comboItem.Table = Component.DefaultGraphGroupField.Table Then
                    cboGroup.SelectedItem = comboItem
                End If
            Next
            For i As Integer = 0 To cboValue.Items.Count - 1
                Dim comboItem As IField = cboValue.Items(i)
                If Not Component.DefaultGraphValueField Is Nothing AndAlso comboItem.DisplayName = Component.DefaultGraphValueField.DisplayName _
                        AndAlso comboItem.Table = Component.DefaultGraphValueField.Table Then
                    cboValue.SelectedItem = comboItem
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' When the control is taken off its container its Parent becomes Nothing, and that is the
    ''' moment choices are committed to the graph.
    ''' </summary>
    Private Sub GraphPreferences_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ParentChanged
        'If the control is not visible
        If CType(sender, Control).Parent Is Nothing Then
            'Update the parent graph with the changes

            'validate the group field
            If Not cboGroup.SelectedItem Is Nothing AndAlso CType(cboGroup.SelectedItem, IField).Name = "" Then
                ' Placeholders are turned into Nothing so the graph does not keep the blank item;
                ' the category combo is not treated this way.
                cboGroup.SelectedItem = Nothing
            End If
            If Not cboValue.SelectedItem Is Nothing AndAlso CType(cboValue.SelectedItem, IField).Name = "" Then
                cboValue.SelectedItem = Nothing
            End If

            ' IsNot compares references, so the object reused in LoadFields counts as unchanged,
            ' while any other object, even one with the same names, marks a change.
            If ParentGraphControl.CategoryField IsNot cboCategory.SelectedItem Then
                ParentGraphControl.CategoryField = cboCategory.SelectedItem
                SetHasChanged(True)
            End If

            If ParentGraphControl.GroupField IsNot cboGroup.SelectedItem Then
                ParentGraphControl.GroupField = cboGroup.SelectedItem
                SetHasChanged(True)
            End If

            If ParentGraphControl.ValueField IsNot cboValue.SelectedItem Then
                ParentGraphControl.ValueField = cboValue.SelectedItem
                SetHasChanged(True)
            End If

            ' Only a value function that differs from the graph's is written, and only then is the
            ' control marked changed; if no option is checked, nothing is written.
            If optCount.Checked Then
                If ParentGraphControl.ValueFunction <> GraphControl.ValueFunctions.Count Then
                    ParentGraphControl.ValueFunction = GraphControl.ValueFunctions.Count
                    SetHasChanged(True)
                End If
            ElseIf optSum.Checked Then
                If ParentGraphControl.ValueFunction <> GraphControl.ValueFunctions.Sum Then
                    SetHasChanged(True)
                    ParentGraphControl.ValueFunction = GraphControl.ValueFunctions.Sum
                End If
            ElseIf optAverage.Checked Then
                If ParentGraphControl.ValueFunction <> GraphControl.ValueFunctions.Average Then
                    SetHasChanged(True)
                    ParentGraphControl.ValueFunction = GraphControl.ValueFunctions.Average
                End If
            End If

            ' These flags were already applied live by their handlers, so they usually match here,
            ' and they are written without calling SetHasChanged.
            If ParentGraphControl.UseSmartBreaks <> chkUseSmartBreaks.Checked Then
                ParentGraphControl.UseSmartBreaks = chkUseSmartBreaks.Checked
            End If

            If ParentGraphControl.ShowValues <> chkShowValues.Checked Then
                ParentGraphControl.ShowValues = chkShowValues.Checked
            End If

            If ParentGraphControl.Use3D <> chkUse3D.Checked Then
                ParentGraphControl.Use3D = chkUse3D.Checked
            End If

            ' The short list choice has no live handler that saves it, so this is the only place
            ' it reaches the graph.
            If ParentGraphControl.UseShortFieldList <> chkUseShortFieldList.Checked Then
                ParentGraphControl.UseShortFieldList = chkUseShortFieldList.Checked
            End If

        End If
    End Sub

    Private Sub btnCategoryHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCategoryHelp.Click
        MsgBox("The category field will determine which bars or slices you will see.  Each value in this field will have it's own bar or slice color.  The most common field to choose is Record Manager.", MsgBoxStyle.Information)
    End Sub

    Private Sub btnGroupHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGroupHelp.Click
        MsgBox("The group field is optional.  It will group your category bars together, resulting in multiple groups of bars.  A common use for the group field is to see bars grouped by State.  If you choose to display a line graph, then choose a date field here (ie: Create Date) to see you how your data changed over time.", MsgBoxStyle.Information)
    End Sub

    Private Sub btnValueHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnValueHelp.Click
        MsgBox("Select how you want your data totalled.  If you select count, it will show you how many of each item there are.  If you choose sum, you must select a field from the list below and it will sum up that field.  If you choose average, it will show you the average value in that field.", MsgBoxStyle.Information)
    End Sub

    ''' <summary>
    ''' Count needs no value field, so the combo is disabled and cleared; index -1 leaves
    ''' SelectedItem Nothing, which the commit passes on as ValueField.
    ''' </summary>
    Private Sub optCount_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optCount.CheckedChanged
        If optCount.Checked Then
            cboValue.Enabled = False
            cboValue.SelectedIndex = -1
        End If
    End Sub

    ''' <summary>
    ''' Sum needs a value field, so the combo is enabled; this also runs when the button is
    ''' unchecked.
    ''' </summary>
    Private Sub optSum_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optSum.CheckedChanged
        cboValue.Enabled = True
    End Sub

    ''' <summary>
    ''' Average, like Sum, needs a value field, so the combo is enabled again.
    ''' </summary>
    Private Sub optAverage_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optAverage.CheckedChanged
        cboValue.Enabled = True
    End Sub

    ''' <summary>
    ''' One handler serves all four buttons and fires on both unchecking and checking, so it tests
    ''' which button is checked rather than using sender.
    ''' </summary>
    Private Sub optGraph_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optPieGraph.CheckedChanged, optBarGraph.CheckedChanged, optLineGraph.CheckedChanged, optFunnelGraph.CheckedChanged
        If optBarGraph.Checked Then
            ParentGraphControl.GraphType = GraphControl.GraphTypes.Bar
            cboGroup.Enabled = True
            picPreview.Image = My.Resources.SingleBars
            grpTarget.Enabled = True
        ElseIf optPieGraph.Checked Then
            ' Pie leaves a Donut as Donut: if the graph is Donut, load checks the Pie button and
            ' this line keeps the type unchanged; any other type becomes Pie.
            If ParentGraphControl.GraphType <> GraphControl.GraphTypes.Donut Then ParentGraphControl.GraphType = GraphControl.GraphTypes.Pie
            cboGroup.Enabled = True
            picPreview.Image = My.Resources.SinglePie
            ' The target controls are disabled for pie and funnel graphs and enabled for bar and
            ' line.
            grpTarget.Enabled = False
        ElseIf optFunnelGraph.Checked Then
            ' Funnel leaves the group combo's enabled state as it was.
            ParentGraphControl.GraphType = GraphControl.GraphTypes.Funnel
            picPreview.Image = My.Resources.SingleFunnel
            grpTarget.Enabled = False
        ElseIf optLineGraph.Checked Then
            ParentGraphControl.GraphType = GraphControl.GraphTypes.Line
            cboGroup.Enabled = True
            picPreview.Image = My.Resources.SingleLine
            grpTarget.Enabled = True
        End If
    End Sub

    Private Sub chkUseSmartBreaks_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUseSmartBreaks.CheckedChanged
        ' Display flags are applied to the graph and redrawn at once, before any commit.
        ParentGraphControl.UseSmartBreaks = chkUseSmartBreaks.Checked
        ParentGraphControl.RefreshChart()
    End Sub
    Private Sub chkShowValues_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowValues.CheckedChanged
        ParentGraphControl.ShowValues = chkShowValues.Checked
        ParentGraphControl.RefreshChart()
    End Sub

    Private Sub chkUse3D_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUse3D.CheckedChanged
        ParentGraphControl.Use3D = chkUse3D.Checked
        ParentGraphControl.RefreshChart()
    End Sub

    Private Sub optRight_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optRight.CheckedChanged
        ' The legend is moved and the chart redrawn immediately.
        ParentGraphControl.LegendPosition = GraphControl.LegendPositions.TopRight
        ParentGraphControl.RefreshChart()
    End Sub

    Private Sub optBottom_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optBottom.CheckedChanged
        ParentGraphControl.LegendPosition = GraphControl.LegendPositions.Bottom
        ParentGraphControl.RefreshChart()
    End Sub

    Private Sub txtTarget_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTarget.ValueChanged
        ' Convert.ToInt64 rounds a fractional value to the nearest whole number, with halves going
        ' to the even neighbour, so 2.5 becomes 2 and 3.5 becomes 4.
        ParentGraphControl.Target = Convert.ToInt64(txtTarget.Value)
        ParentGraphControl.RefreshChart()
    End Sub

    Private Sub pnlTargetColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pnlTargetColor.Click
        ' The dialog opens on the current colour; Cancel leaves both the panel and the graph as
        ' they were.
        Dim ColorDialog As New ColorDialog()

        ColorDialog.Color = pnlTargetColor.BackColor
        If ColorDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            pnlTargetColor.BackColor = ColorDialog.Color
            ParentGraphControl.TargetColor = ColorDialog.Color
            ParentGraphControl.RefreshChart()
        End If
    End Sub

    Private Sub chkUseShortFieldList_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUseShortFieldList.CheckedChanged
        ' Reloading swaps between the short and full lists; the graph's saved fields are
        ' reselected, but unsaved combo choices are lost.
        LoadFields()
    End Sub

    Private Sub btnSelectColors_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectColors.Click
        ' The selector edits four palettes held in Globals, which are shared rather than owned by
        ' this graph, plus the index of the one this graph uses.
        Dim ColorSelector As New Color_Selector
        ColorSelector.TopMost = True
        ColorSelector.SelectedIndex = ParentGraphControl.ColorPalletIndex
        For i As Integer = 0 To 3
            ColorSelector.Colors(i) = Globals.ColorPallets(i)
        Next

        If ColorSelector.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Changes are saved if palettes were edited or a different palette chosen;
            ' SerializeColors then persists the shared palettes for every graph.
            If ColorSelector.IsDirty OrElse ParentGraphControl.ColorPalletIndex <> ColorSelector.SelectedIndex Then
                'Update the color pallet array
                For i As Integer = 0 To 3
                    Globals.ColorPallets(i) = ColorSelector.Colors(i)
                Next

                'Update the graph for the new color pallet
                ParentGraphControl.ColorPalletIndex = ColorSelector.SelectedIndex
                SetHasChanged(True)
                Globals.SerializeColors()
            End If
        End If
    End Sub

    Private Sub imgBar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles imgBar.Click
        ' Clicking a preview image checks its radio button, which routes through
        ' optGraph_CheckedChanged like a direct click.
        optBarGraph.Checked = True
    End Sub

    Private Sub imgPie_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles imgPie.Click
        optPieGraph.Checked = True
    End Sub

    Private Sub imgLine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles imgLine.Click
        optLineGraph.Checked = True
    End Sub

    Private Sub imgFunnel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles imgFunnel.Click
        optFunnelGraph.Checked = True
    End Sub
End Class
