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

        public event TimestepAddedEvent TimestepAdded 
        { 
            add { }
            remove { }
        }

        public bool CanInterpolateTimesteps => true;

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

        public PairedData.TimeSeries SamplePointTimeSeries(Vectors.Point pt)
        {
            throw new NotImplementedException();
        }
    }
}
