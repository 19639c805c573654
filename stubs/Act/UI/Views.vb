' Stand-in for ACT!'s view machinery (view agent, view packets, view manager, navigation manager) and a plain
' record view that lists records or shows one record's fields through the framework's field descriptors.
Imports Act.UI.Core

Namespace Act.UI

    ''' <summary>Links views to the main window.</summary>
    Public Class ViewAgent
        Private ReadOnly _app As ActApplication
        Friend Sub New(application As ActApplication)
            _app = application
        End Sub
        Public ReadOnly Property Application As ActApplication
            Get
                Return _app
            End Get
        End Property
    End Class

    ''' <summary>A view the main window can load: its control, name and command bars (made with the view agent).</summary>
    Public Class ViewPacket
        Private ReadOnly _view As Object
        Private ReadOnly _name, _displayName As String
        Private ReadOnly _bars As CommandBarCollection

        Friend Sub New(view As Object, name As String, agent As ViewAgent, commandBars As Object, displayName As String)
            _view = view
            _name = name
            _displayName = displayName
            _bars = If(TryCast(commandBars, CommandBarCollection), New CommandBarCollection)
        End Sub

        Public ReadOnly Property View As Object
            Get
                Return _view
            End Get
        End Property
        Public ReadOnly Property DisplayName As String
            Get
                Return If(String.IsNullOrEmpty(_displayName), _name, _displayName)
            End Get
        End Property
        Public Function GetCommandBarCollection() As CommandBarCollection
            Return _bars
        End Function
    End Class

    ''' <summary>The views known to the main window, by name.</summary>
    Public Class ViewManager
        Friend views As New Hashtable
    End Class

    ''' <summary>Keeps the history of loaded views (for View > Back) once initialized after logon.</summary>
    Friend Class UINavigationManager
        Private initialized As Boolean
        Private ReadOnly history As New List(Of ViewPacket)

        Friend Sub Initialize()
            initialized = True
        End Sub

        Friend Sub Navigated(packet As ViewPacket)
            If initialized AndAlso (history.Count = 0 OrElse history(history.Count - 1) IsNot packet) Then history.Add(packet)
        End Sub

        Friend Function Back() As ViewPacket
            If history.Count < 2 Then Return Nothing
            history.RemoveAt(history.Count - 1)
            Dim p = history(history.Count - 1)
            history.RemoveAt(history.Count - 1)
            Return p
        End Function
    End Class

    ''' <summary>Reads records for display: field descriptors from the framework's manager for the record's kind
    ''' (public properties when there is none), a caption, and the kind's name.</summary>
    Friend Module RecordText
        Friend Function RecordKind(record As Object) As String
            Return If(record Is Nothing, "", record.GetType().Name)
        End Function

        Friend Function Fields(app As ActApplication, record As Object) As List(Of PropertyDescriptor)
            Dim result As New List(Of PropertyDescriptor)
            Dim fw As Object = app.ActFramework
            Dim descriptors As Object = Nothing
            Try
                Select Case RecordKind(record)
                    Case "Contact" : descriptors = fw.Contacts.GetContactFieldDescriptors()
                    Case "Company" : descriptors = fw.Companies.GetFieldDescriptors()
                    Case "Group" : descriptors = fw.Groups.GetFieldDescriptors()
                    Case "Opportunity" : descriptors = fw.Opportunities.GetFieldDescriptors()
                    Case "Activity" : descriptors = fw.Activities.GetFieldDescriptors()
                    Case "History" : descriptors = fw.Histories.GetFieldDescriptors()
                    Case "Note" : descriptors = fw.Notes.GetFieldDescriptors()
                End Select
            Catch
            End Try
            If descriptors IsNot Nothing Then
                For Each d In CType(descriptors, IEnumerable)
                    Dim pd = TryCast(d, PropertyDescriptor)
                    If pd IsNot Nothing AndAlso Not String.IsNullOrEmpty(pd.DisplayName) Then result.Add(pd)
                Next
            ElseIf record IsNot Nothing Then
                For Each pd As PropertyDescriptor In TypeDescriptor.GetProperties(record)
                    result.Add(pd)
                Next
            End If
            Return result
        End Function

        Friend Function Value(pd As PropertyDescriptor, record As Object) As String
            Try
                Dim v = pd.GetValue(record)
                If v Is Nothing Then Return ""
                If TypeOf v Is IEnumerable AndAlso Not TypeOf v Is String Then
                    Return String.Join("; ", CType(v, IEnumerable).Cast(Of Object)().Select(Function(o) Caption(o)))
                End If
                Return v.ToString()
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>The record's name: the first of FullName, Name, DisplayName, Regarding it has, else its text.</summary>
        Friend Function Caption(record As Object) As String
            If record Is Nothing Then Return ""
            For Each p In {"FullName", "Name", "DisplayName", "Regarding"}
                Dim pd = TypeDescriptor.GetProperties(record).Find(p, True)
                If pd IsNot Nothing Then
                    Dim v = pd.GetValue(record)
                    If v IsNot Nothing AndAlso v.ToString() <> "" Then Return v.ToString()
                End If
            Next
            Return record.ToString()
        End Function
    End Module

    ''' <summary>A list of records (one row each, double-click opens it) or one record's fields and values.</summary>
    Friend Class RecordView
        Inherits ListView
        Private ReadOnly _app As ActApplication

        Friend Sub New(app As ActApplication)
            _app = app
            View = System.Windows.Forms.View.Details
            FullRowSelect = True
            GridLines = True
        End Sub

        Friend Sub Fill(records As IEnumerable, detail As Boolean)
            BeginUpdate()
            Items.Clear()
            Columns.Clear()
            Dim list = If(records Is Nothing, New List(Of Object), records.Cast(Of Object)().Where(Function(r) r IsNot Nothing).ToList())
            If list.Count = 0 Then
                Columns.Add("", 400)
                Items.Add("(no record in the current lookup)")
            ElseIf detail Then
                Columns.Add("Field", 220)
                Columns.Add(RecordText.Caption(list(0)), 500)
                For Each pd In RecordText.Fields(_app, list(0))
                    Items.Add(New ListViewItem({pd.DisplayName, RecordText.Value(pd, list(0))}))
                Next
            Else
                Dim fields = RecordText.Fields(_app, list(0)).Take(10).ToList()
                For Each pd In fields
                    Columns.Add(pd.DisplayName, 130)
                Next
                For Each r In list
                    Items.Add(New ListViewItem(fields.Select(Function(pd) RecordText.Value(pd, r)).ToArray()) With {.Tag = r})
                Next
            End If
            EndUpdate()
        End Sub

        Protected Overrides Sub OnDoubleClick(e As EventArgs)
            MyBase.OnDoubleClick(e)
            If SelectedItems.Count = 1 AndAlso SelectedItems(0).Tag IsNot Nothing Then _app.ShowRecord(SelectedItems(0).Tag)
        End Sub
    End Class

End Namespace
