Imports System.Text
Imports RasMapperLib.Scripting
Imports Utility.Progress
Imports Xunit

Namespace Commands

    ''' <summary>
    ''' SetGeometryAssociation on a geometry that CreateGeometry has just made, run as RasProcess runs it.
    ''' </summary>
    Public Class SetGeometryAssociationTests

        <Fact>
        Public Sub WritesTheTerrainAssociationAndRefusesAMissingFile()
            Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), $"sga_{Guid.NewGuid():N}")
            IO.Directory.CreateDirectory(dir)
            Try
                Dim g = IO.Path.Combine(dir, "g.g01.hdf"), t = IO.Path.Combine(dir, "Terrain50.hdf")
                ' The terrain file only has to exist here, so it is left empty.
                IO.File.WriteAllText(t, "")
                Dim sb As New StringBuilder
                Command.ParseExecute({"CreateGeometry", "GeometryFilename=" & g, "Title=Demo"}, ProgressReporter.BuildString(sb))
                Command.ParseExecute({"SetGeometryAssociation", "GeometryFilename=" & g, "TerrainFilename=" & t}, ProgressReporter.BuildString(sb))
                Using hr As New H5Assist.VB.H5Reader(g)
                    ' The association is read back through the RASGeometry helper and must equal
                    ' the full path that was given.
                    Assert.Equal(t, RasMapperLib.RASGeometry.GetAssociatedTerrainFilename(g))
                    ' The layer name is the terrain file name without its folder or extension:
                    ' Terrain50.hdf gives Terrain50.
                    Assert.Equal("Terrain50", hr.ReadAttributeScalar(Of String)("Geometry", "Terrain Layername"))
                End Using

                ' Clearing sb leaves only the second command's messages for the checks below.
                sb.Clear()
                ' The N-value file named here was never created, so the command must report that
                ' it does not exist and print no success message.
                Command.ParseExecute({"SetGeometryAssociation", "GeometryFilename=" & g, "NValueFilename=" & IO.Path.Combine(dir, "none.hdf")}, ProgressReporter.BuildString(sb))
                Assert.Contains("none.hdf' does not exist", sb.ToString())
                Assert.DoesNotContain("N-Value association set", sb.ToString())
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
