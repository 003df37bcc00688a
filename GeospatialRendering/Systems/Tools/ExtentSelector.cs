/*
 * Keeps the state of one box drag in world coordinates. Begin records the start point, and Render
 * draws a rectangle from there to the current point as a preview vector. End finishes the drag and
 * hands the box and mode to the select callback. Quit finishes without selecting, and Clear
 * deletes the preview vector.
 */
using Geospatial.Rendering.Layers;
using Geospatial.Rendering.Systems.Vector;
using Geospatial.Vectors;
using System.Windows.Media;
using Microsoft.Extensions.Logging;
using Utility.Logging;

namespace Geospatial.Rendering.Systems.Tools;

public class ExtentSelector
{
   #region Fields & Data

   private static readonly ILogger _logger = LogHelper.GetLogger("ExtentSelector");

   public static readonly VectorSymbology SelectionSymbology = new VectorSymbology(
      edgeColor: Color.FromArgb(255, 3, 127, 252),
      edgeWeight: 1.0d,
      fillColor: Color.FromArgb(64, 3, 127, 252));

   private VectorID _previewVectorID;
   private Polygon _polygon;

   private IVectorManager _vectorManager;
   private Point _startPt;
   private bool _isActive;

   private Action<Extent, SelectMode> _select;

   public bool IsActive => _isActive;

   #endregion

   public ExtentSelector(IVectorManager vectorManager, Action<Extent, SelectMode> select)
   {
      // Four corner points, rewritten in place on every render instead of allocating a new
      // polygon.
      _polygon = new Polygon(new Point[4]);
      _vectorManager = vectorManager;
      _select = select;
   }

   public void Begin(Point startPt)
   {
      // A second Begin is logged but still restarts the box from the new point.
      if (_isActive)
      {
         _logger.LogError("Beginning extent selection when it's already active.");
      }
      _startPt = startPt;
      _isActive = true;
   }

   public void Quit(Point curPt)
   {
      // Quit on an inactive selector only logs and leaves the preview in place.
      if (!_isActive)
      {
         _logger.LogError("Finishing extent selection when it's not active.");
         return;
      }

      _isActive = false;
      Clear();
   }

   public void End(Point curPt, SelectMode mode)
   {
      Quit(curPt);
      // FromUnsortedPoints makes the box independent of the direction of the drag.
      _select?.Invoke(Extent.FromUnsortedPoints(_startPt, curPt), mode);
   }

   public void Clear()
   {
      _vectorManager.TryDeleteVector(ref _previewVectorID);
   }

   public void Render(Point curPt)
   {
      if (!_isActive)
      {
         return;
      }

      Extent ext = Extent.FromUnsortedPoints(_startPt, curPt);

      // The same preview ID is reused on every render, so each frame updates one vector.
      RenderExtentSelection(_vectorManager, _polygon,
                            ext.UpperLeft, ext.LowerRight,
                            ref _previewVectorID);
   }

   #region Statics

   /// <summary>
   /// Builds the rectangle from two corners. For example, topLeft (2,5) and bottomRight (10,8) give
   /// width 8, height 3 and corners (2,5), (2,8), (10,8), (10,5). It always draws with
   /// SelectionSymbology.
   /// </summary>
   public static void RenderExtentSelection
      (IVectorManager vm, Polygon renderPolygon,
       Point topLeft, Point bottomRight,
       ref VectorID id)
   {
      double ulx = topLeft.X;
      double uly = topLeft.Y;
      double width = bottomRight.X - topLeft.X;
      double height = bottomRight.Y - topLeft.Y;
      renderPolygon.Points[0] = new Point(ulx + 0, uly + 0);
      renderPolygon.Points[1] = new Point(ulx + 0, uly + height);
      renderPolygon.Points[2] = new Point(ulx + width, uly + height);
      renderPolygon.Points[3] = new Point(ulx + width, uly + 0);
      vm.AddOrUpdateVector(ref id, renderPolygon, SelectionSymbology, VectorType.Polygon);
   }

   #endregion
}
