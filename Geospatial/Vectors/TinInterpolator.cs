/*
 * Interpolates linearly within a Delaunay triangulation of the input points. Initialize copies the
 * points and builds a TIN only when there are more than two. Query handles zero, one and two
 * points directly. Otherwise it uses the containing triangle's interpolation weights for its three
 * corners, and falls back to Extrapolate, according to ExtrapolationMethod, for points outside any
 * live triangle.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.DataStructures;
using Utility.Progress;

namespace Geospatial.Vectors
{
	public class TinInterpolator : ISpatialInterpolator
	{
		protected Tin _tin;
		protected List<Point> _points;

		public Tin Tin => _tin;

		public TinExtrapolationMethod ExtrapolationMethod { get; set; }
		/// <summary>
		/// Infinite whenever extrapolation is enabled, since every query then gets weights;
		/// otherwise the TIN's extent, or Infinite when no TIN was built.
		/// </summary>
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

		public TinInterpolator(TinExtrapolationMethod extrapMethod = TinExtrapolationMethod.NearestSegmentLinear)
		{
			ExtrapolationMethod = extrapMethod;
		}

		public void Initialize(IList<Point> points)
		{
			if (points == null)
			{
				throw new ArgumentNullException(nameof(points));
			}

			_points = points.ToList();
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

			// The default zero-filled index array points at the single input point.
			if (_points.Count == 1)
			{
				indexes = new int[1];
				weights = new double[1];
				weights[0] = 1;
				return;
			}

			// With two points the query is projected onto the segment between them, and m is its
			// position along it; outside 0..1 the nearer endpoint gets all the weight. Example: m
			// = 0.25 gives weights 0.75 and 0.25 for points 0 and 1.
			if (_points.Count == 2)
			{
				var seg = new Segment(_points[0], _points[1]);
				seg.NearestPoint(queryPoint, out var m);
				// A NaN position yields no weights at all.
				if (double.IsNaN(m))
				{
					indexes = Array.Empty<int>();
					weights = Array.Empty<double>();
					return;
				}

				if (m <= 0)
				{
					indexes = new int[1];
					weights = new[] { 1.0 };
				}
				else if (m >= 1)
				{
					indexes = new[] { 1 };
					weights = new[] { 1.0 };
				}
				else
				{
					indexes = new int[2];
					indexes[0] = 0;
					indexes[1] = 1;
					weights = new double[2];
					weights[0] = 1.0 - m;
					weights[1] = m;
				}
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
				var tVec = _tin.Triangle[triIdx];

				tVec.InterpolationWeights(queryPoint, out var w0, out var w1, out var w2);

				indexes = new[] { tDef.p0, tDef.p1, tDef.p2 };
				weights = new[] { w0, w1, w2 };
			}
			// Only TIN-based results pass through this conversion; the small-count branches return
			// earlier with indexes into _points.
			_tin.ConvertPointIndexes(indexes);
		}

		private void Extrapolate(Point queryPoint, out int[] indexes, out double[] weights)
		{
			// m is the position along the nearest perimeter edge; exactly 0 or 1 selects that
			// endpoint alone before any method-specific weighting.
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
				// Squared distances are enough for the comparison; a tie picks point A.
				bool aNearer = queryPoint.DistanceSquaredTo(_tin.Points[ed.APointIndex]) <= queryPoint.DistanceSquaredTo(_tin.Points[ed.BPointIndex]);
				indexes = new[] { aNearer ? ed.APointIndex : ed.BPointIndex };
				weights = new[] { 1.0 };
				return;
			}
			if (ExtrapolationMethod == TinExtrapolationMethod.NearestSegmentLinear)
			{
				indexes = new[] { ed.APointIndex, ed.BPointIndex };
				weights = new[] { 1.0 - m, m };
			}
			else
			if (ExtrapolationMethod == TinExtrapolationMethod.NearestTriangleInverseDistance)
			{
				// Uses the triangle on the edge's A side unless it is deleted, then the B side; if
				// both are deleted no weights are returned.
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

				var ptList = new Point[3];
				ptList[0] = _tin.Points[tri.p0];
				ptList[1] = _tin.Points[tri.p1];
				ptList[2] = _tin.Points[tri.p2];

				InverseDistanceInterpolator.ComputeWeights(queryPoint, ptList, out weights);
			}
			else
			{
				throw (new NotSupportedException());
			}
		}
	}
}
