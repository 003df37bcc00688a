' GetCommandLine returns an empty string for any process passed to it.
Imports System.Diagnostics

Public Class ProcessShim
    Public Shared Function GetCommandLine(p As Process) As String
        Return ""
    End Function

End Class
