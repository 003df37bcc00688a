/*
 * Builds temporary preview graphics for interactive vector edits: moved vertices with their
 * neighbouring segments, moved points dragging attached segments, a rubber-band segment while
 * attaching a point, and the remaining parts of arcs being split. Each method works out the
 * preview geometry from its inputs and hands it to the vector manager with a fixed edit symbology.
 * VectorID values go in by ref, so the manager can create or update the caller's preview vectors
 * through them. Several methods then raise z-indices so markers draw above lines.
 */
using Geospatial.Rendering.Editing;
using Geospatial.Rendering.Systems.Vector;
using Geospatial.Vectors;
using Geospatial.Vectors.Topology;
using System.Collections.Generic;
using System.Linq;
using Utility.DataStructures;

namespace Geospatial.Rendering.Editing
{
   public static class EditFunctions
   {
      /// <summary>
      /// Draws the moved vertices of pl and only the segments that touch them, offset by
      /// offsetDelta. Consecutive selected indices share one segment: the loop keeps the last added
      /// segment in segment and moves its B end rather than adding a duplicate. When openEnded is
      /// false, the ring is also closed between the last and first points.
      /// </summary>
      public static void RenderPointMoveOperation(IVectorManager vectorManager, ref VectorID segmentsVectorID, ref VectorID pointsVectorID, PointCollection pl, Vector offsetDelta, List<int> pointIndices, bool openEnded = true)
      {
         // Sorting in place reorders the caller's list. It makes prevIdx the next lower selected
         // index, which the adjacency checks rely on.
         pointIndices.Sort();

         List<Segment> segments = new List<Segment>();

         Segment segment = Segment.NullSegment;

         for (int i = 0; i < pointIndices.Count; i++)
         {
            int idx = pointIndices[i];
            // The branches that compare prevIdx with idx - 1 only run for idx above 0, so -1 never
            // counts as adjacent there.
            int prevIdx = i == 0 ? -1 : pointIndices[i - 1];

            if (idx == 0)
            {
               if (!openEnded)
                  segments.Add(new Segment(pl[pl.Count - 1], pl[0].Translate(offsetDelta)));  // Render the closing point on the last segment

               Segment currSegment = new Segment(pl[0].Translate(offsetDelta), pl[1]); // First segment
               segments.Add(currSegment);

               segment = currSegment;
            }
            else if (idx == pl.Count - 1)
            {
               // Example with indices [3, 4] on five points: index 3 yields (p2, p3') and (p3',
               // p4). Index 4 is adjacent, so that second segment becomes (p3', p4') instead of a
               // separate last segment being added.
               if (prevIdx == idx - 1)
               {
                  segment.B = pl[pl.Count - 1].Translate(offsetDelta);
                  segments[segments.Count - 1] = segment;
               }
               else
               {
                  Segment currSegment = new Segment(pl[pl.Count - 2], pl[pl.Count - 1].Translate(offsetDelta)); // Last segment
                  segments.Add(currSegment);

                  segment = currSegment;
               }

               if (!openEnded)
               {
                  // Index 0 was selected and processed first, so segments[0] is the closing
                  // segment from the last point to the moved first point. Its A end is moved as
                  // well, rather than a second closing segment being added.
                  if (pointIndices[0] == 0)
                  {
                     segments[0] = segments[0] with { A = pl[pl.Count - 1].Translate(offsetDelta) };
                  }
                  else
                  {
                     // Here idx equals pl.Count - 1, so this joins the moved last point back to
                     // the unmoved first point.
                     Segment currSegment = new Segment(pl[idx].Translate(offsetDelta), pl[0]);   // Render the closing point on the last segment
                     segments.Add(currSegment);

                     segment = currSegment;
                  }
               }
            }
            else
            {
               if (prevIdx == idx - 1)
               {
                  // segment.B is still the unmoved pl[idx] from the previous iteration's
                  // subsequent segment. Translating it and writing it back moves the shared
                  // vertex. Example with [1, 2]: (p0, p1'), then (p1', p2) becomes (p1', p2'),
                  // then (p2', p3) is added.
                  segment.B = segment.B.Translate(offsetDelta);
                  segments[segments.Count - 1] = segment;
               }
               else
               {
                  segments.Add(new Segment(pl[idx - 1], pl[idx].Translate(offsetDelta)));   // Previous segment
               }

               // pl[idx + 1] exists here because the last index is handled by the branch above.
               Segment currSegment = new Segment(pl[idx].Translate(offsetDelta), pl[idx + 1]); // Subsequent segment
               segments.Add(currSegment);

               segment = currSegment;
            }
         }

         vectorManager.AddOrUpdateVector(ref segmentsVectorID, segments, DefaultEditSymbology.EditLineSymbology, VectorType.Segment);
         // Point markers are the selected vertices at their moved positions, in sorted order. An
         // empty index list produces empty segment and point lists.
         vectorManager.AddOrUpdateVector(ref pointsVectorID, pointIndices.Select(idx => pl[idx].Translate(offsetDelta)).ToList(), DefaultEditSymbology.EditPointSymbology, VectorType.Point);
      }

      public static void RenderPointWithAttachedSegmentsMoveOperation(IVectorManager vectorManager, ref VectorID segmentsVectorID, ref VectorID pointsVectorID, IReadOnlyList<Segment> segments, IEnumerable<Point> pts, Vector offsetDelta, VectorSymbology segmentSymbology, VectorSymbology pointSymbology)
      {
         // Only the A end is translated, so each segment must have the moved point as A and its
         // fixed neighbour as B.
         vectorManager.AddOrUpdateVector(ref segmentsVectorID, segments.Select(seg => new Segment(seg.A.Translate(offsetDelta), seg.B)).ToList(), segmentSymbology, VectorType.Segment);

         vectorManager.AddOrUpdateVector(ref pointsVectorID, pts.Select(pt => pt.Translate(offsetDelta)).ToList(), pointSymbology, VectorType.Point);

         // Z-index 10 keeps the moved point markers above the segments drawn here.
         vectorManager.SetVectorZIndex(pointsVectorID, 10);
      }

      public static void RenderPointAttachOperation(IVectorManager vectorManager, ref VectorID pointVectorID, ref VectorID segmentForegroundVectorID, ref VectorID segmentBackgroundVectorID, Point endPoint, Point mousePt)
      {
         // The same segment is drawn twice, with background and foreground symbology. Only the
         // foreground and the point get raised z-indices, and the point ends up on top.
         vectorManager.AddOrUpdateVector(ref pointVectorID, mousePt, DefaultEditSymbology.AppendPointSymbology, VectorType.Point);
         vectorManager.AddOrUpdateVector(ref segmentForegroundVectorID, new Segment(endPoint, mousePt), DefaultEditSymbology.AppendSegmentSymbology, VectorType.Segment);
         vectorManager.AddOrUpdateVector(ref segmentBackgroundVectorID, new Segment(endPoint, mousePt), DefaultEditSymbology.AppendSegmentBackgroundSymbology, VectorType.Segment);
         vectorManager.SetVectorZIndex(segmentForegroundVectorID, 2);
         vectorManager.SetVectorZIndex(pointVectorID, 3);
      }

      public static void RenderLineSplitOperation(IVectorManager vectorManager, ref VectorID firstHalfVectorID, ref VectorID secondHalfForegroundVectorID, ref VectorID secondHalfBackgroundVectorID, Topology topo, IList<SplitLineResult> lineSplits)
      {
         // With no splits, the method returns without touching the three preview vectors, so any
         // earlier previews stay as they were.
         if (lineSplits.Count == 0)
            return;

         CompactList<Polyline> secondHalf = new CompactList<Polyline>();

         for (int i = 0; i < lineSplits.Count; i++)
         {
            SplitLineResult split = lineSplits[i];
            Polyline polyline = topo.GetArcPolyline(split.FID);

            // Each split contributes only the part of its arc after the split point; the part
            // before it is not drawn.
            secondHalf.Add(polyline.SubsectionAfter(split.Point));
         }

         // Only the first split's point gets a node marker, even when several arcs are split.
         vectorManager.AddOrUpdateVector(ref firstHalfVectorID, lineSplits[0].Point.Point, DefaultEditSymbology.TopologyAddNodeSymbology, VectorType.Point);
         vectorManager.AddOrUpdateVector(ref secondHalfForegroundVectorID, secondHalf, DefaultEditSymbology.TopologySplitArcSegmentSymbology, VectorType.Line);
         vectorManager.AddOrUpdateVector(ref secondHalfBackgroundVectorID, secondHalf, DefaultEditSymbology.TopologySplitArcSegmentBackgroundSymbology, VectorType.Line);

         vectorManager.SetVectorZIndex(firstHalfVectorID, 3);
         vectorManager.SetVectorZIndex(secondHalfForegroundVectorID, 3);
      }
   }
}
