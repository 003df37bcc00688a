Imports System.IO

Public Class Application

    ''' <summary>
    ''' Path of the running program: the entry assembly (RasProcess.dll beside RasProcess), or
    ''' the process executable when there is no managed entry point.
    ''' </summary>
    Public Shared Function ExecutablePath() As String
        Dim entry = System.Reflection.Assembly.GetEntryAssembly()
        Return If(entry IsNot Nothing AndAlso Not String.IsNullOrEmpty(entry.Location), entry.Location, Environment.ProcessPath)
    End Function

End Class
