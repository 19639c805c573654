' Stands in for the maker's separate custom-tables product: its "replace field values" dialog and its record form
' (one custom-table record: its fields, editable where writable, with previous/next over the list it came from).
Imports Act.Framework.ComponentModel
Imports Act.Framework.CustomEntities

Namespace WelvoVia.Designer

    ''' <summary>Sets one field of the given records to a new value (field + new value, OK writes to the database).</summary>
    Public Class ReplaceField
        Inherits Form
        Private ReadOnly _designer As Designer
        Private ReadOnly cboField As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Left = 110, .Top = 12, .Width = 250}
        Private ReadOnly txtValue As New TextBox With {.Left = 110, .Top = 44, .Width = 250}

        Public Property CustomTable As CustomTable
        ''' <summary>The records (CustomSubEntity) to change.</summary>
        Public Property Entities As IEnumerable

        Public Sub New(designer As Designer)
            _designer = designer
            Text = "Replace Field Values"
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(375, 115)
            Dim ok As New Button With {.Text = "OK", .Left = 200, .Top = 80, .Width = 75}
            Dim cancel As New Button With {.Text = "Cancel", .Left = 285, .Top = 80, .Width = 75, .DialogResult = DialogResult.Cancel}
            AddHandler ok.Click, AddressOf OK_Click
            Controls.AddRange(New Control() {New Label With {.Text = "Field:", .Left = 10, .Top = 15, .Width = 95}, cboField,
                                             New Label With {.Text = "New value:", .Left = 10, .Top = 47, .Width = 95}, txtValue, ok, cancel})
            AcceptButton = ok
            CancelButton = cancel
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            If CustomTable IsNot Nothing Then
                Text = "Replace Field Values - " & CustomTable.DisplayName
                cboField.DisplayMember = "DisplayName"
                For Each fd In CustomTable.Manager.GetCustomEntityFieldDescriptors().Where(Function(f) Not f.IsReadOnly)
                    cboField.Items.Add(fd)
                Next
                If cboField.Items.Count > 0 Then cboField.SelectedIndex = 0
            End If
        End Sub

        ''' <summary>Writes the value into the field of every record; returns how many were changed.</summary>
        Public Function Replace(field As DBFieldDescriptor, value As Object) As Integer
            Dim n = 0
            For Each e As CustomSubEntity In Entities
                field.SetValue(e, value)
                e.Update()
                n += 1
            Next
            Return n
        End Function

        Private Sub OK_Click(sender As Object, e As EventArgs)
            If cboField.SelectedItem Is Nothing OrElse Entities Is Nothing Then
                DialogResult = DialogResult.Cancel
                Return
            End If
            Try
                Replace(CType(cboField.SelectedItem, DBFieldDescriptor), txtValue.Text)
                DialogResult = DialogResult.OK
            Catch ex As Exception
                MessageBox.Show(Me, "The value could not be written: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub
    End Class

    ''' <summary>The record form of a custom table: shows SubEntity's fields; Save writes changed values.</summary>
    Public Class SubEntityForm
        Inherits Form
        Private ReadOnly _table As CustomTable
        Private ReadOnly grid As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
                                                       .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        Private ReadOnly lblLinks As New Label With {.Dock = DockStyle.Top, .Height = 22}
        Private _entity As CustomSubEntity

        Public Sub New(table As CustomTable)
            _table = table
            Text = table.DisplayName
            ClientSize = New Size(460, 380)
            grid.Columns.Add("Field", "Field")
            grid.Columns.Add("Value", "Value")
            grid.Columns(0).ReadOnly = True
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .FlowDirection = FlowDirection.RightToLeft}
            Dim close As New Button With {.Text = "Close"}, save As New Button With {.Text = "Save"}
            Dim nextB As New Button With {.Text = "Next >"}, prevB As New Button With {.Text = "< Previous"}
            AddHandler close.Click, Sub() Me.Close()
            AddHandler save.Click, Sub() SaveRecord()
            AddHandler nextB.Click, Sub() Move(1)
            AddHandler prevB.Click, Sub() Move(-1)
            bar.Controls.AddRange(New Control() {close, save, nextB, prevB})
            Controls.Add(grid)
            Controls.Add(lblLinks)
            Controls.Add(bar)
        End Sub

        ''' <summary>The list the record belongs to (previous/next move through it).</summary>
        Public Property SubEntityList As IEnumerable

        Public Property SubEntity As CustomSubEntity
            Get
                Return _entity
            End Get
            Set(value As CustomSubEntity)
                _entity = value
                ShowRecord()
            End Set
        End Property

        Private Sub ShowRecord()
            grid.Rows.Clear()
            If _entity Is Nothing Then Return
            Text = _table.DisplayName & " - " & _entity.ToString()
            For Each fd In _table.Manager.GetCustomEntityFieldDescriptors()
                Dim i = grid.Rows.Add(fd.DisplayName, MergeToWord.ValueText(fd, _entity))
                grid.Rows(i).Tag = fd
                grid.Rows(i).Cells(1).ReadOnly = fd.IsReadOnly
            Next
            Dim names = _entity.GetContacts(Nothing).Cast(Of Act.Framework.Contacts.Contact).Select(Function(c) c.FullName).ToArray()
            lblLinks.Text = If(names.Length = 0, "", "Contacts: " & String.Join(", ", names))
        End Sub

        Private Sub Move(delta As Integer)
            If SubEntityList Is Nothing OrElse _entity Is Nothing Then Return
            Dim items = SubEntityList.Cast(Of CustomSubEntity).ToList()
            Dim i = items.FindIndex(Function(x) x.ID = _entity.ID) + delta
            If i >= 0 AndAlso i < items.Count Then SubEntity = items(i)
        End Sub

        ''' <summary>Writes the edited values of the record to the database.</summary>
        Public Sub SaveRecord()
            If _entity Is Nothing Then Return
            grid.EndEdit()
            Try
                For Each r As DataGridViewRow In grid.Rows
                    Dim fd = CType(r.Tag, DBFieldDescriptor)
                    Dim v = If(r.Cells(1).Value Is Nothing, "", r.Cells(1).Value.ToString())
                    If Not fd.IsReadOnly AndAlso v <> MergeToWord.ValueText(fd, _entity) Then fd.SetValue(_entity, v)
                Next
                _entity.Update()
                ShowRecord()
            Catch ex As Exception
                MessageBox.Show(Me, "The record could not be saved: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub
    End Class

End Namespace
