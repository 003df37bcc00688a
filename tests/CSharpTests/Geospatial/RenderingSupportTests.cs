/*
 * Covers alpha premultiplying of ARGB pixels, a raster's world-to-cell transform, building an
 * extent and testing segment overlap, hillshade over Memory buffers with a given no-data value,
 * and a polyline's point spatial index after edits through IPointCollection.
 */
using System;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Xunit;

namespace CSharpTests.Geospatial
{
    public class RenderingSupportTests
    {
        [Fact]
        public void CopyAndPremultiply_scales_colour_by_alpha_and_keeps_opaque_pixels()
        {
            // Alpha sits in the top byte: half-opaque, opaque and fully transparent.
            Span<int> src = new[] { unchecked((int)0x80FF4000), unchecked((int)0xFF123456), 0x00FFFFFF };
            Span<int> dst = new int[3];
            ImageOperations.CopyAndPremultiply(src, dst);
            // 0xFF * 128 / 255 = 128 (0x80), 0x40 * 128 / 255 = 32 (0x20), rounded.
            Assert.Equal(unchecked((int)0x80802000), dst[0]);
            // An opaque pixel is unchanged, and a transparent one drops its colour to 0.
            Assert.Equal(unchecked((int)0xFF123456), dst[1]);
            Assert.Equal(0, dst[2]);
        }

        [Fact]
        public void Raster_transform_maps_world_to_cells_and_extent_overlap_follows_the_segment()
        {
            var raster = new RasterDefinition(new Point(100, 500), 10, 20, 30);
            // The column is (125 - 100) / 10 = 2.5 and the row is (500 - 470) / 10 = 3 down from
            // the top edge.
            var cell = raster.AsTransformationMatrix3x3D().Transform(new Point(125, 470));
            Assert.Equal(2.5, cell.X, 9);
            Assert.Equal(3.0, cell.Y, 9);

            // The corners can be given in any order.
            var ext = Extent.FromUnsortedPoints(new Point(10, 10), new Point(0, 0));
            Assert.Equal(new Extent(0, 10, 0, 10), ext);
            // Its box overlaps the extent, but the line passes beyond the corner (10, 10).
            var past = new Segment(new Point(8, 14), new Point(14, 8));
            var through = new Segment(new Point(-5, 5), new Point(15, 5));
            // The segment lies on x + y = 22, which stays above the corner at x + y = 20. The
            // horizontal y = 5 crosses the extent.
            Assert.False(ext.Overlaps(ref past));
            Assert.True(ext.Overlaps(ref through));
            Assert.True(Extent.Infinite.IsInfinite());
            Assert.False(ext.IsInfinite());
        }

        [Fact]
        public void Hillshade_over_memory_takes_the_given_no_data_value()
        {
            // 5 x 5 slope rising to the east; the corner cell holds the no-data value -1.
            var raster = new RasterDefinition(new Point(0, 5), 1, 5, 5);
            var values = new float[25];
            for (int i = 0; i < 25; i++) values[i] = i % 5;
            values[0] = -1;
            var shade = new int[25];
            HillshadeOperations.ComputeHillShadeUnsafe(raster, values.AsMemory(), 200, 45, 315, 1, -1f, shade.AsMemory(),
                global::Utility.ParallelizationIntent.Serial);
            // The 3 x 3 neighbourhood of cell (1, 1) includes the no-data corner, so the whole
            // pixel is 0.
            Assert.Equal(0, shade[1 * 5 + 1]);   // touches the no-data corner
            // The top byte is the shade's opacity.
            Assert.NotEqual(0, shade[3 * 5 + 3] >>> 24);
            // The border cell takes the value of its interior neighbour.
            Assert.Equal(shade[3 * 5 + 3], shade[4 * 5 + 4]); // border copies the interior
        }

        [Fact]
        public void PointSpatialIndex_finds_points_after_an_edit_through_IPointCollection()
        {
            // The points are (0,0), (10,0) and (20,5).
            var line = new Polyline(new PointCollection(new[] { 0.0, 10, 20 }, new[] { 0.0, 0, 5 }));
            IPointCollection pc = line;
            // After the insert the points are (0,0), (5,5), (10,0) and (20,5), and then point 3
            // moves to (30,30).
            pc.Insert(1, new Point(5, 5));
            pc[3] = new Point(30, 30);
            // The index finds point 1 near (5,5) and finds point 3 only at its new place.
            var found = line.PointSpatialIndex.GetElements(new Extent(4, 6, 4, 6), true);
            Assert.Contains(1, found);
            Assert.DoesNotContain(3, found);
            Assert.Contains(3, line.PointSpatialIndex.GetElements(new Extent(29, 31, 29, 31), true));
        }
    }
}
