Imports System.Text
Imports RasMapperLib.Scripting
Imports Utility.Progress
Imports Xunit

Namespace Scripting

    ''' <summary>
    ''' The command line the start program hands to Command.ParseExecute.
    ''' </summary>
    Public Class CommandTests

        ''' <summary>
        ''' An unknown first element is reported through the progress reporter as "Could not find
        ''' command" instead of throwing, and the by-name lookup returns Nothing for the same name,
        ''' so nothing can be run.
        ''' </summary>
        <Fact>
        Public Sub UnknownCommandIsReportedNotRun()
            Dim sb As New StringBuilder
            Command.ParseExecute({"NoSuchCommand", "-Units=SI"}, ProgressReporter.BuildString(sb))
            Assert.Contains("Could not find command ""NoSuchCommand""", sb.ToString())
            Assert.Null(Command.TryConstructFromCommandName("NoSuchCommand"))
        End Sub

        <Fact>
        Public Sub UnknownCommandWithoutAReporterDoesNotThrow()
            ' Called with no progress reporter, an empty option dictionary and an empty argument
            ' list; the test passes only if no exception escapes.
            Command.ExecuteWith("NoSuchCommand", New Dictionary(Of String, String), New List(Of String))
        End Sub

        <Fact>
        Public Sub DiffH5ComparesTheTwoFilesNamedOnTheCommandLine()
            ' The "N" format gives 32 hex digits with no hyphens, so each run gets its own
            ' directory.
            Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), $"cmd_{Guid.NewGuid():N}")
            IO.Directory.CreateDirectory(dir)
            Try
                Dim a = IO.Path.Combine(dir, "base.h5"), b = IO.Path.Combine(dir, "new.h5")
                Using hw As New H5Assist.VB.H5Writer(a)
                    ' The two files differ only in the third Depth value (3 against 4), so the
                    ' comparison must report a difference.
                    hw.WriteArray("/Results/Depth", New Double() {1, 2, 3})
                End Using
                Using hw As New H5Assist.VB.H5Writer(b)
                    hw.WriteArray("/Results/Depth", New Double() {1, 2, 4})
                End Using
                Dim sb As New StringBuilder
                ' Each path is wrapped in quotes before the line is joined with spaces, so a temp
                ' path that contains spaces still parses as one argument.
                Command.ParseExecute(String.Join(" ", "DiffH5", $"""{a}""", $"""{b}"""), ProgressReporter.BuildString(sb))
                Assert.Contains("differences found", sb.ToString())
                ' Checking both phrases keeps the "No differences" message from passing by also
                ' containing the words "differences found".
                Assert.DoesNotContain("No differences", sb.ToString())

                sb.Clear()
                ' The lowercase name shows that command names match regardless of case; the second
                ' file is never created, so validation rejects the command before any comparison.
                Command.ParseExecute({"diffh5", a, IO.Path.Combine(dir, "missing.h5")}, ProgressReporter.BuildString(sb))
                Assert.Contains("does not exist", sb.ToString())
                Assert.Contains("Validation failed", sb.ToString())
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub DebugFlagBeforeTheCommandNameIsNeitherTheNameNorAFile()
            Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), $"cmd_{Guid.NewGuid():N}")
            IO.Directory.CreateDirectory(dir)
            Try
                Dim a = IO.Path.Combine(dir, "base.h5"), b = IO.Path.Combine(dir, "new.h5")
                For Each f In {a, b}
                    Using hw As New H5Assist.VB.H5Writer(f)
                        hw.WriteArray("/Results/Depth", New Double() {1, 2, If(f = a, 3, 4)})
                    End Using
                Next
                Dim sb As New StringBuilder
                ' "-debug" comes before the name, so it must be taken as a flag that turns on
                ' DebugMode, not as the command name or the first file.
                Command.ParseExecute({"-debug", "DiffH5", a, b}, ProgressReporter.BuildString(sb))
                Assert.DoesNotContain("Could not find command", sb.ToString())
                Assert.Contains("differences found", sb.ToString())
                Assert.True(RasMapperLib.SharedData.DebugMode)
            Finally
                ' DebugMode is shared state, so it is reset here; otherwise every later test would
                ' run in debug mode.
                RasMapperLib.SharedData.DebugMode = False
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
