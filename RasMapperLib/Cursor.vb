''' <summary>
''' Cursor is empty, and Cursors exposes Hand and WaitCursor as instance fields, not shared ones.
''' </summary>
Public Class Cursor
End Class
Public Class Cursors
    Public Hand As Cursor
    Public WaitCursor As Cursor
End Class
