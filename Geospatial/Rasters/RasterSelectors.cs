/*
 * Two strategies for choosing the raster grid used when resampling over an extent or polygon: one
 * targets an approximate pixel count, the other a fixed cell size.
 */
namespace Geospatial.Rasters
{
    using Geospatial.Vectors;

    using System;

    public class EqualDefinitionRasterSelector : IRasterSelector
    {
        public int ApproximateResamplePixelCount { get; }
        public float PolygonOversampleMaxRatio { get; } = 10;
        public EqualDefinitionRasterSelector(int resamplePxCt)
        {
            this.ApproximateResamplePixelCount = resamplePxCt;
        }
        public RasterDefinition GetAppropriateResampleRaster(Extent ext)
        {
            return RasterDefinition.ComputeRasterDefinition(ext, ApproximateResamplePixelCount);
        }

        /// <summary>
        /// Scales the pixel target by bounding-box area over polygon area, capped at
        /// PolygonOversampleMaxRatio, so that about the target count lands inside the polygon. For
        /// example, target 1000 with box area 100 and polygon area 25 gives 4000. A zero polygon
        /// area gives an infinite ratio, which the cap turns into 10.
        /// </summary>
        public RasterDefinition GetAppropriateResampleRaster(Polygon poly)
        {
            var area = Math.Abs(poly.Area);
            var ext = poly.Extent;
            var ea = ext.Area;
            double scale = ea / area;
            scale = Math.Min(scale, this.PolygonOversampleMaxRatio);

            return RasterDefinition.ComputeRasterDefinition(ext, (int)(ApproximateResamplePixelCount * scale));
        }
    }

    public class FixedCellSizeRasterSelector : IRasterSelector
    {
        public double CellSize { get; set; }
        public FixedCellSizeRasterSelector(double cs)
        {
            this.CellSize = cs;
        }

        public RasterDefinition GetAppropriateResampleRaster(Extent ext)
        {
            return new RasterDefinition(ext, this.CellSize);
        }

        public RasterDefinition GetAppropriateResampleRaster(Polygon poly)
        {
            return GetAppropriateResampleRaster(poly.Extent);
        }
    }
}
