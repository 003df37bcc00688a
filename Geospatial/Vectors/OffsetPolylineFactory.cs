/*
 * Builds offset polylines beside a stream line. The two simple methods filter a clone of the
 * stream, shift both endpoints of each segment along its perpendicular by a fixed distance per
 * side, and trim self-intersections. The advanced path cuts the upstream and downstream
 * cross-sections into pieces running from the stream point to a target point. It then sweeps the
 * stream outward over several cuts, blending the start and end offsets with a smoothstep curve.
 * Each cut's result becomes the stream for the next cut, so later cuts build on earlier ones.
 */
using Geospatial;

using System;
using System.Collections.Generic;
using System.Linq;


namespace Geospatial.Vectors
{
  /// <summary>
  /// Static methods for generating offset polylines from stream lines.
  /// </summary>
  public class OffsetPolylineFactory
  {
    #region Statics

    #region Constants

    public const double MinimumOffset = 0.1; //meters
    public const double MinimumFilterTolerance = 0.001; //meters
    public const double ColinearTolerance = 0.000001;

    #endregion

    #region simple offset

    /// <summary>
    /// Computes an offset using a simple transformation of each stream polyline segment midpoint toward a perpendicular unit vector
    /// scaled by a ratio of the half of the width.
    /// </summary>
    /// <param name="width"></param>
    /// <param name="streamLine"></param>
    /// <param name="leftOffset"></param>
    /// <param name="rightOffset"></param>
    public static void ComputeSimpleOffset(
      double width,
      Polyline streamLine,
      out Polyline leftOffset,
      out Polyline rightOffset)
    {
      leftOffset = new Polyline();
      rightOffset = new Polyline();

      // Half the width goes to each side, and the filter tolerance is a sixteenth of that half.
      // For example, width 8 gives an offset of 4 and a tolerance of 0.25.
      double delta = width * 0.5;
      double filterTolerance = (width * 0.5) / 16;

      // Filtering works on a clone so that the caller's stream line keeps its points.
      Polyline stream = streamLine.Clone();
      stream.Filter(filterTolerance);


      for (int i = 0; i < stream.SegmentCount; i++)
      {
        Segment streamSegment = stream.Segments[i];
        Vector perPosSeg = streamSegment.PerpendicularUnitVector().Ratio(delta);
        Vector perNegSeg = perPosSeg.Negate();

        // Each segment adds both of its shifted endpoints, so n segments give 2n points per side.
        // Where the direction changes, neighbouring segments place different points for their
        // shared vertex.
        Point leftX1 = streamSegment.A.Translate(perPosSeg);
        Point rightX1 = streamSegment.A.Translate(perNegSeg);

        Point leftX2 = streamSegment.B.Translate(perPosSeg);
        Point rightX2 = streamSegment.B.Translate(perNegSeg);

        leftOffset.Add(leftX1);
        leftOffset.Add(leftX2);

        rightOffset.Add(rightX1);
        rightOffset.Add(rightX2);
      }

      //Remove any self intersections.
      leftOffset.TrimSelfIntersections();
      rightOffset.TrimSelfIntersections();
    }

    /// <summary>
    /// Like a simple offset except computes separate distances for "left" and "right".
    /// </summary>
    /// <param name="distanceLeft"></param>
    /// <param name="distanceRight"></param>
    /// <param name="streamLine"></param>
    /// <param name="leftOffset"></param>
    /// <param name="rightOffset"></param>
    /// <param name="tieShoelaces"></param>
    public static void ComputeDirectionalOffset(
      double distanceLeft,
      double distanceRight,
      Polyline streamLine,
      out Polyline leftOffset,
      out Polyline rightOffset,
      bool tieShoelaces = false)
    {
      leftOffset = new Polyline();
      rightOffset = new Polyline();

      // Uses the mean of the two distances over 16, with no halving as in the simple offset. For
      // example, left 6 and right 2 give a mean of 4 and a tolerance of 0.25.
      double width = ((distanceLeft + distanceRight) / 2.0);
      double filterTolerance = width / 16;

      streamLine = streamLine.Clone();
      streamLine.Filter(filterTolerance);

      // When tying, both offsets begin at the stream's first point and later end at its last. This
      // anchors them to the stream while self-intersections are trimmed, and the anchors are
      // removed afterwards.
      if (tieShoelaces)
      {
        leftOffset.Add(streamLine.First());
        rightOffset.Add(streamLine.First());
      }

      for (int i = 0; i < streamLine.SegmentCount; i++)
      {
        Segment streamSegment = streamLine.Segments[i];
        Vector perPosSeg = streamSegment.PerpendicularUnitVector().Ratio(distanceLeft);
        // The negative ratio flips the perpendicular to the opposite side, scaled by the right
        // distance.
        Vector perNegSeg = streamSegment.PerpendicularUnitVector().Ratio(-1.0 * distanceRight);

        Point leftX1 = streamSegment.A.Translate(perPosSeg);
        Point rightX1 = streamSegment.A.Translate(perNegSeg);

        Point leftX2 = streamSegment.B.Translate(perPosSeg);
        Point rightX2 = streamSegment.B.Translate(perNegSeg);

        leftOffset.Add(leftX1);
        leftOffset.Add(leftX2);

        rightOffset.Add(rightX1);
        rightOffset.Add(rightX2);
      }

      if (tieShoelaces)
      {
        Point leftLast = leftOffset.Points.Last();
        Point rightLast = rightOffset.Points.Last();
        Point leftSecond = leftOffset.Points[1];
        Point rightSecond = rightOffset[1];

        leftOffset.Add(streamLine.Last());
        rightOffset.Add(streamLine.Last());

        leftOffset.TrimSelfIntersections();
        rightOffset.TrimSelfIntersections();

        // Drops the first and last points, which are the stream anchors added above.
        leftOffset.RemoveAt(0);
        leftOffset.RemoveAt(leftOffset.Count - 1);
        rightOffset.RemoveAt(0);
        rightOffset.RemoveAt(rightOffset.Count - 1);
      }
      else
      {
        //Remove any self intersections.
        leftOffset.TrimSelfIntersections();
        rightOffset.TrimSelfIntersections();
      }


    }

    #endregion

    #region advanced offset

    /// <summary>
    /// The more sophisticated streamLines
    /// between the upstream and downstream cross-section.
    /// </summary>
    /// <param name="streamPart">Section of a streamline.</param>
    /// <param name="usStreamPt">Start of polyLine</param>
    /// <param name="dsStreamPt">End of polyline.</param>
    /// <param name="usxsPolyline"></param>
    /// <param name="usxsPt"></param>
    /// <param name="dsxsPolyline"></param>
    /// <param name="dsxsPt"></param>
    /// <param name="offset"></param>
    public static void ComputeOffset(
      Polyline streamPart,
      PointOnPolyline usStreamPt,
      PointOnPolyline dsStreamPt,
      Polyline usxsPolyline,
      PointOnPolyline usxsPt,
      Polyline dsxsPolyline,
      PointOnPolyline dsxsPt,
      Polyline offset)
    {
      Polyline usxsPl;
      // The subsection is always taken in increasing order along the polyline. It is reversed when
      // needed so that the piece runs from the stream point out to the cross-section point.
      if (usStreamPt.LessThan(usxsPt))
      {
        usxsPl = usxsPolyline.Subsection(usStreamPt, usxsPt);
      }
      else
      {
        usxsPl = usxsPolyline.Subsection(usxsPt, usStreamPt);
        usxsPl.Reverse();
      }

      Polyline dsxsPl;
      if (dsStreamPt.LessThan(dsxsPt))
      {
        dsxsPl = dsxsPolyline.Subsection(dsStreamPt, dsxsPt);
      }
      else
      {
        dsxsPl = dsxsPolyline.Subsection(dsxsPt, dsStreamPt);
        dsxsPl.Reverse();
      }



      // The result reaches the caller only by being copied into offset. When offset is null, the
      // computed line is discarded.
      Polyline result = ComputeOffset(streamPart, usxsPl, dsxsPl);
      if (offset != null)
      {
        result.CopyTo(offset);
      }
    }

    private static Polyline ComputeOffset(Polyline stream, Polyline usxs, Polyline dsxs)
    {

      Polyline rg = new Polyline();
      Polyline discstream = new Polyline();
      List<LineIntersection> lis = new List<LineIntersection>();

      // Clones are used because Filter, TrimBefore and CopyTo below change these lines in place.
      stream = stream.Clone();
      usxs = usxs.Clone();
      dsxs = dsxs.Clone();

      // An empty cross-section piece becomes the single stream endpoint, giving zero width at that
      // end.
      if (usxs.Count == 0)
        usxs.Add(stream.First());

      if (dsxs.Count == 0)
        dsxs.Add(stream.Last());

      double streamLen = stream.ComputeLength();
      double usWidth = usxs.ComputeLength();
      double dsWidth = dsxs.ComputeLength();
      double avgWidth = 0.5 * (usWidth + dsWidth);

      //if both cross-sections are less than minimum offset, we're done.
      if (usWidth < MinimumOffset && dsWidth < MinimumOffset)
      {
        // Returns the unfiltered clone of the stream.
        return stream;
      }

      //Compute the initial cell size in terms of cells across a section.


      int dimCuts = 4;
      // Raises the cut count until at least 8 cells fit along the stream, stopping at 16 cuts. For
      // example, width 40 and length 50 go 4→5 along, 5→6, 6→7, then 7 cuts→8 along.
      double cellSize = avgWidth / dimCuts;
      int numCellsAlong = (int)(streamLen / cellSize);

      while (numCellsAlong < 8 && dimCuts != 16)
      {
        dimCuts = dimCuts + 1;
        cellSize = avgWidth / dimCuts;
        numCellsAlong = (int)(streamLen / cellSize);
      }

      //Apply a small amount of filter to the streamline.
      double filterTolerance = avgWidth / 64.0;
      if (filterTolerance < MinimumFilterTolerance)
      {
        filterTolerance = MinimumFilterTolerance;
      }

      stream.Filter(filterTolerance);
      usxs.Filter(filterTolerance);
      dsxs.Filter(filterTolerance);

      for (int i = 1; i <= dimCuts; i++)
      {
        // With 4 cuts this gives 1/4, 1/3, 1/2, then 1. Each cut trims the pieces, so each
        // fraction of the remaining piece is a quarter of the original, leaving aside the
        // intersection trims.
        double startFraction = 1.0 / (dimCuts - i + 1);
        PointOnPolyline usxsCut = usxs.PointAtFraction(startFraction);
        PointOnPolyline dsxsCut = dsxs.PointAtFraction(startFraction);

        double avgDist2Lins = ((usxsCut.Point.DistanceTo(stream.First())
          + dsxsCut.Point.DistanceTo(stream.Last())) * 0.5);

        // The discretizing spacing is the mean distance of the two cut points from the stream's
        // ends.
        discstream = stream.DiscretizeLine(avgDist2Lins);

        double us = usxsCut.Point.DistanceTo(stream.First());
        double ds = dsxsCut.Point.DistanceTo(stream.Last());

        if (discstream.SegmentCount > 0)
        {
          Segment firstSeg = discstream.Segments.First();
          Segment lastSeg = discstream.Segments.Last();

          // Signed perpendicular distances replace the plain distances so that the side of the
          // stream is kept in us and ds.
          us = firstSeg.PerpendicularSignedDistance(usxsCut.Point);
          ds = lastSeg.PerpendicularSignedDistance(dsxsCut.Point);
        }

        double deltaD = ds - us;
        rg.Clear();
        rg.Add(usxsCut.Point);
        // The loop skips two points at each end, so fractionAlong runs from 2/Count to
        // (Count-3)/Count. Each point is offset from the midpoint of the chord joining its
        // neighbours, and the cut points themselves close the curve.
        for (int index = 2; index < discstream.Count - 2; index++)
        {
          Segment seg = new Segment(discstream[index - 1], discstream[index + 1]);
          double fractionAlong = ((double)index) / discstream.Count;
          double m = SmoothOffset(fractionAlong, us, deltaD);
          Vector pervect = seg.PerpendicularUnitVector().Ratio(m);
          Point joinpt = seg.Midpoint().Translate(pervect);
          rg.AddWithinTolerance(joinpt, ColinearTolerance);
        }

        rg.AddWithinTolerance(dsxsCut.Point, ColinearTolerance);

        // Trims each cross-section at its cut point, leaving only the part beyond the cut for the
        // next iteration.
        usxs.TrimBefore(usxsCut);
        dsxs.TrimBefore(dsxsCut);

        rg.TrimSelfIntersections();

        lis = rg.GetAllIntersections(usxs).ToList();
        // A single crossing leaves the lines untouched. With two or more, the last crossing by
        // LineIntersection.CompareB cuts both the curve and the cross-section.
        if (lis.Count > 1)
        {
          lis.Sort(LineIntersection.CompareB);
          rg.TrimBefore(lis.Last().AIntersection);
          usxs.TrimBefore(lis.Last().BIntersection);
        }

        lis = rg.GetAllIntersections(dsxs).ToList();
        if (lis.Count > 1)
        {
          lis.Sort(LineIntersection.CompareB);
          rg.TrimAfter(lis.Last().AIntersection);
          dsxs.TrimBefore(lis.Last().BIntersection);
        }

        // Only the final cut filters and returns the curve. Earlier cuts copy it into stream so
        // the next sweep offsets from it.
        if (i == dimCuts)
        {
          rg.Filter(filterTolerance);
        }
        else
        {
          rg.CopyTo(stream);
        }

      }

      return rg;
    }

    /// <summary>
    /// Applies the smoothstep 3t²−2t³, whose slope is zero at t = 0 and t = 1. For example, us 2
    /// and deltaD 4 at t 0.25 give 2 + 4·0.15625 = 2.625.
    /// </summary>
    private static double SmoothOffset(double fractionAlong, double startingDistance, double DeltaDistance)
    {
      double sstep = -2 * Math.Pow(fractionAlong, 3) + 3 * Math.Pow(fractionAlong, 2);
      return startingDistance + DeltaDistance * sstep;
    }

    #endregion

    #endregion
  }
}
