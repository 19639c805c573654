''' <summary>Settings of the Membership Renewals query: join month and the payment dates.</summary>
Public Class JalbeDorAdvancedQueryPreferences

    Private Component As JalbeDorAdvancedQueryInfo

    Public Sub SetComponent(ByVal Component As JalbeDorAdvancedQueryInfo)
        Me.Component = Component
        Me.Text = Component.Name & " Preferences"
        ' The stored month is clamped to the range 0 to 12 before it is shown, so 15 shows as 12
        ' and -1 shows as 0.
        numMonth.Value = Math.Min(12, Math.Max(0, CInt(Component.JoinDateMonth)))
        dtpStart.Value = Component.StartDate
        dtpEnd.Value = Component.EndDate
    End Sub

    Protected Overrides Sub Apply()
        Component.JoinDateMonth = CInt(numMonth.Value)
        ' Only the date part of each picker is kept; the time of day is dropped.
        Component.StartDate = dtpStart.Value.Date
        Component.EndDate = dtpEnd.Value.Date
    End Sub
End Class
