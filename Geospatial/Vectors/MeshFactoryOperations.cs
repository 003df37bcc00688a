/*
 * Holds fixed tuning constants and small helpers for mesh building: weeding thresholds, TIN filter
 * tolerances, refinement limits, bounding-box scaling and input checks. Unit-dependent values are
 * chosen by reading SharedData.Units at call time, so results follow that shared setting. The
 * validation methods return false on failure and pass details out through a MeshError carrying a
 * message, a status and, for points, the offending indexes.
 */
using System;
using System.Collections.Generic;
using Geospatial;

namespace Geospatial.Vectors
{
  public static class MeshFactoryOperations
  {
    #region weed parameters
    public const double MinFaceLengthRatio = 0.05;

    public const double FaceCollapseBreaklineRatio = 0.4;

    public const double MinFaceLenSI = 0.003;

    public const double MinFaceLenUS = 0.01;
    #endregion

    #region TIN filter parameters

    public const double TinFilterToleranceSI = 0.03;

    public const double TinFilterToleranceUSC = 0.1;

    public const double TinFilterToleranceDxyFactor = 0.0001;

    /// <summary>
    /// Picks the tolerance for the unit system, then caps it at a ten-thousandth of the extent's
    /// DeltaXY. For example, SI with DeltaXY 100 gives min(0.03, 0.01) = 0.01, while DeltaXY 1000
    /// gives min(0.03, 0.1) = 0.03.
    /// </summary>
    public static double GetFilterTolerance(Extent ext)
    {
      double filterTolerance;

      if (SharedData.Units == UnitSystem.SI)
      {
        filterTolerance = TinFilterToleranceSI;
      }
      else
      {
        filterTolerance = TinFilterToleranceUSC;
      }
      double delta = ext.DeltaXY;
      // A NaN or zero extent would turn the cap into NaN or 0, so the plain unit tolerance is
      // returned instead.
      if (double.IsNaN(delta) || delta == 0.0)
      {
        return filterTolerance;
      }
      return Math.Min(filterTolerance, delta * TinFilterToleranceDxyFactor);

    }

    #endregion

    #region flags to collapse perimeter faces

    public const bool CollapsePerimeterFaces = true;

    #endregion

    #region flags to split external faces

    /// <summary>
    /// Performing collapsePerimeterFaces does not get rid of perimeter faces with boundary edges that span 
    /// towards cell centers more than 45 degrees (approximately). If splitExternalFaces is true, this method
    /// sets boundary nodes to a virtual point one cell size towards the centroid.
    /// </summary>
    public const bool SplitExternalFaces = true;

    #endregion

    #region criteria requiring refinement

    public const int MaxFaceCountPerCell = 8;

    public const int MaxFaceCountPerFacePoint = 8;

    /// <summary>
    /// Unlike GetFilterTolerance, which treats every non-SI system as US customary, this throws
    /// NotImplementedException for any system other than SI or US customary.
    /// </summary>
    public static double MinAllowedFaceLength()
    {
      if (SharedData.Units == UnitSystem.SI)
      {
        return MinFaceLenSI;
      }

      if (SharedData.Units == UnitSystem.USCustomary)
      {
        return MinFaceLenUS;
      }
      throw new NotImplementedException();
    }

    #endregion

    #region MBR of Cells

    /// <summary>
    /// Enlarges the box about its center by a factor that shrinks as the cell count grows: 3 below
    /// 100 centers, 2 below 1000, 1.1 below 10000. With 10000 or more centers the box is returned
    /// unchanged, so 500 centers get factor 2.
    /// </summary>
    public static Extent RatioMBR(IList<Point> cellCenters, Extent mbr)
    {

      if (cellCenters.Count < 100)
      {
        mbr = mbr.RatioAroundCenter(3);
      }
      else if (cellCenters.Count < 1000)
      {
        mbr = mbr.RatioAroundCenter(2);
      }
      else if (cellCenters.Count < 10000)
      {
        mbr = mbr.RatioAroundCenter(1.1);
      }
      return mbr;
    }

    #endregion

    #region ValidationMethods

    /// <summary>
    /// Checks run in order and stop at the first failure. The perimeter needs more than three
    /// points and no consecutive duplicates, and there must be more than one cell.
    /// </summary>
    public static bool ValidateInput(Polygon perim, IList<Point> cells, out MeshError error)
    {
      error = new MeshError();

      if (perim.Count <= 3)
      {
        error.Message = "Need at least three points on perimeter of the 2D-area.";
        error.Status = MeshStatus.FewerThanMinPerimeterPoints;
        return false;
      }

      if (perim.HasConsecutiveIdenticalPoints())
      {
        error.Message = "Polygon error - please inspect/filter your perimeter to remove duplicate points.";
        error.Status = MeshStatus.PerimeterPolygonError;
        return false;
      }

      if (cells.Count <= 1)
      {
        error.Message = "Need at least two cells in the 2D-area.";
        error.Status = MeshStatus.FewerThanMinNumCells;
        return false;
      }
      error.Message = "";
      error.Status = MeshStatus.Complete;
      return true;
    }

    /// <summary>
    /// Return a Mesh Operation Message if there are points outside the developed perimeter.
    /// </summary>

    public static bool ValidatePointsInsidePerim(IList<Point> cellCenters,
      Tin perimeterDevTin,
      double tolerance,
      out MeshError error)
    {
      error = new MeshError();
      List<int> badCellIndexes = new List<int>();

      // Every center is tested, not just up to the first miss, so the caller receives all
      // offending indexes in BadCells.
      for (int i = 0; i < cellCenters.Count; i++)
      {
        if (!perimeterDevTin.ContainsPointBufferedFavorOutOfBounds(cellCenters[i], tolerance))
        {
          badCellIndexes.Add(i);
        }
      }

      if (badCellIndexes.Count > 0)
      {
        error.Message = badCellIndexes.Count.ToString() + " point(s) detected outside the perimeter of the 2D-area.";
        error.Status = MeshStatus.PointsOutsidePerimeter;
        error.BadCells = badCellIndexes;
        return false;
      }
      return true;
    }

    #endregion
  }
}
