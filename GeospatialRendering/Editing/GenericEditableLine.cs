/*
 * Implements polyline editing on top of the generic point-collection editor: hit-testing a query
 * point against the line's vertices and segments, previewing and committing endpoint attachment
 * and point insertion, previewing and toggling vertex selection, previewing moves, and redrawing
 * the line. Most operations come in pairs. A Try method hit-tests and validates, then returns
 * false when the hit or a check fails, and otherwise calls the matching method that does the work
 * without checks. Previews draw into preview vector ids held by the base class and passed by ref,
 * so each call can reuse or replace them. Most previews then clear every other preview vector so
 * only the current one stays visible.
 */
using Geospatial.Vectors;
using Geospatial.Rendering.Systems.Vector;
using Geospatial.Rendering.Layers;
using Utility.DataStructures;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.Rendering.Editing
{
	/**********************************************************************/
	
	public abstract class GenericEditableLine<T> : GenericEditablePointCollection<T>,
		IEditableLine<T>
		where T : Polyline
	{
		/// <summary>
		/// Passes every argument straight to the point-collection base, which keeps the line as
		/// Vector and holds the edit stack and the optional selection cache.
		/// </summary>
		public GenericEditableLine(T line, IVectorManager vectorManager,
		                           VectorType vectorType, EditStack editStack,
		                           SelectedSet selectionCache = null) :
			base(line, vectorManager, vectorType, editStack, selectionCache)
		{ }
		
		/**********************************************************************/
		// Append line
		
		/**********************************************************************/
		
		public virtual bool TryPreviewAttachEndPoint(HitTestArgs hitTest)
		{
			// Like the other public entry points, this first calls ValidateVectorOpen before it
			// reads or draws anything.
			ValidateVectorOpen();
			
			// Note this logic is mostly copied from the Attach line method
			
			Point queryPt = hitTest.QueryPoint;
			PointOnPolyline hit = Vector.NearestEndpoint(queryPt);
			
			// The snap radius for attaching is 64 screen cells. With a cell size of 0.5, the
			// nearest endpoint must lie within 32 map units of the query point, or nothing is
			// drawn.
			if (hit.Point.DistanceTo(queryPt) > hitTest.Window.CellSize * 64d)
			{
				return false;
			}

			PreviewAttachEndPoint(hitTest);
			
			return true;
		}
		
		/**********************************************************************/
		
		public virtual void PreviewAttachEndPoint(HitTestArgs hitTest,
		                                          bool clearUnusedPreviewVectors = true)
		{
			ValidateVectorOpen();
			
			Point queryPt = hitTest.QueryPoint;
			
			// Unlike the Try variant, this has no distance limit, so it always previews a segment
			// from whichever endpoint is nearer to the query point.
			Point lineEndpoint = Vector.NearestEndpoint(queryPt).Point;
			
			EditFunctions.RenderPointAttachOperation(VectorManager, 
				ref _previewPointVectorId, ref _previewSegmentVectorId,
				ref _previewSegmentBackgroundVectorId, lineEndpoint, queryPt);
			
			// Callers that stack several previews pass false here, so the earlier preview vectors
			// are kept.
			if (clearUnusedPreviewVectors)
			{
				ClearPreviewVectorsExceptFor(_previewPointVectorId, 
				                             _previewSegmentVectorId,
				                             _previewSegmentBackgroundVectorId);
			}
		}
		
		/**********************************************************************/
		
		/**********************************************************************/
		
		public virtual bool TryAttachEndPoint(HitTestArgs hitTest, out int insertedIndex)
		{
			ValidateVectorOpen();
			
			// Note this logic is mostly copied from the Insert point method
			
			Point queryPt = hitTest.QueryPoint;
			
			PointOnPolyline endpoint = Vector.NearestEndpoint(queryPt);
			
			// Uses the same 64-cell radius as TryPreviewAttachEndPoint, so a preview that succeeds
			// is followed by an attach that also succeeds at the same query point.
			if (endpoint.Point.DistanceTo(queryPt) > hitTest.Window.CellSize * 64d)
			{
				insertedIndex = -1;
				return false;
			}

			AttachEndPoint(hitTest);
			
			// This runs after the attach, so Points.Count already includes the new point. A hit on
			// segment 0 means the first endpoint, and the point was prepended at index 0.
			// Otherwise it was appended at the new last index, for example 5 after growing from 5
			// to 6 points.
			insertedIndex = endpoint.SegmentIndex == 0 ? 0 : Vector.Points.Count - 1;

			return true;
		}
		
		/**********************************************************************/
		
		public virtual void AttachEndPoint(HitTestArgs hitTest)
		{
			ValidateVectorOpen();
			
			Point queryPt = hitTest.QueryPoint;
			
			PointOnPolyline endpoint = Vector.NearestEndpoint(queryPt);
			
			// The end is chosen by comparing XY with the first point, so any endpoint that does
			// not match the start is treated as the end of the line.
			if (endpoint.Point.EqualXY(Vector.FirstPointOnPolyline().Point))
			{
				PrependPoint(hitTest);
			}
			else
			{
				AppendPoint(hitTest);
			}
		}
		
		/**********************************************************************/
		
		public virtual void PreviewAppendPoint(Point point, 
		                                       bool removeUnusedPreviewVectors = true,
		                                       bool isOpenEnded = true)
		{
			ValidateVectorOpen();
			
			// When the line is not open-ended, the new point is previewed as if it were inserted
			// on the closing segment. With 4 points the segment index is 3, which wraps to point
			// 0, so the preview connects the query point to both the last point and the first
			// point.
			if (!isOpenEnded)
			{
				if (Vector.PointCount > 1)
				{
					PreviewInsertPoint(point, Vector.PointCount - 1, isOpenEnded);
				}
				else
				{
					// A single-point line has no closing segment, so it falls back to the plain
					// open-ended preview from the last point.
					EditFunctions.RenderPointAttachOperation(VectorManager, 
					    ref _previewPointVectorId, ref _previewSegmentVectorId,
					    ref _previewSegmentBackgroundVectorId,
					    Vector.LastPointOnPolyline().Point, point);
				}
				
			}
			else
			{
				EditFunctions.RenderPointAttachOperation(VectorManager, 
					ref _previewPointVectorId, ref _previewSegmentVectorId, 
					ref _previewSegmentBackgroundVectorId,
					Vector.LastPointOnPolyline().Point, point);
			}
			
			
			if (removeUnusedPreviewVectors)
			{
				ClearPreviewVectorsExceptFor(_previewPointVectorId, 
				                             _previewSegmentVectorId,
				                             _previewSegmentBackgroundVectorId);
			}
		}
		
		/**********************************************************************/
		// Prepend line
		
		/**********************************************************************/
		
		public virtual void PreviewPrependPoint(HitTestArgs hitTest,
		                                        bool removeUnusedPreviewVectors = true)
		{
			ValidateVectorOpen();
			
			Point queryPt = hitTest.QueryPoint;
			
			// The preview segment starts from the first point, not the nearest endpoint, so this
			// always shows growth at the start of the line.
			Point lineEndpoint = Vector.FirstPointOnPolyline().Point; // mostly copied from above
			
			EditFunctions.RenderPointAttachOperation(VectorManager, 
				ref _previewPointVectorId, ref _previewSegmentVectorId,
				ref _previewSegmentBackgroundVectorId, lineEndpoint, queryPt);
			
			if (removeUnusedPreviewVectors)
			{
				ClearPreviewVectorsExceptFor(_previewPointVectorId, 
				                             _previewSegmentVectorId,
				                             _previewSegmentBackgroundVectorId);
			}
		}
		
		/**********************************************************************/
		// Append/prepend line vecs
		
		public bool AreInsertAnglesValid(HitTestArgs hitTest, int segmentIndex)
		{
				// Segment i runs from point i to point i+1. The modulo makes the last index wrap
				// to point 0, so the closing segment can be tested too. A line with no points
				// would make the modulo divide by zero.
				int lowPtIndex = segmentIndex;
				int highPtIndex = (lowPtIndex + 1) % Vector.PointCount;
			
				Vector lineSegment = new Vector(Vector[lowPtIndex], Vector[highPtIndex]);
				Vector lowSegment = new Vector(Vector[highPtIndex], hitTest.QueryPoint);
				Vector highSegment = new Vector(hitTest.QueryPoint, Vector[lowPtIndex]);
					
				// The angles are taken at both ends of the segment, between the segment and the
				// two new edges that would join the query point. The code treats these values as
				// degrees.
				double hiAnglee = lineSegment.AngleBetween(lowSegment);
				double loAngle = highSegment.AngleBetween(lineSegment);
					
				// Negative results are shifted into 0–360 and then folded into 0–180, so only the
				// size of each turn matters and not its direction.
				if (hiAnglee < 0)
				{
					hiAnglee += 360;
				}
					
				if (loAngle < 0)
				{
					loAngle += 360;
				}
				
				if (hiAnglee > 180)
				{
					hiAnglee = 360 - hiAnglee;
				}
				
				if (loAngle > 180)
				{
					loAngle = 360 - loAngle;
				}
				
				// The point is rejected when one angle is acute and the other obtuse, which
				// happens when the query point sits beyond one end of the segment. Take a segment
				// from (0,0) to (10,0): the point (5,3) gives two obtuse angles and is accepted,
				// while (15,3) gives one acute angle and is rejected. An angle of exactly 90 is
				// always accepted.
				if ((hiAnglee > 90 && loAngle < 90) ||
				    (hiAnglee < 90 && loAngle > 90))
				{
					return false;
				}
			
			return true;
		}
		
		/**********************************************************************/
		
		public virtual bool TryPreviewInsertPoint(HitTestArgs hitTest)
		{
			ValidateVectorOpen();
			
			// A vertex within the point snap radius takes priority over any segment, so a query
			// near a vertex is a point hit here and inserts nothing.
			bool contains = HitTestClosestPart(hitTest, out PointOrSegment hitType, 
			                                            out int idx);
				
			if (!contains)
			{
				return false;
			}
			
			if (hitType == PointOrSegment.Point)
			{
				return false;
			}
				
			// Check that the new segments are ok
			
			if (!AreInsertAnglesValid(hitTest, idx))
			{
				return false;
			}

			// AddSegment logic
			
			PreviewInsertPoint(hitTest.QueryPoint, idx, true);
			
			return true;
		}
		
		/**********************************************************************/
		
		public virtual void PreviewInsertPoint(Point queryPt, int segmentIndex, 
		                                       bool isOpenEnded = true)
		{
			PreviewInsertPointInternal(queryPt, segmentIndex, isOpenEnded);
		}
		
		/**********************************************************************/
		
		protected virtual void PreviewInsertPointInternal(Point queryPt, int segmentIndex,
		                                                  bool isOpenEnded = true,
		                                                  bool removeUnusedPreviewVectors = true)
		{
			ValidateVectorOpen();
			
			int lowPtIndex = segmentIndex;
			// The new point is shown joined to both ends of segment segmentIndex, as it would sit
			// between them after insertion.
			int highPtIndex = (lowPtIndex + 1) % Vector.PointCount;
		
			Point lowPt = Vector[lowPtIndex];
			Point highPt = Vector[highPtIndex];
				
			Segment lineSegment = new Segment(lowPt, queryPt);
			Segment lowSegment = new Segment(highPt, queryPt);

			// The same two segments are drawn twice, with a background symbology and a foreground
			// symbology, under two separate preview ids.
			VectorManager.AddOrUpdateVector(ref _previewSegmentVectorId, 
			                                new Segment[] { lineSegment, lowSegment }, 
			                                DefaultEditSymbology.AppendSegmentBackgroundSymbology, 
			                                VectorType.Segment);

			VectorManager.AddOrUpdateVector(ref _previewSegmentBackgroundVectorId, 
			                                new Segment[] { lineSegment, lowSegment }, 
			                                DefaultEditSymbology.AppendSegmentSymbology,
			                                VectorType.Segment);

			// isOpenEnded is accepted but does not change what is drawn here.
			VectorManager.AddOrUpdateVector(ref _previewPointVectorId, 
				                            queryPt, 
				                            DefaultEditSymbology.AppendPointSymbology,
				                            VectorType.Point);
			
			// The cleanup keeps exactly the three ids drawn above.
			if (removeUnusedPreviewVectors)
			{
				ClearPreviewVectorsExceptFor(_previewSegmentVectorId, 
					                         _previewSegmentBackgroundVectorId,
					                         _previewPointVectorId);
			}
		}
		
		/**********************************************************************/
		
		public virtual bool TryInsertPoint(HitTestArgs args, out int insertedIndex,
		                                    bool allowDuplicatePoints = false)
		{
			ValidateVectorOpen();
			
			// Check that the new segments are ok
			
			bool contains = HitTestClosestPart(args, out PointOrSegment hitType, 
			                                         out insertedIndex);
				
			if (!contains)
			{
				return false;
			}
			
			if (hitType == PointOrSegment.Point)
			{
				return false;
			}
				
			if (!AreInsertAnglesValid(args, insertedIndex))
			{
				return false;
			}
			
			// The duplicate-point check runs last, after the hit test and the angle check have
			// both passed.
			if (!ValidateInsertPoint(args, insertedIndex, allowDuplicatePoints))
			{
				return false;
			}
			
			// The new point goes between the two ends of the hit segment. For example, a hit on
			// segment 2 (points 2 to 3) inserts at index 3.
			insertedIndex = insertedIndex + 1;
			
			InsertPoint(args, insertedIndex, false);
				
			return true;
		}
		
		/**********************************************************************/
		
		public virtual bool TryPreviewSelectPoints(HitTestArgs hitTest)
		{
			ValidateVectorOpen();
			
			if (!HitTestClosestPart(hitTest, out PointOrSegment hitType, out int index))
			{
				return false;
			}
		
			if (hitType == PointOrSegment.Segment)
			{
				return false; // can only select point at a time using the click method
			}
			
			// Each of these guards returns false before anything is drawn, so a rejected hover
			// leaves the current preview unchanged.
			if (SelectedPoints.Contains(index))
			{
				return false; // already selected
			}
			
			if (IsPointInteractionDisabled(index))
			{
				return false; // This point is disabled
			}
			
			PreviewSelectPoints(new CompactList<int>(index));
			
			return true;
		}
		
		/**********************************************************************/
		
		public virtual void PreviewSelectPoints(HitTestArgs hitTest)
		{
			ValidateVectorOpen();

			PointOnPolyline pol = Vector.NearestPointOnPolyline(hitTest.QueryPoint);
			
			// Rounds the nearest location on the line to the closer vertex of its segment. On
			// segment 3, a fraction of 0.7 picks vertex 4, and a fraction of exactly 0.5 stays on
			// vertex 3. There is no distance limit.
			int index = pol.Fraction > 0.5 ? pol.SegmentIndex + 1 : pol.SegmentIndex;
			
			PreviewSelectPoints(new CompactList<int>(index));
		}
		
		/**********************************************************************/
		
		public virtual void PreviewSelectPoints(IReadOnlyList<int> pointIndices)
		{
			ValidateVectorOpen();
			
			// The disabled check runs before any point is read, so a list that contains a disabled
			// index draws nothing.
			AssertPointsArentDisabled(pointIndices);
						
			List<Point> points = new List<Point>();

			foreach (int i in pointIndices)
			{
				points.Add(Vector[i]);
			}
			
			// All the given vertices are drawn as one point vector. The segment preview is then
			// removed, while the other preview vectors are left as they are.
			VectorManager.AddOrUpdateVector(ref _previewPointVectorId,
			                                points,
			                                DefaultEditSymbology.SelectPointSymbology,
			                                VectorType.Point);
				
			VectorManager.TryDeleteVector(ref _previewSegmentVectorId);
		}

		/**********************************************************************/
		/**********************************************************************/
		// Preview deselect
		
		public virtual bool TryPreviewDeselectPoints(HitTestArgs hitTest)
		{
			ValidateVectorOpen();
			
			if (!HitTestClosestPart(hitTest, out PointOrSegment hitType, out int index))
			{
				return false;
			}
		
			if (hitType == PointOrSegment.Segment)
			{
				return false; // can only select point at a time using the click method
			}
			
			// Only an already selected vertex can be previewed for deselection. This is the mirror
			// of the select guard.
			if (!SelectedPoints.Contains(index))
			{
				return false;
			}
			
			PreviewDeselectPoints(new CompactList<int>(index));
			
			return true;
		}
		
		/**********************************************************************/
		
		public virtual void PreviewDeselectPoints(HitTestArgs hitTest)
		{
			ValidateVectorOpen();
			
			PointOnPolyline pol = Vector.NearestPointOnPolyline(hitTest.QueryPoint);
			
			int index = pol.Fraction > 0.5 ? pol.SegmentIndex + 1 : pol.SegmentIndex;
			
			PreviewDeselectPoints(new CompactList<int>(index));
		}
		
		/**********************************************************************/
		
		public virtual void PreviewDeselectPoints(IReadOnlyList<int> pointIndices)
		{
			ValidateVectorOpen();
			
			AssertPointsArentDisabled(pointIndices);			
			
			List<Point> points = new List<Point>();

			foreach (int i in pointIndices)
			{
				points.Add(Vector[i]);
			}
			
			// The deselect preview uses the same selection symbology as the select preview.
			VectorManager.AddOrUpdateVector(ref _previewPointVectorId,
			                                points,
			                                DefaultEditSymbology.SelectPointSymbology,
			                                VectorType.Point);
				
			VectorManager.TryDeleteVector(ref _previewSegmentVectorId);
		}
			
		/**********************************************************************/
		/**********************************************************************/
		// Preview toggle
		
		public virtual bool TryPreviewToggleSelectedPoints(HitTestArgs hitTest)
		{
			ValidateVectorOpen();
			
			// Select rejects a point that is already selected and deselect requires one, so at
			// most one branch can succeed. An unselected disabled vertex makes both fail.
			if (TryPreviewSelectPoints(hitTest))
			{
				return true;
			}
			
			if (TryPreviewDeselectPoints(hitTest))
			{
				return true;
			}
			
			return false;
		}
		
		/**********************************************************************/
		
		public virtual void PreviewToggleSelectedPoints(HitTestArgs hitTest,
		                                                bool removeUnusedPreviewVectors = true)
		{
			ValidateVectorOpen();
			
			PointOnPolyline pol = Vector.NearestPointOnPolyline(hitTest.QueryPoint);
			
			// Uses the same fraction rounding as PreviewSelectPoints, with no hit radius.
			int index = pol.Fraction > 0.5 ? pol.SegmentIndex + 1 : pol.SegmentIndex;

			if (SelectedPoints.Contains(index))
			{
				PreviewDeselectPoints(new CompactList<int>(index));
			}
			else
			{
				PreviewSelectPoints(new CompactList<int>(index));
			}
			
			if (removeUnusedPreviewVectors)
			{
				// Only the point preview is kept, because selection previews draw no segments.
				ClearPreviewVectorsExceptFor(_previewPointVectorId);
			}
		
		}
		
		/**********************************************************************/
		/**********************************************************************/
		
		public virtual bool TryToggleSelectedPoints(HitTestArgs hitTest)
		{
			ValidateVectorOpen();
			
			if (!HitTestClosestPart(hitTest, out PointOrSegment hitType, out int index))
			{
				return false;
			}
		
			// Only a vertex hit toggles. A segment hit, or no hit at all, returns false.
			if (hitType == PointOrSegment.Segment)
			{
				return false; // can only toggle point at a time using the click method
			}
			
			ToggleSelectedPoints(index);

			return true;
		}
		
		/**********************************************************************/
		
		protected override bool ValidateMoveSelectedPoints(HitTestArgs location)
		{
			// Every selected index must pass, so one failing point rejects the whole move.
			foreach (int idx in SelectedPoints.Elements)
			{
				if (idx < 0 || idx > Count)
				{
					return false;
				}
				
				// The target location is compared with the vertices two positions before and after
				// each selected point.
				if (IsWithinDuplicatePointTolerance(location, idx - 2)) // to the point before the 1 before
				{
					return false;
				}
				
				if (IsWithinDuplicatePointTolerance(location, idx + 2))
				{
					return false;
				}
			}
				
			return true;
		}
				
		/**********************************************************************/
		/**********************************************************************/
		
		public virtual void PreviewMoveSelectedPoints(HitTestArgs hitTest, 
		                                              Point interactionStartPt,
		                                              bool removeUnusedPreviewVectors = true)
		{
			PreviewMoveSelectedPointsInternal(hitTest.QueryPoint, interactionStartPt,
			                                  true, removeUnusedPreviewVectors);
		}
		protected virtual void PreviewMoveSelectedPointsInternal(Point endPoint, 
		                                                         Point interactionStartPt,
		                                                         bool isOpenEnded = true,
		                                                         bool removeUnusedPreviewVectors = true)
		{
			// The offset is the current point minus the drag start. Starting at (10,10) and now at
			// (13,14) gives (3,4), which is applied to every selected index.
			PreviewMovePoints(SelectedPoints.ToList(), endPoint - interactionStartPt,
			                  isOpenEnded, removeUnusedPreviewVectors);
		}
		
		/**********************************************************************/
		
		public void PreviewMovePoints(List<int> pointIndices, Vector offsetDelta,
		                              bool isOpenEnded = true, 
		                              bool removeUnusedPreviewVectors = true)
		{
			ValidateVectorOpen();

			EditFunctions.RenderPointMoveOperation(
				VectorManager, 
				ref _previewSegmentVectorId, 
				ref _previewPointVectorId, 
				Vector, 
				offsetDelta,
				pointIndices,
				isOpenEnded);
			
			// Moves draw only segment and point previews, so those two are the only ones kept.
			if (removeUnusedPreviewVectors)
			{
				ClearPreviewVectorsExceptFor(_previewSegmentVectorId, 
					                         _previewPointVectorId);
			}
		}
		
		/**********************************************************************/
		
		public bool HitTestClosestPart(HitTestArgs args, out PointOrSegment el, 
		                               out int pointOrSegmentIndex)
		{
			return HitTestClosestPart(Vector, args, out el, out pointOrSegmentIndex);
		}
		
		/**********************************************************************/
		
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)]
		
		private static void HitTestClosestPart_Op(in Segment seg, Point pt, double segDist,
		                                          ref double minDist, ref int minIdx, int i)
		{
			// The segment passed by in is copied into a local before its distance is measured.
			Segment thisSeg = seg;
			
			double dist = thisSeg.DistanceToPoint(pt);
			
			// Both comparisons are strict. A segment exactly at the radius does not count, and on
			// equal distances the earlier index is kept.
			if (dist < segDist && dist < minDist)
			{
				minDist = dist;
				minIdx = i;
			}
		}
		
		/**********************************************************************/

		public static bool HitTestClosestPart<K>(K vector, HitTestArgs args, out PointOrSegment el, 
		                                         out int pointOrSegmentIndex) where K : Polyline
		{
			double cellSize = args.Window.CellSize;
			// The snap radii are 8 cells for vertices and 16 for segments. With a cell size of 2,
			// a vertex must be within 16 units and a segment within 32.
			double snapPointSize = cellSize * 8d;
			double snapSegmentSize = cellSize * 16d;

			int nInElements = vector.NearestPoint(args.QueryPoint);
			
			if (vector[nInElements].DistanceTo(args.QueryPoint) < snapPointSize)
			{
				el = PointOrSegment.Point;
				pointOrSegmentIndex = nInElements;

				return true;
			}
			
			double minDist = double.MaxValue;
			
			int index = -1;

			Point queryPt = args.QueryPoint;
			
			var segIt = new Geospatial.Vectors.Polylines.FastSegmentIterator(vector);
			
			int end = segIt.CountWhenOpen;
			
			// The open segments are numbered 0 to CountWhenOpen-1, so segment i runs from vertex i
			// to vertex i+1.
			for (int i = 0; i < end; ++i)
			{
				HitTestClosestPart_Op(segIt[i], queryPt, snapSegmentSize,
				                      ref minDist, ref index, i);
			}
			
			if (segIt.ConnectsEndToStart) // only after checking all segments
			{
				Segment seg = segIt.GetClosingSegment();
				
				// The closing segment is numbered CountWhenOpen, after all the open segments.
				HitTestClosestPart_Op(seg, queryPt, snapSegmentSize,
				                      ref minDist, ref index, segIt.CountWhenOpen);
			}

			// minDist changes only when some segment is inside the segment radius, so an unchanged
			// value means nothing was hit.
			if (minDist != double.MaxValue)
			{
				pointOrSegmentIndex = index;
				el = PointOrSegment.Segment;

				return true;
			}
			
			// When nothing is hit, the method reports Point with index -1 and returns false.
			el = PointOrSegment.Point;
			pointOrSegmentIndex = -1;
			return false;
		}
		
		/**********************************************************************/
		
		public virtual void DrawSegmentsAndPoints(int start = 0, int end = int.MaxValue,
		                                          bool forceRedraw = false)
		{	
			// Drawing is skipped while the geometry version has not changed since the last draw,
			// unless forceRedraw is set. The version is recorded even for a partial range, so a
			// later full draw at the same version also needs forceRedraw.
			if (_lastInvalidatedVersion == VersionXY && !forceRedraw)
			{
				return;
			}
			
			_lastInvalidatedVersion = VersionXY;
			
			if (start == 0 && end == int.MaxValue)
			{
				// The full draw sends the polyline itself for the segments and its point list for
				// the vertex markers.
				VectorManager.AddOrUpdateVector(ref _openFeatureSegmentsVectorId, Vector,
				                                DefaultEditSymbology.OpenSymbology, VectorType);
				VectorManager.AddOrUpdateVector(ref _openFeaturePointsVectorId, Vector.Points,
				                                DefaultEditSymbology.InternalPointSymbology,
				                                VectorType.Point);
			}
			else
			{
				// Take counts items after Skip, so taking end - start + 1 yields the points
				// start through end.
				VectorManager.AddOrUpdateVector(ref _openFeatureSegmentsVectorId, 
				                                Vector.Points.Skip(start).Take(end - start + 1).ToList(),
				                                DefaultEditSymbology.OpenSymbology, VectorType);
				// The vertex markers use the same start-to-end slice as the segments. For example,
				// start 2 and end 5 draws 4 points.
				VectorManager.AddOrUpdateVector(ref _openFeaturePointsVectorId, 
				                                Vector.Points.Skip(start).Take(end - start + 1).ToList(),
				                                DefaultEditSymbology.InternalPointSymbology,
				                                VectorType.Point);
			}

		}
		
		public void Redraw(bool forceRedraw = false)
		{
			// The base redraw runs first, then the line's own segments and points are drawn on
			// top.
			base.Redraw();
			
			DrawSegmentsAndPoints(0, int.MaxValue, forceRedraw);
		}
		
		public override void Redraw()
		{
			// The standard redraw does not force a draw, so it respects the version cache.
			Redraw(false);
		}
		
		/**********************************************************************/
		
		public override bool IsValid()
		{
			// Self-intersection is checked before the point count, so any line that crosses
			// itself, or has fewer than two points, is invalid.
			if (Vector.GetAllSelfIntersections().Count > 0)
			{
				return false; // self intersecting line is invalid
			}
			
			if (Vector.Points.Count < 2)
			{
				return false;
			}
			
			return true;
		}
	}
	
	/**********************************************************************/
}
