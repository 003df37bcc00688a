Imports RasMapperLib
Imports VBTests.Commands
Imports Xunit

Namespace Results

    ''' <summary>
    ''' A generic 2D dataset of a plan mapped by the auxiliary renderer.
    ''' </summary>
    Public Class AuxillaryRendererTests

        <Fact>
        Public Sub CellDatasetIsMappedWithoutAGivenCache()
            Dim dir = IO.Directory.CreateTempSubdirectory("vbaux").FullName
            Try
                Dim p = MakePlan(dir, MakeGeometry(dir))
                ' The plan's cell water surface, marked as a generic cell dataset.
                Const ws = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/2D Flow Areas/Area1/Water Surface"
                Using hw As New H5Assist.VB.H5Writer(p)
                    hw.WriteAttribute(Of String)(ws, "Location", "Cell")
                    hw.WriteAttribute(Of String)(ws, "Coverage", "Average")
                    hw.WriteAttribute(Of String)(ws, "Orientation", "Scalar")
                End Using
                Dim res As New RASResults(p)
                Dim map As New RASResultsMap(res, New Mapping.Generic2DMapType("Base Output", "Water Surface", False))
                Dim mps = res.Geometry.MapPixels(New PointMs({New PointM(5.5, 5.5)}))
                Dim values As Single() = Nothing
                ' No cache argument: the renderer makes its own.
                Render.AuxillaryRenderer.Compute(map, "Water Surface", 2, mps, {100.55F}, values)
                Assert.Equal(102.5F, values(0), 0.001F)
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
