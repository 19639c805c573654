''' <summary>
''' A dashboard component that runs a SQL string entered by the user through Globals.QueryEngine and
''' exposes each row of the result as an item of Components. The SQL comes from the
''' CustomOLEDBPreferences form or from Deserialize, which reads the XML that Serialize writes.
''' Clone copies a component by running these two methods one after the other. Components reads the
''' cached _Components only when a caller has set it; otherwise the query runs again on every read.
''' </summary>
Public Class CustomOLEDBInfo
    Inherits BaseACTComponent

    Public Property SQL As String

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Manual Query"
        End Get
    End Property
    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Allows a user to manually enter their own SQL query via the ACT! OLEDB 2.0 provider.  This is an advanced feature and should only be used under the supervision of an experienced professional." & vbNewLine & vbNewLine & _
            "Disclaimer:  All queries are executed via the ACT! OLEDB provider and it is the responsibility of the end user to ensure the compatiblity and functionality of the queries and the ACT! OLEDB provider.  No guarantees are made regarding the functionality or future compatiblity of the ACT! OLEDB provider.  WelvoVia Results does not provide support writing queries."
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayGroup() As String
        Get
            Return "Solution"
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.CustomOLEDBQuery
        End Get
    End Property

    Public Overrides ReadOnly Property UsesDateFields() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsAllowed() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides Function Print(ByRef e As System.Drawing.Printing.PrintPageEventArgs, ByRef pa As PrintProvider.PrintEventArgs) As Boolean
        Return False
    End Function

    Public Overrides ReadOnly Property PropertiesForm() As System.Windows.Forms.Form
        Get
            ' When the version is not allowed, the user sees a message and the caller gets
            ' Nothing, so callers must handle a missing form.
            If Globals.IsVersionAllowed Then
                Dim form As New CustomOLEDBPreferences
                form.SetComponent(Me)
                Return form
            Else
                MsgBox("This feature is not available in this version of ACT!", MsgBoxStyle.OkOnly, "Feature Not Available.")
                Return Nothing
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property fdRecordManager() As WelvoVia.IField
        Get
            If Fields Is Nothing Then
                Return Nothing
            End If
            ' The cast needs Fields to be an ArrayList of OLEDBField, and any other ICollection
            ' throws. Matching is by substring, so a name such as "CONTACT.RECORD_MANAGER"
            ' matches, and the first match wins. Because Fields here returns Nothing, this returns
            ' Nothing unless a subclass overrides Fields.
            For Each field As OLEDBField In CType(Fields, ArrayList)
                If field.Name.Contains("RECORD_MANAGER") Then
                    Return field
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property Fields() As System.Collections.ICollection
        Get
            Return Nothing
        End Get
    End Property

    Protected Function GetField(ByVal Table As String, ByVal DisplayName As String) As OLEDBField
        Return Nothing
    End Function

    Public Overrides Sub Serialize(ByRef xw As System.Xml.XmlWriter)
        xw.WriteStartElement("ACTComponent")
        ' Passing the enum where a string is expected writes its numeric value, while the inner
        ' element below is named with the member name from ToString.
        xw.WriteAttributeString("Type", ComponentType)
        xw.WriteStartElement(ComponentType.ToString)
        xw.WriteAttributeString("SQL", SQL)
        xw.WriteEndElement()
        xw.WriteEndElement()
    End Sub

    Public Overrides Sub Deserialize(ByVal reader As System.Xml.XmlReader)
        ' Serialize writes the component element as an empty element with only the SQL attribute,
        ' so the loop stops on that same start element right after copying the attribute.
        Do 'loop thru the reader until closing element of this object/component is found
            reader.Read()
            If reader.NodeType = Xml.XmlNodeType.Element Then
                Select Case reader.LocalName
                    ' The wrapper element is matched only so that it is skipped.
                    Case "ACTComponent"
                    Case ComponentType.ToString
                        ' Reading a missing attribute this way gives Nothing.
                        Me.SQL = reader("SQL")
                End Select
            End If
        Loop Until reader.LocalName = ComponentType.ToString
    End Sub

    Public Overrides Property Components() As System.Collections.ICollection
        Get
            ' A collection given through the setter takes the place of the query completely.
            If _Components IsNot Nothing Then
                Return _Components
            Else
                onRetrieveDataBegin(Me, New EventArgs)
                Dim dt As DataTable = Nothing
                ' Errors are reported through ErrorController instead of being thrown, which
                ' leaves dt as Nothing. A parse failure gets its own message, and every other
                ' exception gets the general one.
                Try
                    dt = Globals.QueryEngine.ExecuteSQL(SQL)
                Catch ex As Act.WelvoVia.QueryFramework.FailedToParseSQLException
                    ErrorController.HandleError(ex, "This dashboard cannot be shown because it contains fields that do not exist.  It may have been created using another database.", False)
                Catch ex As Exception
                    ErrorController.HandleError(ex, "There was an error executing the SQL statement.", False)
                End Try
                ' The complete event is raised in both branches, so each begin event gets a
                ' matching complete. The rows are not stored in _Components, so the next read runs
                ' the query again.
                If dt IsNot Nothing Then
                    Dim l As New ArrayList
                    For Each drow As DataRow In dt.Rows
                        l.Add(drow)
                    Next
                    onRetrieveDataComplete(Me, New EventArgs)
                    Return l
                Else
                    onRetrieveDataComplete(Me, New EventArgs)
                    Return Nothing
                End If
            End If
        End Get
        Set(ByVal value As System.Collections.ICollection)
            _Components = value
        End Set
    End Property

    Protected Function GetSelectedRecordIDs(ByVal DataRows As ICollection) As List(Of Guid)
        Dim l As New List(Of Guid)
        For Each drow As DataRow In GetSelectedComponents(DataRows)
            ' The first column of each selected row is taken as the record Guid.
            l.Add(drow(0))
        Next
        Return l
    End Function

    Protected Overridable Function GetSelectedComponents(ByVal SelectedObjects As ICollection) As ArrayList
        Dim als As New ArrayList
        ' Every selected object must be a ListViewItem, and its Tag holds the DataRow. Items whose
        ' Tag is Nothing are skipped.
        For Each lvi As ListViewItem In SelectedObjects
            If lvi.Tag IsNot Nothing Then
                als.Add(lvi.Tag)
            End If
        Next
        Return als
    End Function

    Public Overridable Function GetComponent(ByVal ID As System.Guid) As Object
        Return Nothing
    End Function

    Public Overrides Function Clone() As IDataComponent

        'create a new component of the same type
        Dim xws As New Xml.XmlWriterSettings
        xws.NewLineChars = vbNewLine
        xws.Indent = True
        xws.IndentChars = vbTab
        Dim sb As New System.Text.StringBuilder()
        Dim xw As Xml.XmlWriter = Xml.XmlWriter.Create(sb, xws)
        Me.Serialize(xw)
        xw.Flush()

        ' Using the runtime type means a subclass is cloned as that subclass. The type must have a
        ' public parameterless constructor.
        Dim newcomp As IDataComponent = Activator.CreateInstance(Me.GetType)

        Dim settings As New Xml.XmlReaderSettings
        ' The reader starts at the beginning of the written text, so Deserialize first reaches the
        ' ACTComponent wrapper and then the component element.
        Dim reader As Xml.XmlReader = Xml.XmlReader.Create(New System.IO.StringReader(sb.ToString), settings)
        newcomp.Deserialize(reader)

        Return newcomp

    End Function
End Class
