Namespace Global.Act.WelvoVia.AdvancedQuery

    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class CriteriaRow
        Inherits System.Windows.Forms.UserControl

        'UserControl overrides dispose to clean up the component list.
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
            Me.cboL = New System.Windows.Forms.ComboBox()
            Me.chkNot = New System.Windows.Forms.CheckBox()
            Me.cboTable = New System.Windows.Forms.ComboBox()
            Me.cboField = New System.Windows.Forms.ComboBox()
            Me.cboOperator = New System.Windows.Forms.ComboBox()
            Me.txtValue = New System.Windows.Forms.TextBox()
            Me.cboR = New System.Windows.Forms.ComboBox()
            Me.cboNext = New System.Windows.Forms.ComboBox()
            Me.btnRemove = New System.Windows.Forms.Button()
            Me.SuspendLayout()
            '
            'cboL
            '
            Me.cboL.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cboL.Items.AddRange(New Object() {"", "(", "((", "((("})
            Me.cboL.Location = New System.Drawing.Point(2, 2)
            Me.cboL.Name = "cboL"
            Me.cboL.Size = New System.Drawing.Size(50, 21)
            Me.cboL.TabIndex = 0
            '
            'chkNot
            '
            Me.chkNot.Location = New System.Drawing.Point(56, 2)
            Me.chkNot.Name = "chkNot"
            Me.chkNot.Size = New System.Drawing.Size(40, 24)
            Me.chkNot.TabIndex = 1
            '
            'cboTable
            '
            Me.cboTable.DisplayMember = "TableAlias"
            Me.cboTable.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cboTable.Location = New System.Drawing.Point(100, 2)
            Me.cboTable.Name = "cboTable"
            Me.cboTable.Size = New System.Drawing.Size(130, 21)
            Me.cboTable.TabIndex = 2
            '
            'cboField
            '
            Me.cboField.DisplayMember = "DisplayName"
            Me.cboField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cboField.Location = New System.Drawing.Point(234, 2)
            Me.cboField.Name = "cboField"
            Me.cboField.Size = New System.Drawing.Size(160, 21)
            Me.cboField.TabIndex = 3
            '
            'cboOperator
            '
            Me.cboOperator.DisplayMember = "Name"
            Me.cboOperator.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cboOperator.Location = New System.Drawing.Point(398, 2)
            Me.cboOperator.Name = "cboOperator"
            Me.cboOperator.Size = New System.Drawing.Size(150, 21)
            Me.cboOperator.TabIndex = 4
            '
            'txtValue
            '
            Me.txtValue.Location = New System.Drawing.Point(552, 2)
            Me.txtValue.Name = "txtValue"
            Me.txtValue.Size = New System.Drawing.Size(120, 20)
            Me.txtValue.TabIndex = 5
            '
            'cboR
            '
            Me.cboR.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cboR.Items.AddRange(New Object() {"", ")", "))", ")))"})
            Me.cboR.Location = New System.Drawing.Point(676, 2)
            Me.cboR.Name = "cboR"
            Me.cboR.Size = New System.Drawing.Size(50, 21)
            Me.cboR.TabIndex = 6
            '
            'cboNext
            '
            Me.cboNext.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cboNext.Items.AddRange(New Object() {"AND", "OR"})
            Me.cboNext.Location = New System.Drawing.Point(730, 2)
            Me.cboNext.Name = "cboNext"
            Me.cboNext.Size = New System.Drawing.Size(60, 21)
            Me.cboNext.TabIndex = 7
            '
            'btnRemove
            '
            Me.btnRemove.Location = New System.Drawing.Point(794, 2)
            Me.btnRemove.Name = "btnRemove"
            Me.btnRemove.Size = New System.Drawing.Size(24, 23)
            Me.btnRemove.TabIndex = 8
            Me.btnRemove.Text = "X"
            '
            'CriteriaRow
            '
            Me.Controls.Add(Me.cboL)
            Me.Controls.Add(Me.chkNot)
            Me.Controls.Add(Me.cboTable)
            Me.Controls.Add(Me.cboField)
            Me.Controls.Add(Me.cboOperator)
            Me.Controls.Add(Me.txtValue)
            Me.Controls.Add(Me.cboR)
            Me.Controls.Add(Me.cboNext)
            Me.Controls.Add(Me.btnRemove)
            Me.Name = "CriteriaRow"
            Me.Size = New System.Drawing.Size(824, 27)
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub
        Friend WithEvents cboL As System.Windows.Forms.ComboBox
        Friend WithEvents chkNot As System.Windows.Forms.CheckBox
        Friend WithEvents cboTable As System.Windows.Forms.ComboBox
        Friend WithEvents cboField As System.Windows.Forms.ComboBox
        Friend WithEvents cboOperator As System.Windows.Forms.ComboBox
        Friend WithEvents txtValue As System.Windows.Forms.TextBox
        Friend WithEvents cboR As System.Windows.Forms.ComboBox
        Friend WithEvents cboNext As System.Windows.Forms.ComboBox
        Friend WithEvents btnRemove As System.Windows.Forms.Button
    End Class

End Namespace
