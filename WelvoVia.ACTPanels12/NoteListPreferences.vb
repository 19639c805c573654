''' <summary>Settings of the note list: the shared date range, record managers and group.</summary>
Public Class NoteListPreferences
End Class
