''' <summary>
''' Exposes only a shared, fixed display name for a panel that has no content.
''' </summary>
Public Class BlankPanel
    Public Shared ReadOnly Property PanelName As String
        Get
            Return "Blank Panel"
        End Get
    End Property
End Class
