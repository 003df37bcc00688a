/*
 * Computes inverse-distance weights that blend nearby input points into a value at a query point.
 * Initialize stores the points and builds a neighbor query. Query first rejects points outside the
 * optional extent or polygon hull. It then weights either every input point (unbounded reach) or
 * the candidates returned by the neighbor query, filtering those by true distance when the query
 * asks for it. Each weight is (1/d)^power, normalized to sum to 1, and a point closer than
 * MinDistance takes the whole weight.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.DataStructures;

namespace Geospatial.Vectors
{
	public class InverseDistanceInterpolator : ISpatialInterpolator
	{
		private double _maxReach;
		private Extent _extHull = Extent.NullExtent;
		/// <summary>
		/// Distances below this are treated as coincidence, which also avoids dividing by zero.
		/// </summary>
		private const double MinDistance = 1e-8;

		private IList<Point> _inputPoints;
		private ISpatialQuery<int> _query;

		private Polygon _polyHull;

		public double MaxReach => _maxReach;

		public Extent ValidExtent { get; }

		public double InverseDistancePower { get; }

		/// <summary>
		/// maxReach must be positive; the default double.MaxValue means every input point
		/// contributes and the neighbor query is never used.
		/// </summary>
		public InverseDistanceInterpolator(double invDistancePower = 1, double maxReach = double.MaxValue)
		{
			if (maxReach <= 0)
			{
				throw (new ArgumentException("Invalid max reach"));
			}

			_maxReach = maxReach;

			InverseDistancePower = invDistancePower;

			ValidExtent = Extent.Infinite;
		}

		public InverseDistanceInterpolator(Extent hull, double invDistancePower = 1, double maxReach = double.MaxValue)
		{
			if (maxReach <= 0)
			{
				throw (new ArgumentException("Invalid max reach"));
			}

			_maxReach = maxReach;

			_extHull = hull;
			InverseDistancePower = invDistancePower;
			ValidExtent = hull;
		}

		/// <summary>
		/// Leaves _extHull as NullExtent, so InBounds falls through to the polygon test.
		/// </summary>
		public InverseDistanceInterpolator(Polygon hull, double invDistancePower = 1, double maxReach = double.MaxValue)
		{
			if (maxReach <= 0)
			{
				throw (new ArgumentException("Invalid max reach"));
			}

			_maxReach = maxReach;

			_polyHull = hull;
			InverseDistancePower = invDistancePower;
			ValidExtent = hull.ComputeExtent();
		}

		public void Initialize(IList<Point> points)
		{
			_inputPoints = points;
			// Below 25 points a brute-force scan backs the queries; at 25 or more a spatial index
			// is built from the same list.
			if (points.Count < 25)
			{
				_query = new BruteForceVectorSpatialQuery(points);
				return;
			}

			_query = SpatialIndex.FromPoints(points);
		}

		public void Query(Point queryPoint, out int[] indexes, out double[] weights)
		{
			if (!InBounds(queryPoint))
			{
				indexes = Array.Empty<int>();
				weights = Array.Empty<double>();
				return;
			}

			// Exact comparison with the default sentinel; any smaller reach goes through the
			// neighbor query.
			if (_maxReach == double.MaxValue)
			{
				ComputeAllWeights(queryPoint, out indexes, out weights);
			}
			else
			{
				// Do the query.
				var checkIndexes = _query.GetElements(queryPoint, _maxReach, out var requiresDistanceCheck);

				// When the neighbor query may return candidates beyond the reach, each one is
				// filtered by its true distance.
				if (requiresDistanceCheck)
				{
					ComputeWeightsWithDistanceCheck(queryPoint, checkIndexes, out indexes, out weights);
				}
				else
				{
					indexes = checkIndexes.ToArray();
					ComputeWeightsFor(queryPoint, ref indexes, out weights);
				}
			}
		}

		private void ComputeAllWeights(Point queryPoint, out int[] indexes, out double[] weights)
		{
			indexes = Enumerable.Range(0, _inputPoints.Count).ToArray();
			ComputeWeightsFor(queryPoint, ref indexes, out weights);
		}

		/// <summary>
		/// pointIndexes is passed by ref because a coincident point replaces it with a one-element
		/// array. Example with power 2 and distances 1 and 2: raw weights 1 and 0.25, sum 1.25,
		/// normalized 0.8 and 0.2.
		/// </summary>
		private void ComputeWeightsFor(Point queryPoint, ref int[] pointIndexes, out double[] weights)
		{
			weights = new double[pointIndexes.Length];

			var sum = 0.0;

			for (var i = 0; i < pointIndexes.Length; i++)
			{
				var idx = pointIndexes[i];
				var pt = _inputPoints[idx];
				var dist = pt.DistanceTo(queryPoint);
				// Returns at once, so any weights already computed for earlier points are
				// discarded.
				if (dist < MinDistance)
				{
					SetFullWeight(idx, out pointIndexes, out weights);
					return;
				}
				var weightUnscaled = 1.0 / dist;
				if (InverseDistancePower != 1)
				{
					weightUnscaled = Math.Pow(weightUnscaled, InverseDistancePower);
				}
				sum += weightUnscaled;
				weights[i] = weightUnscaled;
			}
			Normalize(weights, sum);
		}

		private void ComputeWeightsWithDistanceCheck(Point queryPoint, IList<int> checkIdxs, out int[] indexes, out double[] weights)
		{
			var idxList = new List<int>(checkIdxs.Count);
			var weightList = new List<double>(checkIdxs.Count);

			var sum = 0.0;

			for (var i = 0; i < checkIdxs.Count; i++)
			{
				var idx = checkIdxs[i];
				var pt = _inputPoints[idx];
				var dist = pt.DistanceTo(queryPoint);
				if (dist < MinDistance)
				{
					SetFullWeight(idx, out indexes, out weights);
					return;
				}
				// Points beyond the reach are left out of both output arrays, so the outputs can
				// be shorter than the candidate list.
				if (dist <= _maxReach)
				{
					idxList.Add(idx);
					var weight = 1.0 / dist;
					if (InverseDistancePower != 1)
					{
						weight = Math.Pow(weight, InverseDistancePower);
					}
					sum += weight;
					weightList.Add((float)weight);
				}
			}

			indexes = idxList.ToArray();
			weights = weightList.ToArray();

			Normalize(weights, sum);
		}

		private static void SetFullWeight(int idx, out int[] indexes, out double[] weights)
		{
			indexes = new int[1];
			weights = new double[1];
			indexes[0] = idx;
			weights[0] = 1;
		}

		private bool InBounds(Point pt)
		{
			// An extent hull is tested first, and points on its boundary count as inside; with no
			// hull of either kind every point is in bounds.
			if (!_extHull.IsNull())
			{
				return _extHull.ContainsOrTouches(pt);
			}
			if (_polyHull != null)
			{
				return _polyHull.Contains(pt);
			}
			return true;
		}

		/// <summary>
		/// Static form also used by the TIN interpolators. Weights line up with inputs by position,
		/// and a coincident input gets 1 while all others are set to 0.
		/// </summary>
		public static void ComputeWeights(Point queryPoint, IList<Point> inputs, out double[] weights, double invDistPower = 1.0)
		{
			weights = new double[inputs.Count];

			var sum = 0.0;

			for (var i = 0; i < inputs.Count; i++)
			{
				var pt = inputs[i];
				var dist = pt.DistanceTo(queryPoint);
				if (dist < MinDistance)
				{
					for (var j = 0; j < inputs.Count; j++)
					{
						weights[j] = 0;
					}
					weights[i] = 1;
					return;
				}
				var weight = 1.0 / dist;
				if (invDistPower != 1.0)
				{
					weight = Math.Pow(weight, invDistPower);
				}
				sum += weight;
				weights[i] = weight;
			}
			Normalize(weights, sum);
		}

		/// <summary>
		/// Divides each weight by the sum so they total 1; an empty array is left unchanged.
		/// </summary>
		private static void Normalize(double[] weights, double sum)
		{
			for (var i = 0; i < weights.Length; i++)
			{
				weights[i] = weights[i] / sum;
			}
		}
	}
}
