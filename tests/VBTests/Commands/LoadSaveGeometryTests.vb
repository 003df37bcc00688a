Imports System.Text
Imports RasMapperLib
Imports RasMapperLib.Scripting
Imports Utility.Progress
Imports Xunit

Namespace Commands

    ''' <summary>
    ''' LoadSaveGeometry on a geometry that CreateGeometry has just made, run as RasProcess runs it.
    ''' </summary>
    Public Class LoadSaveGeometryTests

        <Fact>
        Public Sub KeepsTheFeaturesItReadsAndWritesBack()
            Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), $"lsg_{Guid.NewGuid():N}")
            IO.Directory.CreateDirectory(dir)
            Try
                Dim g = IO.Path.Combine(dir, "g.g01.hdf")
                Dim sb As New StringBuilder
                ' CreateGeometry makes the empty geometry file that the rest of the test edits;
                ' its progress text goes into sb and is never checked.
                Command.ParseExecute({"CreateGeometry", "GeometryFilename=" & g, "Title=Demo"}, ProgressReporter.BuildString(sb))
                Dim geom As New RASGeometry(g)
                ' A single break line from (0, 0) to (10, 5) is saved first, so LoadSaveGeometry
                ' has a feature to read and write back.
                geom.BreakLines.AddFeature(New Polyline(New PointMs({New PointM(0, 0), New PointM(10, 5)})))
                Assert.True(geom.BreakLines.Save())

                Command.ParseExecute({"LoadSaveGeometry", "Filename=" & g}, ProgressReporter.BuildString(sb))
                ' A new RASGeometry reads the file again from disk, so the asserts see what the
                ' command wrote rather than the object edited above.
                Dim back = New RASGeometry(g).BreakLines
                Assert.Equal(1, back.FeatureCount())
                Dim pts = DirectCast(back.Feature(0), Polyline).Points
                ' The second vertex is checked to show coordinates survive the rewrite unchanged.
                Assert.Equal(10.0, pts(1).X)
                Assert.Equal(5.0, pts(1).Y)
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
