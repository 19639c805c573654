' Shows an advanced-query result as a KPI cross-tab grid. RefreshDisplay takes the query's
' DataTable and GetNewDataTable pivots it: one row per value of the first group-by field, and one
' column per aggregate (one field) or per value of the second group-by field (two fields). The
' pivot is then bound to grdData through a BindingListView with typed field descriptors.
' GroupByFields, NumKPIFields and FunctionType are filled by InnerDeserialize and read by the
' pivot, the column typing and the drill-down. Double-clicking a cell appends equality filters for
' that cell to a cloned query and refreshes a linked list panel, creating one if needed.
Imports Infragistics.Win.UltraWinGrid
Imports Act.Platform
Imports Act.Platform.PlatformUI
Imports Act.WelvoVia.QueryFramework
Imports System.Xml
Imports Act.WelvoVia.Common
Imports Act.WelvoVia.MailMerge
Imports Act.Platform.Serialization

Public Class UltraACTAQKPI
    Inherits UltraAQKPI

#Region " Properties "
    ''' <summary>
    ''' Filled by InnerDeserialize from the first NumKPIFields serialized columns. Item 0 is the row
    ''' axis and item 1, when present, is the column axis.
    ''' </summary>
    Public Property GroupByFields As List(Of OLEDBField) = New List(Of OLEDBField)
#End Region

#Region " Display Properties "
    ''' <summary>
    ''' The appearance type
    ''' </summary>
    Public Overrides ReadOnly Property StyleType() As String
        Get
            Return "KPI"
        End Get
    End Property

    ''' <summary>
    ''' The appearance name
    ''' </summary>
    Public Overrides ReadOnly Property StyleName() As String
        Get
            Return "ACTList"
        End Get
    End Property
#End Region

#Region " Serialization "
    ''' <summary>
    ''' Element written after the base content by InnerSerialize, and the element InnerDeserialize
    ''' must be positioned on before it reads anything.
    ''' </summary>
    Protected ReadOnly Property SerializedElementName() As String
        Get
            Return "AQKPIList"
        End Get
    End Property
#End Region

    ''' <summary>
    ''' True for all three date kinds. It only decides whether the pivot's first column gets a date
    ''' descriptor. GetNewDataTable reparses only Date and DateTime, so FreeFormDate values stay as
    ''' text.
    ''' </summary>
    Private Function IsField1DateField() As Boolean
        Return Field1.DataType = IField.DataTypes.Date OrElse Field1.DataType = IField.DataTypes.FreeFormDate OrElse Field1.DataType = IField.DataTypes.DateTime
    End Function

    ''' <summary>
    ''' Offered only when the version gate passes and the panel has a component of one of the eight
    ''' advanced-query component types. A null component or any other type gives False.
    ''' </summary>
    Public Overrides Function IsDisplayStyleAllowed(ByVal Panel As BasePanel) As Boolean
        If Globals.IsVersionAllowed Then
            If Not Panel.Component Is Nothing AndAlso _
              (CType(Panel.Component, BaseACTComponent).ComponentType = Globals.ComponentTypes.ActivityAdvancedQuery OrElse _
               CType(Panel.Component, BaseACTComponent).ComponentType = Globals.ComponentTypes.ContactAdvancedQuery OrElse _
               CType(Panel.Component, BaseACTComponent).ComponentType = Globals.ComponentTypes.CompanyAdvancedQuery OrElse _
               CType(Panel.Component, BaseACTComponent).ComponentType = Globals.ComponentTypes.GroupAdvancedQuery OrElse _
               CType(Panel.Component, BaseACTComponent).ComponentType = Globals.ComponentTypes.OpportunityAdvancedQuery OrElse _
               CType(Panel.Component, BaseACTComponent).ComponentType = Globals.ComponentTypes.HistoryAdvancedQuery OrElse _
               CType(Panel.Component, BaseACTComponent).ComponentType = Globals.ComponentTypes.NoteAdvancedQuery OrElse _
               CType(Panel.Component, BaseACTComponent).ComponentType = Globals.ComponentTypes.CustomSubEntityAdvancedQuery) Then
                Return True
            End If
        End If
        Return False
    End Function

    Public Overrides ReadOnly Property PropertiesControl() As System.Windows.Forms.Control
        Get
            ' A new properties control is built each time this property is read.
            Return New UltraAQKPIPropertiesControl(Me, Me.Component)
        End Get
    End Property

    ''' <summary>
    ''' Indexing throws if GroupByFields is empty, so callers depend on deserialization having added
    ''' at least one field.
    ''' </summary>
    Public ReadOnly Property Field1() As OLEDBField
        Get
            Return GroupByFields.Item(0)
        End Get
    End Property

    ''' <summary>
    ''' Returns the second field only when NumKPIFields is exactly 2, and Nothing otherwise,
    ''' whatever the list holds.
    ''' </summary>
    Public ReadOnly Property Field2() As OLEDBField
        Get
            If NumKPIFields = 2 Then
                Return GroupByFields.Item(1)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The getter reads the live grid: the index of the first sorted column in band 0 that is not a
    ''' group-by column, or -1. The setter only stores _SortColumn, which RefreshDisplay applies on
    ''' the next bind. Until then the getter and the stored value can differ.
    ''' </summary>
    Protected Property SortColumn() As Integer
        Get
            If grdData.DisplayLayout.Bands(0).SortedColumns.Count > 0 Then
                For Each col As UltraGridColumn In grdData.DisplayLayout.Bands(0).SortedColumns
                    If Not col.IsGroupByColumn Then
                        Return col.Index
                    End If
                Next
            End If
            Return -1
        End Get
        Set(ByVal Value As Integer)
            _SortColumn = Value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern for direction. The getter reads the first non-group-by sorted column's
    ''' indicator from the grid, while the setter stores _SortOrder for RefreshDisplay to apply.
    ''' </summary>
    Protected Property SortOrder() As SortIndicator
        Get
            If grdData.DisplayLayout.Bands(0).SortedColumns.Count > 0 Then
                For Each col As UltraGridColumn In grdData.DisplayLayout.Bands(0).SortedColumns
                    If Not col.IsGroupByColumn Then
                        Return col.SortIndicator
                    End If
                Next
            End If
        End Get
        Set(ByVal Value As SortIndicator)
            _SortOrder = Value
        End Set
    End Property
    ''' <summary>
    ''' -1 means no saved sort. RefreshDisplay applies a sort only when this matches an existing
    ''' band-0 column index.
    ''' </summary>
    Protected _SortColumn As Integer = -1
    Protected _SortOrder As Integer = -1

    ''' <summary>
    ''' Writes the base content, then one element holding: sort state read from the grid,
    ''' ChildListId, NumKPIFields and FunctionType. After that come one Column child per column with
    ''' a field and one GroupBy child per grid group-by column. Column order matters, because
    ''' InnerDeserialize treats the first NumKPIFields Column elements as the group-by fields.
    ''' </summary>
    Protected Overrides Sub InnerSerialize(ByRef xw As System.Xml.XmlWriter)
        MyBase.InnerSerialize(xw)
        xw.WriteStartElement(SerializedElementName)
        xw.WriteAttributeString("SortColumn", SortColumn)
        xw.WriteAttributeString("SortOrder", CType(SortOrder, Integer))
        xw.WriteAttributeString("ChildListId", Me.ChildListId)
        xw.WriteAttributeString("NumKPIFields", Me.NumKPIFields)
        xw.WriteAttributeString("FunctionType", Me.FunctionType)

        ' With no columns, GroupBy children are skipped too, so the element holds attributes only.
        If Columns IsNot Nothing AndAlso Columns.Count > 0 Then
            If Columns IsNot Nothing AndAlso Columns.Count > 0 Then
                For Each col As ListColumn In Columns
                    If col.Field IsNot Nothing Then
                        xw.WriteStartElement("Column")
                        xw.WriteAttributeString("Width", col.Width)
                        Dim sSummaryType As String = ""
                        ' Every column is written with summary type "None"; the pivot does its own
                        ' aggregation.
                        sSummaryType = "None"
                        xw.WriteAttributeString("SummaryType", sSummaryType)
                        xw.WriteStartElement("Field")
                        col.Field.Serialize(xw)
                        xw.WriteEndElement()

                        xw.WriteEndElement()
                    End If
                Next
            End If

            ' The cast to Field relies on RefreshDisplay building every bound column's descriptor
            ' as a Field.
            For Each col As UltraGridColumn In grdData.DisplayLayout.Bands(0).SortedColumns
                If col.IsGroupByColumn Then
                    xw.WriteStartElement("GroupBy")
                    xw.WriteAttributeString("Sort", CType(col.SortIndicator, Integer))
                    xw.WriteStartElement("Field")
                    CType(col.PropertyDescriptor, Field).MyField.Serialize(xw)
                    xw.WriteEndElement()
                    xw.WriteEndElement()
                End If
            Next
        End If


        xw.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Resets _Columns and then, if positioned on the element, reads its attributes and walks its
    ''' children until the element ends or a DisplayStyle end is reached. A missing or non-numeric
    ''' NumKPIFields becomes 1. A missing FunctionType keeps the current value. Sort values are set
    ''' only when numeric.
    ''' </summary>
    Protected Overrides Sub InnerDeserialize(ByVal reader As System.Xml.XmlReader)
        MyBase.InnerDeserialize(reader)

        _Columns = New List(Of ListColumn)

        ' If the reader is elsewhere, _Columns stays empty, so RefreshDisplay exits before
        ' pivoting.
        If reader.NodeType = XmlNodeType.Element AndAlso reader.LocalName = SerializedElementName Then
            Dim sSortColumn As String = reader("SortColumn")
            Dim sSortOrder As String = reader("SortOrder")
            Dim sNumKPIFields As String = reader("NumKPIFields")
            Dim sFunctionType As String = reader("FunctionType")
            Me.ChildListId = reader("ChildListId")
            ' Normalized to empty so the drill-down can test Length without a null check.
            If ChildListId Is Nothing Then ChildListId = ""

            If IsNumeric(sNumKPIFields) Then
                Me.NumKPIFields = CInt(sNumKPIFields)
            Else
                Me.NumKPIFields = 1
            End If
            If Not String.IsNullOrEmpty(sFunctionType) Then Me.FunctionType = sFunctionType

            If IsNumeric(sSortColumn) Then
                Me.SortColumn = CInt(sSortColumn)
            End If
            If IsNumeric(sSortOrder) Then
                Me.SortOrder = CType(CInt(sSortOrder), SortIndicator)
            End If

            If Not reader.IsEmptyElement Then
                ' Counts Column elements in document order, starting at 1.
                Dim position As Integer = 0
                Do
                    reader.Read()
                    If reader.NodeType = XmlNodeType.Element Then
                        Select Case reader.LocalName
                            Case "Column"
                                ' Example: with NumKPIFields 2 and three Column elements,
                                ' positions 1 and 2 become GroupByFields (rows, columns) and
                                ' position 3 is only a list column. RefreshDisplay reads that
                                ' third column as Columns(2) for the value type.
                                position += 1

                                Dim iwidth As Integer = reader("Width")
                                Dim sSummaryType As String = reader("SummaryType")

                                Dim newField As IField
                                Do
                                    reader.Read()
                                    If reader.NodeType = XmlNodeType.Element Then
                                        Select Case reader.LocalName
                                            Case "Field"
                                                ' Field parsing is delegated to the component. A
                                                ' null result adds nothing, but position has already
                                                ' advanced, so later columns keep their document
                                                ' positions.
                                                newField = Me.Component.DeserializeField(reader)
                                                If newField IsNot Nothing Then
                                                    _Columns.Add(New ListColumn(newField, iwidth, sSummaryType))

                                                    If position <= Me.NumKPIFields Then
                                                        Me.GroupByFields.Add(CType(newField, OLEDBField))
                                                    End If
                                                End If
                                        End Select
                                    End If
                                Loop Until (reader.NodeType = XmlNodeType.EndElement OrElse reader.IsEmptyElement) AndAlso _
                                    (reader.LocalName = "ACTFieldDescriptor" OrElse reader.LocalName = "Column" OrElse reader.LocalName = "Field")
                            ' Consumes each GroupBy element down to its Field so the outer loop
                            ' resumes after it.
                            Case "GroupBy"
                                Dim iSort As Integer = reader("Sort")
                                Dim groupField As IField
                                Do
                                    reader.Read()
                                    If reader.NodeType = XmlNodeType.Element Then
                                        Select Case reader.LocalName
                                            Case "Field"
                                                groupField = Me.Component.DeserializeField(reader)
                                                If groupField IsNot Nothing Then
                                                End If
                                        End Select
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
    ''' Base implementation yields no field. InnerDeserialize in this class calls the component's
    ''' DeserializeField instead.
    ''' </summary>
    Protected Overridable Function DeserializeField(ByVal reader As XmlReader) As IField
        Return Nothing
    End Function

    ''' <summary>
    ''' Expects Components to be an ArrayList of DataRow. The grid is cleared and "No Data to
    ''' Display" shown first, so each early exit below leaves an empty grid with that message.
    ''' </summary>
    Public Overrides Sub RefreshDisplay(ByVal Components As ICollection)
        MyBase.RefreshDisplay(Components)

        Try
            Me.ParentPanel.StatusText = "No Data to Display"

            grdData.DataSource = Nothing
            grdData.DataBind()
        Catch
            'ignore if can't clear out to tell user
        End Try

        If Components Is Nothing OrElse Components.Count = 0 OrElse Columns Is Nothing OrElse Columns.Count = 0 Then
            Exit Sub
        End If

        ' Zero group-by fields leaves no axis to pivot on.
        If NumKPIFields = 0 Then
            Exit Sub
        End If

        ' Only the first row is used, to reach its table. All rows of that table are pivoted, not
        ' only the rows in Components.
        Dim dt As DataTable = CType(CType(Components, ArrayList)(0), DataRow).Table

        Me.ParentPanel.StatusText = "Translating data"

        Dim NewTable As DataTable = GetNewDataTable(dt)

        Me.ParentPanel.StatusText = "Setting Columns"

        Dim column As DataColumn
        Dim ctr As Integer = 0
        Dim bl As New BindingListView(Of Object)
        ' Descriptor types: column 1 is date or text per Field1. Other columns are Integer for
        ' "Count", otherwise the type of Columns(NumKPIFields), the first non-group-by column. For
        ' example, NumKPIFields 1 uses Columns(1).
        For Each column In NewTable.Columns
            ctr += 1
            If ctr = 1 Then
                If IsField1DateField() Then
                    bl.GetItemProperties(Nothing).Add(New Field(New CustomDateField(column.ColumnName, Field1.DataType), "", Nothing))
                Else
                    bl.GetItemProperties(Nothing).Add(New Field(New CustomTextField(column.ColumnName), "", Nothing))
                End If
            Else
                If FunctionType = "Count" Then
                    bl.GetItemProperties(Nothing).Add(New Field(New CustomNumberField(column.ColumnName, IField.DataTypes.Integer), "", Nothing))
                Else
                    Dim fld As IField = Columns(NumKPIFields).Field
                    bl.GetItemProperties(Nothing).Add(New Field(New CustomNumberField(column.ColumnName, fld.DataType), "", Nothing))
                End If
            End If
        Next

        Try
            Dim rowCtr As Long = 0
            Me.ParentPanel.ShowProgressBar(True)
            ' The bar's maximum is the number of source rows, while the loop below counts pivot
            ' rows.
            Me.ParentPanel.SetProgressBarMax(Components.Count)
            Me.ParentPanel.SetProgressBarValue(CInt(rowCtr))
            For Each DataRow As DataRow In NewTable.Rows
                bl.Add(DataRow)
                rowCtr += 1
                ' The bar is updated on every fifth row only.
                If rowCtr Mod 5 = 0 Then Me.ParentPanel.SetProgressBarValue(CInt(rowCtr))
            Next
            Me.ParentPanel.StatusText = "Preparing View"

            grdData.DataSource = bl
            grdData.DataBind()

            Dim gridColumn As UltraGridColumn
            ' A width is copied only where a column's descriptor field is the very object held by
            ' a ListColumn.
            For Each gridColumn In grdData.DisplayLayout.Bands(0).Columns
                For Each col As ListColumn In Columns
                    If col.Field Is CType(gridColumn.PropertyDescriptor, Field).MyField Then
                        gridColumn.Width = col.Width
                    End If
                Next
                ' Reapplies the saved sort, with a comparer built from the column's descriptor and
                ' the saved direction.
                If gridColumn.Index = _SortColumn Then
                    gridColumn.Band.SortedColumns.Add(gridColumn.Key, _SortOrder = SortIndicator.Descending, False)
                    gridColumn.SortComparer = New PropertyComparer(CType(gridColumn.PropertyDescriptor, Field), If(_SortOrder = SortIndicator.Descending, System.ComponentModel.ListSortDirection.Descending, System.ComponentModel.ListSortDirection.Ascending))
                End If
            Next
            SetGridColumns()
        Catch ex As Exception
            Logging.WriteToLog("Error loading data into collection", Logging.DiagnosticLevel.Errors, ex)
        End Try

        ' Applied again outside the try, with a range check on _SortColumn, so the saved sort is
        ' still attempted if the binding block threw.
        If grdData.DisplayLayout.Bands.All.Length > 0 Then
            If _SortColumn >= 0 AndAlso _SortColumn < grdData.DisplayLayout.Bands(0).Columns.All.Length Then
                grdData.DisplayLayout.Bands(0).SortedColumns.Add(grdData.DisplayLayout.Bands(0).Columns(_SortColumn), _SortOrder = SortIndicator.Descending)
            End If
        End If

        ' Progress and status are reset last. A failure here is swallowed, like the earlier
        ' clearing step.
        Try
            Me.ParentPanel.ShowProgressBar(False)
            Me.ParentPanel.StatusText = ""
        Catch
            'ignore if can't hide progress bar
        End Try

    End Sub

    ''' <summary>
    ''' Example with NumKPIFields 2 and rows (East, Phone, 3), (East, Email, 2), (West, Phone, 4).
    ''' Columns are Field1's name, then Phone, Email, Total, in first-seen order. Rows are East (3,
    ''' 2, total 5) and West (4, empty, total 4). With one field, the single value column is named
    ''' after FunctionType and there is no Total.
    ''' </summary>
    Private Function GetNewDataTable(ByVal DataTable As DataTable) As DataTable
        'Take the datatable and convert it to a KPI Table
        Dim NewTable As New DataTable

        'Add the Field Column
        NewTable.Columns.Add(Field1.DisplayName)

        ' Outer key is the row value and inner key the column name. The sorted outer dictionary
        ' makes rows come out in key order.
        Dim ResultValues As New SortedDictionary(Of String, SortedDictionary(Of String, Decimal))


        Dim nField1Value As String
        Dim nField2Value As String
        Dim nField2AxisValue As Decimal
        For Each row As DataRow In DataTable.Rows
            nField1Value = GetValue(row, 0)
            ' Dates are reparsed and rewritten as strings so that values for the same moment share
            ' a row key. "Blank" is left as is.
            If Field1.DataType = IField.DataTypes.Date OrElse Field1.DataType = IField.DataTypes.DateTime Then
                If nField1Value <> "Blank" Then nField1Value = _
                    CStr(Date.Parse(nField1Value, Nothing, System.Globalization.DateTimeStyles.AssumeUniversal))
            End If

            If NumKPIFields = 1 Then
                nField2Value = FunctionType
                ' A null amount counts as 0.
                nField2AxisValue = If(row.IsNull(1), 0D, CDec(GetValue(row, 1)))
            Else
                nField2Value = GetValue(row, 1)
                nField2AxisValue = If(row.IsNull(2), 0D, CDec(GetValue(row, 2)))
            End If

            ' A decimal column is created the first time each column value appears.
            If Not NewTable.Columns.Contains(nField2Value) Then
                Dim dcColumn As DataColumn = NewTable.Columns.Add(nField2Value)
                dcColumn.DataType = GetType(Decimal)
            End If
            If Not ResultValues.ContainsKey(nField1Value) Then ResultValues.Add(nField1Value, New SortedDictionary(Of String, Decimal))
            If Not ResultValues(nField1Value).ContainsKey(nField2Value) Then
                ResultValues(nField1Value).Add(nField2Value, nField2AxisValue)
            Else
                ' A repeated row and column pair overwrites the earlier amount rather than adding
                ' to it.
                ResultValues(nField1Value)(nField2Value) = nField2AxisValue
            End If
        Next
        If NumKPIFields = 2 Then
            Dim dcColumn As DataColumn = NewTable.Columns.Add("Total")
            dcColumn.DataType = GetType(Decimal)
        End If


        For Each key As String In ResultValues.Keys
            Dim drNewRow As DataRow = NewTable.NewRow
            Dim nTotal As Decimal = 0

            drNewRow(Field1.DisplayName) = key
            For Each bVal As String In ResultValues(key).Keys
                drNewRow(bVal) = ResultValues(key)(bVal)
                nTotal += ResultValues(key)(bVal)
            Next
            ' Total is the sum of that row's amounts across all its value columns.
            If NumKPIFields = 2 Then drNewRow("Total") = nTotal
            NewTable.Rows.Add(drNewRow)
        Next

        Return NewTable

    End Function


    ''' <summary>
    ''' DBNull and empty text both become "Blank", which becomes a row or column label. GetQueryItem
    ''' turns it back into an empty value.
    ''' </summary>
    Private Function GetValue(ByVal dr As DataRow, ByVal ColumnIndex As Integer) As Object
        Dim obj As Object = dr.Item(ColumnIndex)
        If obj Is DBNull.Value OrElse obj.ToString = "" Then Return "Blank"
        Return obj
    End Function

    ''' <summary>
    ''' Switches band 0 between group-by and vertical layout. Close removes this handler from the
    ''' header button.
    ''' </summary>
    Private Sub ToggleGroupView_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If grdData.DisplayLayout.ViewStyleBand = ViewStyleBand.OutlookGroupBy Then
            grdData.DisplayLayout.ViewStyleBand = ViewStyleBand.Vertical
        Else
            grdData.DisplayLayout.ViewStyleBand = ViewStyleBand.OutlookGroupBy
        End If
    End Sub

    ''' <summary>
    ''' Drill-down: the clicked row always filters on Field1. The clicked column also filters on
    ''' Field2 when two fields are grouped and the cell is neither the label column nor Total.
    ''' </summary>
    Private Sub grdData_DoubleClickCell(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.DoubleClickCellEventArgs) Handles grdData.DoubleClickCell
        Dim Col As UltraGridColumn = e.Cell.Column
        Dim Row As UltraGridRow = e.Cell.Row
        Dim DoFilter As Boolean = False

        If NumKPIFields = 2 AndAlso Col.Index > 0 AndAlso Col.Header.Caption <> "Total" Then
            DoFilter = True
        End If

        ' Build query items for table1.field1=col+record1.field1 and table2.field2=col+record2.field2

        Dim Table1 As String
        Dim Table1Alias As String
        Dim Table1Name As String
        Dim Field1Value As String
        Dim Table2 As String
        Dim Table2Alias As String
        Dim Table2Name As String
        Dim Field2Value As String
        Dim Title As String = "KPI Results - "

        ' The table alias comes from the query field's provider view name when there is a query
        ' field, otherwise from the field's table.
        If Not GroupByFields(0).QueryField Is Nothing Then
            Table1Alias = GroupByFields(0).QueryField.QueryTable.Table.ProviderViewName
        Else
            Table1Alias = GroupByFields(0).Table
        End If
        Table1 = GroupByFields(0).Table
        Table1Name = GroupByFields(0).DisplayName
        Field1Value = CStr(Row.Cells(0).Value)
        ' The grid shows Boolean values as Yes and No, while the query expects True and False.
        If GroupByFields(0).DataType = IField.DataTypes.Boolean Then
            If Field1Value = "Yes" Then
                Field1Value = "True"
            ElseIf Field1Value = "No" Then
                Field1Value = "False"
            End If
        End If
        Title += Table1Name & " = " & Field1Value

        Table2 = ""
        Table2Alias = ""
        Table2Name = ""
        Field2Value = ""

        If DoFilter Then
            If Not GroupByFields(1).QueryField Is Nothing Then
                Table2Alias = GroupByFields(1).QueryField.QueryTable.Table.ProviderViewName
            Else
                Table2Alias = GroupByFields(1).Table
            End If
            Table2 = GroupByFields(1).Table
            Table2Name = GroupByFields(1).DisplayName
            Field2Value = Col.Header.Caption
            Title += ", " & Table2Name & " = " & Field2Value
        End If

        Dim newQuery As Boolean = False
        Dim LinkPanel As BasePanel = Nothing

        ' Finds the linked panel by ChildListId. If the id is empty or matches no panel, a new
        ' strip with an ACTPanel is created and its id stored, so later clicks reuse that panel.
        If Me.ChildListId.Length > 0 Then
            For Each Panel As BasePanel In Me.ParentPanel.HostDashboard.GetAllPanels()
                If Panel.ID = Me.ChildListId Then
                    LinkPanel = Panel
                    Exit For
                End If
            Next
        End If

        If LinkPanel Is Nothing Then
            Me.ParentPanel.HostDashboard.AddStrip()
            Me.ParentPanel.HostDashboard.GetStrip(Me.ParentPanel.HostDashboard.NumStrips - 1).Panel(0) = New ACTPanel
            LinkPanel = Me.ParentPanel.HostDashboard.GetStrip(Me.ParentPanel.HostDashboard.NumStrips - 1).Panel(0)
            Me.ChildListId = LinkPanel.ID
            newQuery = True
        End If

        If LinkPanel IsNot Nothing Then
            ' Each click replaces the linked panel's component with a clone of this one before the
            ' new items are appended.
            LinkPanel.Component = Me.Component.Clone()

            Dim Qiexisting As QueryItemsList = DirectCast(LinkPanel.Component, AdvancedQueryInfo).QueryItems
            Dim Qi As Act.WelvoVia.QueryFramework.QueryItem = GetQueryItem(Table1Alias, Table1, Table1Name, Field1Value)
            ' Index is set to the list count before Add, so it equals the item's position.
            Qi.Index = Qiexisting.Count()
            Qiexisting.Add(Qi)

            If DoFilter Then
                ' With two filters, the two items are wrapped in one pair of parentheses.
                Qi.LParenthesis = "("

                Qi = GetQueryItem(Table2Alias, Table2, Table2Name, Field2Value)
                Qi.Index = Qiexisting.Count()
                Qi.RParenthesis = ")"
                Qiexisting.Add(Qi)
            End If

            If newQuery Then
                ' A newly created panel gets an instance of the component's default list control
                ' type.
                Dim ListControl As ACTUltraListControl = CType(Activator.CreateInstance(Me.Component.DefaultListControl), ACTUltraListControl)
                ListControl.Component = LinkPanel.Component
                LinkPanel.DisplayStyle = ListControl
            End If

            ' Exact type checks, so other subclasses are not handled here. Any of this panel's
            ' columns missing from the list, matched by field name, is added with width 100.
            If LinkPanel.DisplayStyle.GetType Is GetType(ACTUltraListControl) OrElse LinkPanel.DisplayStyle.GetType Is GetType(UltraList) Then
                For Each cListColumn As ListColumn In Columns
                    Dim match As Boolean = False
                    For Each dListColumn As ListColumn In CType(LinkPanel.DisplayStyle, UltraList).Columns
                        If cListColumn.Field.Name = dListColumn.Field.Name Then match = True
                    Next
                    If Not match Then
                        CType(LinkPanel.DisplayStyle, UltraList).Columns.Add(New ListColumn(cListColumn.Field, 100))
                    End If
                Next

                ' Builds the grid filter XML, with names and values escaped through
                ' SecurityElement.Escape. Both the logical and comparison operators are written as
                ' "0".
                Dim sb As New System.Text.StringBuilder
                sb.AppendLine("<GridFilter>")
                sb.Append("<ColumnFilter Column=" & Chr(34))
                sb.Append(System.Security.SecurityElement.Escape(Table1Name))
                sb.AppendLine(Chr(34) & " LogicalOperator=" & Chr(34) & "0" & Chr(34) & ">")
                sb.Append("<FilterCondition CompareValue=" & Chr(34))
                sb.Append(System.Security.SecurityElement.Escape(Field1Value))
                sb.AppendLine(Chr(34) & " ComparisonOperator=" & Chr(34) & "0" & Chr(34) & " />")
                sb.AppendLine("</ColumnFilter>")

                If DoFilter Then
                    sb.Append("<ColumnFilter Column=" & Chr(34))
                    sb.Append(System.Security.SecurityElement.Escape(Table2Name))
                    sb.AppendLine(Chr(34) & " LogicalOperator=" & Chr(34) & "0" & Chr(34) & ">")
                    sb.Append("<FilterCondition CompareValue=" & Chr(34))
                    sb.Append(System.Security.SecurityElement.Escape(Field2Value))
                    sb.AppendLine(Chr(34) & " ComparisonOperator=" & Chr(34) & "0" & Chr(34) & " />")
                    sb.AppendLine("</ColumnFilter>")
                End If

                sb.AppendLine("</GridFilter>")

                CType(LinkPanel.DisplayStyle, UltraList).FilterXML = sb.ToString
            End If

            ' Starts the refresh of the linked panel, then sets its title to the filter summary
            ' built above.
            LinkPanel.BeginRefreshData(True)
            LinkPanel.Title = Title
        End If
    End Sub

    ''' <summary>
    ''' "Blank" becomes an empty value and selects "Does Not Contain Data"; any other value selects
    ''' "Equals". The operator is the first one in the engine valid for the field's physical type
    ''' with that name, and stays Nothing if none matches. The table is looked up by the first
    ''' argument.
    ''' </summary>
    Private Function GetQueryItem(ByVal TableName As String, ByVal TableAlias As String, ByVal FieldName As String, ByVal Value As String) As Act.WelvoVia.QueryFramework.QueryItem
        If Value = "Blank" Then Value = ""
        Dim Table As Act.WelvoVia.QueryFramework.Table = Globals.QueryEngine.TableController.GetTable(TableName)
        Dim Field As Act.WelvoVia.QueryFramework.Field = Table.GetField(FieldName)
        Dim qt As Act.WelvoVia.QueryFramework.QueryTable = New QueryTable
        qt.Table = Table
        qt.TableAlias = TableAlias
        Dim qo As Act.WelvoVia.QueryFramework.QueryOperator = Nothing
        For Each qo1 As Act.WelvoVia.QueryFramework.QueryOperator In Globals.QueryEngine.Operators
            If qo1.IsValidDataType(Field.PhysicalDataType) Then
                If (Not String.IsNullOrEmpty(Value) AndAlso qo1.Name = "Equals") OrElse _
                   (String.IsNullOrEmpty(Value) AndAlso qo1.Name = "Does Not Contain Data") Then
                    qo = qo1
                    Exit For
                End If
            End If
        Next
        Dim Qi As New Act.WelvoVia.QueryFramework.QueryItem
        Qi.Table = qt
        Qi.Field = Field
        Qi.[Operator] = qo
        Qi.Value = Value
        Return Qi
    End Function

    ''' <summary>
    ''' Removes the header button handler that points at ToggleGroupView_Click, only when a parent
    ''' panel exists.
    ''' </summary>
    Public Overrides Sub Close()
        MyBase.Close()
        If Me.ParentPanel IsNot Nothing Then
            Me.ParentPanel.RemoveHeaderButton("ToggleGroupView", AddressOf ToggleGroupView_Click)
        End If
    End Sub
End Class
