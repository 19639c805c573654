''' <summary>
''' Holds one rendered HTML section: id, title, style text, markup and images.
''' </summary>
Public Class HTMLOutput

	Public Property Id As String
	Public Property Title As String
	Public Property Styles As String
	Public Property HTML As String
	Public Property Images As New List(Of Bitmap)

End Class
