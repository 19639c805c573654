Namespace Global.Act.WelvoVia.AdvancedQuery

    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class AdvancedQuery
        Inherits System.Windows.Forms.Form

        'Form overrides dispose to clean up the component list.
        <System.Diagnostics.DebuggerNonUserCode()> _
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.lblQuery = New System.Windows.Forms.Label()
            Me.cboBaseQuery = New System.Windows.Forms.ComboBox()
            Me.lblDescription = New System.Windows.Forms.Label()
            Me.pnlRows = New System.Windows.Forms.FlowLayoutPanel()
            Me.lblText = New System.Windows.Forms.Label()
            Me.btnAdd = New System.Windows.Forms.Button()
            Me.btnOK = New System.Windows.Forms.Button()
            Me.btnCancel = New System.Windows.Forms.Button()
            Me.lblHeadL = New System.Windows.Forms.Label()
            Me.lblHeadNot = New System.Windows.Forms.Label()
            Me.lblHeadTable = New System.Windows.Forms.Label()
            Me.lblHeadField = New System.Windows.Forms.Label()
            Me.lblHeadOperator = New System.Windows.Forms.Label()
            Me.lblHeadValue = New System.Windows.Forms.Label()
            Me.lblHeadR = New System.Windows.Forms.Label()
            Me.lblHeadNext = New System.Windows.Forms.Label()
            Me.SuspendLayout()
            '
            'lblQuery
            '
            Me.lblQuery.AutoSize = True
            Me.lblQuery.Location = New System.Drawing.Point(8, 11)
            Me.lblQuery.Name = "lblQuery"
            Me.lblQuery.TabIndex = 0
            Me.lblQuery.Text = "Query:"
            '
            'cboBaseQuery
            '
            Me.cboBaseQuery.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.cboBaseQuery.DisplayMember = "Name"
            Me.cboBaseQuery.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cboBaseQuery.Location = New System.Drawing.Point(80, 8)
            Me.cboBaseQuery.Name = "cboBaseQuery"
            Me.cboBaseQuery.Size = New System.Drawing.Size(770, 21)
            Me.cboBaseQuery.TabIndex = 1
            '
            'lblDescription
            '
            Me.lblDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.lblDescription.Location = New System.Drawing.Point(8, 36)
            Me.lblDescription.Name = "lblDescription"
            Me.lblDescription.Size = New System.Drawing.Size(842, 48)
            Me.lblDescription.TabIndex = 2
            '
            'pnlRows
            '
            Me.pnlRows.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.pnlRows.AutoScroll = True
            Me.pnlRows.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            Me.pnlRows.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
            Me.pnlRows.Location = New System.Drawing.Point(8, 106)
            Me.pnlRows.Name = "pnlRows"
            Me.pnlRows.Size = New System.Drawing.Size(844, 242)
            Me.pnlRows.TabIndex = 3
            Me.pnlRows.WrapContents = False
            '
            'lblText
            '
            Me.lblText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.lblText.Location = New System.Drawing.Point(8, 354)
            Me.lblText.Name = "lblText"
            Me.lblText.Size = New System.Drawing.Size(842, 44)
            Me.lblText.TabIndex = 4
            '
            'btnAdd
            '
            Me.btnAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
            Me.btnAdd.Location = New System.Drawing.Point(8, 404)
            Me.btnAdd.Name = "btnAdd"
            Me.btnAdd.Size = New System.Drawing.Size(90, 23)
            Me.btnAdd.TabIndex = 5
            Me.btnAdd.Text = "Add Row"
            '
            'btnOK
            '
            Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.btnOK.Location = New System.Drawing.Point(688, 404)
            Me.btnOK.Name = "btnOK"
            Me.btnOK.Size = New System.Drawing.Size(75, 23)
            Me.btnOK.TabIndex = 6
            Me.btnOK.Text = "OK"
            '
            'btnCancel
            '
            Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.btnCancel.Location = New System.Drawing.Point(772, 404)
            Me.btnCancel.Name = "btnCancel"
            Me.btnCancel.Size = New System.Drawing.Size(75, 23)
            Me.btnCancel.TabIndex = 7
            Me.btnCancel.Text = "Cancel"
            '
            'lblHeadL
            '
            Me.lblHeadL.AutoSize = True
            Me.lblHeadL.Location = New System.Drawing.Point(10, 88)
            Me.lblHeadL.Name = "lblHeadL"
            Me.lblHeadL.TabIndex = 8
            Me.lblHeadL.Text = "("
            '
            'lblHeadNot
            '
            Me.lblHeadNot.AutoSize = True
            Me.lblHeadNot.Location = New System.Drawing.Point(64, 88)
            Me.lblHeadNot.Name = "lblHeadNot"
            Me.lblHeadNot.TabIndex = 9
            Me.lblHeadNot.Text = "Not"
            '
            'lblHeadTable
            '
            Me.lblHeadTable.AutoSize = True
            Me.lblHeadTable.Location = New System.Drawing.Point(108, 88)
            Me.lblHeadTable.Name = "lblHeadTable"
            Me.lblHeadTable.TabIndex = 10
            Me.lblHeadTable.Text = "Table"
            '
            'lblHeadField
            '
            Me.lblHeadField.AutoSize = True
            Me.lblHeadField.Location = New System.Drawing.Point(242, 88)
            Me.lblHeadField.Name = "lblHeadField"
            Me.lblHeadField.TabIndex = 11
            Me.lblHeadField.Text = "Field"
            '
            'lblHeadOperator
            '
            Me.lblHeadOperator.AutoSize = True
            Me.lblHeadOperator.Location = New System.Drawing.Point(406, 88)
            Me.lblHeadOperator.Name = "lblHeadOperator"
            Me.lblHeadOperator.TabIndex = 12
            Me.lblHeadOperator.Text = "Operator"
            '
            'lblHeadValue
            '
            Me.lblHeadValue.AutoSize = True
            Me.lblHeadValue.Location = New System.Drawing.Point(560, 88)
            Me.lblHeadValue.Name = "lblHeadValue"
            Me.lblHeadValue.TabIndex = 13
            Me.lblHeadValue.Text = "Value"
            '
            'lblHeadR
            '
            Me.lblHeadR.AutoSize = True
            Me.lblHeadR.Location = New System.Drawing.Point(684, 88)
            Me.lblHeadR.Name = "lblHeadR"
            Me.lblHeadR.TabIndex = 14
            Me.lblHeadR.Text = ")"
            '
            'lblHeadNext
            '
            Me.lblHeadNext.AutoSize = True
            Me.lblHeadNext.Location = New System.Drawing.Point(738, 88)
            Me.lblHeadNext.Name = "lblHeadNext"
            Me.lblHeadNext.TabIndex = 15
            Me.lblHeadNext.Text = "And/Or"
            '
            'AdvancedQuery
            '
            Me.AcceptButton = Me.btnOK
            Me.CancelButton = Me.btnCancel
            Me.ClientSize = New System.Drawing.Size(860, 436)
            Me.Controls.Add(Me.lblQuery)
            Me.Controls.Add(Me.cboBaseQuery)
            Me.Controls.Add(Me.lblDescription)
            Me.Controls.Add(Me.pnlRows)
            Me.Controls.Add(Me.lblText)
            Me.Controls.Add(Me.btnAdd)
            Me.Controls.Add(Me.btnOK)
            Me.Controls.Add(Me.btnCancel)
            Me.Controls.Add(Me.lblHeadL)
            Me.Controls.Add(Me.lblHeadNot)
            Me.Controls.Add(Me.lblHeadTable)
            Me.Controls.Add(Me.lblHeadField)
            Me.Controls.Add(Me.lblHeadOperator)
            Me.Controls.Add(Me.lblHeadValue)
            Me.Controls.Add(Me.lblHeadR)
            Me.Controls.Add(Me.lblHeadNext)
            Me.Name = "AdvancedQuery"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            Me.Text = "Advanced Query"
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub
        Friend WithEvents lblQuery As System.Windows.Forms.Label
        Friend WithEvents cboBaseQuery As System.Windows.Forms.ComboBox
        Friend WithEvents lblDescription As System.Windows.Forms.Label
        Friend WithEvents pnlRows As System.Windows.Forms.FlowLayoutPanel
        Friend WithEvents lblText As System.Windows.Forms.Label
        Friend WithEvents btnAdd As System.Windows.Forms.Button
        Friend WithEvents btnOK As System.Windows.Forms.Button
        Friend WithEvents btnCancel As System.Windows.Forms.Button
        Friend WithEvents lblHeadL As System.Windows.Forms.Label
        Friend WithEvents lblHeadNot As System.Windows.Forms.Label
        Friend WithEvents lblHeadTable As System.Windows.Forms.Label
        Friend WithEvents lblHeadField As System.Windows.Forms.Label
        Friend WithEvents lblHeadOperator As System.Windows.Forms.Label
        Friend WithEvents lblHeadValue As System.Windows.Forms.Label
        Friend WithEvents lblHeadR As System.Windows.Forms.Label
        Friend WithEvents lblHeadNext As System.Windows.Forms.Label
    End Class

End Namespace
