using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Utility.DataStructures;
using Utility.Extensions;
using Utility.Systems;

namespace Geospatial.Vectors
{
	public class Polygon : Polyline
	{
		/// <summary>
		/// Null, or fewer than three points, is invalid; NullPolygon returns such an empty polygon.
		/// </summary>
		public static bool IsValidPolygon(Polygon pg) { return (pg != null && pg.Points.Count >= 3); }
		public bool IsValid() { return IsValidPolygon(this); }

		public static Polygon NullPolygon()
		{
			return new Polygon();
		}

		public static Polygon FromExtent(IExtent ie)
		{
			var e = ie.Extent;
			// Corners run up the left edge first, which is clockwise with Y up.
			Polygon pg = new Polygon(4) { { e.MinX, e.MinY }, { e.MinX, e.MaxY }, { e.MaxX, e.MaxY }, { e.MaxX, e.MinY } };
			return pg;
		}

		public override int SegmentCount { get { return _points.Count; } }
		double _area = Double.NaN;


		public Polygon() : base() { }
		public Polygon(int capacity) : base(capacity) { }
		public Polygon(IList<Point> points) : base(points) { }
		public Polygon(IList<Point> points, IList<double> z) : base(points, z) { }
		public Polygon(IList<Point> points, IList<double> z, IList<double> m) : base(points, z, m) { }
		public Polygon(IEnumerable<Point> points) : base(points) { }


		public static Polygon CreateWithBuffer(PointCollection points)
		{
			var pg = new Polygon();
			pg.AssignBuffers(points);
			return pg;
		}

		public static Polygon CreateWithBuffer(List<Point> points, List<double> z = null, List<double> m = null)
		{
			var pg = new Polygon();
			pg.AssignBuffers(points, z, m);
			return pg;
		}

		public static Polygon CreateWithBuffer(Point[] points, double[] z, double[] m)
		{
			var pg = new Polygon();
			pg.AssignBuffers(points, z, m);
			return pg;
		}

		protected override void PointDataModified()
		{
			base.PointDataModified();
			// NaN marks the cached area as stale, so the next read of Area recomputes it.
			_area = Double.NaN;
		}

		/// <summary>
		/// Scales with the polygon's linear size: an area of 1e6 gives a square root of 1000 and a
		/// tolerance of 0.001. It is NaN for an invalid polygon.
		/// </summary>
		public double AreaTolerance { get { return Math.Sqrt(Math.Abs(Area)) / 1000000.00; } }
		/// <summary>Distance from p to the nearest side, positive inside the polygon and negative outside.</summary>
		public double SignedPointToPolygonDistance(Point p)
		{
			double d = double.MaxValue;
			foreach (var s in Segments)
				d = Math.Min(d, s.DistanceToPoint(p));
			return Contains(p) ? d : -d;
		}

		/// <summary>True when the points run clockwise (negative shoelace area).</summary>
		public bool IsClockwise()
		{
			double twice = 0;
			for (int i = 0; i < Count; i++)
			{
				Point a = this[i], b = this[(i + 1) % Count];
				twice += a.X * b.Y - b.X * a.Y;
			}
			return twice < 0;
		}

		public double Area
		{
			get
			{
				// Validity is checked before the cache, so fewer than three points always yields
				// NaN.
				if (!IsValid())
					return Double.NaN;
				if (Double.IsNaN(_area))
					_area = ComputeArea();
				return _area;
			}
		}

		public int PreviousPointIndex(int pointIndex)
		{
			// Adding the count first keeps the remainder non-negative: index 0 of 5 points gives 4
			// rather than −1.
			return (PointCount + pointIndex - 1) % Count;
		}

		public int NextPointIndex(int pointIndex)
		{
			return (pointIndex + 1) % Count;
		}

		public override int PreviousSegmentIndex(int segIdx)
		{
			return (SegmentCount + segIdx - 1) % SegmentCount;
		}

		public override int NextSegmentIndex(int segIdx)
		{
			return (segIdx + 1) % SegmentCount;
		}


		public bool PointInPolygon(Point p)
		{
			return PointInPolygon(p.X, p.Y);
		}

		public bool PointInPolygon(double x, double y)
		{
			if (!IsValid())
				return false;
			bool c = false;
			double x1, x2, y1, y2;
			double p1x = Points[0].X;
			double p1y = Points[0].Y;

			// Only consecutive stored pairs are tested, so the edge from the last point back to
			// the first takes part only when the first point is stored again at the end.
			for (int i = 1; i < Points.Count; i++)
			{
				var pt = Points[i];
				double p2x = pt.X;
				double p2y = pt.Y;

				if (p2x > p1x)
				{
					x1 = p1x; x2 = p2x; y1 = p1y; y2 = p2y;
				}
				else
				{
					x1 = p2x; x2 = p1x; y1 = p2y; y2 = p1y;
				}
				// The first half holds when x lies in the half-open span between the two x values,
				// so a shared vertex counts once. With x1 < x2 guaranteed there, the cross term is
				// true when the point lies below the edge.
				if (((p2x < x) == (x <= p1x)) && ((y - y1) * (x2 - x1) < (y2 - y1) * (x - x1)))
					c = !c;

				p1x = p2x;
				p1y = p2y;
			}
			return c;
		}

		public double ComputeArea()
		{
			// Trapezoid sum: each segment adds (A.Y + B.Y) * DeltaX, and half the total is the
			// signed area. Taking DeltaX as B.X − A.X, the unit square from FromExtent gets 2 from
			// its top edge and 0 from the rest, so its area is 1.
			double sum = 0;
			for (int q = 0; q < SegmentCount; q++)
			{
				var segment = Segments[q];
				var dx = segment.DeltaX;
				var r = segment.A.Y - 0;
				var s = segment.B.Y - 0;
				sum = sum + (r + s) * dx;
			}
			return sum * 0.50;
		}

		public Point ComputeCenterOfMass()
		{
			if (!IsValid())
				return Point.NullPoint;
			double cx = 0;
			double cy = 0;
			double A = 0;

			// For all vertices except last
			// If first is not repeated, it should be "SegmentCount" instead
			var pt0 = Points.First();
			// Fans triangles from the first point. r is twice each triangle's signed area and x, y
			// are three times its centroid, hence the division by 3A. For (0,0),(1,0),(1,1),(0,1),
			// both triangles give r = 1 and the centre is (3/6, 3/6) = (0.5, 0.5). A zero total
			// area yields NaN or infinity.
			for (int q = 1; q < PointCount - 1; q++)
			{
				var pt1 = Points[q];
				var pt2 = Points[q + 1];

				var x = pt0.X + pt1.X + pt2.X;
				var y = pt0.Y + pt1.Y + pt2.Y;
				var r = (pt1.X - pt0.X) * (pt2.Y - pt0.Y) - (pt2.X - pt0.X) * (pt1.Y - pt0.Y); // signed area of triangle
				cx += r * x;
				cy += r * y;
				A += r;
			}
			cx = cx / (3 * A);
			cy = cy / (3 * A);
			return new Point(cx, cy);
		}

		public bool Contains(Point Point)
		{
			return Contains(Point.X, Point.Y);
		}


		public bool ContainsAny(IList<Point> pts, double tol = 0)
		{
			// A zero tolerance uses the strict test. An empty list gives false.
			if (tol == 0)
			{
				for (int i = 0; i < pts.Count; i++)
				{
					if (Contains(pts[i]))
						return true;
				}
			}
			else
			{
				for (int i = 0; i < pts.Count; i++)
				{
					if (ContainsFuzzy(pts[i], tol))
						return true;
				}
			}

			return false;
		}

		public bool ContainsAny(IArray<Point> pts, double tol = 0)
		{
			if (tol == 0)
			{
				for (int i = 0; i < pts.Count; i++)
				{
					if (Contains(pts[i]))
						return true;
				}
			}
			else
			{
				for (int i = 0; i < pts.Count; i++)
				{
					if (ContainsFuzzy(pts[i], tol))
						return true;
				}
			}

			return false;
		}

		public bool ContainsAll(IList<Point> pts)
		{
			// An empty list gives true.
			for (int i = 0; i < pts.Count; i++)
			{
				if (!Contains(pts[i]))
					return false;
			}
			return true;
		}

		public bool ContainsAll(IArray<Point> pts)
		{
			for (int i = 0; i < pts.Count; i++)
			{
				if (!Contains(pts[i]))
					return false;
			}
			return true;
		}

		public bool ContainsAll(IList<Point> pts, double tol)
		{
			for (int i = 0; i < pts.Count; i++)
			{
				var pt = pts[i];
				if (!ContainsFuzzy(pt.X, pt.Y, tol))
					return false;
			}
			return true;
		}

		public bool Contains(double px, double py)
		{
			var ext = this.ComputeExtent();
			if (px < ext.MinX || px > ext.MaxX || py < ext.MinY || py > ext.MaxY)
				return false;

			// Counts edges that straddle px and lie below the point; an odd count means inside.
			// The half-open test counts a vertex shared by two edges once and never selects a
			// vertical edge, so InterpolatedY is not asked for one.
			int sum = 0;
			for (int i = 0; i < SegmentCount; i++)
			{
				var segment = Segments[i];
				if ((segment.A.X <= px && segment.B.X > px) || (segment.B.X <= px && segment.A.X > px))
				{
					if (py > segment.InterpolatedY(px))
						sum++;
				}
			}
			bool c = sum % 2 > 0;
			return c;
		}

		public bool ContainsFuzzy(Point ptm, double tol = 1E-05)
		{
			return ContainsFuzzy(ptm.X, ptm.Y, tol);
		}

		public bool ContainsFuzzy(double px, double py, double tol = 1E-05)
		{
			var ext = this.ComputeExtent();
			if (px + tol < ext.MinX || px - tol > ext.MaxX || py + tol < ext.MinY || py - tol > ext.MaxY)
				return false;


			int sum = 0;
			for (int i = 0; i < SegmentCount; i++)
			{
				var segment = Segments[i];
				// The span test, like the extent test, is widened by tol on both sides. A point
				// within tol of an edge, vertically or along a near-vertical edge, counts as
				// inside.
				if ((segment.A.X - tol <= px && segment.B.X + tol > px) || (segment.B.X - tol <= px && segment.A.X + tol > px))
				{
					var dy = segment.InterpolatedY(px) - py;
					if (Math.Abs(dy) < tol)
						return true;
					if (Math.Abs(segment.A.X - px) < tol && Math.Abs(segment.A.X - segment.B.X) < tol)
					{
						double maxY, minY;
						if (segment.A.Y > segment.B.Y)
						{ maxY = segment.A.Y; minY = segment.B.Y; }
						else
						{ maxY = segment.B.Y; minY = segment.A.Y; }
						if (py - tol < maxY && py + tol > minY)
							return true;
					}

					// dy < 0 means the edge passes below the point, the same parity rule as
					// Contains.
					if (dy < 0 && ((segment.A.X <= px && segment.B.X > px) || (segment.B.X <= px && segment.A.X > px)))
						sum++;
				}
			}
			bool c = sum % 2 > 0;
			return c;
		}

		public bool Contains(Polygon pgon)
		{
			return Contains(pgon as Polyline);
		}

		public bool Contains(Polyline pline)
		{
			// all are in the whole or completely within it, no overlapping polygons / this cannot intersect with the polygon
			if (!ContainsAll(pline.Points))
				return false;
			if (Intersects(pline))
				return false;
			return true;
		}

		public bool ContainsFuzzy(Polyline pline, double tol = 1E-05)
		{
			for (int i = 0; i < pline.PointCount; i++)
			{
				var pt = pline.Points[i];
				if (!ContainsFuzzy(pt, tol))
					return false;
			}
			if (Intersects(pline))
				return false;
			return true;
		}


		public bool Contains(Extent ext)
		{
			return this.Contains(Polygon.FromExtent(ext));
		}

		public bool AreaIntersects(Polygon pgon)
		{
			// if points from one polygon are within the interior of another
			if (ContainsAny(pgon.Points))
				return true;

			// if lines cross each other there is an area intersection.
			if (Intersects(pgon as Polyline))
				return true;

			// if none of the points from the other are within
			// and a single line doesn't strike this polygon then there is
			// either a complete containment or not at all
			if (pgon.ContainsAny((IList<Point>)this))
				return true;

			if (pgon.Intersects(this))
				return true;

			return false;
		}

		public bool AreaIntersects(Extent ext)
		{
			for (int i = 0; i < PointCount; i++)
			{
				if (ext.ContainsOrTouches(Points[i]))
					return true;
			}

			// Catches an extent lying wholly inside the polygon, where no polygon vertex is in the
			// extent and no edge crosses it.
			if (this.Contains(ext.UpperLeft)
				|| this.Contains(ext.UpperRight)
				|| this.Contains(ext.LowerLeft)
				|| this.Contains(ext.LowerRight))
				return true;

			if (Polygon.FromExtent(ext).Intersects(this))
				return true;

			return false;
		}

		public bool AreaIntersectsBuffered(Polygon pgon, double buffer)
		{
			// if points from one polygon are within the interior of another
			if (ContainsAny(pgon.Points, buffer))
				return true;

			// if lines cross each other there is an area intersection.
			if (Intersects(pgon as Polyline, buffer))
				return true;

			// if none of the points from the other are within
			// and a single line doesn't strike this polygon then there is
			// either a complete containment or not at all
			if (pgon.ContainsAny(Points, buffer))
				return true;

			return false;
		}

		public bool ContainsOrIntersects(Polyline pline)
		{
			if (!ComputeExtent().Overlaps(pline.ComputeExtent()))
				return false;
			if (ContainsAny(pline.Points) || Intersects(pline))
				return true;
			return false;
		}

		public bool SelfIntersects()
		{
			return SelfIntersectsBruteForce();
		}

		private bool SelfIntersectsBruteForce()
		{
			int N = SegmentCount;
			for (int i = 0; i < N; i++)
			{
				// j and k are the neighbours of i, wrapping around the ring. They share a vertex
				// with segment i and would always touch, so they are skipped. Every pair is tested
				// twice, giving O(N²) work.
				int j = i - 1;
				int k = i + 1;
				if (j == -1) j = N - 1;
				if (k > N - 1) k = 0;
				for (int n = 0; n < N; n++)
				{
					if (n != j && n != i && n != k)
					{
						if (Segments[i].Intersects(Segments[n], 1e-6))
							return true;
					}
				}
			}
			return false;
		}

		/// <summary>
		/// This clips a polyline according to the a set of boundaries.  
		/// The clipped result is then forced around the boundaries.
		/// </summary>
		/// <returns>Returns null if pline was invalid or lies completely outside the polygon.</returns>
		public List<Polyline> ClipPolyline(Polyline pline)
		{
			if (!Polyline.IsValidPolyline(pline))
				return null;
			List<Polyline> plines = new List<Polyline>();

			// get intersections of polyline segments and the polygon boundary
			List<LineIntersection> ptIntTuples = GetAllIntersections(pline).ToList<LineIntersection>();
			// With no boundary crossings the polyline is wholly in or wholly out, so its first
			// point decides both cases.
			if (ptIntTuples.IsNullOrEmpty())
			{
				// completely within the polygon, return the polyline as the sole
				// result.
				if (Contains(pline.First()))
				{
					plines.Add(pline.Clone());
					return plines;
				}
				// the polyline is completely outside the polygon, nothing to return
				else
				{
					return null;
				}
			}
			// the polyline and polygon boundary are intersecting
			else
			{
				// sort across multiple segment intersections and orders them according to increasing polyline distance
				ptIntTuples = ptIntTuples.OrderBy(ptint => ptint.BIntersection.SegmentIndex).ThenBy(ptint => ptint.BIntersection.Fraction).ToList<LineIntersection>();

				// The flag is true when the next crossing enters the polygon. A start inside means
				// the first crossing is an exit, so the flag starts false and the first piece runs
				// from the polyline start to that crossing.
				bool insidePolygon;
				if (Contains(pline.First()))
					insidePolygon = false;
				else
					insidePolygon = true;

				var prevIntersection = pline.FirstPointOnPolyline();

				// add the last point to the list of the partial pline points list,
				// in case the polyline terminates outside
				// the polygon, and we miss the transition if we don't store the end
				// temporarily
				for (int ii = 0; ii <= ptIntTuples.Count; ii++)
				{
					PointOnPolyline nextIntersection;
					if (ii == ptIntTuples.Count)
						nextIntersection = pline.LastPointOnPolyline();
					else
						nextIntersection = ptIntTuples[ii].BIntersection;

					// if entry, store the future points.
					if (insidePolygon)
					{
						prevIntersection = nextIntersection;
						insidePolygon = false;
					}
					// need to clip the part that is outside
					else
					{
						var clippedPline = new Polyline();

						// add the polygon point which corresponds to the intersection (make sure to get the precise location of the polygon
						// segment corresponding to the line intersection so there are no 'holes' in clipped result)
						clippedPline.Add(prevIntersection.Point);

						// get the points of the polyline
						int startKeepIdx = prevIntersection.SegmentIndex + 1;
						// A crossing at the very end of its segment sits on the next vertex, so
						// that vertex is skipped to avoid storing the same point twice.
						if (prevIntersection.Fraction > 0.9999)
							++startKeepIdx;

						// adjust for redundant point storage
						int endKeepIndex = nextIntersection.SegmentIndex;
						// Likewise, a crossing at the very start of its segment sits on that
						// segment's first vertex, which is then left out.
						if (nextIntersection.Fraction < 0.0001)
							--endKeepIndex;

						for (int idx = startKeepIdx; idx <= endKeepIndex; idx++)
							clippedPline.Add(pline.Points[idx]);

						// close the polygon with the exiting intersection
						clippedPline.Add(nextIntersection.Point);

						// add this polyline to the list of results
						plines.Add(clippedPline);

						insidePolygon = true;
					}
				}
				return plines;
			}
		}

		public List<Tuple<PointOnPolyline, PointOnPolyline>> EntryExitPoints(Polyline pline)
		{
			var intPts = pline.GetAllIntersections(this).Select(LineIntersection => LineIntersection.AIntersection).ToList();

			// Make sure the endpoints are in from start to finish.
			var start = pline.First();
			var end = pline.Last();
			// Endpoints inside are added so crossings pair up along the polyline as (0,1), (2,3),
			// and so on; an odd last point is dropped.
			if (Contains(start))
				intPts.Insert(0, pline.FirstPointOnPolyline());
			if (Contains(end))
				intPts.Add(pline.LastPointOnPolyline());

			// go through and add from even to even
			var clpAints = new List<Tuple<PointOnPolyline, PointOnPolyline>>();
			for (int ii = 0; ii <= intPts.Count - 2; ii += 2)
			{
				var clpInt0 = intPts[ii];
				var clpInt1 = intPts[ii + 1];

				clpAints.Add(new Tuple<PointOnPolyline, PointOnPolyline>(clpInt0, clpInt1));
			}
			return clpAints;
		}

		/// <summary>
		/// Gets the measure ranges (start, end) along the polyline
		/// of the parts that lie within the polygon.
		/// An empty list is returned if the polyline is invalid or lies
		/// completely outside of the polygon.
		/// </summary>
		public List<Tuple<double, double>> GetContainedSubsegments(Polyline polyline)
		{
			var subsegmentLenTuples = new List<Tuple<double, double>>();
			if (!Polyline.IsValidPolyline(polyline))
				return subsegmentLenTuples;

			// get intersections of polyline segments and the polygon boundary
			var ptIntTuples = GetAllIntersections(polyline).OrderBy(ptint => ptint.BIntersection.SegmentIndex).ThenBy(ptint => ptint.BIntersection.Fraction).ToList();
			bool inside = true;
			var seg = polyline.Segments.First();
			var pt = seg.A;
			double tol = 1E-05;

			// if the polyline begins AT the boundary, shift it in by the tolerance
			if (DistanceToPoint(pt) < tol)
			{
				pt = seg.PointAtDistance(tol);
				// drop the first intersection if it lies at the begin point
				if (ptIntTuples.Count > 0)
				{
					var firstInt = ptIntTuples.First();
					if (firstInt.BIntersection.SegmentIndex == 0 && firstInt.BIntersection.Fraction * seg.Length < tol)
						ptIntTuples.RemoveAt(0);
				}
			}

			// check if it begins inside
			// point is on polyline and is being tested
			if (Contains(pt))
			{
				if (ptIntTuples.Count == 0)
				{
					subsegmentLenTuples.Add(new Tuple<double, double>(0, polyline.ComputeLength()));
					return subsegmentLenTuples;
				}
				inside = true;
			}
			// point is on polyline, not not inside
			else
			{
				if (ptIntTuples.Count == 0)
					return subsegmentLenTuples;
				inside = false;
			}

			// precompute lengths of segments to improve performance
			double[] segLengths = polyline.CumulativeSegmentLengths();

			// populate tuples
			double startMeasure = 0;
			for (int ii = 0; ii <= ptIntTuples.Count - 1; ii++)
			{
				var ptInt = ptIntTuples[ii];

				int segIdx = ptInt.BIntersection.SegmentIndex;                // index of segment on polyline
				double alpha = ptInt.BIntersection.Fraction;              // point location on segment
				// The crossing's measure is its share of its own segment plus the cumulative
				// length before that segment. With segments of length 3 and 4 and a crossing at
				// fraction 0.5 of segment 1, it is 2 + 3 = 5.
				double pMeasure = polyline.Segments[segIdx].Length * alpha;  // distance along segment
				if (segIdx != 0)
					pMeasure = pMeasure + segLengths[segIdx - 1];          // distance along cumulative polyline (not just segment)

				// Needs to go inside to outside, starting at section
				// So if inside, collects lengths.
				if (inside)
				{
					// Zero-length ranges are not recorded.
					if (startMeasure != pMeasure)
						subsegmentLenTuples.Add(new Tuple<double, double>(startMeasure, pMeasure));
					inside = false;
				}
				else
				{
					startMeasure = pMeasure;
					inside = true;
				}
			}
			// A polyline still inside after its last crossing contributes a range up to its full
			// length.
			if (inside && startMeasure != polyline.ComputeLength())
				subsegmentLenTuples.Add(new Tuple<double, double>(startMeasure, polyline.ComputeLength()));
			return subsegmentLenTuples;
		}


		/// <summary>Reverses a clockwise ring so that it runs counter-clockwise.</summary>
		public void EnsureCounterClockwise()
		{
			if (PolygonOrientation() == Orientation.Clockwise)
				Reverse();
		}

		public Orientation PolygonOrientation()
		{
			// positive signed area is clockwise
			if (ComputeArea() > 0)
				return Orientation.Clockwise;
			// negative is counter clockwise
			else
				return Orientation.CounterClockwise;
		}

		public bool PointCloseToPerimeter(Point point, double nearDistance)
		{
			// Test every segment in the polygon against the given point
			// versus the given distance away.  Brute force!
			for (int i = 0; i < SegmentCount; i++)
			{
				if (Segments[i].DistanceToPoint(point) < nearDistance)
					return true;
			}

			return false;
		}

		public bool PointCloseToPerimeter(Point point, double nearDistance, DataStructures.SpatialIndex<int> segmentSpatialIndex)
		{
			// check the possible bins
			var range = segmentSpatialIndex.Raster.GetPixelRange(
				Geospatial.Vectors.Extent.CenteredOn(point, 2 * nearDistance),
				Geospatial.Rasters.PixelRangeOptions.PartialPixelCovered);
			for (int i = range.MinRow; i <= range.MaxRow; i++)
			{
				for (int j = range.MinCol; j <= range.MaxCol; j++)
				{
					var idxs = segmentSpatialIndex.Bin(i, j);
					if (idxs != null)
					{
						foreach (var idx in idxs)
						{
							var segment = Segments[idx];
							if (segment.DistanceToPoint(point) < nearDistance)
								return true;
						}
					}
				}
			}

			return false;
		}

	


		public int GetTravelDirection(PointOnPolyline startPoP, PointOnPolyline midPoP, PointOnPolyline endPoP)
		{
			if (IsPointBetweenCCW(startPoP, midPoP, endPoP))
				return 1; // ccw
			else
				return -1; // cw
		}

		public int GetTravelDirectionShortestArc(PointOnPolyline startPoP, PointOnPolyline endPoP)
		{
			var d1 = DistanceAlong(startPoP);
			var d2 = DistanceAlong(endPoP);
			var len = ComputeLength();
			// Forward distance around the ring. With length 10, d1 = 8 and d2 = 2, it is 2 − 8 +
			// 10 = 4, which is at most half, so the result is 1. An exact half also gives 1.
			var dist12 = d2 - d1;
			if (dist12 < 0)
				dist12 += len;
			if (dist12 <= 0.5 * len)
				return 1; // ccw
			else
				return -1; // cw
		}


		public bool IsPointBetweenCCW(PointOnPolyline startPoP, PointOnPolyline midPoP, PointOnPolyline endPoP)
		{
			if (startPoP.SegmentIndex == endPoP.SegmentIndex)
			{
				if (startPoP.Fraction == endPoP.Fraction) // same point
				{
					if (midPoP.SegmentIndex == startPoP.SegmentIndex && midPoP.Fraction == startPoP.Fraction)
						return true;
					else
						return false;
				}
				else if (startPoP.Fraction < endPoP.Fraction)
				{
					if (midPoP.SegmentIndex == startPoP.SegmentIndex && midPoP.Fraction > startPoP.Fraction && midPoP.Fraction < endPoP.Fraction)
						return true;
					else
						return false;
				}
				else
				{
					// Start after end on one segment: the forward path wraps the whole ring, so
					// mid is between them unless it sits in the gap from end to start on that
					// segment.
					if (midPoP.SegmentIndex == startPoP.SegmentIndex && midPoP.Fraction > endPoP.Fraction && midPoP.Fraction < startPoP.Fraction)
						return false;
					else
						return true;
				}
			}
			// Walks segments forward from start, wrapping past the last one, and answers by
			// whichever of mid's or end's segment it meets first. Indices outside [0,
			// SegmentCount) are never matched by the walk.
			int seg = startPoP.SegmentIndex;
			while (true)
			{
				if (seg == SegmentCount)
					seg = 0;

				if (seg == midPoP.SegmentIndex)
				{
					if (midPoP.SegmentIndex == startPoP.SegmentIndex)
					{
						if (midPoP.Fraction > startPoP.Fraction)
							return true;
						else return false;
					}
					else if (midPoP.SegmentIndex == endPoP.SegmentIndex)
					{
						if (midPoP.Fraction < endPoP.Fraction)
							return true;
						else return false;
					}
					else
					{
						return true;
					}
				}
				else if (seg == endPoP.SegmentIndex)
					return false;

				seg = seg + 1;
				continue;
			}
		}

		public bool IsVertexVerticallyBetweenNeighbors(int ptIndex)
		{
			var y = Points[ptIndex].Y;
			var pi1 = NextPointIndex(ptIndex);
			var pi0 = PreviousPointIndex(ptIndex);
			var dy1 = Points[pi1].Y - y;
			var dy0 = Points[pi0].Y - y;
			// True when one neighbour is above and the other below. With one neighbour level, the
			// vertex counts only if the other neighbour is above, so a flat step counts once. Both
			// level gives false.
			if (dy1 == 0 && dy0 == 0)
				return false;
			if (dy1 == 0)
				return dy0 > 0;
			if (dy0 == 0)
				return dy1 > 0;
			return !(Math.Sign(dy1) == Math.Sign(dy0));
		}

		public bool Rasterize(Rasters.RasterDefinition raster, bool[] mask, Rasters.PixelRangeOptions rangeOption = Rasters.PixelRangeOptions.CenterPixelCovered)
		{
			// Cell indices from the rasterizer index mask directly, so mask needs one entry per
			// raster cell. The result becomes true once any callback runs, even one that writes
			// false.
			bool cellsSet = false;
			if (raster.Overlaps(ComputeExtent()))
			{
				var rasterizer = new Rasterizers.PolygonRasterizer(raster);
				Action<int> update = (n) =>
				{
					mask[n] = true;
					cellsSet = true;
				};
				// Any other option value leaves mask unchanged and returns false.
				if (rangeOption == Rasters.PixelRangeOptions.CenterPixelCovered)
				{
					rasterizer.Rasterize(this, update);
				}
				else if (rangeOption == Rasters.PixelRangeOptions.PartialPixelCovered)
				{
					rasterizer.RasterizePartialPixel(this, update);
				}
				else if (rangeOption == Rasters.PixelRangeOptions.CompletePixelCovered)
				{
					// Only this option can clear cells: a fill of false overwrites earlier values.
					Action<int, bool> update2 = (n, fill) =>
					   {
						   mask[n] = fill;
						   cellsSet = true;
					   };

					rasterizer.RasterizeCompletePixel(this, update2);
				}
			}

			return cellsSet;
		}

		public bool RasterizeOnto<T>(Rasters.RasterDefinition raster, T[] mask, T setValue, Rasters.PixelRangeOptions rangeOption = Rasters.PixelRangeOptions.CenterPixelCovered) where T : struct
		{
			bool cellsSet = false;
			if (raster.Overlaps(ComputeExtent()))
			{
				var rasterizer = new Rasterizers.PolygonRasterizer(raster);
				Action<int> update = (n) =>
				{
					mask[n] = setValue;
					cellsSet = true;
				};
				if (rangeOption == Rasters.PixelRangeOptions.CenterPixelCovered)
				{
					rasterizer.Rasterize(this, update);
				}
				else if (rangeOption == Rasters.PixelRangeOptions.PartialPixelCovered)
				{
					rasterizer.RasterizePartialPixel(this, update);
				}
				else if (rangeOption == Rasters.PixelRangeOptions.CompletePixelCovered)
				{
					Action<int, bool> update2 = (n, fill) =>
					{
						// Cells not filled are reset to default(T), overwriting their earlier
						// contents.
						if (fill)
							mask[n] = setValue;
						else
							mask[n] = default(T);
						cellsSet = true;
					};

					rasterizer.RasterizeCompletePixel(this, update2);
				}
			}

			return cellsSet;
		}



		public override void Filter(double tolerance)
		{
			base.Filter(tolerance);
		}

		public override void Filter(double tolerance, int first, int last)
		{
			base.Filter(tolerance, first, last);
		}



		/// <summary>
		/// Makes the area of the polygon positive valued by
		/// reversing the order of points if it is negative.
		/// </summary>
		public void EnsurePositiveArea()
		{
			// With fewer than three points Area is NaN, the comparison is false, and nothing is
			// reversed.
			if (Area < 0)
				Reverse();
		}

		/// <summary>
		/// Makes the area of the polygon negative valued by
		/// reversing the order of points if it is positive.
		/// </summary>
		public void EnsureNegativeArea()
		{
			if (Area > 0)
				Reverse();
		}

		public Polygon CloneFiltered(double tolerance)
		{
			var result = Clone();
			result.Filter(tolerance);
			return result;
		}

		public Polygon CloneFilteredIterative(int iterationCount, int targetPointCount)
		{
			if (PointCount <= targetPointCount)
				return Clone();

			// Unfiltered copy of the points, returned when no threshold brackets the target.
			List<Point> pts = new List<Point>();
			this.CopyTo(pts);

			// start with a threshold of 1
			double left = 1;
			double right;
			Polygon result = null;
			var poly = CloneFiltered(left);
			if (poly.PointCount == targetPointCount)
				return poly;
			// The search assumes a larger tolerance never leaves more points. Starting from 1, it
			// halves or doubles at most 100 times until the target is bracketed; 100 halvings
			// reach 2^-100.
			bool bracketed = false;
			// need to go left (lower threshold)
			if (poly.PointCount < targetPointCount)
			{
				// left is still with target, so it can be used as the failsafe.
				// right needs to be farther out
				right = left;
				result = poly;

				// try 100 times
				double newThreshold = left;
				for (int iter = 0; iter < 100; iter++)
				{
					newThreshold = newThreshold / 2;
					poly = CloneFiltered(newThreshold);

					if (poly.PointCount == targetPointCount)
						return poly;
					else if (poly.PointCount < targetPointCount)
					{
						left = newThreshold;
						result = poly;
					}
					else
					{
						right = newThreshold;
						bracketed = true;
						break;
					}
				}

				// If it couldn't be found, return an unfiltered copy.
				// Create a new one so as to not mess up the current spot
				if (!bracketed)
					return new Polygon(pts);
			}
			else
			{
				right = left;
				double newThreshold = left;
				for (int iter = 0; iter < 100; iter++)
				{
					newThreshold = newThreshold * 2;
					poly = CloneFiltered(newThreshold);

					if (poly.PointCount == targetPointCount)
						return poly;
					else if (poly.PointCount > targetPointCount)
					{
						right = newThreshold;
					}
					else
					{
						left = newThreshold;
						result = poly;
						bracketed = true;
						break;
					}
				}

				// If it couldn't be found, return an unfiltered copy.
				// Create a new one so as to not mess up the current spot
				if (!bracketed)
					return new Polygon(pts);
			}

			// at this point, there were at least point count coming in, 
			// but a value was found to reduce enough
			for (int iter = 0; iter < iterationCount; iter++)
			{
				// left always holds a threshold that gave fewer points than the target, and right
				// holds one that gave more. After halving, left is numerically above right, which
				// the midpoint does not care about. result keeps the last under-target filter.
				double middle = (right + left) / 2.0;
				poly = CloneFiltered(middle);

				if (poly.PointCount == targetPointCount)
					return poly;
				else if (poly.PointCount > targetPointCount)
				{
					right = middle;
				}
				else
				{
					left = middle;
					result = poly;
				}
			}
			// When the iterations run out without an exact match, the polygon returned has fewer
			// points than the target, never more.
			return result;
		}

		public Polygon FilterByArea(int maxPoints, bool usePseudoPQueue = true, int pQueueSize = 1000)
		{
			// make sure validity is held up
			if (maxPoints < 3)
				maxPoints = 3;

			// make a capored list to limit find and remove cost of priority search.
			Polygon reduced = new Polygon(maxPoints);
			this.CopyTo(reduced);

			// build the queue and keep it updated as the minimize removes points to keep all of them valid.
			// the Visvalingam method is O(N) instead of O(N logN)
			if (usePseudoPQueue)
			{
				var queue = new Geospatial.DataStructures.PseudoPriorityQueue(null, pQueueSize);
				for (int ii = 0; ii < reduced.PointCount; ii++)
				{
					// Each point's weight is the area of the triangle it forms with its
					// neighbours; the first and last stored points get double.MaxValue and are
					// never removed.
					double area2 = reduced.GetTriangleArea(ii);
					queue.TryAdd(ii, area2);
				}
				while (reduced.PointCount > maxPoints)
				{
					// get nearest pseudo priority
					var idx = queue.TakeMin();
					// -1 means the queue has no usable entry, so it is rebuilt from the current
					// areas before taking again.
					if (idx == -1)
					{
						queue.Regenerate();
						for (int ii = 0; ii < reduced.PointCount; ii++)
						{
							double area2 = reduced.GetTriangleArea(ii);
							queue.TryAdd(ii, area2);
						}
						idx = queue.TakeMin();
					}

					// remove from the polygon
					reduced.RemoveAt(idx);

					// update values
					queue.NotifyValueChanged(idx - 1, reduced.GetTriangleArea(idx - 1));
					queue.NotifyValueChanged(idx, reduced.GetTriangleArea(idx));
				}
			}
			else
			{
				List<double> areasHold = new List<double>();
				for (int ii = 0; ii < this.PointCount; ii++)
				{
					double area2 = reduced.GetTriangleArea(ii);
					areasHold.Add(area2);
				}

				while (reduced.PointCount > maxPoints)
				{
					// get nearest pseudo priority
					int jj = 0;
					for (int ii = 1; ii < reduced.PointCount; ii++)
					{
						if (areasHold[ii] < areasHold[jj])
							jj = ii;
					}

					// remove from the polygon
					reduced.RemoveAt(jj);
					areasHold.RemoveAt(jj);

					// update values
					if (areasHold[jj - 1] < double.MaxValue)
						areasHold[jj - 1] = reduced.GetTriangleArea(jj - 1);
					if (areasHold[jj] < double.MaxValue)
						areasHold[jj] = reduced.GetTriangleArea(jj);
				}
			}

			return reduced;
		}

		private double GetTriangleArea(int idx)
		{
			// endpoints are kept
			if (idx == 0 || idx == Count - 1)
				return double.MaxValue;

			Point pt0 = this[idx - 1];
			Point pt1 = this[idx];
			Point pt2 = this[idx + 1];
			double area2 = Math.Abs(Vector.CrossProduct(pt0, pt1, pt2) / 2);
			return area2;
		}

		// the arrays will resize 
		private bool ClipPolygon(IExtent ie, int startIndex, int endIndex, ref int nc, ref double[] cx, ref double[] cy)
		{
			// clip this polygon with the extent and returns the number of points (nc) and the clipped polygon's
			// coordinates in the arrays (cx, cy).
			// cx and cy are resized to hold (np)*3 doubles if they are too small,
			// where np is number of points clipped.
			//
			// uses Sutherland-Hodgman algorithm

			var ext = ie.Extent;

			nc = 0;
			// Each edge adds at most three points, so three slots per input point always suffice;
			// clipping indices 0 to 3 reserves 12.
			int arraySize = ((endIndex - startIndex + 1) * 3);
			if (cx == null || cx.Length < arraySize)
				cx = new double[arraySize - 1 + 1];
			if (cy == null || cy.Length < arraySize)
				cy = new double[arraySize - 1 + 1];

			if (!IsValid())
				return false;

			for (int ii = startIndex; ii <= endIndex; ii++)
			{
				// default, go to start
				double incX, incY;
				if (ii < endIndex)
				{
					incX = Points[ii + 1].X - Points[ii].X;
					incY = Points[ii + 1].Y - Points[ii].Y;
				}
				else
				{
					incX = Points[startIndex].X - Points[ii].X;
					incY = Points[startIndex].Y - Points[ii].Y;
				}

				// alpha parameter from 0 - 1, 0 is origina point 1, 
				double minXAlpha, maxXAlpha;
				// For an edge moving toward +X, the first X boundary it meets is MinX and the last
				// is MaxX; for one moving toward -X they swap. A vertical edge right of the extent
				// is handled as moving toward +X.
				if (incX > 0 || (incX == 0 && Points[ii].X > ext.MaxX))
				{
					minXAlpha = ext.MinX;
					maxXAlpha = ext.MaxX;
				}
				else
				{
					minXAlpha = ext.MaxX;
					maxXAlpha = ext.MinX;
				}

				double minYAlpha, maxYAlpha;
				if (incY > 0 | (incY == 0 & Points[ii].Y > ext.MaxY))
				{
					minYAlpha = ext.MinY;
					maxYAlpha = ext.MaxY;
				}
				else
				{
					minYAlpha = ext.MaxY;
					maxYAlpha = ext.MinY;
				}

				double xLowIntercept, yLowIntercept;
				// Double.MinValue for a zero increment keeps that axis from ever bounding the
				// entry parameter.
				if (incX != 0)
					xLowIntercept = (minXAlpha - Points[ii].X) / incX;
				else
					xLowIntercept = Double.MinValue;

				if (incY != 0)
					yLowIntercept = (minYAlpha - Points[ii].Y) / incY;
				else
					yLowIntercept = Double.MinValue;

				double lowInt;
				double highInb;

				if (xLowIntercept < yLowIntercept)
				{
					lowInt = xLowIntercept;
					highInb = yLowIntercept;
				}
				else
				{
					lowInt = yLowIntercept;
					highInb = xLowIntercept;
				}

				// Parameters run from 0 at Points[ii] to 1 at the next vertex. A lowInt above 1
				// means the edge ends before reaching the first boundary, so it adds nothing.
				if (1 >= lowInt)
				{
					if (0 < lowInt)
						ClipPolygonAdd(minXAlpha, minYAlpha, ref nc, ref cx, ref cy);

					if (1 >= highInb)
					{
						double xHighIntercept;
						if (incX != 0)
							xHighIntercept = (maxXAlpha - Points[ii].X) / incX;
						else if (ext.MinX <= Points[ii].X & Points[ii].X <= ext.MaxX)
							xHighIntercept = Double.MaxValue;
						else
							xHighIntercept = Double.MinValue;

						double yHighIntercept;
						if (incY != 0)
							yHighIntercept = (maxYAlpha - Points[ii].Y) / incY;
						else if (ext.MinY <= Points[ii].Y & Points[ii].Y <= ext.MaxY)
							yHighIntercept = Double.MaxValue;
						else
							yHighIntercept = Double.MinValue;

						double highMinInt;
						if (xHighIntercept < yHighIntercept)
							highMinInt = xHighIntercept;
						else
							highMinInt = yHighIntercept;

						if (0 < highInb | 0 < highMinInt)
						{
							if (highInb <= highMinInt)
							{
								if (0 < highInb)
								{
									// X intercept is greater than Y intercept
									if (xLowIntercept > yLowIntercept)
										ClipPolygonAdd(minXAlpha, Points[ii].Y + xLowIntercept * incY, ref nc, ref cx, ref cy);
									else
										ClipPolygonAdd(Points[ii].X + yLowIntercept * incX, minYAlpha, ref nc, ref cx, ref cy);
								}

								if (1 > highMinInt)
								{
									if (xHighIntercept < yHighIntercept)
										ClipPolygonAdd(maxXAlpha, Points[ii].Y + xHighIntercept * incY, ref nc, ref cx, ref cy);
									else
										ClipPolygonAdd(Points[ii].X + yHighIntercept * incX, maxYAlpha, ref nc, ref cx, ref cy);
								}
								else
								{
									if (ii < endIndex)
										ClipPolygonAdd(Points[ii + 1].X, Points[ii + 1].Y, ref nc, ref cx, ref cy);
									else
										ClipPolygonAdd(Points[startIndex].X, Points[startIndex].Y, ref nc, ref cx, ref cy);
								}
							}
							else
							{
								if (xLowIntercept > yLowIntercept)
									ClipPolygonAdd(minXAlpha, maxYAlpha, ref nc, ref cx, ref cy);
								else
									ClipPolygonAdd(maxXAlpha, minYAlpha, ref nc, ref cx, ref cy);
							}
						}
					}
				}
			}

			// Fewer than three clipped points do not form a polygon.
			return nc > 2;
		}

		private void ClipPolygonAdd(double x, double y, ref int nc, ref double[] cx, ref double[] cy)
		{
			cx[nc] = x;
			cy[nc] = y;
			nc = nc + 1;
		}

		public override Polyline Subsection(PointOnPolyline startPoint, PointOnPolyline endPoint)
		{
			return PointsBetweenInclusive(startPoint, endPoint);
		}

		public Polyline PointsBetweenInclusive(PointOnPolyline startPoint, PointOnPolyline endPoint)
		{
			Polyline pline = new Polyline();
			pline.Add(startPoint.Point);
			pline.AddRange(PointsBetweenExclusive(startPoint, endPoint).Points);
			// At fraction 0 the end point is the vertex at endPoint.SegmentIndex, which the
			// exclusive list already ends with, so it is added only when it lies past that vertex.
			if (endPoint.Fraction > 0)
				pline.Add(endPoint.Point);
			return pline;
		}

		public Polyline PointsBetweenExclusive(PointOnPolyline startPoint, PointOnPolyline endPoint)
		{
			Polyline pline = new Polyline();

			// same point check
			if (startPoint.Equals(endPoint))
				return pline;

			// Without wrapping, this takes the vertices after start's segment up to the first
			// vertex of end's segment. Otherwise it runs past the last point and resumes at index
			// 0. Equal points give an empty list, not the whole ring.
			if (startPoint.LessThan(endPoint))
			{
				for (int ii = startPoint.SegmentIndex + 1; ii <= endPoint.SegmentIndex; ii++)
				{
					pline.Add(Points[ii]);
				}
			}
			else
			{
				for (int ii = startPoint.SegmentIndex + 1; ii < Count; ii++)
				{
					pline.Add(Points[ii]);
				}
				for (int ii = 0; ii <= endPoint.SegmentIndex; ii++)
				{
					pline.Add(Points[ii]);
				}
			}
			return pline;
		}

		public Tin ComputeTin()
		{
			var tpp = new TriangulationParameters() { Tolerance = this.AreaTolerance };
			var tin = DelaunayTinFactory.ComputeDevelopmentTin(this, null, null, tpp);
			return tin;
		}

		public Polygon Clone()
		{
			// The constructor is chosen so that absent Z or M values stay absent in the copy.
			if (HasZ && HasM)
				return new Polygon(_points, _z, _m);
			if (HasZ)
				return new Polygon(_points, _z);
			if (HasM)
				return new Polygon(_points, null, _m);
			return new Polygon(_points);
		}

		public Polygon CloneReversed()
		{
			// Each parallel list is reversed along with the points, so Z and M stay paired with
			// their vertices.
			if (HasZ && HasM)
				return CreateWithBuffer(_points.AsEnumerable().Reverse().ToList(), _z.AsEnumerable().Reverse().ToList(), _m.AsEnumerable().Reverse().ToList());
			if (HasZ)
				return CreateWithBuffer(_points.AsEnumerable().Reverse().ToList(), _z.AsEnumerable().Reverse().ToList(), null);
			if (HasM)
				return CreateWithBuffer(_points.AsEnumerable().Reverse().ToList(), null, _m.AsEnumerable().Reverse().ToList());
			return CreateWithBuffer(_points.AsEnumerable().Reverse().ToList(), null, null);
		}

		#region Serialization

		public void Stream(BinaryWriter bw)
		{
			// Only X and Y are written, interleaved; Z and M are not kept.
			var p = new double[Points.Count * 2];
			for (int i = 0; i < Points.Count; i++)
			{
				p[i * 2] = Points[i].X;
				p[i * 2 + 1] = Points[i].Y;
			}

			Pipe.WriteArray(bw, p);
		}


		public static Polygon Stream(BinaryReader br)
		{
			double[] p = Pipe.ReadArray<double>(br);
			// An empty array reads back as null, not as an empty polygon.
			if (p.Count() == 0)
				return null;
			// An odd count drops the last value: 7 doubles give 3 points.
			int pointCount = (int)(p.Length / 2);
			var arc = new Polygon(pointCount);
			for (int i = 0; i < pointCount; i++)
			{
				arc.Add(new Point(p[i * 2], p[i * 2 + 1]));
			}
			return arc;
		}


		#endregion

	}
}
