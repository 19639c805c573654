''' <summary>
''' Builds the in-memory catalogue of tables and fields once, in the constructor, by querying Act
''' metadata through the OLEDB helper. Tables are loaded first; then each column row is attached to
''' its table, which is found with GetTable. HiddenField and a "KeyID" view rule keep some columns
''' out. After construction, callers resolve entities by provider view name through GetTable.
''' </summary>
Public Class TableController

#Region "Declarations"

Private _OLEDB As OLEDB = New OLEDB()
Private _ActFwk As Act.Framework.ActFramework

Private _Tables As List(Of Table) = New List(Of Table)
Private _Fields As List(Of Field) = New List(Of Field)
Private _Associations As List(Of Association) = New List(Of Association)

#End Region

#Region "Properties"

Public ReadOnly Property ActFwk() As Act.Framework.ActFramework
    Get
        Return _ActFwk
    End Get
End Property
Public ReadOnly Property OLEDB() As OLEDB
    Get
        Return _OLEDB
    End Get
End Property

Public ReadOnly Property Tables() As List(Of Table)
    Get
        Return _Tables
    End Get
End Property
Public ReadOnly Property Fields() As List(Of Field)
    Get
        Return _Fields
    End Get
End Property
Public ReadOnly Property Associations() As List(Of Association)
    Get
        Return _Associations
    End Get
End Property

#End Region

#Region "Constructors"

Public Sub New(ByVal ActFwk As Act.Framework.ActFramework)
    Try
        Me._ActFwk = ActFwk
        ' The framework must be handed to the OLEDB helper before the first GetData call, because
        ' the helper uses it to reach the ACT database.
        Me._OLEDB.ActFwk = ActFwk 'provides a connection to the ACT database

        'Tables (Entities)
        Dim tblTables As DataTable = Me.OLEDB.GetData("SELECT ACT_TABLES.*, ACT_PRIMARY_KEYS.* FROM ACT_TABLES LEFT JOIN ACT_PRIMARY_KEYS ON ACT_TABLES.Provider_ViewName = ACT_PRIMARY_KEYS.Table_Name WHERE (Ordinal Is Null Or Ordinal = 1) AND ACT_TABLES.IsDisplayed = 'True'")
        ' The Finally disposes the tables result even when loading the fields throws or the
        ' Nothing check raises its exception.
        Try
            If tblTables Is Nothing = False Then
                ' Each row becomes one Table. The Ordinal filter keeps one row per table, so with
                ' a composite key PrimaryKey holds only the first key column.
                For Each rTable As DataRow In tblTables.Rows
                    Dim tTable As New Table
                    With tTable
                        .DisplayName = Me.OLEDB.GetValue(rTable, "DisplayName")
                        .Description = Me.OLEDB.GetValue(rTable, "Description")
                        .ProviderViewName = Me.OLEDB.GetValue(rTable, "Provider_ViewName")
                        .PrimaryKey = Me.OLEDB.GetValue(rTable, "Column_Name")

                        ' ACCESSOR is shown as "User". HiddenField also strips every ACCESSOR
                        ' field except "Name".
                        If .ProviderViewName = "ACCESSOR" Then
                            .DisplayName = "User"
                        End If
                    End With
                    ' All tables must be in the list before the field loop runs, because each
                    ' field's table is resolved with GetTable.
                    Me.Tables.Add(tTable)
                Next

                'Fields
                Dim tblFields As DataTable = Me.OLEDB.GetData("SELECT ACT_COLUMNS.* FROM ACT_TABLES INNER JOIN ACT_COLUMNS ON ACT_Tables.Provider_ViewName = ACT_Columns.Provider_ViewName WHERE ACT_TABLES.IsDisplayed = 'True'")
                Try

                    For Each rField As DataRow In tblFields.Rows
                        ' The columns query joins on the same Provider_ViewName and applies the
                        ' same IsDisplayed filter as the tables query, so each column's view name
                        ' should match a loaded table.
                        Dim tField As New Field(GetTable(Me.OLEDB.GetValue(rField, "Provider_ViewName")))
                        With tField
                            .DisplayName = Me.OLEDB.GetValue(rField, "DisplayName")
                            .ActDataType = Me.OLEDB.GetValue(rField, "ActDataType")
                            .PhysicalDataType = Me.OLEDB.GetValue(rField, "PhyDataType")
                            .FunctionColumn = Me.OLEDB.GetValue(rField, "FunctionColumn")
                            .PhysicalColumn = Me.OLEDB.GetValue(rField, "Physical_Column")
                            .ViewName = Me.OLEDB.GetValue(rField, "ViewName")

                            ' A "KeyID" field whose ViewName differs from its table's view, for
                            ' example ViewName "CONTACT" on table "ACTIVITY", is dropped here.
                            ' This is the same rule that Table.GetField applies.
                            If Me.HiddenField(tField) = False Then
                                'some fields should never make it to the field list
                                If tField.ActDataType = "KeyID" AndAlso tField.ViewName.ToUpper <> tField.Table.ProviderViewName.ToUpper Then
                                Else
                                    tField.Table.Fields.Add(tField)
                                End If
                            End If
                        End With
                    Next
                Finally
                    If tblFields IsNot Nothing Then tblFields.Dispose()
                End Try
            Else
                Throw New Exception("No data was recieved from ACT!")
            End If
        Finally
            If tblTables IsNot Nothing Then tblTables.Dispose()
        End Try

    Catch ex As Exception
        ' The exception is rethrown unchanged, so callers see the original exception and stack
        ' trace.
        Throw
    End Try
End Sub

#End Region

#Region "Methods"

''' <summary>
''' Returns True for fields to hide. It chooses by the table's provider view name, then compares
''' PhysicalColumn (table.column form) or DisplayName against fixed lists. The comparisons are exact
''' and case-sensitive; anything unmatched falls through to False.
''' </summary>
Private Function HiddenField(ByVal Field As Field) As Boolean
    Select Case Field.Table.ProviderViewName
        Case "ACCESSOR"
            If Field.DisplayName <> "Name" Then Return True

        Case "ACTIVITY"
            Select Case Field.PhysicalColumn
                Case "TBL_ACCESSOR_ACTIVITY.ISACKNOWLEDGED",
                     "TBL_ACCESSOR_ACTIVITY.ACTIVITYPRIORITYID",
                     "TBL_ACTIVITY.ACTIVITYTYPEID",
                     "TBL_ACTIVITY.EXTERNALID"
                    Return True
            End Select

            ' Both "Isinvitationsent" and "Is Invitation Sent" are listed because the match is
            ' exact.
            Select Case Field.DisplayName
                Case "Isacknowledged",
                     "Isinvitationsent",
                     "Is Invitation Sent",
                     "Isalarmed",
                     "Isbanner",
                     "Isevent",
                     "Istimeless"
                    Return True
            End Select

        Case "OPPORTUNITY"
            Select Case Field.PhysicalColumn
                Case "TBL_OPPORTUNITY.STATUSNUM"
                    Return True
            End Select

        Case "GROUP"
            Select Case Field.DisplayName
                Case "Hassubgroup"
                    Return True
            End Select

        Case "HISTORY"
            Select Case Field.DisplayName
                Case "HISTORYTYPEID"
                    Return True
            End Select

    End Select

    Return False
End Function

''' <summary>
''' Scans linearly, trimming both names and comparing them in upper case. It returns the first
''' match, or Nothing.
''' </summary>
Public Function GetTable(ByVal PViewName As String) As Table
    For Each t As Table In Tables
        If Trim(t.ProviderViewName).ToUpper = Trim(PViewName).ToUpper Then
            Return t
        End If
    Next
    Return Nothing
End Function

#End Region

End Class
