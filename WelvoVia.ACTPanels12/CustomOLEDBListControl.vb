' List display style for custom OLE DB query components. It binds the grid to the DataTable behind
' the rows it receives, then applies a stored sort column. It is allowed only for panels whose
' component has the CustomOLEDBQuery component type.
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Shared
Public Class CustomOLEDBListControl
    Inherits UltraList
    Public Overrides ReadOnly Property StyleType() As String
        Get
            Return "List"
        End Get
    End Property
    Public Overrides ReadOnly Property StyleName() As String
        Get
            Return "ACTList"
        End Get
    End Property

    Protected Overrides ReadOnly Property SerializedElementName() As String
        Get
            Return "CustomOLEDBList"
        End Get
    End Property
	Public Overrides Function IsDisplayStyleAllowed(ByVal panel As BasePanel) As Boolean
		If Globals.IsVersionAllowed Then
            If Not panel.Component Is Nothing AndAlso CType(panel.Component, BaseACTComponent).ComponentType = Globals.ComponentTypes.CustomOLEDBQuery Then Return True
		End If
        Return False
	End Function
	Public Overrides ReadOnly Property PropertiesControl() As System.Windows.Forms.Control
		Get
            Return New CustomOLEDBListPropertiesControl
		End Get
	End Property
    ''' <summary>
    ''' Only the first element is read, and it must be a DataRow. Its Table supplies every row, so
    ''' passing three rows of a ten-row table binds all ten.
    ''' </summary>
    Public Overrides Sub RefreshDisplay(ByVal Components As System.Collections.ICollection)

        Dim _row As System.Data.DataRow = Nothing

		If Not Components Is Nothing AndAlso Components.Count > 0 Then
			Dim component As System.Data.DataRow
			For Each component In Components
                _row = component
                Exit For
            Next
            Me.grdData.DataSource = _row.Table
        Else
            ' A Nothing or empty collection clears the grid.
            Me.grdData.DataSource = Nothing
        End If
        
        Me.grdData.DataBind()
        If Me.grdData.DisplayLayout.Bands.All.Length > 0 Then
            ' A negative _SortColumn means no sort. An index past band 0's columns is skipped, so
            ' 2 with two columns adds no sort. The Boolean argument is True for descending.
            If _SortColumn >= 0 AndAlso Me.grdData.DisplayLayout.Bands(0).Columns.All.Length > _SortColumn Then
                Me.grdData.DisplayLayout.Bands(0).SortedColumns.Add(Me.grdData.DisplayLayout.Bands(0).Columns(_SortColumn), _SortOrder = System.Windows.Forms.SortOrder.Descending)
            End If
        End If
    End Sub
End Class
