' Shows an IDataComponent's items in an UltraGrid and keeps the layout the user adjusts (column
' widths, summaries, sort, group-by columns and row filters) in fields that are written to XML and
' read back from it. RefreshDisplay is the entry point. A new collection goes through
' LoadDataIntoCollection, and the same collection is rebound with the current Columns. Both paths
' then call SetGridColumns and SetGridFilters in that order, so the grid columns exist before
' widths, summaries, sort, groups and filters are applied to them. Grid event handlers feed user
' changes back into Columns, Groups, the sort backing fields and FilterXML, which InnerSerialize
' saves and InnerDeserialize restores before the next refresh. SuspendSortEvents is shared between
' SetGridColumns and the sort/focus handlers so that layout built in code is not read back while
' it is half built, and ListPos carries the print position across successive Print calls.
Imports System.Xml
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win
Imports System.Text

''' <summary>
''' A display style built on BaseDisplayStyle that overrides its identifiers, its XML serialization
''' hooks, RefreshDisplay and Print, and adds Excel export and group-view toggling as buttons on the
''' parent panel's header.
''' </summary>
Public Class UltraList
    Inherits BaseDisplayStyle

#Region "Properties and Fields"
#Region "Properties"
    ''' <summary>
    ''' Exposes the live grid itself, so a caller can change its layout outside the state this class
    ''' tracks and persists.
    ''' </summary>
    Public ReadOnly Property List() As UltraGrid
        Get
            Return grdData
        End Get
    End Property
    Private _LoadingColumns As Boolean = False
    Private _EnableColorCoding As Boolean = False
    Private _ColumnTotals As Hashtable
    ''' <summary>
    ''' Set True by SetGridColumns while it applies sort and group-by columns, so that
    ''' grdData_LostFocus (also reached from AfterSortChange) does not rebuild Groups and the sort
    ''' fields from a layout that is only partly applied.
    ''' </summary>
    Private SuspendSortEvents As Boolean = False
    ''' <summary>
    ''' The collection last passed to RefreshDisplay. It is compared by reference: handing in the
    ''' same instance again only rebuilds the columns, while any other instance triggers a full
    ''' reload.
    ''' </summary>
    Private CurrentComponents As ICollection
    ''' <summary>
    ''' Index into the grid's filtered-in, non-group-by rows where the next printed page resumes. It
    ''' lives across Print calls and returns to 0 once the last row has been printed.
    ''' </summary>
    Private ListPos As Integer
    Private TotalRowPosition As Integer

    Private Property LoadingColumns() As Boolean
        Get
            Return _LoadingColumns
        End Get
        Set(ByVal value As Boolean)
            _LoadingColumns = value
        End Set
    End Property

#Region "Overridable Properties"
    Public Overrides ReadOnly Property StyleType() As String
        Get
            Return "UltraList"
        End Get
    End Property

    Public Overrides ReadOnly Property StyleName() As String
        Get
            Return "UltraListControl"
        End Get
    End Property

    ''' <summary>
    ''' Name of the XML element written by InnerSerialize and matched by InnerDeserialize. A derived
    ''' style can override it to use its own element name while reusing both routines.
    ''' </summary>
    Protected Overridable ReadOnly Property SerializedElementName() As String
        Get
            Return "List"
        End Get
    End Property

    ''' <summary>
    ''' Each read builds a new properties control, hands it the current Columns list and loads its
    ''' items before returning it.
    ''' </summary>
    Public Overrides ReadOnly Property PropertiesControl() As System.Windows.Forms.Control
        Get
            Dim plc As New UltraListPropertiesControl(Me, Me.Component)
            plc.ExistingColumns = Me.Columns
            plc.LoadItems()
            Return plc
        End Get
    End Property

#End Region

    'Backing field for Font property.
    Private _ListFont As System.Drawing.Font
    ''' <summary>
    ''' Control Font
    ''' </summary>
    ''' <value>Font</value>
    ''' <remarks>Sets both the normal and bold font.</remarks>
    Public Property ListFont() As System.Drawing.Font
        Get
            ' Until a font has been assigned, the grid's own font is reported, so serialization
            ' saves whatever the grid currently uses.
            If _ListFont Is Nothing Then
                Return grdData.Font
            Else
                Return _ListFont
            End If
        End Get
        Set(ByVal value As System.Drawing.Font)
            _ListFont = value
            ' Reads back through the getter, which now returns the stored value, so the grid and
            ' this property stay on the same font.
            grdData.Font = ListFont
        End Set
    End Property

#Region "Sort"
    ' Backing fields for column/sort order properties.
    Protected _SortColumn As Integer = -1
    ''' <summary>
    ''' Backing fields read by SetGridColumns to reapply the sort after a rebind. A column value of
    ''' -1 matches no column index, so no sort is added. The order field holds a SortIndicator as an
    ''' integer.
    ''' </summary>
    Protected _SortOrder As Integer = -1
    ''' <summary>
    ''' The getter reads the live grid rather than _SortColumn. It returns the index of the first
    ''' sorted column in band 0 that is not a group-by column, or -1. For example, with a group-by
    ''' on column 2 and a sort on column 5 it returns 5. The setter only stores the value for
    ''' SetGridColumns, so a deserialized value is not visible through the getter until the grid is
    ''' actually sorted.
    ''' </summary>
    Protected Friend Property SortColumn() As Integer
        Get
            If grdData.DisplayLayout.Bands(0).SortedColumns.Count > 0 Then
                ' Find index of first non-group-by column
                For Each col As UltraGridColumn In grdData.DisplayLayout.Bands(0).SortedColumns
                    If Not col.IsGroupByColumn Then
                        Return col.Index
                    End If
                Next col
            End If
            Return -1
        End Get
        Set(ByVal value As Integer)
            _SortColumn = value
        End Set
    End Property

    ''' <summary>
    ''' Mirrors SortColumn. It returns the sort indicator of the first non-group-by sorted column.
    ''' When there is no such column, the Get block ends without a Return, so VB yields the enum's
    ''' default value. The setter only stores the value for SetGridColumns.
    ''' </summary>
    Protected Property SortOrder() As Infragistics.Win.UltraWinGrid.SortIndicator
        Get
            ' Find sort order of first sorted (non-group-by) column
            If grdData.DisplayLayout.Bands(0).SortedColumns.Count > 0 Then
                For Each col As UltraGridColumn In grdData.DisplayLayout.Bands(0).SortedColumns
                    If Not col.IsGroupByColumn Then
                        Return col.SortIndicator
                    End If
                Next col
            End If
        End Get
        Set(ByVal value As Infragistics.Win.UltraWinGrid.SortIndicator)
            _SortOrder = value
        End Set
    End Property
#End Region

    Private _ShowGridLines As Boolean = False
    ''' <summary>
    ''' The value is kept even when the grid layout does not exist yet, as during deserialization.
    ''' The guarded block only pushes it to the cell border style once the layout and its Override
    ''' are available.
    ''' </summary>
    Public Property ShowGridLines() As Boolean
        Get
            Return _ShowGridLines
        End Get
        Set(ByVal value As Boolean)
            _ShowGridLines = value

            ' Update grid display
            If grdData IsNot Nothing AndAlso _
               grdData.DisplayLayout IsNot Nothing AndAlso _
               grdData.DisplayLayout.Override IsNot Nothing Then

                If _ShowGridLines Then
                    grdData.DisplayLayout.Override.BorderStyleCell = UIElementBorderStyle.Solid
                Else
                    grdData.DisplayLayout.Override.BorderStyleCell = UIElementBorderStyle.None
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Panel header text captured by LoadDataIntoCollection before the row count is prefixed. The
    ''' filter handler rebuilds "(count) - text" from it, so counts do not pile up on repeated
    ''' filtering.
    ''' </summary>
    Private ReadOnly Property OriginalRightHeaderText() As String
        Get
            Return _OriginalRightHeaderText
        End Get
    End Property
    Private _OriginalRightHeaderText As String

    Private _FilterXML As String
    ''' <summary>
    ''' A GridFilter XML document written by grdData_AfterRowFilterChanged and replayed by
    ''' SetGridFilters after each bind. It is persisted as a single attribute.
    ''' </summary>
    Public Property FilterXML() As String
        Get
            Return _FilterXML
        End Get
        Set(ByVal value As String)
            _FilterXML = value
        End Set
    End Property

    Public Overrides Property Component() As IDataComponent
        Get
            Return MyBase.Component
        End Get
        Set(ByVal value As IDataComponent)
            MyBase.Component = value
        End Set
    End Property

    ' Backing collections and fields for columns and groups.
    ' Columns is also used in the column selection dialog box.
    ' Don't destroy references to object.
    Protected _Columns As ArrayList

    ''' <summary>
    ''' Lazily creates the list. When the list is empty and a component is set, it is replaced by
    ''' the component's DefaultFields cast to ArrayList, so an empty saved layout falls back to the
    ''' defaults. The returned list is the same instance that the resize and summary handlers update
    ''' in place.
    ''' </summary>
    Public Overridable Property Columns() As ArrayList
        Get
            If _Columns Is Nothing Then
                _Columns = New ArrayList
            End If
            If _Columns.Count = 0 AndAlso Component IsNot Nothing Then
                _Columns = CType(Component.DefaultFields, ArrayList)
            End If
            Return _Columns
        End Get
        Set(ByVal value As ArrayList)
            _Columns = value
        End Set
    End Property

    ''' <summary>
    ''' Group-by columns, in order. grdData_LostFocus rebuilds the list from the grid and
    ''' InnerDeserialize appends to it; SetGridColumns applies it to the grid after binding.
    ''' </summary>
    Public Property Groups() As ArrayList
        Get
            If _Groups Is Nothing Then
                _Groups = New ArrayList
            End If
            Return _Groups
        End Get
        Set(ByVal value As ArrayList)
            _Groups = value
        End Set
    End Property
    Private _Groups As ArrayList

    ''' <summary>
    ''' Gathers the data objects behind the selected rows, in the order the selection enumerates
    ''' them. The right-click menu asks the component for matching actions with this collection.
    ''' </summary>
    Private ReadOnly Property SelectedItems() As ICollection
        Get
            Dim newcoll As New Collection
            Dim dataRow As Infragistics.Win.UltraWinGrid.UltraGridRow

            Dim rowenum As RowEnumerator
            rowenum = grdData.Selected.Rows.GetEnumerator
            Do While rowenum.MoveNext = True
                dataRow = rowenum.Current
                newcoll.Add(dataRow.ListObject)
            Loop
            Return newcoll
        End Get
    End Property
    ''' <summary>
    ''' The same selection wrapped as ListViewItems, with Tag holding the row object and Selected
    ''' set to True. This is the form passed to right-click action handlers.
    ''' </summary>
    Private ReadOnly Property SelectedLVIItems() As ICollection
        Get
            Dim newcoll As New Collection
            Dim nextitem As ListViewItem
            Dim dataRow As Infragistics.Win.UltraWinGrid.UltraGridRow

            Dim rowenum As RowEnumerator
            rowenum = grdData.Selected.Rows.GetEnumerator
            Do While rowenum.MoveNext = True
                dataRow = rowenum.Current
                nextitem = New ListViewItem
                nextitem.Tag = dataRow.ListObject
                nextitem.Selected = True
                newcoll.Add(nextitem)
            Loop
            Return newcoll
        End Get
    End Property

#End Region

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Removes the two header buttons that UltraList_ParentChanged added, passing the same names
    ''' and handlers used to add them.
    ''' </summary>
    Public Overrides Sub Close()
        MyBase.Close()
        If ParentPanel IsNot Nothing Then
            ParentPanel.RemoveHeaderButton("ExportToExcel", AddressOf ExportToExcel_Click)
            ParentPanel.RemoveHeaderButton("ToggleGroupView", AddressOf ToggleGroupView_Click)
        End If
    End Sub

#Region "Serializing and Deserializing"

    ''' <summary>
    ''' Maximum number of text lines a row may grow to when it auto-sizes. RefreshDisplay copies it
    ''' into RowSizingAutoMaxLines before binding; the default is 5.
    ''' </summary>
    Private _MaxRowHeight As Integer = 5
    Public Property MaxRowHeight() As Integer
        Get
            Return _MaxRowHeight
        End Get
        Set(ByVal value As Integer)
            _MaxRowHeight = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the base state first, then one SerializedElementName element holding the sort,
    ''' filter, font, grid-line and row-height attributes, followed by Column children and then
    ''' GroupBy children. InnerDeserialize reads them back in this same nesting.
    ''' </summary>
    Protected Overrides Sub InnerSerialize(ByRef xw As System.Xml.XmlWriter)
        Dim s As String

        MyBase.InnerSerialize(xw)
        xw.WriteStartElement(SerializedElementName)
        ' SortColumn and SortOrder are read from the live grid here, so the saved values are the
        ' sort the user currently sees, not the backing fields.
        xw.WriteAttributeString("SortColumn", SortColumn)
        xw.WriteAttributeString("SortOrder", CType(SortOrder, Integer))

        xw.WriteAttributeString("FilterXML", FilterXML)
        ' The font is turned into a string by SerializeObject; InnerDeserialize reverses it with
        ' DeserializeObject.
        xw.WriteAttributeString("ListFont", SerializeObject(ListFont))
        xw.WriteAttributeString("ShowGridLines", ShowGridLines)
        xw.WriteAttributeString("MaxRowHeight", MaxRowHeight)

        ' Column and group output depends on Columns being non-empty. Reading Columns can itself
        ' substitute the component's default fields.
        If Not Columns Is Nothing AndAlso Columns.Count > 0 Then
            ' Only process original (non-counseling) field list columns
            Dim Col As Infragistics.Win.UltraWinGrid.UltraGridColumn
            ' Only the first grid column's descriptor type is checked. When it is not a data-table
            ' column descriptor, the widths and summaries come from the grid itself, which
            ' reflects resizing and summary dialog choices; otherwise they come from the Columns
            ' list.
            If grdData.DisplayLayout.Bands(0).Columns.Count > 0 AndAlso _
               grdData.DisplayLayout.Bands(0).Columns(0).PropertyDescriptor.GetType().Name <> "DataColumnPropertyDescriptor" Then

                For Each Col In grdData.DisplayLayout.Bands(0).Columns
                    xw.WriteStartElement("Column")
                    xw.WriteAttributeString("Width", Col.Width)

                    s = ""
                    ' Every summary on this column is joined with "|". For example, Sum and
                    ' Average on one column give "Sum|Average", and a column with no summary gives
                    ' "None". SetGridColumns splits the value on the same character.
                    For Each ss As Infragistics.Win.UltraWinGrid.SummarySettings In grdData.DisplayLayout.Bands(0).Summaries
                        If ss.SourceColumn.Key = Col.Key Then s += ss.SummaryType.ToString + "|"
                    Next
                    ' Drops the trailing separator left by the loop, turning "Sum|Average|" into
                    ' "Sum|Average".
                    If s = "" Then s = "None" Else s = s.Substring(0, s.Length - 1)
                    xw.WriteAttributeString("SummaryType", s)

                    xw.WriteStartElement("Field")
                    ' The grid column's Field descriptor wraps the IField (MyField) that is
                    ' written out. On reading, Component.DeserializeField rebuilds it.
                    CType(Col.PropertyDescriptor, Field).MyField.Serialize(xw)
                    xw.WriteEndElement()
                    xw.WriteEndElement()
                Next Col
            Else
                ' Data-table bound grid: columns are saved from the Columns list with the widths
                ' stored there, the summary type is written as "None", and entries without a Field
                ' are left out.
                If Not Columns Is Nothing AndAlso Columns.Count > 0 Then
                    For Each nCol As ListColumn In Columns
                        If nCol.Field IsNot Nothing Then
                            xw.WriteStartElement("Column")
                            xw.WriteAttributeString("Width", nCol.Width)
                            Dim SummaryType As String = ""

                            SummaryType = "None"
                            xw.WriteAttributeString("SummaryType", SummaryType)

                            xw.WriteStartElement("Field")
                            nCol.Field.Serialize(xw)
                            xw.WriteEndElement()
                            xw.WriteEndElement()
                        End If
                    Next
                End If

            End If

            Dim colBy As UltraGridColumn
            ' Group-by columns are written in SortedColumns order, each with its sort indicator as
            ' an integer. Only columns whose descriptor is a Field are written, so groupings on
            ' data-table columns are not persisted.
            For Each colBy In grdData.DisplayLayout.Bands(0).SortedColumns
                If colBy.IsGroupByColumn AndAlso TypeOf colBy.PropertyDescriptor Is Field Then
                    xw.WriteStartElement("GroupBy")
                    xw.WriteAttributeString("Sort", CType(colBy.SortIndicator, Integer))

                    xw.WriteStartElement("Field")
                    CType(colBy.PropertyDescriptor, Field).MyField.Serialize(xw)
                    xw.WriteEndElement()
                    xw.WriteEndElement()
                End If
            Next colBy
        End If

        xw.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Resets _Columns before reading. If the element holds no Column children the list stays
    ''' empty, and the Columns getter then falls back to the component's default fields.
    ''' </summary>
    Protected Overrides Sub InnerDeserialize(ByVal reader As System.Xml.XmlReader)
        MyBase.InnerDeserialize(reader)
        _Columns = New ArrayList()

        ' Nothing beyond the base state is read unless the reader is positioned on this style's
        ' element.
        If reader.NodeType = XmlNodeType.Element AndAlso reader.LocalName = Me.SerializedElementName Then
            Dim sortColumnText As String = reader("SortColumn")
            Dim sortOrderText As String = reader("SortOrder")
            Dim maxRowHeightText As String
            ' Attributes that are missing or not numeric leave the current values in place. These
            ' setters only update the backing fields; the grid picks the values up in
            ' SetGridColumns and RefreshDisplay.
            If IsNumeric(sortColumnText) Then Me.SortColumn = CInt(sortColumnText)
            If IsNumeric(sortOrderText) Then Me.SortOrder = CInt(sortOrderText)
            FilterXML = reader("FilterXML")
            Dim showGridLinesText As String = reader("ShowGridLines")
            Dim showGridLinesValue As Boolean = ShowGridLines
            ' Boolean.TryParse writes False to its output when parsing fails, so a missing or
            ' unreadable attribute turns grid lines off rather than keeping the current setting.
            Boolean.TryParse(showGridLinesText, showGridLinesValue)
            ShowGridLines = showGridLinesValue
            maxRowHeightText = reader("MaxRowHeight")
            If IsNumeric(maxRowHeightText) Then Me.MaxRowHeight = CInt(maxRowHeightText)
            Dim fontstring As String = reader("ListFont")
            If fontstring IsNot Nothing AndAlso fontstring.Length > 0 Then
                ' A font string that cannot be turned back into a Font is ignored, and the current
                ' font stays in effect.
                Try
                    ListFont = CType(DeserializeObject(fontstring), System.Drawing.Font)
                Catch
                End Try
            End If

            ' A self-closing element has no Column or GroupBy children, so reading stops here.
            If reader.IsEmptyElement = False Then
                Do
                    reader.Read()
                    If reader.NodeType = XmlNodeType.Element Then
                        Select Case reader.LocalName
                            Case "Column"
                                ' Width and summary type are taken from the Column element's
                                ' attributes before the reader moves into its Field child.
                                Dim columnWidth As Integer = CInt(reader("Width"))
                                Dim summaryType As String = reader("SummaryType")
                                ' Reads forward until the end of the Column or Field element (or a
                                ' self-closing one), also stopping on an ACTFieldDescriptor
                                ' element, so one Field child yields one ListColumn.
                                Do
                                    reader.Read()
                                    If reader.NodeType = XmlNodeType.Element Then
                                        Dim s1 As String = reader.LocalName
                                        If s1 = "Field" Then
                                            ' The component turns the Field XML into an IField. A
                                            ' result of Nothing is skipped, so that column is
                                            ' dropped from the restored list.
                                            Dim Column As IField = CType(Component.DeserializeField(reader), IField)
                                            If Not Column Is Nothing Then
                                                _Columns.Add(New ListColumn(Column, columnWidth, summaryType))
                                            End If
                                        End If
                                    End If
                                Loop Until (reader.NodeType = XmlNodeType.EndElement OrElse reader.IsEmptyElement) AndAlso _
                                   (reader.LocalName = "ACTFieldDescriptor" OrElse reader.LocalName = "Column" OrElse reader.LocalName = "Field")
                            Case "GroupBy"
                                ' The Sort attribute is the integer sort indicator written by
                                ' InnerSerialize. It is passed to ListColumn together with the
                                ' control's width.
                                Dim sort As Integer = CInt(reader("Sort"))
                                Do
                                    reader.Read()
                                    If reader.NodeType = XmlNodeType.Element Then
                                        Dim s1 As String = reader.LocalName
                                        If s1 = "Field" Then
                                            Dim Column As IField = CType(Component.DeserializeField(reader), IField)
                                            If Not Column Is Nothing Then
                                                ' Appended to Groups, which is not cleared here;
                                                ' SetGridColumns turns these entries into group-by
                                                ' columns by DisplayName.
                                                Groups.Add(New ListColumn(Column, Me.Width, sort))
                                            End If
                                        End If
                                    End If
                                Loop Until (reader.NodeType = XmlNodeType.EndElement OrElse reader.IsEmptyElement) AndAlso _
                                   (reader.LocalName = "ACTFieldDescriptor" OrElse reader.LocalName = "GroupBy" OrElse reader.LocalName = "Field")
                        End Select
                    End If
                Loop Until (reader.NodeType = XmlNodeType.EndElement OrElse reader.IsEmptyElement) AndAlso _
                   (reader.LocalName = SerializedElementName OrElse reader.LocalName = "DisplayStyle")

            End If
        End If
    End Sub

    ''' <summary>
    ''' Overridable hook that returns Nothing in this class. InnerDeserialize reads fields through
    ''' Component.DeserializeField instead.
    ''' </summary>
    Protected Overridable Function DeserializeField(ByVal reader As XmlReader) As IField
        Return Nothing
    End Function

#End Region

#Region "Grid Event Handlers"

    ''' <summary>
    ''' Runs the focus handler so Groups and the sort backing fields follow the new sort at once,
    ''' then forces a garbage collection.
    ''' </summary>
    Private Sub grdData_AfterSortChange(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.BandEventArgs) Handles grdData.AfterSortChange
        grdData_LostFocus(Nothing, Nothing) ' Force SortColumn to update
        System.GC.Collect()
    End Sub


    ''' <summary>
    ''' Unless SuspendSortEvents is set, rebuilds Groups from the grid's group-by columns and copies
    ''' the non-group-by sort into the backing fields. Because the loop overwrites _SortColumn, the
    ''' last such column wins. With a sort on column 3 then column 1, _SortColumn becomes 1, while
    ''' the SortColumn getter still returns 3.
    ''' </summary>
    Private Sub grdData_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdData.LostFocus
        Dim dColumn As Infragistics.Win.UltraWinGrid.UltraGridColumn
        If Not SuspendSortEvents Then
            Groups.Clear()
            For Each dColumn In grdData.DisplayLayout.Bands(0).SortedColumns
                If dColumn.IsGroupByColumn Then
                    ' Data-table columns keep their own descriptor, while Field columns store the
                    ' wrapped MyField. SetGridColumns later matches groups on DisplayName.
                    If dColumn.PropertyDescriptor.GetType().Name = "DataColumnPropertyDescriptor" Then
                        Dim damnColumn As New ListColumn(dColumn.PropertyDescriptor, dColumn.Width, dColumn.SortIndicator)
                        Groups.Add(damnColumn)
                    Else
                        Dim newColumn As New ListColumn(CType(dColumn.PropertyDescriptor, Field).MyField, dColumn.Width, dColumn.SortIndicator)
                        Groups.Add(newColumn)
                    End If

                Else
                    SortColumn = dColumn.Index
                    ' Only Ascending and Descending are copied; any other indicator leaves the
                    ' previous _SortOrder in place.
                    If dColumn.SortIndicator = UltraWinGrid.SortIndicator.Ascending Then
                        SortOrder = UltraWinGrid.SortIndicator.Ascending
                    End If
                    If dColumn.SortIndicator = UltraWinGrid.SortIndicator.Descending Then
                        SortOrder = UltraWinGrid.SortIndicator.Descending
                    End If

                End If
            Next dColumn
        End If
    End Sub

    ''' <summary>
    ''' Adds the export and group-view buttons to the new parent panel's header. Close removes them
    ''' by the same names.
    ''' </summary>
    Private Sub UltraList_ParentChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.ParentChanged
        If Me.ParentPanel IsNot Nothing Then
            Me.ParentPanel.AddButtonToHeader("ExportToExcel", "Export To Excel", My.Resources.ExcelExport, AddressOf ExportToExcel_Click, My.Resources.HelperPopupExportToExcelImage, My.Resources.HelperPopupExportToExcel)
            Me.ParentPanel.AddButtonToHeader("ToggleGroupView", "Toggle Group View", My.Resources.InsertRow, AddressOf ToggleGroupView_Click, My.Resources.HelperPopupListGroupImage, My.Resources.HelperPopupListGroup)
        End If
    End Sub

    ''' <summary>
    ''' Offers a file name built from the panel title, placed on the desktop. It exports the grid as
    ''' displayed, with its filters and groups, and then opens the file with the shell's associated
    ''' program.
    ''' </summary>
    Protected Overridable Sub ExportToExcel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim exporter As New Infragistics.Win.UltraWinGrid.ExcelExport.UltraGridExcelExporter
        Dim sfd As New SaveFileDialog

        sfd.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        sfd.FileName = ParentPanel.Title & " Export.xls"
        sfd.Filter = "(*.xls)|*.xls"
        If sfd.ShowDialog = Windows.Forms.DialogResult.OK Then
            Try
                exporter.Export(Me.grdData, sfd.FileName)
                System.Diagnostics.Process.Start(sfd.FileName)
            Catch ioEx As System.IO.IOException
                ' A file that another process holds open is told apart from other IO errors by the
                ' exception text and logged at info level; other IO failures are logged as errors.
                If ioEx.Message.Contains("being used by another process") Then
                    Logging.WriteToLog("The file is already open by another program.  Make sure that the file is closed and try again.", Logging.DiagnosticLevel.InfoLog, ioEx)
                Else
                    Logging.WriteToLog("There was an unexpected error creating the excel spreadsheet.", Logging.DiagnosticLevel.ErrorLog, ioEx)
                End If
            Catch ex As Exception
                Logging.WriteToLog("There was an error exporting the data to excel.", Logging.DiagnosticLevel.ErrorLog, ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Switches between the group-by view, which shows the area for dragging columns into groups,
    ''' and the plain vertical view.
    ''' </summary>
    Private Sub ToggleGroupView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If grdData.DisplayLayout.ViewStyleBand = UltraWinGrid.ViewStyleBand.OutlookGroupBy Then
            grdData.DisplayLayout.ViewStyleBand = UltraWinGrid.ViewStyleBand.Vertical
        Else
            grdData.DisplayLayout.ViewStyleBand = UltraWinGrid.ViewStyleBand.OutlookGroupBy
        End If
    End Sub

    ''' <summary>
    ''' Reacts to column resizes only. The new width of the first resized column is copied into the
    ''' ListColumn whose IField is the same instance as that column's MyField, so SetGridColumns and
    ''' the data-table branch of InnerSerialize reuse it.
    ''' </summary>
    Private Sub grdData_AfterColPosChanged(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.AfterColPosChangedEventArgs) Handles grdData.AfterColPosChanged
        If e.PosChanged = PosChanged.Sized Then
            If Not Columns Is Nothing Then
                For Each prevcolumn As ListColumn In Columns
                    If TypeOf e.ColumnHeaders(0).Column.PropertyDescriptor Is Field AndAlso prevcolumn.Field Is CType(e.ColumnHeaders(0).Column.PropertyDescriptor, Field).MyField Then
                        prevcolumn.Width = e.ColumnHeaders(0).Column.Width
                    End If
                Next

            End If
        End If

    End Sub

    ''' <summary>
    ''' Hands the data object of the first selected row to the component's double-click action;
    ''' nothing happens without a component or a selection.
    ''' </summary>
    Private Sub grdData_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdData.DoubleClick

        If Component IsNot Nothing Then
            If grdData.Selected.Rows.Count > 0 Then
                If grdData.Selected.Rows(0).ListObject IsNot Nothing Then
                    Component.DoubleClickAction(grdData.Selected.Rows(0).ListObject)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' On a right click with at least one selected row, the menu is rebuilt from scratch: first the
    ''' actions the panel's component offers for the selection, then Expand All and Collapse All
    ''' when the grid is in group-by view.
    ''' </summary>
    Private Sub grdData_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grdData.MouseClick
        Dim rc As RightClickAction
        Dim tsi As ToolStripItem
        If e.Button = Windows.Forms.MouseButtons.Right Then
            If grdData.Selected.Rows.Count > 0 Then
                ContextMenu1.Items.Clear()
                ' Uses the parent panel's component, not this style's Component. Without one, rcal
                ' stays Nothing and no action items are added.
                Dim rcal As List(Of RightClickAction) = If(ParentPanel.Component Is Nothing, Nothing, ParentPanel.Component.RightClickActions(SelectedItems))
                If ParentPanel.Component IsNot Nothing AndAlso rcal IsNot Nothing Then
                    ' Create menu items for each matching right-click action
                    For Each rc In rcal
                        ' The action is kept in Tag so ContextMenu_Click can recover it from the
                        ' clicked item.
                        tsi = ContextMenu1.Items.Add(rc.Name, rc.Image, AddressOf ContextMenu_Click)
                        tsi.Tag = rc
                    Next
                End If

                If grdData.DisplayLayout.ViewStyleBand = UltraWinGrid.ViewStyleBand.OutlookGroupBy Then
                    ContextMenu1.Items.Add("-")
                    ContextMenu1.Items.Add("Expand All", My.Resources.Expand_All, AddressOf grdExpandAll)
                    ContextMenu1.Items.Add("Collapse All", My.Resources.Collapse_All, AddressOf grdCollapseAll)
                End If

                ContextMenu1.Show(grdData, e.Location)
            End If
        End If
    End Sub

    Private Sub grdExpandAll()
        ' Passing True makes the expand and collapse calls reach nested group rows as well.
        Me.grdData.Rows.ExpandAll(True)
    End Sub

    Private Sub grdCollapseAll()
        Me.grdData.Rows.CollapseAll(True)
    End Sub

    ''' <summary>
    ''' Invokes the handler of the action stored in Tag, giving it the clicked item's text and the
    ''' current selection as ListViewItems.
    ''' </summary>
    Private Sub ContextMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim tsi As ToolStripItem = CType(sender, ToolStripItem)
        Dim rc As RightClickAction = CType(tsi.Tag, RightClickAction)
        rc.Handler.Invoke(rc, New RightClickAction.RightClickActionEventArgs(tsi.Text, Me.SelectedLVIItems))
    End Sub

#End Region

#Region "Grid Methods"

    ''' <summary>
    ''' Rebuilds FilterXML from scratch after any filter change. Columns with at least one condition
    ''' become ColumnFilter elements keyed by header caption, each holding its logical operator and
    ''' one FilterCondition per condition. The panel header count is then refreshed.
    ''' </summary>
    Private Sub grdData_AfterRowFilterChanged(ByVal sender As Object, ByVal e As AfterRowFilterChangedEventArgs) Handles grdData.AfterRowFilterChanged
        Dim cf As Infragistics.Win.UltraWinGrid.ColumnFilter
        Dim fc As Infragistics.Win.UltraWinGrid.FilterCondition
        Dim XMLstring As New StringBuilder()
        Dim writer As New XmlTextWriter(New IO.StringWriter(XMLstring))

        writer.WriteStartElement("GridFilter")
        For Each cf In grdData.DisplayLayout.Bands(0).ColumnFilters
            If cf.FilterConditions.Count > 0 Then
                writer.WriteStartElement("ColumnFilter")
                ' The caption, not the column key, identifies the column, and SetGridFilters looks
                ' columns up by caption in the same way.
                writer.WriteAttributeString("Column", CType(cf.Column.Header, Infragistics.Win.UltraWinGrid.ColumnHeader).Caption)
                ' The enum goes through VB's implicit string conversion, which gives its numeric
                ' value; SetGridFilters converts it back the same way.
                writer.WriteAttributeString("LogicalOperator", cf.LogicalOperator)

                For Each fc In cf.FilterConditions
                    writer.WriteStartElement("FilterCondition")
                    If fc.CompareValue Is System.DBNull.Value Then
                        ' DBNull is written as the "(DBNull)" marker, which SetGridFilters maps
                        ' back to DBNull.Value. Other values are stored as text.
                        writer.WriteAttributeString("CompareValue", "(DBNull)")
                    ElseIf Not fc.CompareValue Is Nothing Then
                        writer.WriteAttributeString("CompareValue", CType(fc.CompareValue, Object).ToString)
                    Else
                        writer.WriteAttributeString("CompareValue", CType(fc.CompareValue, String))

                    End If
                    writer.WriteAttributeString("ComparisonOperator", fc.ComparisionOperator)
                    writer.WriteEndElement()
                Next fc
                writer.WriteEndElement()
            End If
        Next cf
        writer.WriteEndElement()
        FilterXML = XMLstring.ToString()
        Dim rhText As String = ParentPanel.RightHeaderText
        ' Prefixes the visible row count to the header text captured at load. For example, 12
        ' visible rows and "Open items" give "(12) - Open items", while a header of four spaces
        ' gets no " - " separator.
        ParentPanel.RightHeaderText = "(" & grdData.Rows.VisibleRowCount & ")" & IIf(OriginalRightHeaderText = "    ", "", " - ") & OriginalRightHeaderText
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Returns False whatever panel is passed.
    ''' </summary>
    Public Overrides Function IsDisplayStyleAllowed(ByVal Panel As BasePanel) As Boolean
        Return False
    End Function

    Private Delegate Sub aLoadDataIntoCollection(ByVal components As ICollection)

    ''' <summary>
    ''' A Nothing collection is ignored. Header, summary and group-row colors come from the host
    ''' dashboard; styling errors are swallowed so the data still loads.
    ''' </summary>
    Public Overrides Sub RefreshDisplay(ByVal Components As System.Collections.ICollection)

        If Not Components Is Nothing Then
            Try
                grdData.DisplayLayout.Override.RowSizingAutoMaxLines = MaxRowHeight
                grdData.DisplayLayout.Override.CellMultiLine = Infragistics.Win.DefaultableBoolean.True
                grdData.DisplayLayout.Override.HeaderAppearance.BackColor = ParentPanel.HostDashboard.Color1
                grdData.DisplayLayout.Override.HeaderAppearance.BackColor2 = ParentPanel.HostDashboard.Color2
                grdData.DisplayLayout.Override.HeaderAppearance.ForeColor = ParentPanel.HostDashboard.TextColor

                grdData.DisplayLayout.Override.SummaryFooterCaptionAppearance.BackColor = ParentPanel.HostDashboard.Color3
                grdData.DisplayLayout.Override.SummaryFooterCaptionAppearance.BackColor2 = ParentPanel.HostDashboard.Color2
                grdData.DisplayLayout.Override.SummaryFooterCaptionAppearance.ForeColor = ParentPanel.HostDashboard.TextColor

                grdData.DisplayLayout.Override.GroupByRowAppearance.BackColor = ParentPanel.HostDashboard.Color1
                grdData.DisplayLayout.Override.GroupByRowAppearance.BackColor2 = ParentPanel.HostDashboard.Color2
                grdData.DisplayLayout.Override.GroupByRowAppearance.ForeColor = ParentPanel.HostDashboard.TextColor

                grdData.DisplayLayout.Override.SummaryValueAppearance.BackColor = Color.Transparent
                grdData.DisplayLayout.Override.SummaryValueAppearance.TextHAlign = HAlign.Right
            Catch ex As Exception
            End Try
            ' A different collection instance gets a full load. The same instance keeps its data
            ' source and only has its field descriptors rebuilt from Columns.
            If Not CurrentComponents Is Components Then
                CurrentComponents = Components
                LoadDataIntoCollection(Components)
            Else
                Dim tlist As ComponentModel.ITypedList = CType(grdData.DataSource, ComponentModel.ITypedList)

                If tlist IsNot Nothing Then
                    ' The grid is unbound before the typed list's descriptors are cleared and
                    ' refilled, then bound again so it builds columns from the new descriptor set.
                    grdData.DataSource = Nothing
                    grdData.DataBind()
                    ParentPanel.StatusText = "Setting Columns"
                    ' Remove exisiting fields from data list
                    tlist.GetItemProperties(Nothing).Clear()

                    ' Load current field list into data list
                    For Each col As ListColumn In Columns
                        If col.Field IsNot Nothing Then
                            ' Each ListColumn with a Field becomes a new Field descriptor on the
                            ' list; entries without a Field produce no grid column.
                            tlist.GetItemProperties(Nothing).Add( _
                               New Field(col.Field, "", Nothing))
                        End If
                    Next col

                    ParentPanel.StatusText = "Preparing View"
                    ' Rebinding has to come before SetGridColumns and SetGridFilters, because both
                    ' look up columns that exist only after binding.
                    grdData.DataSource = tlist
                    grdData.DataBind()
                    SetGridColumns()

                    ' Set filter
                    SetGridFilters(FilterXML)
                End If
                ParentPanel.StatusText = ""
            End If

        End If
    End Sub

    ''' <summary>
    ''' Binds components to the grid. A list implementing ITypedList is bound directly after the
    ''' column descriptors are appended to its own property list. Any other collection is copied
    ''' item by item into a BindingListView whose descriptors come from Columns. Both then get
    ''' columns, filters and the header row count.
    ''' </summary>
    Private Sub LoadDataIntoCollection(ByVal components As ICollection)
        Dim isTypedList As Boolean

        ParentPanel.StatusText = "Loading Data Into Collection"
        Try
            grdData.DataSource = Nothing
            grdData.DataBind()

        Catch
        End Try


        ' set the datasource for the UltraList to the ITypedList interface of the ListSource
        ' NOTE: for performance reasons it is better to bind at the BindingListView type rather than IList, 
        ' especially for non-String columns because we can direct the grid to bind to a member property instead 
        ' of the ToString value of the object.
        If Not components.GetType.GetInterface("ITypedList") Is Nothing Then
            ' Detected by interface name through reflection on the runtime type.
            isTypedList = True
        End If

        Dim TempComponents As New BindingListView(Of Object)

        If Not isTypedList Then
            ParentPanel.StatusText = "Setting Columns"

            If Not Columns Is Nothing Then
                For Each col As ListColumn In Columns
                    If col.Field IsNot Nothing Then
                        ' Only ListColumns with a Field add a descriptor, and that descriptor set
                        ' decides which grid columns appear.
                        TempComponents.GetItemProperties(Nothing).Add( _
                           New Field(col.Field, "", Nothing))
                    End If
                Next col
            End If

        Else
            ParentPanel.StatusText = "Setting Columns"
            If Not Columns Is Nothing Then
                For Each col As ListColumn In Columns
                    CType(components, ComponentModel.ITypedList).GetItemProperties(Nothing).Add( _
                       New Field(col.Field, "", Nothing))

                    ' Make sure that all of the columns are there
                Next col
            End If

        End If


        Dim val As Object

        Try
            If Not isTypedList Then
                Dim i As Long = 0
                ParentPanel.ShowProgressBar(True)
                ' The progress bar moves every fifth item. For 23 items it is set to 5, 10, 15 and
                ' 20 and then hidden.
                ParentPanel.SetProgressBarMax(components.Count)
                ParentPanel.SetProgressBarValue(i)
                For Each val In components


                    TempComponents.Add(val)
                    i += 1
                    If (i Mod 5) = 0 Then
                        ParentPanel.SetProgressBarValue(i)
                    End If
                Next
            End If
            ParentPanel.StatusText = "Preparing View"
            If isTypedList Then
                grdData.DataSource = components
            Else
                grdData.DataSource = TempComponents
            End If

            grdData.DataBind()

            ' Set columns
            SetGridColumns()

            ' Set filter
            SetGridFilters(FilterXML)

            Dim rhText As String = ParentPanel.RightHeaderText
            ' Stored before the count is prefixed, so grdData_AfterRowFilterChanged can rebuild
            ' the header from the plain text.
            _OriginalRightHeaderText = rhText
            ' The grid fills the [GROUPBYROWVALUE] token with each group's value in the summary
            ' footer caption.
            grdData.DisplayLayout.Bands(0).SummaryFooterCaption = "Totals [GROUPBYROWVALUE]"
            grdData.DataBind()
            ' One row is subtracted when summary values exist. For example, 50 visible rows with
            ' summaries show "(49)".
            ParentPanel.RightHeaderText = "(" & grdData.Rows.VisibleRowCount - IIf(grdData.Rows.SummaryValues.Count > 0, 1, 0) & ")" & IIf(rhText = "    ", "", " - ") & rhText
        Catch ex As Exception
            Logging.WriteToLog("Error loading data into collection", Logging.DiagnosticLevel.ErrorLog, ex)
        End Try
        ' Hiding the progress bar and clearing the status run after both success and a logged
        ' failure, and their own errors are swallowed.
        Try
            ParentPanel.ShowProgressBar(False)
            ParentPanel.StatusText = ""
        Catch
        End Try


    End Sub

    ''' <summary>
    ''' Completion callback for an asynchronous call whose state object is the BindingListView; it
    ''' passes that list to BindData.
    ''' </summary>
    Private Sub LoadDataIntoCollectionComplete(ByVal result As IAsyncResult)
        Dim blv As BindingListView(Of Object)

        blv = CType(result.AsyncState, BindingListView(Of Object))
        BindData(blv)
    End Sub

    Private Sub BindData(ByVal blv As BindingListView(Of Object))


    End Sub

    ''' <summary>
    ''' Runs with SuspendSortEvents set. For each Field column it sets the style, alignment and
    ''' format from the field's data type, then the width and summaries from the matching
    ''' ListColumn, then the saved sort. Afterwards it applies Groups as group-by columns.
    ''' </summary>
    Private Sub SetGridColumns()

        SuspendSortEvents = True
        Dim col As UltraGridColumn
        Dim damnfield As Field
        For Each col In grdData.DisplayLayout.Bands(0).Columns
            ' A column whose descriptor is not a Field (a data-table column) keeps the grid's own
            ' setup.
            If Not TypeOf col.PropertyDescriptor Is Field Then Continue For
            damnfield = CType(col.PropertyDescriptor, Field)


            col.Header.Appearance.TextHAlign = HAlign.Left
            Select Case damnfield.DataType
                Case IField.DataTypes.Date
                    col.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.Date
                Case IField.DataTypes.DateTime
                    col.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.DateTimeWithSpin
                Case IField.DataTypes.Time
                    col.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.Time
                Case IField.DataTypes.Number
                    col.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.Integer
                    col.Header.Appearance.TextHAlign = HAlign.Right
                    ' Thousands separators with no decimals; for example, 1234567 shows as
                    ' 1,234,567.
                    col.Format = "#,##0"
                    col.CellAppearance.TextHAlign = HAlign.Right
                Case IField.DataTypes.DecimalNumber
                    col.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.Double
                    col.CellAppearance.TextHAlign = HAlign.Right
                    col.Header.Appearance.TextHAlign = HAlign.Right
                Case IField.DataTypes.Currency
                    Dim nfi As Globalization.NumberFormatInfo = Globalization.NumberFormatInfo.CurrentInfo
                    ' Builds the currency format from the culture's positive pattern (0 to 3).
                    ' PadRight adds one zero per decimal place. With PrecisionRight 2 and symbol
                    ' "$", pattern 0 gives "$#,##0.00" and pattern 3 gives "#,##0.00 $". Pattern 2
                    ' pads to 7 + n because its text starts with a space.
                    If nfi.CurrencyPositivePattern = 0 Then
                        col.Format = nfi.CurrencySymbol & "#,##0.".PadRight(6 + damnfield.PrecisionRight, CChar("0"))
                    ElseIf nfi.CurrencyPositivePattern = 1 Then
                        col.Format = "#,##0.".PadRight(6 + damnfield.PrecisionRight, CChar("0")) & nfi.CurrencySymbol
                    ElseIf nfi.CurrencyPositivePattern = 2 Then
                        col.Format = nfi.CurrencySymbol & " #,##0.".PadRight(7 + damnfield.PrecisionRight, CChar("0"))
                    ElseIf nfi.CurrencyPositivePattern = 3 Then
                        col.Format = "#,##0.".PadRight(6 + damnfield.PrecisionRight, CChar("0")) & " " & nfi.CurrencySymbol
                    End If
                    col.CellAppearance.TextHAlign = HAlign.Right
                    col.Header.Appearance.TextHAlign = HAlign.Right
                    col.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.Currency
                Case IField.DataTypes.String
                    ' Text columns wrap, which together with RowSizingAutoMaxLines lets rows grow
                    ' up to MaxRowHeight lines.
                    col.CellMultiLine = Infragistics.Win.DefaultableBoolean.True
                Case IField.DataTypes.Boolean
                    col.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.CheckBox
            End Select

            ' Set column width
            ' Find/set summary type
            For Each nCol As ListColumn In Columns
                ' Matches by reference between the ListColumn's IField and the descriptor's
                ' MyField, so only the ListColumn built for this field sets the width and
                ' summaries.
                If nCol.Field Is CType(col.PropertyDescriptor, Field).MyField Then
                    col.Width = nCol.Width

                    ' Set summary type
                    Dim cSummary As String = nCol.SummaryType
                    If Not cSummary Is Nothing AndAlso cSummary <> "None" Then
                        ' At least one summary type was set
                        Dim summaries() As String = cSummary.Split("|"c)
                        For Each summary As String In summaries
                            ' Create a summary for each summary type
                            Dim cShortSummary As String = ""
                            ' Find short summary naming method
                            Select Case summary
                                ' One- to three-letter prefixes shown in front of summary values,
                                ' such as "S: 1,250".
                                Case "Count" : cShortSummary = "C"
                                Case "Average" : cShortSummary = "A"
                                Case "Sum" : cShortSummary = "S"
                                Case "Minimum" : cShortSummary = "Min"
                                Case "Maximum" : cShortSummary = "Max"
                            End Select

                            Dim nfi As Globalization.NumberFormatInfo = Globalization.NumberFormatInfo.CurrentInfo
                            Dim displayformat As String

                            ' col.Key is required to make multiple summaries of same type work
                            Dim damnsummary As Infragistics.Win.UltraWinGrid.SummarySettings = _
                               grdData.DisplayLayout.Bands(0).Summaries.Add(col.Key & summary, [Enum].Parse(GetType(Infragistics.Win.UltraWinGrid.SummaryType), summary), col)
                            If summary <> "Count" Then
                                If damnfield.DataType = IField.DataTypes.DecimalNumber Then
                                    ' For decimal fields the summary keeps the field's decimals.
                                    ' PrecisionRight 3 gives "S: {0:#,##0.000}", and 0 gives "S:
                                    ' {0:#,##0}" with no decimal point.
                                    displayformat = "".PadLeft(nCol.Field.PrecisionRight, CChar("0"))
                                    damnsummary.DisplayFormat = cShortSummary & ": {0:#,##0" & If(nCol.Field.PrecisionRight > 0, ".", "") & displayformat & "}"
                                ElseIf damnfield.DataType = IField.DataTypes.Currency Then
                                    Dim nftext As String = "".PadLeft(nCol.Field.PrecisionRight, CChar("0"))
                                    ' Currency summaries put the culture's currency symbol in
                                    ' front whatever CurrencyPositivePattern is, unlike the column
                                    ' format above.
                                    damnsummary.DisplayFormat = cShortSummary & ": {0:" & nfi.CurrencySymbol & "#,##0" & If(nCol.Field.PrecisionRight > 0, ".", "") & nftext & "}"
                                ElseIf damnfield.DataType = IField.DataTypes.Number Then
                                    damnsummary.DisplayFormat = cShortSummary & ": {0:#,##0}"

                                Else
                                    damnsummary.DisplayFormat = cShortSummary & ": {0:#,##0}"
                                End If

                            Else
                                ' Counts are whole numbers and get the integer format regardless
                                ' of the column type.
                                damnsummary.DisplayFormat = cShortSummary & ": {0:#,##0}"
                            End If

                        Next summary
                    End If
                End If
            Next nCol


            ' Same as sorting. 
            If col.Index = _SortColumn Then
                ' Reapplies the saved sort from the backing fields as a non-group-by sort. The
                ' descending flag and the comparer's direction both come from _SortOrder.
                col.Band.SortedColumns.Add(col.Key, _SortOrder = UltraWinGrid.SortIndicator.Descending, False)
                col.SortComparer = New PropertyComparer(damnfield, If(_SortOrder = UltraWinGrid.SortIndicator.Descending, System.ComponentModel.ListSortDirection.Descending, System.ComponentModel.ListSortDirection.Ascending))
            End If
        Next col

        ' Sort out all of the groups right away
        Dim destCol As ListColumn
        ' Each saved group switches the grid to group-by view. Grid columns are matched by
        ' DisplayName rather than by reference, so freshly deserialized fields still find their
        ' columns.
        For Each destCol In Groups
            ' Group all of the headers
            grdData.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
            grdData.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy

            Dim src As Infragistics.Win.UltraWinGrid.UltraGridColumn
            For Each src In grdData.DisplayLayout.Bands(0).Columns
                Dim groupField As Field = TryCast(src.PropertyDescriptor, Field)
                If groupField IsNot Nothing AndAlso destCol.Field.DisplayName = groupField.DisplayName Then
                    src.Band.SortedColumns.Add(src.Key, False, True)
                    ' The indicator is set after the column joins SortedColumns, so the group's
                    ' saved direction replaces the ascending one given to Add.
                    src.SortIndicator = destCol.SortIndicator
                End If
            Next src
        Next destCol
        ' Handlers may again read sort and group state back from the grid.
        SuspendSortEvents = False
    End Sub

    ''' <summary>
    ''' Replays FilterXML onto band 0. Each ColumnFilter is matched to a grid column by header
    ''' caption, where the last column with that caption wins. Its logical operator is set and its
    ''' conditions are appended to the column's existing conditions. ColumnFilters whose caption
    ''' matches no column are read past without effect.
    ''' </summary>
    Private Sub SetGridFilters(ByVal XMLString As String)
        Dim column As Infragistics.Win.UltraWinGrid.UltraGridColumn
        Dim prevcolumn As Infragistics.Win.UltraWinGrid.UltraGridColumn
        Dim logop As Infragistics.Win.UltraWinGrid.FilterLogicalOperator
        Dim comparisonop As Infragistics.Win.UltraWinGrid.FilterComparisionOperator
        Dim filterstring As String
        Dim filterval As Object

        ' No filter text means no filters are applied.
        If XMLString Is Nothing OrElse XMLString.Length = 0 Then
            Exit Sub
        End If
        Dim reader As XmlReader
        Dim rsettings As New Xml.XmlReaderSettings

        reader = XmlReader.Create(New IO.StringReader(XMLString), rsettings)
        Do
            reader.Read()

            If reader.NodeType = XmlNodeType.Element Then
                Select Case reader.LocalName


                    Case "GridFilter"
                        Do
                            reader.Read()
                            If reader.NodeType = XmlNodeType.Element AndAlso reader.LocalName = "ColumnFilter" Then
                                filterstring = reader("Column")
                                prevcolumn = Nothing

                                logop = CType(reader("LogicalOperator"), Infragistics.Win.UltraWinGrid.FilterLogicalOperator)
                                For Each column In grdData.DisplayLayout.Bands(0).Columns
                                    If filterstring = CType(column.Header, Infragistics.Win.UltraWinGrid.ColumnHeader).Caption Then
                                        prevcolumn = column
                                    End If
                                Next column

                                If prevcolumn IsNot Nothing Then
                                    Dim cf As Infragistics.Win.UltraWinGrid.ColumnFilter = grdData.DisplayLayout.Bands(0).ColumnFilters(prevcolumn)
                                    cf.LogicalOperator = logop
                                    Dim fc As Infragistics.Win.UltraWinGrid.FilterCondition
                                    Do
                                        reader.Read()
                                        If reader.NodeType = XmlNodeType.Element AndAlso reader.LocalName = "FilterCondition" Then
                                            filterval = reader("CompareValue")
                                            ' The "(DBNull)" marker written by the filter handler
                                            ' becomes DBNull.Value again; other compare values
                                            ' stay strings.
                                            If filterval = "(DBNull)" Then
                                                filterval = System.DBNull.Value
                                            End If
                                            comparisonop = CType(reader("ComparisonOperator"), Infragistics.Win.UltraWinGrid.FilterComparisionOperator)
                                            fc = New Infragistics.Win.UltraWinGrid.FilterCondition(comparisonop, filterval)
                                            cf.FilterConditions.Add(fc)
                                        End If
                                    Loop Until reader.NodeType = XmlNodeType.EndElement AndAlso reader.LocalName = "ColumnFilter" OrElse reader.NodeType = XmlNodeType.None
                                End If
                            End If
                        Loop Until reader.NodeType = XmlNodeType.EndElement AndAlso reader.LocalName = "GridFilter" OrElse reader.NodeType = XmlNodeType.None
                End Select
            End If

        Loop Until reader.NodeType = XmlNodeType.None
    End Sub

#End Region

#Region "Print Handling"

    '' Prints a page and returns True if more pages remain to be printed
    Public Overrides Function Print(ByRef e As System.Drawing.Printing.PrintPageEventArgs, ByRef pa As PrintProvider.PrintEventArgs) As Boolean
        ' Renders one page of the grid's filtered-in, non-group-by rows, starting at
        ' pa.PrintPosition and at row ListPos. It returns True when more pages are needed and
        ' False once the last row is printed.
        Dim g As Graphics = pa.Graphics
        Dim yPos As Single = pa.PrintPosition
        ' If earlier content already reached the bottom margin, nothing is drawn and True asks for
        ' another page.
        Dim startPrint As Single = yPos

        ' Check for single page printing - don't print below bottom margin
        If startPrint >= e.MarginBounds.Bottom Then Return True

        Dim col As UltraGridColumn = Nothing
        Dim i As Integer
        Dim colWidth As Single
        ' Build an array list of column positions, page-relative in points
        Dim colLeft(grdData.DisplayLayout.Bands(0).Columns.Count) As Single
        For i = 0 To grdData.DisplayLayout.Bands(0).Columns.Count - 1
            colLeft(i) = colWidth
            colWidth += grdData.DisplayLayout.Bands(0).Columns(i).Width
        Next

        ' Scales grid widths to fill the margin width. Columns of 100, 200 and 100 on an 800-wide
        ' margin with left edge 50 give a factor of 2, left edges 50, 250 and 650, and a final
        ' right edge of 850.
        Dim scaleFactor As Single = e.MarginBounds.Width / colWidth
        ' Scale column rights to ensure that they fit on a page
        For i = 0 To colLeft.Length - 1
            colLeft(i) = colLeft(i) * scaleFactor + e.MarginBounds.Left
        Next
        colWidth *= scaleFactor  ' Scale total column width to page margins
        colLeft(colLeft.Length - 1) = colWidth + e.MarginBounds.Left

        ' Create a font that's bold and underlined
        Dim headerFont As System.Drawing.Font = New Font(Font.FontFamily, Font.Size, FontStyle.Bold Or FontStyle.Underline)
        Dim sf As StringFormat = New StringFormat
        sf.Alignment = StringAlignment.Near

        ' Render the first row of column headers
        Try
            Dim cHeader As String = ""
            For i = 0 To grdData.DisplayLayout.Bands(0).Columns.Count - 1
                ' Columns narrower than 10 units after scaling are skipped here and again for
                ' every row, so very narrow columns do not print.
                If colLeft(i + 1) - colLeft(i) > 10 Then
                    cHeader = grdData.DisplayLayout.Bands(0).Columns(i).Header.Caption

                    g.DrawString(cHeader, headerFont, Brushes.Black, New RectangleF(colLeft(i), yPos, colLeft(i + 1) - colLeft(i), g.MeasureString(cHeader, headerFont).Height), sf)
                End If
            Next i
            ' The header line advances by the height of the last caption drawn, measured in the
            ' control's regular font.
            If Not String.IsNullOrEmpty(cHeader) Then
                yPos += g.MeasureString(cHeader, Font).Height
            End If
        Catch ex As Exception
            ' Header drawing errors are shown in a message box listing the exception and its inner
            ' exceptions, and printing continues with the rows.
            Dim msg As String = "The following exception occurred: " & ex.ToString & vbNewLine
            While ex.InnerException IsNot Nothing
                msg &= "--------------------------------" & vbNewLine
                msg &= "The following InnerException reported: " & ex.InnerException.ToString & vbNewLine
                ex = ex.InnerException
            End While
            MsgBox(msg)
        End Try

        Dim plainFont As New Font(Font.FontFamily, Font.Size, FontStyle.Regular)
        sf.Alignment = StringAlignment.Near

        ' Render rows
        Dim alternateLine As Boolean = True
        Dim firstPage As Boolean = True
        ' The loop variable is the ListPos field itself, so a page starts where the previous call
        ' stopped.
        For ListPos = ListPos To grdData.DisplayLayout.Rows.GetFilteredInNonGroupByRows.Length - 1

            Dim dr As Infragistics.Win.UltraWinGrid.UltraGridRow = grdData.DisplayLayout.Rows.GetFilteredInNonGroupByRows(ListPos)

            ' row height = maximum cell height
            Dim rowHeight As Single = 0
            For i = 0 To grdData.DisplayLayout.Bands(0).Columns.Count - 1
                If colLeft(i + 1) - colLeft(i) > 10 Then
                    ' A row's height is the tallest of its cell texts when wrapped to each printed
                    ' column's width.
                    rowHeight = Math.Max(rowHeight, g.MeasureString(dr.Cells(i).Text, Font, CInt(colLeft(i + 1) - colLeft(i))).Height)
                End If
            Next

            ' Advance to next page if necessary
            If yPos + rowHeight > e.MarginBounds.Bottom Then
                If rowHeight < e.MarginBounds.Height - yPos Then
                    If Not firstPage Then
                        Return True
                    End If
                Else
                    If firstPage Then
                        rowHeight = e.MarginBounds.Bottom - yPos ' Send partial row to printer
                    Else
                        Return True
                    End If
                End If
            End If
            ' In "Shaded" mode the first row of each page is filled gray, and rows alternate from
            ' there.
            If pa.PrintOptions.ListItemSeparator = "Shaded" Then
                If alternateLine Then g.FillRectangle(Brushes.LightGray, New RectangleF(e.MarginBounds.Left, yPos, e.MarginBounds.Right - e.MarginBounds.Left, rowHeight))
                alternateLine = Not alternateLine
            End If

            ' Now that the rowheight is know, print the text and draw a border around the cell
            For i = 0 To grdData.DisplayLayout.Bands(0).Columns.Count - 1
                If colLeft(i + 1) - colLeft(i) > 10 Then
                    Dim t As String = dr.Cells(i).Text
                    ' Cell text is cut to 1000 characters and marked with an ellipsis, which
                    ' limits how much text one cell can send to DrawString.
                    Dim displayText As String = t.Substring(0, Math.Min(t.Length, 1000))
                    ' If text was truncated, add ellipses
                    If displayText.Length = 1000 Then
                        displayText &= "..."

                    End If
                    g.DrawString(displayText, plainFont, Brushes.Black, New RectangleF(colLeft(i), yPos, colLeft(i + 1) - colLeft(i), rowHeight), sf)
                End If
            Next

            yPos += rowHeight
            ' Draw line separating each row, if selected 
            If pa.PrintOptions.ListItemSeparator = "Line" Then
                g.DrawLine(Pens.LightGray, e.MarginBounds.Left, yPos, e.MarginBounds.Right, yPos)
                yPos += 1
            End If

            ' page full? Print next time if necessary
            If yPos >= e.MarginBounds.Bottom Then
                ' Returning leaves the loop before it increments, so ListPos is moved past the row
                ' just printed.
                ListPos += 1
                Return True
            End If

            firstPage = False

        Next

        ' Records where the list ended so that content printed after it can continue below.
        pa.PrintPosition = yPos

        ' Successful completion
        ListPos = 0
        Return False
    End Function

    Private Sub grdData_CellDataError(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.CellDataErrorEventArgs) Handles grdData.CellDataError

    End Sub

    ''' <summary>
    ''' Keeps the Columns list in step with the grid's summary dialog. If a summary remains on the
    ''' dialog's column, its type is stored on the matching ListColumn and a display format is
    ''' chosen from the column style. If none remains, the stored type is cleared.
    ''' </summary>
    Private Sub grdData_AfterSummaryDialog(ByVal sender As System.Object, ByVal e As Infragistics.Win.UltraWinGrid.AfterSummaryDialogEventArgs) Handles grdData.AfterSummaryDialog
        Dim col As Infragistics.Win.UltraWinGrid.SummarySettings = Nothing
        ' The last summary found for the dialog's column is used, so only one summary type is
        ' recorded even when several exist.
        For Each summarySetting As Infragistics.Win.UltraWinGrid.SummarySettings In grdData.DisplayLayout.Bands(0).Summaries
            If summarySetting.SourceColumn Is e.Column Then
                col = summarySetting
            End If
        Next

        If Not col Is Nothing Then
            If Not Columns Is Nothing Then
                Dim damnfield As IField = Nothing
                For Each Listcol As ListColumn In Columns
                    If Listcol.Field Is CType(col.SourceColumn.PropertyDescriptor, Field).MyField Then
                        Listcol.SummaryType = col.SummaryType.ToString
                        damnfield = Listcol.Field
                    End If
                Next
                If e.Column Is col.SourceColumn Then
                    Dim cShortSummary As String = ""
                    Select Case col.SummaryType.ToString()
                        Case "Count"
                            cShortSummary = "C"
                            ' Counts get their integer format here. The other types are formatted
                            ' below once the field's precision is known.
                            col.DisplayFormat = cShortSummary & ": {0:#,##0}"
                        Case "Average"
                            cShortSummary = "A"
                        Case "Sum"
                            cShortSummary = "S"
                        Case "Minimum"
                            cShortSummary = "Min"
                        Case "Maximum"
                            cShortSummary = "Max"
                    End Select
                    If col.SummaryType.ToString <> "Count" AndAlso damnfield IsNot Nothing Then
                        Dim fstring As String = "".PadLeft(damnfield.PrecisionRight, CChar("0"))
                        Dim nfi As Globalization.NumberFormatInfo = Globalization.NumberFormatInfo.CurrentInfo
                        ' Double columns get two decimals whatever the field's precision. Currency
                        ' columns use the precision, so PrecisionRight 2 with "$" gives "S:
                        ' {0:$#,##0.00}".
                        If e.Column.Style = ColumnStyle.Double Then
                            col.DisplayFormat = cShortSummary & ": {0:#,##0.00}"

                        ElseIf e.Column.Style = ColumnStyle.Integer Then
                            col.DisplayFormat = cShortSummary & ": {0:#,##0}"

                        ElseIf e.Column.Style = ColumnStyle.Currency Then
                            col.DisplayFormat = cShortSummary & ": {0:" & nfi.CurrencySymbol & "#,##0" & If(damnfield.PrecisionRight > 0, ".", "") & fstring & "}"
                        Else
                            col.DisplayFormat = cShortSummary & ": {0:#,##0}"
                        End If
                    End If
                End If
            End If
        Else
            If Not Columns Is Nothing Then
                For Each schlongfield As ListColumn In Columns
                    ' An empty string marks the column as having no summary in the Columns list.
                    If schlongfield.Field Is CType(e.Column.PropertyDescriptor, Field).MyField Then schlongfield.SummaryType = ""
                Next
            End If
        End If
    End Sub

#End Region

#End Region

End Class
