/*
 * Works like a TIN linear interpolator, but the weights for the chosen points come from
 * inverse-distance weighting with InverseDistancePower rather than from barycentric coordinates.
 * The triangulation only restricts which input points take part. These are the three corners of
 * the containing triangle or, when extrapolating, the nearest perimeter edge's endpoints or its
 * adjacent triangle. Point counts of two or fewer bypass the TIN.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.DataStructures;
using Utility.Progress;

namespace Geospatial.Vectors
{
	public class TinRestrictedInverseDistanceInterpolator : ISpatialInterpolator
	{
		private Tin _tin;
		private List<Point> _points;

		public Tin Tin => _tin;

		public TinExtrapolationMethod ExtrapolationMethod { get; set; }
		public Extent ValidExtent
		{
			get
			{
				if (ExtrapolationMethod != TinExtrapolationMethod.None)
				{
					return Extent.Infinite;
				}

				return _tin?.ComputeExtent() ?? Extent.Infinite;
			}
		}

		public double InverseDistancePower { get; }

		public TinRestrictedInverseDistanceInterpolator(TinExtrapolationMethod extrapMethod = TinExtrapolationMethod.NearestSegmentLinear, double invDistancePower = 1)
		{
			ExtrapolationMethod = extrapMethod;
			InverseDistancePower = invDistancePower;
		}

		public void Initialize(IList<Point> points)
		{
			if (points == null)
			{
				throw new ArgumentNullException(nameof(points));
			}

			_points = points.ToList();
			// No TIN is built for two or fewer points; Query's count checks return before _tin is
			// touched in those cases.
			if (_points.Count > 2)
			{
				var ptColl = new PointCollection(points);

				var factory = new DelaunayTinFactory(new TriangulationParameters
				{
					EnforcedMBR = ptColl.ComputeExtent().RatioAroundCenter(10)
				});

				_tin = factory.ComputeTIN(null, null, ptColl);
			}
		}

		public virtual void Query(Point queryPoint, out int[] indexes, out double[] weights)
		{
			if (_points.Count == 0)
			{
				indexes = Array.Empty<int>();
				weights = Array.Empty<double>();
				return;
			}

			if (_points.Count == 1)
			{
				// The default zero-filled index array points at the single input point.
				indexes = new int[1];
				weights = new[] { 1.0 };
				return;
			}


			// Both points are weighted by inverse distance from the query, with no projection onto
			// the segment between them.
			if (_points.Count == 2)
			{
				indexes = new[] { 0, 1 };
				InverseDistanceInterpolator.ComputeWeights(queryPoint, _points, out weights, InverseDistancePower);
				return;
			}

			var triIdx = _tin.FindTriangleContainingPoint(queryPoint);

			// A deleted triangle is treated like a miss, so the point is extrapolated.
			if (triIdx == -1 || _tin.TriangleDefinition[triIdx].IsDeleted)
			{
				Extrapolate(queryPoint, out indexes, out weights);
			}
			else
			{
				var tDef = _tin.TriangleDefinition[triIdx];
				indexes = new[] { tDef.p0, tDef.p1, tDef.p2 };

				// Corner points are read by TIN index before ConvertPointIndexes rewrites the
				// indexes.
				InverseDistanceInterpolator.ComputeWeights(queryPoint, indexes.Select(i => _tin.Points[i]).ToList(),
					out weights, InverseDistancePower);
			}

			_tin.ConvertPointIndexes(indexes);
		}

		private void Extrapolate(Point queryPoint, out int[] indexes, out double[] weights)
		{
			_tin.NearestPerimeterEdge(queryPoint, out var ed, out var m);
			if (ExtrapolationMethod == TinExtrapolationMethod.None)
			{
				indexes = Array.Empty<int>();
				weights = Array.Empty<double>();
				return;
			}

			if (double.IsNaN(m))
			{
				indexes = Array.Empty<int>();
				weights = Array.Empty<double>();
				return;
			}

			// An exact 0 or 1 position selects that edge endpoint alone, whatever the method.
			if (m == 0)
			{
				indexes = new[] { ed.APointIndex };
				weights = new[] { 1.0 };
				return;
			}

			if (m == 1)
			{
				indexes = new[] { ed.BPointIndex };
				weights = new[] { 1.0 };
				return;
			}

			if (ExtrapolationMethod == TinExtrapolationMethod.NearestNeighbor)
			{
				// A tie in squared distance picks point A.
				bool aNearer = queryPoint.DistanceSquaredTo(_tin.Points[ed.APointIndex]) <= queryPoint.DistanceSquaredTo(_tin.Points[ed.BPointIndex]);
				indexes = new[] { aNearer ? ed.APointIndex : ed.BPointIndex };
				weights = new[] { 1.0 };
				return;
			}
			if (ExtrapolationMethod == TinExtrapolationMethod.NearestSegmentLinear)
			{
				indexes = new[] { ed.APointIndex, ed.BPointIndex };
				// Inverse-distance weights between the edge endpoints; m only decides whether this
				// branch is reached.
				InverseDistanceInterpolator.ComputeWeights(queryPoint, indexes.Select(i => _tin.Points[i]).ToArray(), out weights, InverseDistancePower);
			}
			else
			if (ExtrapolationMethod == TinExtrapolationMethod.NearestTriangleInverseDistance)
			{
				// A side first, B side if it is deleted; if both are deleted the result is empty.
				var tri = _tin.TriangleDefinition[ed.ATriangleIndex];
				if (tri.IsDeleted)
				{
					tri = _tin.TriangleDefinition[ed.BTriangleIndex];
				}

				if (tri.IsDeleted)
				{
					indexes = Array.Empty<int>();
					weights = Array.Empty<double>();
					return;
				}

				indexes = new[] { tri.p0, tri.p1, tri.p2 };

				InverseDistanceInterpolator.ComputeWeights(queryPoint, indexes.Select(i => _tin.Points[i]).ToArray(), out weights, InverseDistancePower);
			}
			else
			{
				throw (new NotSupportedException());
			}
		}
	}
}
