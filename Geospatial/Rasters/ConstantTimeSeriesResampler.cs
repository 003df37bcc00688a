/*
 * Supplies one constant value for every cell, point, band and time, and reports a fixed two-step
 * series so any time lies within it. Every fill overload ignores the band index, time, points and
 * cache it is given and writes Value into the whole buffer it receives. The output length is
 * therefore set by the buffer, by CellCount or by the point count. Value, NoDataValue and
 * ValidExtent are settable, and later calls use their current values.
 */
namespace Geospatial.Rasters
{
    /// <summary>
    /// A surface that gives Value at every cell, point and time. NoDataValue is reported but never
    /// written.
    /// </summary>
    public class ConstantTimeSeriesResampler<T> : ITimeSeriesResampler<T>
        where T : unmanaged, IEquatable<T>
    {
        /// <summary>
        /// Two steps spanning the whole DateTime range, so ProfileCount is always 2 and any time
        /// falls within the series. The array is static and shared by all instances.
        /// </summary>
        private static readonly DateTime[] ConstantBuffer = [DateTime.MinValue, DateTime.MaxValue];

        /// <summary>
        /// Handlers are dropped because the shared two-step times never change, so no step is ever
        /// added.
        /// </summary>
        public event TimestepAddedEvent TimestepAdded 
        { 
            add { }
            remove { }
        }

        public bool CanInterpolateTimesteps => true;

        /// <summary>
        /// Always 2, from the two shared steps.
        /// </summary>
        public int ProfileCount => Times.Count;

        public Vectors.Extent ValidExtent { get; set; }

        public T? NoDataValue { get; set; }

        public IReadOnlyList<DateTime> Times => ConstantBuffer;

        public T Value { get; set; }

        public ConstantTimeSeriesResampler(T value, Vectors.Extent ext)
        {
            Value = value;
            ValidExtent = ext;
        }

        /// <summary>
        /// Neither the time nor the cache is read, and the buffer length decides how much is
        /// filled.
        /// </summary>
        public void Resample(ResampleArgs args, DateTime time, Memory<T> outData, ResampleCache? cache = null)
        {
            outData.Span.Fill(Value);
        }

        public void Resample(ResampleArgs args, int bandIndex, Memory<T> outData, ResampleCache? cache = null)
        {
            outData.Span.Fill(Value);
        }

        /// <summary>
        /// Every buffer in outData is filled, whatever startBandIndex and bandCount say.
        /// </summary>
        public void Resample(ResampleArgs args, int startBandIndex, int bandCount, Memory<T>[] outData)
        {
            // Example: startBandIndex 5 and bandCount 1 with three buffers still fills all three.
            for(int i = 0; i < outData.Length; i++)
                outData[i].Span.Fill(Value);
        }

        public void SamplePoints(Memory<Vectors.Point> points, int startBandIndex, int bandCount, Memory<T>[] outData)
        {
            for (int i = 0; i < outData.Length; i++)
                outData[i].Span.Fill(Value);
        }

        public void SamplePoints(Memory<Vectors.Point> points, int bandIndex, Memory<T> outData)
        {
            outData.Span.Fill(Value);
        }

        public bool CanResampleInParallel => true;

        public void Resample(ResampleArgs args, int profileIndex, ref T[] outData)
        {
            Utility.Buffers.EnsureArraySize(ref outData, args.Raster.CellCount);
            Array.Fill(outData, Value);
        }

        /// <summary>
        /// Any time, even one outside the two steps, gives the same result as band 0.
        /// </summary>
        public void Resample(ResampleArgs args, DateTime time, ref T[] outData)
        {
            Resample(args, 0, ref outData);
        }

        public void Resample(ResampleArgs args, ref T[,] outData)
        {
            int n = args.Raster.CellCount;
            // The array is reused only when it is already 2 by CellCount; otherwise it is
            // replaced.
            if (outData == null || outData.GetLength(0) != ProfileCount || outData.GetLength(1) != n)
                outData = new T[ProfileCount, n];
            for (int b = 0; b < ProfileCount; b++)
                for (int i = 0; i < n; i++)
                    outData[b, i] = Value;
        }

        public T[,] SamplePoints(IList<Vectors.Point> points)
        {
            // Two rows, one per shared step, each holding Value for every point.
            var ret = new T[ProfileCount, points.Count];
            for (int b = 0; b < ProfileCount; b++)
                for (int i = 0; i < points.Count; i++)
                    ret[b, i] = Value;
            return ret;
        }

        public T[] SamplePoints(IList<Vectors.Point> points, int profileIndex)
        {
            // profileIndex is not checked, so any index returns a filled array.
            var ret = new T[points.Count];
            Array.Fill(ret, Value);
            return ret;
        }

        public PairedData.TimeSeries SamplePointTimeSeries(Vectors.Point pt)
        {
            throw new NotImplementedException();
        }
    }
}
