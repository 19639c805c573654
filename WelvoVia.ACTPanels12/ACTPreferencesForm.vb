''' <summary>
''' Base of the components' small settings forms: labelled editors above OK/Cancel.
''' OK writes the editors back into the component (Apply) and closes with DialogResult.OK.
''' </summary>
Public Class ACTPreferencesForm

    ''' <summary>Writes the editors' values into the component.</summary>
    Protected Overridable Sub Apply()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Try
            Apply()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End Try
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
