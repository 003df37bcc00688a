/*
 * Stores x and y velocity components against a timestep collection and samples them at given
 * times. Both constructors copy the component lists into private arrays and expose them through
 * read-only wrappers. FromMagnitudeDirection converts magnitude and direction pairs into
 * components before building one. Sampling asks the timestep collection for two rate weights per
 * time, either of which may be null, and evaluates them against both arrays.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Geospatial.PairedData
{
	public class VelocityTimeSeries : IDiscreteVelocityTimeSeries
	{
		#region Members

		private readonly TimestepCollection _tsm;
		private readonly double[] _xValues;
        private readonly IReadOnlyList<double> _xValuesRO;
		private readonly double[] _yValues;
        private readonly IReadOnlyList<double> _yValuesRO;

		#endregion

		#region Properties
		public IReadOnlyList<DateTime> Times => _tsm.Times;
		public IReadOnlyList<double> XValues => _xValuesRO;
		public IReadOnlyList<double> YValues => _yValuesRO;
		#endregion

		#region Constructors

		public VelocityTimeSeries(IList<DateTime> times, IList<double> xValues, IList<double> yValues)
		{
			_tsm = new TimestepCollection(times, TimeSeriesDataType.Rate);
			_xValues = xValues.ToArray();
			_yValues = yValues.ToArray();
            // The wrappers view the private arrays without copying them, so readers see stored
            // values but cannot change them.
            _xValuesRO = new ReadOnlyCollection<double>(_xValues);
            _yValuesRO = new ReadOnlyCollection<double>(_yValues);
		}

		public VelocityTimeSeries(TimestepCollection tsm, IList<double> xValues, IList<double> yValues)
		{
			// The given timestep collection is stored as is; only the value lists are copied.
			_tsm = tsm;
			_xValues = xValues.ToArray();
			_yValues = yValues.ToArray();
			_xValuesRO = new ReadOnlyCollection<double>(_xValues);
            _yValuesRO = new ReadOnlyCollection<double>(_yValues);
		}

		public static VelocityTimeSeries FromMagnitudeDirection(IList<DateTime> times, IList<double> magnitudes, IList<double> direction, Utility.Units.DirectionConvention dc)
		{
            //Validate
            if (magnitudes == null) { throw new ArgumentNullException("magnitudes"); }
            if (direction == null) { throw new ArgumentNullException("direction"); }
            // Both checks run before any array is built, so a mismatch throws without partial
            // work.
            if (magnitudes.Count != direction.Count) { throw new ArgumentException("Magnitude/Direction count mismatch"); }
            //Convert
			var N = magnitudes.Count;
            var rVx = new double[N];
            var rVy = new double[N]; 
			//Compute
			for (var i = 0; i < N; i++)
			{
                double vx, vy;
                // Each direction and magnitude pair becomes one x and one y component under the
                // given convention.
                VelocityMath.ConvertToVxVy(direction[i], magnitudes[i], dc, out vx, out vy);
				rVx[i] = vx;
				rVy[i] = vy;
			}
            return new VelocityTimeSeries(times, rVx, rVy);
		}
        #endregion

		#region Interpolation

		public void Sample(DateTime time, out double vx, out double vy)
		{
            TsWeight ia; TsWeight ib;
            _tsm.GetRateWeights(time, out ia, out ib);

            var a = ia.IsNull();
            var b = ib.IsNull();
            // No weight gives zero velocity, one weight gives its evaluation alone, and two are
            // summed: evaluations of 1.2 and 0.8 on x give vx 2.0.
            if (a & b) { vx = 0; vy = 0; return; }
            else if (a){ vx = ib.Evaluate(_xValues); vy = ib.Evaluate(_yValues); return; }
            else if (b) { vx = ia.Evaluate(_xValues); vy = ia.Evaluate(_yValues); return; }
            else
            {
                vx = ia.Evaluate(_xValues) + ib.Evaluate(_xValues);
                vy = ia.Evaluate(_yValues) + ib.Evaluate(_yValues);
            }
		}

		public void Sample(IList<DateTime> times, out double[] vx, out double[] vy)
		{
			vx = new double[times.Count];
			vy = new double[times.Count];
            // Applies the same weight rules per time, one output entry each; an empty list yields
            // empty arrays.
            for (int i = 0; i < times.Count; i++)
			{
                var time = times[i];
                TsWeight ia; TsWeight ib;
                _tsm.GetRateWeights(time, out ia, out ib);

                var a = ia.IsNull();
                var b = ib.IsNull();
                if (a & b) { vx[i] = 0; vy[i] = 0; }
                else if (a) { vx[i] = ib.Evaluate(_xValues); vy[i] = ib.Evaluate(_yValues);}
                else if (b) { vx[i] = ia.Evaluate(_xValues); vy[i] = ia.Evaluate(_yValues); }
                else
                {
                    vx[i] = ia.Evaluate(_xValues) + ib.Evaluate(_xValues);
                    vy[i] = ia.Evaluate(_yValues) + ib.Evaluate(_yValues);
                }
			}
		}

		#endregion
	}
}
