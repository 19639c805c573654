''' <summary>Settings of the manual query: its SQL.</summary>
Public Class CustomOLEDBPreferences

    Private Component As CustomOLEDBInfo

    Public Sub SetComponent(ByVal Component As CustomOLEDBInfo)
        Me.Component = Component
        Me.Text = Component.Name & " Preferences"
        txtSQL.Text = Component.SQL
    End Sub

    Protected Overrides Sub Apply()
        Component.SQL = txtSQL.Text
        ' Components is cleared along with the SQL change, so results from the previous SQL are
        ' not kept on the component.
        Component.Components = Nothing
    End Sub
End Class
