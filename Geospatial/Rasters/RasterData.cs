namespace Geospatial.Rasters
{
    public class RasterData<T> where T : struct
    {
        public T[] Data
        {
            get;
            set;
        }

        public RasterDefinition Raster
        {
            get;
            set;
        }

        /// <summary>
        /// The same grid as Raster.
        /// </summary>
        public RasterDefinition RasterDefinition => Raster;

        /// <summary>
        /// Both values are stored as given. The array is kept by reference, so later changes by the
        /// caller show through.
        /// </summary>
        public RasterData(RasterDefinition def, T[] data)
        {
            this.Raster = def;
            this.Data = data;
        }

        /// <summary>
        /// Writes the cell of data under each point into result; a point outside raster reads
        /// noData.
        /// </summary>
        public static void SamplePoints(RasterDefinition raster, T[] data, T noData, Memory<Vectors.Point> points, Memory<T> result)
        {
            var pts = points.Span;
            var dst = result.Span;
            for (int i = 0; i < pts.Length; i++)
            {
                int idx = raster.CellIndexBounded(pts[i]);
                dst[i] = idx == -1 ? noData : data[idx];
            }
        }
    }
}
