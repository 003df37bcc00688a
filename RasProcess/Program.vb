Imports RasMapperLib.Scripting
Imports Utility.Progress

''' <summary>
''' The program start: hands the command line to Command.ParseExecute with console progress.
''' </summary>
Public Module Program

    Public Function Main(args As String()) As Integer
        Try
            Command.ParseExecute(args, ProgressReporter.ConsoleWrite(True))
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

End Module
