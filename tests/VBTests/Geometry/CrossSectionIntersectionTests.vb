Imports RasMapperLib
Imports RasMapperLib.Scripting
Imports Xunit

Namespace Geometry

    ''' <summary>
    ''' Ineffective flow areas laid onto a cross section of a geometry that CreateGeometry has just made.
    ''' </summary>
    Public Class CrossSectionIntersectionTests

        <Fact>
        Public Sub TwoAreasOnOneCrossSectionGiveOneBlockEach()
            Dim dir = IO.Directory.CreateTempSubdirectory("vbxsi").FullName
            Try
                Dim g = IO.Path.Combine(dir, "g.g01.hdf")
                SharedData.RasMapper = Nothing
                Command.ParseExecute({"CreateGeometry", "GeometryFilename=" & g, "Title=Demo", "UnitSystem=si"})
                Dim geom As New RASGeometry(g)
                ' A 100 m cross section along y = 0, crossed by one area over 10-20 m and one over 60-80 m.
                geom.XS.AddFeature(New Polyline(New PointMs({New PointM(0, 0), New PointM(100, 0)})))
                For Each span In {(10, 20), (60, 80)}
                    geom.IneffectiveFlowAreas.AddFeature(New Polygon(New PointMs({New PointM(span.Item1, -5), New PointM(span.Item2, -5),
                        New PointM(span.Item2, 5), New PointM(span.Item1, 5), New PointM(span.Item1, -5)})))
                Next
                geom.ComputeAllIneffectiveAreas(True)
                Dim blocks = geom.XS.GetIneffectives(0).OrderBy(Function(b) b.LeftStation).ToList()
                Assert.Equal(2, blocks.Count)
                Assert.Equal(10.0F, blocks(0).LeftStation, 0.01F)
                Assert.Equal(80.0F, blocks(1).RightStation, 0.01F)
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
