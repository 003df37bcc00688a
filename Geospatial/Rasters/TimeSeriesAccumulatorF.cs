/*
 * Turns a time series resampler whose timesteps hold amounts, deltas or rates into accumulated
 * totals between two times and into rates at one time. A TimestepCollection built from the
 * source's times supplies per-timestep weights. Each weighted timestep raster is fetched from the
 * source and combined cell by cell in parallel. Point queries instead convert the sampled series
 * into a rate series according to the data type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Geospatial.PairedData;
using Geospatial.Vectors;
using Utility.Units;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Adapts a time series resampler to serve the IAccumulatedResampler interface, giving accumulated amounts and rates over time.
    /// </summary>
    class TimeSeriesAccumulatorF : IAccumulatedResampler<float>
    {
        private readonly ITimeSeriesResampler<float> _ds;
        private readonly TimeSeriesDataType _dt;
        /// <summary>
        /// Built once in the constructor from the source's times and the data type. It decides
        /// which timestep indexes contribute to a query and with what weight.
        /// </summary>
        private readonly TimestepCollection _tsm;


        public Extent ValidExtent
        {
            get { return _ds.ValidExtent; }
        }

        public float? NoDataValue
        {
            get { return _ds.NoDataValue; }
        }

        public IReadOnlyList<DateTime> Times
        {
            get { return _ds.Times; }
        }

        public bool HasDiscreteTimesteps
        {
            get { return true; }
        }

        public TimeSeriesDataType NativeDataType
        {
            get { return _dt; }
        }


        /// <summary>
        /// Used by SampleRateTimeSeries for Rate data. The four-argument constructor also hands it
        /// to the timestep collection.
        /// </summary>
        public InterpolationMethod Interp { get; set; } = InterpolationMethod.ApplyPointToPreviousSegment;

        public Time TimeDenominator { get; }


        #region Constructors

        public TimeSeriesAccumulatorF(ITimeSeriesResampler<float> ds, TimeSeriesDataType dataType, Time timeUnits)
        {
            _ds = ds;
            _dt = dataType;
            _tsm = new TimestepCollection(ds.Times, dataType);
            this.TimeDenominator = timeUnits;
        }

        /// <summary>
        /// Unlike the three-argument form, this also gives the time units and interpolation method
        /// to the timestep collection, so its rate weights use them.
        /// </summary>
        public TimeSeriesAccumulatorF(ITimeSeriesResampler<float> ds, TimeSeriesDataType dataType, Time timeUnits, InterpolationMethod interp)
        {

            _ds = ds;
            _dt = dataType;
            this.Interp = interp;
            _tsm = new TimestepCollection(ds.Times, dataType);
            _tsm.RateTimeDenominator = timeUnits;
            _tsm.InterpolationMethod = interp;
            this.TimeDenominator = timeUnits;

        }
        #endregion

        #region IAccumulatedRasterSource Members

        public void ResampleAccumulated(ResampleArgs args, DateTime start, DateTime end, ref float[] outData)
        {
            // An empty weight list means no timestep overlaps the span, and every cell becomes
            // no-data.
            var tws = _tsm.GetAccumulationWeights(start, end);
            if (tws.Count == 0)
            {
                Utility.Buffers.ArraySetAll(ref outData, NoDataValue.GetValueOrDefault(), args.Raster.CellCount);
                return;
            }
            else
            {
                // The buffer starts at zero so that each timestep can be added in. A cell that is
                // no-data in every contributing step therefore ends as 0.
                Utility.Buffers.ArraySetAll(ref outData, 0, args.Raster.CellCount);
                var od = outData;

                // One scratch buffer is reused for every timestep, and the source refills it
                // through ref on each pass.
                float[] tmp = null;
                for (int i = 0; i < tws.Count; i++)
                {
                    var tw = tws[i];
                    _ds.Resample(args, tw.Index, ref tmp);

                    var ratio = (float)tw.Weight;
                    var ndv = NoDataValue.GetValueOrDefault();
                    Utility.Parallel.SmartFor(tmp.Length, (from, to) =>
                    {
                        for (int r = from; r <= to; r++)
                        {
                            // Each valid cell adds its value times the weight. For example, values
                            // 4 and 2 with weights 0.5 and 1.0 sum to 2 + 2 = 4.
                            if (tmp[r] != ndv)
                            { od[r] += tmp[r] * ratio; }
                        }
                    });

                }
            }
        }

       
        public void ResampleRates(ResampleArgs args, DateTime time, ref float[] outData)
        {
            TsWeight w1, w2;
            // Either weight may come back null, and the branches below handle each of the four
            // combinations.
            _tsm.GetRateWeights(time, out w1, out w2);

            if (w1.IsNull() && w2.IsNull())
            {
                Utility.Buffers.ArraySetAll(ref outData, NoDataValue.GetValueOrDefault(), args.Raster.CellCount);
                return;
            }
            else if (!w1.IsNull() && w2.IsNull()) //just apply first.
            {
                _ds.Resample(args, w1.Index, ref outData);
                if (NoDataValue.HasValue)
                { Utility.Buffers.MultiplyConstant(outData, (float)w1.Weight, NoDataValue.Value); }
                else
                { Utility.Buffers.MultiplyConstant(outData, (float)w1.Weight); }
            }
            else if (w1.IsNull() && !w2.IsNull()) //just apply second.
            {
                _ds.Resample(args, w2.Index, ref outData);
                if (NoDataValue.HasValue)
                { Utility.Buffers.MultiplyConstant(outData, (float)w2.Weight, NoDataValue.Value); }
                else
                { Utility.Buffers.MultiplyConstant(outData, (float)w2.Weight); }
            }
            else //do the iterpolation
            {

                // outData already holds the first timestep, so the second one goes into a separate
                // array returned by the source.
                _ds.Resample(args, w1.Index, ref outData);
                var tmp = _ds.Resample(args, w2.Index);

                var ratio1 = (float)w1.Weight;
                var ratio2 = (float)w2.Weight;
                var ndv = NoDataValue.GetValueOrDefault();

                var od = outData;
                Utility.Parallel.SmartFor(tmp.Length, (start, end) =>
                {
                    for (int r = start; r <= end; r++)
                    {
                        var v1 = od[r];
                        var v2 = tmp[r];

                        // A cell missing in one step takes only the other step's weighted value,
                        // and the weight is not rescaled. For example, v1=4 and v2=8 with weights
                        // 0.25 and 0.75 give 1+6=7, but if v1 is no-data the result is 8*0.75=6.
                        if (v1 == ndv && v2 == ndv)
                        { od[r] = ndv; }
                        else if (v1 == ndv && v2 != ndv) //V2 ONLY WEIGHTED
                        { od[r] = v2 * ratio2; }
                        else if (v1 != ndv && v2 == ndv)  // V1 ONLY WEIGHTED
                        { od[r] = v1 * ratio1; }
                        else
                        {
                            od[r] = v1 * ratio1 + v2 * ratio2;
                        }

                    }
                });
            }
        }

        #endregion


        #region <IPointTimeSeriesTarget> implementation

        public RateTimeSeries SampleRateTimeSeries(Point pt)
        {
            var ts = _ds.SamplePointTimeSeries(pt);
            // Amount series are cumulative totals and Delta series hold per-period amounts; both
            // are converted to period-average rates in TimeDenominator units. Rate series are
            // wrapped directly with Interp.
            if (_dt == TimeSeriesDataType.Amount)
            {
                var cts = new CumulativeTimeSeries(ts.Times, ts.Values);
                return cts.ToPeriodAverage(this.TimeDenominator);
            }
            else if (_dt == TimeSeriesDataType.Delta)
            {
                var dts = new PeriodCumulativeTimeSeries(ts.Times, ts.Values);
                return dts.ToPeriodAverage(this.TimeDenominator);
            }
            else if (_dt == TimeSeriesDataType.Rate)
            {
                return new RateTimeSeries(ts.Times, ts.Values, this.TimeDenominator, Interp);
            }
            else
            {
                throw new NotSupportedException();
            }
        }

        #endregion

    }
}
