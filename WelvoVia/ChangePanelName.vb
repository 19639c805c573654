''' <summary>
''' Dialog for editing a panel title: PanelTitle reads and writes the text box, which takes focus on
''' load, and pressing Enter sets DialogResult to OK and closes, so callers read PanelTitle
''' afterwards.
''' </summary>
Public Class ChangePanelName

  Public Property PanelTitle() As String
    Get
      Return Me.txtName.Text
    End Get
    Set(ByVal Value As String)
      txtName.Text = Value
    End Set
  End Property

  Private Sub ChangePanelName_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    txtName.Focus()
  End Sub

  Private Sub txtName_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtName.KeyDown
    If e.KeyCode = Keys.Enter Then
      'Simulate an OK press
      Me.DialogResult = System.Windows.Forms.DialogResult.OK
      Me.Close()
    End If
  End Sub
End Class
