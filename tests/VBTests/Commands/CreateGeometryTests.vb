' Runs CreateGeometry to make a new geometry file and reads back its unit system and title. A
' second run with different arguments aimed at the same file must report that the file already
' exists and leave it byte for byte unchanged.
Imports System.Text
Imports RasMapperLib.Scripting
Imports Utility.Progress
Imports Xunit

Namespace Commands

    ''' <summary>
    ''' CreateGeometry run from the command line the way RasProcess hands it to Command.ParseExecute.
    ''' </summary>
    Public Class CreateGeometryTests

        <Fact>
        Public Sub WritesTitleAndUnitsAndRefusesToOverwrite()
            ' A fresh GUID-named folder keeps this test's file from colliding with any other run.
            Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), $"cg_{Guid.NewGuid():N}")
            IO.Directory.CreateDirectory(dir)
            Try
                Dim g = IO.Path.Combine(dir, "g.g01.hdf")
                Dim sb As New StringBuilder
                Command.ParseExecute({"CreateGeometry", "GeometryFilename=" & g, "Title=Demo", "UnitSystem=si"}, ProgressReporter.BuildString(sb))
                Using hr As New H5Assist.VB.H5Reader(g)
                    ' The argument "si" is stored as the label "SI Units".
                    Assert.Equal("SI Units", hr.ReadAttributeScalar(Of String)("/", "Units System"))
                    Assert.Equal("Demo", hr.ReadAttributeScalar(Of String)("Geometry", "Title"))
                End Using

                ' The bytes are captured so the refused second run can be shown to leave the file
                ' unchanged.
                Dim written = IO.File.ReadAllBytes(g)
                sb.Clear()
                ' The title and units differ from the first run, so any overwrite would change the
                ' bytes.
                Command.ParseExecute({"CreateGeometry", "GeometryFilename=" & g, "Title=Other", "UnitSystem=usc"}, ProgressReporter.BuildString(sb))
                Assert.Contains("already exists", sb.ToString())
                Assert.Equal(written, IO.File.ReadAllBytes(g))
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
