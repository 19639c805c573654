' Holds an empty partial ACTKPIControl and ACTUltraKPI, a KPI display style that offers itself
' only when the version check passes and the panel's component is an "ACT Panel" with at least one
' KPI.
Partial Class ACTKPIControl

End Class

Public Class ACTUltraKPI
    Inherits UltraKPIControl

    Public Overrides ReadOnly Property StyleType() As String
        Get
            Return "KPI"
        End Get
    End Property

    Public Overrides ReadOnly Property StyleName() As String
        Get
            Return "ACTKPI"
        End Get
    End Property

    Public Overrides Function IsDisplayStyleAllowed(ByVal Panel As BasePanel) As Boolean
        If Not Globals.IsVersionAllowed Then
            Return False
        End If

        ' Both the Nothing checks and the KPI count must pass; an empty KPI list rejects the
        ' style.
        If Not Panel.Component Is Nothing AndAlso Panel.Component.PanelType = "ACT Panel" Then
            If Not Panel.Component.KPIs Is Nothing AndAlso Panel.Component.KPIs.Count > 0 Then
                Return True
            End If
        End If

        Return False
    End Function

    Public ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            ' The cast fails at run time if Component does not implement IACTDataComponent.
            Return CType(Component, IACTDataComponent).ComponentType
        End Get
    End Property
End Class
