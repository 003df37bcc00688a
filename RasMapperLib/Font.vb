''' <summary>
''' Has no members.
''' </summary>
Public Class Font
End Class
