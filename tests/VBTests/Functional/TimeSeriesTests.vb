Imports RasMapperLib.Functional
Imports Xunit

Namespace Functional

    Public Class TimeSeriesTests

        ''' <summary>
        ''' A fixed start time shared by every test, so sample times can be given as offsets from
        ''' it.
        ''' </summary>
        Private Shared ReadOnly T0 As New Date(2020, 1, 1, 0, 0, 0)

        <Fact>
        Public Sub RegularSeriesSamplesAndSurvivesAnHdfRoundTrip()
            ' Values fall at hourly steps; 30 minutes lies halfway between 10 and 20, giving 15,
            ' and 90 minutes lies halfway between 20 and 40, giving 30.
            Dim ts As New RegularTimeSeries(T0, New Double() {10, 20, 40}, TimeSpan.FromHours(1), "Flow", "cfs")
            Assert.Equal(15.0, ts.Sample(T0.AddMinutes(30)), 6)
            Assert.Equal(30.0, ts.Sample(T0.AddMinutes(90)), 6)

            Dim file = IO.Path.Combine(IO.Path.GetTempPath(), $"ts_{Guid.NewGuid():N}.hdf")
            Try
                Using hw As New H5Assist.VB.H5Writer(file)
                    ts.Save(hw, "/Series/Inflow")
                End Using
                Dim loaded As List(Of TimeSeries)
                Using hr As New H5Assist.VB.H5Reader(file)
                    ' LoadAll is pointed at the parent group and must find the series saved under
                    ' /Series/Inflow.
                    loaded = TimeSeries.LoadAll(hr, "/Series")
                End Using
                ' Assert.Single demands exactly one loaded series, and IsType demands exactly
                ' RegularTimeSeries, not a base or derived type.
                Dim back = Assert.IsType(Of RegularTimeSeries)(Assert.Single(loaded))
                Assert.Equal("Flow", back.Variable)
                Assert.Equal("cfs", back.Units)
                Assert.Equal(ts.CopyData(), back.CopyData())
                Assert.Equal(TimeSpan.FromHours(1), back.Timestep)
                Assert.Equal(30.0, back.Sample(T0.AddMinutes(90)), 6)
            Finally
                IO.File.Delete(file)
            End Try
        End Sub

        <Fact>
        Public Sub IrregularSeriesInterpolatesAndOnlyExtrapolatesWhenAsked()
            ' Times are 0, 1 and 4 hours: 15 minutes gives 10 + 10 × 0.25 = 12.5, and 2 hours
            ' gives 20 + 30 × 1/3 = 30.
            Dim ts As New IrregularTimeSeries(New Double() {10, 20, 50}, New Date() {T0, T0.AddHours(1), T0.AddHours(4)})
            Assert.Equal(12.5, ts.Sample(T0.AddMinutes(15)), 6)
            Assert.Equal(30.0, ts.Sample(T0.AddHours(2)), 6)
            ' Past the last time, sampling without extrapolation gives NaN; with canExtrapolate it
            ' holds the end value, 50 after the end and 10 before the start, rather than
            ' continuing the slope.
            Assert.True(Double.IsNaN(ts.Sample(T0.AddHours(5))))
            Assert.Equal(50.0, ts.Sample(T0.AddHours(5), canExtrapolate:=True))
            Assert.Equal(10.0, ts.Sample(T0.AddHours(-1), canExtrapolate:=True))
        End Sub

        <Fact>
        Public Sub NetCDFGridIsUnpackedAsScaleThenOffset()
            Dim file = IO.Path.Combine(IO.Path.GetTempPath(), $"nc_{Guid.NewGuid():N}.nc")
            Try
                Using hw As New H5Assist.VB.H5Writer(file)
                    hw.WriteArray("/x", New Double() {0, 1})
                    hw.WriteArray("/y", New Double() {0, 1})
                    hw.WriteArray("/z", New Double(,) {{0, 0}, {0, 0}})
                    hw.WriteArray("/time", New Double() {0})
                    ' Packed shorts unpacked as value × 0.5 + 2 give 10 → 7 and 40 → 22; applying
                    ' the offset first would give 6 and 21 and fail.
                    hw.WriteArray("/precip", New Short(,,) {{{10, 20}, {30, 40}}})
                    hw.WriteAttribute("/precip", "add_offset", 2.0)
                    hw.WriteAttribute("/precip", "scale_factor", 0.5)
                End Using
                Dim desc As New RasMapperLib.NetCDFDescription(file)
                Using hr As New H5Assist.VB.H5Reader(file)
                    Dim grid = desc.GetTransformedData(hr, 0)
                    Assert.Equal(7.0, grid(0, 0), 6)
                    Assert.Equal(22.0, grid(1, 1), 6)
                End Using
            Finally
                IO.File.Delete(file)
            End Try
        End Sub

        <Fact>
        Public Sub DSSGridIsResampledIntoTheMapProjection()
            Dim dir = IO.Directory.CreateTempSubdirectory("dssgrid").FullName
            Try
                Dim dss = IO.Path.Combine(dir, "p.dss"), srs = IO.Path.Combine(dir, "map.proj4"), path = "/SHG/BASIN/PRECIP/01JAN2000:0000/01JAN2000:0100/RADAR/"
                ' The DSS input is written as plain text lines: the pathname, the grid type, a
                ' 2000 cell size, 2 by 2 cells and four values.
                IO.File.WriteAllLines(dss, {path, "Type: Grid", "CellSize: 2000", "NumberOfCellsX: 2", "NumberOfCellsY: 2", "Data: 1 2 3 4"})
                IO.File.WriteAllText(srs, "+proj=aea +lat_0=23 +lat_1=29.5 +lat_2=42.5 +lon_0=-96 +x_0=100000")
                ' SRSFilename is shared state, so it is reset in Finally to keep other tests from
                ' seeing this projection.
                RasMapperLib.SharedData.SRSFilename = srs
                Dim lyr As New RasMapperLib.DSSRasterLayer("Rasters", dss, path)
                Dim values As Single() = Nothing
                ' Resampling targets a 2 by 2 raster over the layer's own extent, so each output
                ' cell maps to one source cell.
                Assert.True(lyr.Resample(New RasMapperLib.RasterM(2, 2, lyr.Extent), 0, values))
                ' The rows come out in reverse of the order written: the first data pair, 1 and 2,
                ' lands in the raster's second row.
                Assert.Equal({3.0F, 4.0F, 1.0F, 2.0F}, values)
            Finally
                RasMapperLib.SharedData.SRSFilename = ""
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
