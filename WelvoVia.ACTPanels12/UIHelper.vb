Namespace Global.ACTPanels.Helpers
    ''' <summary>Opens a custom-table record in the custom-tables product's entry form.</summary>
    Public Class UIHelper
        Private ReadOnly _Designer As Object

        Public Sub New(ByVal Designer As Object)
            _Designer = Designer
        End Sub

        ''' <summary>Shows the record at Index of List in the first screen form of the table.</summary>
        Public Sub OpenRecord(ByVal CustomTable As Object, ByVal List As Object, ByVal Index As Integer)
            If _Designer Is Nothing OrElse CustomTable Is Nothing OrElse List Is Nothing OrElse List.Count <= Index Then Exit Sub
            Dim frm As Object = CustomTable.Screens(0).EntityForm
            frm.SubEntityList = List
            frm.SubEntity = List(Index)
            frm.Show()
        End Sub
    End Class
End Namespace
