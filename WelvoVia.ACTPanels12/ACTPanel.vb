''' <summary>The plug-in's panel type: a dashboard panel whose data comes from an ACT! data component.</summary>
Public Class ACTPanel
    Inherits BasePanel

    Public Shared ReadOnly Property PanelName() As String
        Get
            Return "ACT Panel"
        End Get
    End Property

    Public Shared ReadOnly Property DisplayGroup() As String
        Get
            Return "ACT!"
        End Get
    End Property

    ''' <summary>Offered only when the ACT! framework is the version this plug-in is built for.</summary>
    Public Shared Function LoadCondition() As Boolean
        Return Globals.IsVersionAllowed
    End Function

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ID As String)
        MyBase.New(ID)
    End Sub
End Class
