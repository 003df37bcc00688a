Imports System.IO

Public Class Application

    Public Shared Function ExecutablePath() As String
        ' This is the folder of the process's entry assembly, not this library's. GetEntryAssembly
        ' is Nothing without a managed entry point, and then this line throws.
        Return Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().Location)
    End Function

End Class
