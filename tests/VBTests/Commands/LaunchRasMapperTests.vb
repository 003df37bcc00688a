Imports System.IO
Imports RasMapperLib.Scripting
Imports Xunit

Namespace Commands

    ''' <summary>
    ''' LaunchRasMapper run by RasProcess from a command file: the map program stand-in prints the files it gets.
    ''' </summary>
    Public Class LaunchRasMapperTests

        <Fact>
        Public Sub StartsTheMapProgramWithTheFiles()
            ' A GUID-named folder under the temp path keeps repeated or parallel runs from sharing
            ' files, and the "N" format leaves no dashes in the name.
            Dim dir = Path.Combine(Path.GetTempPath(), $"lr_{Guid.NewGuid():N}")
            Directory.CreateDirectory(dir)
            Try
                Dim cmd As New LaunchRasMapperCommand
                ' The first name contains a space, so the check at the end only passes if each
                ' file reaches the program as one whole argument.
                cmd.Files.AddRange({Path.Combine(dir, "a b.rasmap"), Path.Combine(dir, "p.p01.hdf")})
                Dim cmdFile = Path.Combine(dir, "cmd.xml")
                cmd.XMLSave().Save(cmdFile)

                Dim psi As New ProcessStartInfo(Path.Combine(AppContext.BaseDirectory, "RasProcess"), Command.MakeCommandFileArgs(cmdFile)) With {
                    .RedirectStandardOutput = True, .UseShellExecute = False}
                Dim output As String
                Using p = Process.Start(psi)
                    ' All output is read before WaitForExit so the child cannot stall on a full
                    ' standard-output pipe while the test waits for it to exit.
                    output = p.StandardOutput.ReadToEnd()
                    p.WaitForExit()
                    Assert.Equal(0, p.ExitCode)
                End Using
                ' The expected text is a header line followed by each file on its own line, in the
                ' order they were added.
                Assert.Contains("rasmapper stand-in started with:" & Environment.NewLine & Path.Combine(dir, "a b.rasmap") & Environment.NewLine & Path.Combine(dir, "p.p01.hdf"), output)
            Finally
                ' The recursive delete sits in Finally, so the folder is removed even when an
                ' assertion fails.
                Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
