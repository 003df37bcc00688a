using System;
using System.Collections.Generic;
using System.Diagnostics.Tracing;
using System.Linq;
using Utility.Progress;

namespace Geospatial.Vectors
{
	/// <summary>
	/// Inserts points and constraint segments into an existing Tin by splitting triangles in place.
	/// A triangle becomes three fan triangles, and an edge's triangles each become two. No other
	/// triangles are reshaped.
	/// </summary>
	public class SimpleTinInsertion : TriangulationStage
	{
		public SimpleTinInsertion(Tin tin)
			: base(tin, null)
		{
		}

		/// <summary>
		/// Each point goes through the public InsertPoint, so each one is shifted by
		/// _normalizedOffset.
		/// </summary>
		public static void InsertPoints(Tin tin, IList<Point> points)
		{
			var factory = new SimpleTinInsertion(tin);
			for (var i = 0; i < points.Count; i++)
			{
				factory.InsertPoint(points[i]);
			}
		}

		public int InsertPoint(Point pt)
		{
			return (InsertPoint(new Point4D(pt, _tin.ZFillValue, _tin.MFillValue)));
		}

		public int InsertPoint(Point3D pt)
		{
			return (InsertPoint(new Point4D(pt, _tin.MFillValue)));
		}

		public int InsertPoint(Point4D pt)
		{
			// Public entry points take untranslated coordinates. Callers that have already applied
			// _normalizedOffset must pass translate = false, or the offset is applied twice.
			return InsertPointInternal(pt, true, out var _);
		}

		/// <summary>
		/// Returns the index of the point that the query point insertion maps to.  If
		/// an existing point lies within tolerance, its index is returned and no new point
		/// is added.  Otherwise the index of the newly added point is returned.  If no
		/// triangle was found for the point, -1 is returned.
		/// </summary>
		private int InsertPointInternal(Point4D pt, bool translate, out int nearTriIdx)
		{
			if (translate)
			{
				pt = pt.Translate(_normalizedOffset);
			}

			var pt2d = pt.AsPoint2D();

			// Besides the containing triangle, this reports an existing point or an edge lying
			// within tolerance of pt2d. Those cases are handled first, so no near-duplicate point
			// or near-degenerate triangle is created.
			int warmTriIdx = _tin.FindTriangleCheckNearbyCornersAndEdges(pt2d, _triParams.Tolerance, out int existingPointIdx, out EdgeDefinition ed);

			if (warmTriIdx == -1)
			{
				nearTriIdx = -1;
				return (-1);
			}

			if (existingPointIdx >= 0)
			{
				nearTriIdx = warmTriIdx;
				return (existingPointIdx);
			}

			if (!ed.IsNull())
			{
				SplitEdge(ed, pt);
			}
			else
			{
				SimpleInsert(warmTriIdx, pt);
			}

			nearTriIdx = warmTriIdx;
			// SplitEdge and SimpleInsert each append exactly one point, so the new point is always
			// the last index.
			return (_tin.PointCount - 1);
		}

		public void InsertSegments(IReadOnlyList<Segment> segments, bool? isPerimeter = null, bool? isBreakline = null)
		{
			foreach (var segment in segments)
			{
				InsertSegment(segment, isPerimeter, isBreakline);
			}
		}

		public void InsertSegment(Segment segment, bool? isPerimeter = null, bool? isBreakline = null)
		{
			InsertSegment(new Segment4D(new Point4D(segment.A, _tin.ZFillValue, _tin.MFillValue), new Point4D(segment.B, _tin.ZFillValue, _tin.MFillValue)), isPerimeter, isBreakline);
		}

		public void InsertSegment(Point a, Point b, bool? isPerimeter = null, bool? isBreakline = null)
		{
			InsertSegment(new Segment(a, b), isPerimeter, isBreakline);
		}

		/// <summary>
		/// Walks from segment.A towards segment.B, adding points where the segment crosses or ends
		/// inside triangles. Edges are flagged only when at least one of the two flags has a value.
		/// </summary>
		public void InsertSegment(Segment4D segment, bool? isPerimeter = null, bool? isBreakline = null)
		{
			// This vector needs to be exactly the segment, between the start point and the end point
			// for consideration.  However, we need to start at the segment's start point,
			// so we should find the triangle containing candidate.A, splitting if appropriate.

			segment = segment.Translate(_normalizedOffset);

			// The segment was already translated above, so translation is turned off here.
			int pt0 = InsertPointInternal(segment.A, false, out var warmTriIdx);

			if (pt0 < 0)
			{
				return;
			}

			var pt1pt = segment.B.AsPoint2D();
			int iterations = 0;
			// Bounds the walk. Taking more steps than there are triangles throws below instead of
			// looping forever.
			var maxIterations = _tin.TriangleCount;

			do
			{
				// pt0 is an Existing point we are trying to connect to the new segment.B
				// warmTriIdx contains this point in a series of triangles.

				_tin.FindExit(pt0, warmTriIdx, pt1pt, _triParams.Tolerance, out var ed, out int newTriIdx);
				// After calling findExit, either ed is an interesecting edge definition
				// or newTriIdx is a triangle containing the end point.

				if (newTriIdx >= 0)
				{
					// We found the end point.  Isert the candidate end point and the edges.

					var triDef = _tin.TriangleDefinition[newTriIdx];
					// Edge of the found triangle facing pt0. Where B lies relative to it decides
					// between inserting B, crossing the edge, or snapping B onto it.
					int oppositePointIdx = triDef.OppositeE012FromPoint(pt0);
					EdgeDefinition ed2 = _tin.GetEdgeDefinition(newTriIdx, oppositePointIdx);
					var s = _tin.Edge(newTriIdx, oppositePointIdx);

					var dist = s.PerpendicularSignedDistance(pt1pt);

					// Positive distance means B is strictly inside the triangle, on pt0's side of
					// the far edge.
					if (dist > _triParams.Tolerance)
					{
						SimpleInsert(newTriIdx, segment.B);
						if (isBreakline.HasValue || isPerimeter.HasValue)
						{
							int newPt1Idx = _tin.PointCount - 1;
							// After SimpleInsert, the edge pt0-new point lies in slot newTriIdx or
							// in the last appended triangle. If pt0 was p0 or p2 it is in
							// newTriIdx; if it was p1 it is in the last slot.
							EdgeDefinition ed2Import = _tin.TryGetEdgeDefinition(newTriIdx, pt0, newPt1Idx);
							if (ed2Import.IsNull())
							{
								ed2Import = _tin.TryGetEdgeDefinition(_tin.TriangleCount - 1, pt0, newPt1Idx);

								if (ed2Import.IsNull())
								{
									throw (new Exception("Bad Tin definition"));
								}
							}

							_tin.SetEdgeFlags(ed2Import, isPerimeter, isBreakline);
						}

						return;
					}

					if (dist < -_triParams.Tolerance)
					{

						// The segment we are inserting crosses this triangle.
						// Create a new edge in this triangle from pt0 to the intersection.

						var tmpTestSeg = new Segment(_tin.Points[pt0], pt1pt);
						// The segment leaves the triangle through the far edge. Splitting at the
						// crossing point makes an edge pt0-crossing, which is flagged, and the
						// walk resumes from that point.
						s.IntersectPoint(tmpTestSeg, out double x, out double y, out _, out _);
						SplitEdge(ed2, new Point(x, y));

						int newPtIdx = _tin.PointCount - 1;
						if (isBreakline.HasValue || isPerimeter.HasValue)
						{
							EdgeDefinition ed3 = _tin.GetEdgeDefinition(newTriIdx, pt0, newPtIdx);
							_tin.SetEdgeFlags(ed3, isPerimeter, isBreakline);
						}

						pt0 = newPtIdx;

						warmTriIdx = newTriIdx;
						continue;
					}

					// Colinear
					var nearestPt = s.NearestPoint(pt1pt);
					SplitEdge(ed2, nearestPt);

					if (isBreakline.HasValue || isPerimeter.HasValue)
					{
						int newPtIdx = _tin.PointCount - 1;

						EdgeDefinition ed3 = _tin.GetEdgeDefinition(newTriIdx, pt0, newPtIdx);
						_tin.SetEdgeFlags(ed3, isPerimeter, isBreakline);
					}

					return;
				}

				// ed contains pt0 (see OtherPoint below) and runs along the segment direction. Its
				// length is compared with the distance from pt0 to B.
				var tmpTestSegment = _tin.Edge(ed);
				var len0 = tmpTestSegment.Length;
				var tmpTestSegment2 = new Segment(_tin.Points[pt0], pt1pt);

				var len1 = tmpTestSegment2.Length;


				// pt0 and pt1 are at least _triParams.Tolerance apart. (or we would have found them).

				if (len1 < len0 - _triParams.Tolerance) // We cannot ==, because we could get into an endless loop
				{
					// The end point (pt1) is closer than this edge is.  So
					// take the nearest point on the edge, then connect pt0 to the new point.

					var nearestPt = tmpTestSegment.NearestPoint(pt1pt, out _);
					SplitEdge(ed, nearestPt);

					if (isBreakline.HasValue || isPerimeter.HasValue)
					{
						int newPtIdx = _tin.PointCount - 1;

						// The new edge pt0-new point is in one of the two original triangles or
						// the two that SplitEdge appended.
						EdgeDefinition ed2Import = _tin.TryGetEdgeDefinition(pt0, newPtIdx, ed.ATriangleIndex, ed.BTriangleIndex, _tin.TriangleCount - 1, _tin.TriangleCount - 2);
						if (ed2Import.IsNull())
						{
							throw (new Exception("Bad Triangulation"));
						}
						_tin.SetEdgeFlags(ed2Import, isPerimeter, isBreakline);
					}

					return;
				}

				// The edge ends before B: flag the whole edge and continue from its far end.
				if (len0 < len1 - _triParams.Tolerance)
				{
					// The edge is closer. So just connect to the edge
					if (isBreakline.HasValue || isPerimeter.HasValue)
					{
						_tin.SetEdgeFlags(ed, isPerimeter, isBreakline);
					}

					pt0 = ed.OtherPoint(pt0);
					warmTriIdx = ed.EitherDefinedTriangleIndex();
				}
				else
				{
					// They are colinear.

					if (isBreakline.HasValue || isPerimeter.HasValue)
					{
						_tin.SetEdgeFlags(ed, isPerimeter, isBreakline);
					}

					return;
				}

				iterations++;
			}
			while (iterations <= maxIterations);
			throw (new Exception("Exceeded max iterations in segment insertion - triangulation error?"));
		}

		private void SplitEdge(EdgeDefinition ed, Point pt)
		{
			SplitEdge(ed, new Point4D(pt, _tin.ZFillValue, _tin.MFillValue));
		}

		/// <summary>
		/// Splits edge ed at pt. A boundary edge turns its one triangle into two; an interior edge
		/// turns its two triangles into four. Original slots are reused and new triangles are
		/// appended, so indexes held elsewhere stay valid.
		/// </summary>
		private void SplitEdge(EdgeDefinition ed, Point4D pt)
		{
			// Add the point to the list of points.
			_tin.Add(pt);

			int newPointIdx = _tin.PointCount - 1;
			int at0 = ed.ATriangleIndex;
			int at1 = ed.BTriangleIndex;
			int p0 = ed.APointIndex;
			int p1 = ed.BPointIndex;

			// No B-side triangle, so this is a boundary edge.
			if (at1 == -1)
			{
				TriangleDefinition webSideT = _tin.TriangleDefinition[at0];

				int p2 = webSideT.ThirdPoint(p0, p1);
				int oppositeOfP1P2 = webSideT.GetEdge012(p1, p2);
				int oppositeOfP0P2 = webSideT.GetEdge012(p0, p2);
				int oppositeOfP0P1 = webSideT.GetEdge012(p0, p1);

				int oppositeOfP1P2_tIdx = webSideT.AdjacentTriangleIdx(oppositeOfP1P2);
				int oppositeOfP0P2_tIdx = webSideT.AdjacentTriangleIdx(oppositeOfP0P2);

				int thisTriIdx = at0;
				int newTriIdx = _tin.TriangleCount;

				var newTriangleSmall = new TriangleDefinition(p0, newPointIdx, p2, -1, newTriIdx, oppositeOfP0P2_tIdx);
				var newTriangleLarge = new TriangleDefinition(p1, p2, newPointIdx, oppositeOfP1P2_tIdx, thisTriIdx, -1);

				// New triangles keep the deleted state of the triangle they replace.
				if (webSideT.IsDeleted)
				{
					newTriangleSmall.MarkDeleted();
					newTriangleLarge.MarkDeleted();
				}

				// Both halves of p0-p1 take that edge's flags, and each keeps the flags of its
				// side edge to p2.
				newTriangleSmall.ImportEdge(webSideT, p0, p1, p0, newPointIdx);
				newTriangleLarge.ImportEdge(webSideT, p0, p1, p1, newPointIdx);

				newTriangleSmall.ImportEdge(webSideT, p2, p0);
				newTriangleLarge.ImportEdge(webSideT, p2, p1);

				_tin.TriangleDefinition[at0] = newTriangleSmall;
				_tin.TriangleDefinition.Add(newTriangleLarge);

				// Edge p1-p2 now belongs to the appended triangle, while p0-p2 stays in slot at0.
				// Neighbours across those edges are repointed to match.
				UpdateTriangleEdge(oppositeOfP1P2_tIdx, p1, p2, newTriIdx);
				UpdateTriangleEdge(oppositeOfP0P2_tIdx, p0, p2, thisTriIdx);
			}
			else
			{
				// An edge with only a B-side triangle is not handled.
				if (at0 == -1)
				{
					throw (new NotSupportedException());
				}

				TriangleDefinition webSideZeroT = _tin.TriangleDefinition[at0];
				TriangleDefinition webSideOneT = _tin.TriangleDefinition[at1];

				int p2 = webSideZeroT.ThirdPoint(p0, p1);
				int p3 = webSideOneT.ThirdPoint(p0, p1);

				int oppositeOfP1P2_tIdx = webSideZeroT.GetEdge012(p1, p2);
				int oppositeOfP0P2_tIdx = webSideZeroT.GetEdge012(p0, p2);
				int oppositeOfP0P1_tIdx = webSideZeroT.GetEdge012(p0, p1);

				int oppositeOfP1P3_tIdx = webSideOneT.GetEdge012(p1, p3);
				int oppositeOfP0P3_tIdx = webSideOneT.GetEdge012(p0, p3);
				int oppositeOfP0P1_tIdx2 = webSideOneT.GetEdge012(p0, p1);

				int ua1 = webSideZeroT.AdjacentTriangleIdx(oppositeOfP1P2_tIdx);
				int ua2 = webSideZeroT.AdjacentTriangleIdx(oppositeOfP0P2_tIdx);

				int ub1 = webSideOneT.AdjacentTriangleIdx(oppositeOfP1P3_tIdx);
				int ub2 = webSideOneT.AdjacentTriangleIdx(oppositeOfP0P3_tIdx);

				int at0_tIdx = at0;
				// These indexes rely on the Add order below: the large triangle from at0 is
				// appended first, then the one from at1.
				int at0_new_tIdx = _tin.TriangleCount; // index of the new triangles to be added at the end.

				int at1_tIdx = at1;
				int at1_new_tIdx = _tin.TriangleCount + 1; // index of the new triangles to be added at the end.

				var newTriangle0Small = new TriangleDefinition(p0, newPointIdx, p2, at1_new_tIdx, at0_new_tIdx, ua2);
				var newTriangle0Large = new TriangleDefinition(p1, p2, newPointIdx, ua1, at0_tIdx, at1_tIdx);

				var newTriangle1Small = new TriangleDefinition(p1, newPointIdx, p3, at0_new_tIdx, at1_new_tIdx, ub1);
				var newTriangle1Large = new TriangleDefinition(p0, p3, newPointIdx, ub2, at1_tIdx, at0_tIdx);

				if (webSideZeroT.IsDeleted)
				{
					newTriangle0Small.MarkDeleted();
					newTriangle0Large.MarkDeleted();
				}

				if (webSideOneT.IsDeleted)
				{
					newTriangle1Small.MarkDeleted();
					newTriangle1Large.MarkDeleted();
				}

				newTriangle0Small.ImportEdge(webSideZeroT, p0, p1, newPointIdx, p0);
				newTriangle0Large.ImportEdge(webSideZeroT, p0, p1, newPointIdx, p1);
				newTriangle1Small.ImportEdge(webSideOneT, p0, p1, newPointIdx, p1);
				newTriangle1Large.ImportEdge(webSideOneT, p0, p1, newPointIdx, p0);

				newTriangle0Small.ImportEdge(webSideZeroT, p0, p2);
				newTriangle0Large.ImportEdge(webSideZeroT, p1, p2);
				newTriangle1Small.ImportEdge(webSideOneT, p1, p3);
				newTriangle1Large.ImportEdge(webSideOneT, p0, p3);

				_tin.TriangleDefinition[at0] = newTriangle0Small;
				_tin.TriangleDefinition.Add(newTriangle0Large);

				_tin.TriangleDefinition[at1] = newTriangle1Small;
				_tin.TriangleDefinition.Add(newTriangle1Large);

				// Outer neighbours are repointed to whichever new triangle now owns each edge.
				UpdateTriangleEdge(ua1, p1, p2, at0_new_tIdx);
				UpdateTriangleEdge(ua2, p0, p2, at0_tIdx);

				UpdateTriangleEdge(ub1, p1, p3, at1_tIdx);
				UpdateTriangleEdge(ub2, p0, p3, at1_new_tIdx);
			}

			_diagnosticAction?.Invoke(_tin);
		}

		/// <summary>
		/// Splits triangle triIdx into three triangles around the new point. The first triangle
		/// reuses slot triIdx and the other two are appended.
		/// </summary>
		private void SimpleInsert(int triIdx, Point4D pt)
		{
			// Add the point to the list of points.
			_tin.Add(pt);

			int newPointIdx = _tin.PointCount - 1;

			// Divvy the existing triangle into three new triangles.

			TriangleDefinition tri = _tin.TriangleDefinition[triIdx];

			int thisTriIdx = triIdx;

			int newTriIdx0 = _tin.TriangleCount;
			int newTriIdx1 = newTriIdx0 + 1;

			// Neighbour layout is at0 across p0-p1, at1 across p1-p2 and at2 across p2-p0, as the
			// UpdateTriangleEdge calls below assume.
			var newTri0 = new TriangleDefinition(tri.p0, newPointIdx, tri.p2, newTriIdx0, newTriIdx1, tri.at2);
			var newTri1 = new TriangleDefinition(tri.p0, tri.p1, newPointIdx, tri.at0, newTriIdx1, thisTriIdx);
			var newTri2 = new TriangleDefinition(tri.p2, newPointIdx, tri.p1, thisTriIdx, newTriIdx0, tri.at1);

			// All three pieces take the original triangle's flags.
			newTri0.ImportFlags(tri);
			newTri1.ImportFlags(tri);
			newTri2.ImportFlags(tri);

			_tin.TriangleDefinition[triIdx] = newTri0;

			_tin.TriangleDefinition.Add(newTri1);
			_tin.TriangleDefinition.Add(newTri2);

			UpdateTriangleEdge(tri.at0, tri.p0, tri.p1, newTriIdx0);
			UpdateTriangleEdge(tri.at1, tri.p1, tri.p2, newTriIdx1);
			UpdateTriangleEdge(tri.at2, tri.p2, tri.p0, thisTriIdx);

			_diagnosticAction?.Invoke(_tin);
		}

		/// <summary>
		/// tIdx of -1 means there is no neighbour on that side.
		/// </summary>
		private void UpdateTriangleEdge(int tIdx, int p1, int p2, int newTriIdx)
		{
			if (tIdx != -1)
			{
				TriangleDefinition o012T = _tin.TriangleDefinition[tIdx];

				o012T.SetAdjacentTriangle(p1, p2, newTriIdx);

				// The edited definition is written back; keep this step, since reading it out may
				// yield a copy.
				_tin.TriangleDefinition[tIdx] = o012T;
			}
		}
	}
}
