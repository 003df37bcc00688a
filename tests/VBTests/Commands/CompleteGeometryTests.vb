' Runs CompleteGeometry against a geometry built by MakeGeometry and checks the flag, projection
' and face elevations it writes. One test passes the rasmap explicitly and also checks that a
' missing geometry is refused. The other omits the rasmap and expects the projection to come from
' g.rasmap beside the geometry.
Imports System.IO
Imports System.Text
Imports RasMapperLib.Scripting
Imports Utility.Progress
Imports Xunit

Namespace Commands

    ''' <summary>
    ''' CompleteGeometry run from the command line the way RasProcess hands it to Command.ParseExecute.
    ''' </summary>
    Public Class CompleteGeometryTests

        <Fact>
        Public Sub CompletesTheGeometryInTheProjectionOfTheRasMapAndRefusesAMissingGeometry()
            Dim dir = Directory.CreateTempSubdirectory("vbcg").FullName
            Try
                ' MakeGeometry already associates the terrain, and MakeRasMap writes proj.prj, the
                ' projection file the rasmap names.
                Dim g = MakeGeometry(dir), rasmap = MakeRasMap(dir)
                Dim sb As New StringBuilder
                Command.ParseExecute({"CompleteGeometry", "GeomFilename=" & g, "RasMapFilename=" & rasmap}, ProgressReporter.BuildString(sb))
                Assert.Contains("Completed Writing Geometry", sb.ToString())
                Using hr As New H5Assist.VB.H5Reader(g)
                    Assert.Equal("True", hr.ReadAttributeScalar(Of String)("Geometry", "Complete Geometry"))
                    ' The stored projection must equal the text of the .prj file exactly.
                    Assert.Equal(File.ReadAllText(Path.Combine(dir, "proj.prj")), hr.ReadAttributeScalar(Of String)("/", "Projection"))
                    ' Faces run between cells 10 m apart on ground rising 1 m every 10 m eastward from 100 m.
                    Dim zMin As Single() = Nothing
                    hr.ReadDataset("Geometry/2D Flow Areas/Area1/Faces Minimum Elevation", zMin)
                    ' Rounding and taking distinct values compares only the set of face
                    ' elevations, not their order or count. The terrain's 1 m rise per 10 m yields
                    ' five levels, 100 through 104.
                    Assert.Equal({100, 101, 102, 103, 104}, zMin.Select(Function(z) CInt(Math.Round(z))).Distinct().OrderBy(Function(z) z))
                End Using

                sb.Clear()
                Command.ParseExecute({"CompleteGeometry", "GeomFilename=" & Path.Combine(dir, "none.hdf")}, ProgressReporter.BuildString(sb))
                ' This message quotes the path in double quotes, so the assert includes the
                ' closing quote.
                Assert.Contains("none.hdf"" does not exist", sb.ToString())
                Assert.DoesNotContain("Completed Writing Geometry", sb.ToString())
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub WithoutARasMapArgumentTakesTheProjectionFromTheRasMapBesideTheGeometry()
            Dim dir = Directory.CreateTempSubdirectory("vbcg").FullName
            Try
                Dim g = MakeGeometry(dir)
                MakeRasMap(dir)
                ' Emptying the shared projection filename stops a value left by an earlier test
                ' from supplying the projection. The rasmap beside the geometry is then its only
                ' source.
                RasMapperLib.SharedData.SRSFilename = ""
                Dim sb As New StringBuilder
                Command.ParseExecute({"CompleteGeometry", "GeomFilename=" & g}, ProgressReporter.BuildString(sb))
                Assert.Contains("Completed Writing Geometry", sb.ToString())
                Using hr As New H5Assist.VB.H5Reader(g)
                    Assert.Equal(File.ReadAllText(Path.Combine(dir, "proj.prj")), hr.ReadAttributeScalar(Of String)("/", "Projection"))
                End Using
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
