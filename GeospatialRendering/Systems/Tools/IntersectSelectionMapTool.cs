/*
 * Selects features of the selected vector render layer that a traced mouse stroke crosses. A hold
 * starts a path in world coordinates, and each move while held adds a point. Each Update draws a
 * trail of only the points from the last 250 ms. While the tool is active, Update also queues an
 * append selection along the whole path. Releasing makes a final append and clears the path;
 * clicks select by hit test.
 */
using Geospatial.Rendering.Layers;
using Geospatial.Rendering.Systems.Vector;
using Geospatial.Rendering.TiledRenderingSystem;
using Geospatial.Vectors;
using System.Windows.Media;
using Utility.Systems;

namespace Geospatial.Rendering.Systems.Tools;

public class IntersectSelectionMapTool : MapTool
{
   #region Static

   public static readonly VectorSymbology SelectionSymbology = new VectorSymbology(
      edgeColor: Color.FromArgb(255, 3, 127, 252),
      edgeWeight: 1.0d,
      fillColor: Color.FromArgb(64, 3, 127, 252));

   public static readonly VectorSymbology IntersectionSelectionSymbology = new VectorSymbology(
      edgeColor: Color.FromArgb(255, 3, 127, 252),
      edgeWeight: 2.0d,
      fillColor: Color.FromArgb(64, 3, 127, 252));

   #endregion

   #region  Properties

   public KeyCode MultiSelectKey { get; set; } = KeyCode.Menu;

   #endregion

   public IntersectSelectionMapTool(PyramidedTileManager map, Func<KeyCode, bool> isKeyPressedFunc)
      : base(map, true, isKeyPressedFunc, false, true)
   {

   }

   /// <summary>
   /// Adds the point to all three lists together, so the recent trail and its times stay the same
   /// length.
   /// </summary>
   private void AddLinePoint(Point screenPos)
   {
      _line.Add(Map.ConvertScreenPointToWorldCoordinate(screenPos));
      _drawLine.Add(Map.ConvertScreenPointToWorldCoordinate(screenPos));
      _linePointAddTimes.Add(DateTime.Now);
   }

   /// <summary>
   /// Clearing all three together keeps the count check in Draw true.
   /// </summary>
   private void ClearLine()
   {
      _line.Clear();
      _drawLine.Clear();
      _linePointAddTimes.Clear();
   }

   #region Protected Methods

   /// <summary>
   /// Both buttons start a trace here, since isRightClick is not checked.
   /// </summary>
   protected override void MouseHoldStarted(Point mouseDownScreen, bool isRightClick)
   {
      if (Map.SelectedRenderLayer is IVectorRenderLayer vectorRl && !IsKeyPressed(MultiSelectKey))
      {
         vectorRl.Select(Extent.Infinite, SelectMode.Remove);
      }

      ClearLine();
      AddLinePoint(mouseDownScreen);
   }

   protected override void MouseHoldEnded(Point screenPosition, bool isRightClick)
   {
      if (Map.SelectedRenderLayer is not IVectorRenderLayer vectorRl)
      {
         return;
      }

      // The whole traced path is used, and it is cleared once the selection is made. It is
      // appended, as Update did during the drag, because MouseHoldStarted already cleared the
      // selection when that was wanted.
      vectorRl.Select(_line, SelectMode.Append);

      ClearLine();
   }

   protected override void MousePositionChanged(Point screenPosition)
   {
      // Points are added only while the button is held and a vector layer is selected.
      if (!IsMouseDown)
      {
         return;
      }

      if (Map.SelectedRenderLayer is not IVectorRenderLayer vectorRl)
      {
         return;
      }

      AddLinePoint(screenPosition);
   }

   protected override void MouseClicked(Point position, bool isRightClick)
   {
      if (Map.SelectedRenderLayer is not IVectorRenderLayer vectorRl)
      {
         return;
      }

      // A click of either button toggles the hit feature, or appends it when Menu is held.
      vectorRl.Select(Map.GetHitTestArgs(position),
                      IsKeyPressed(KeyCode.Menu) ? SelectMode.Append : SelectMode.Toggle);
   }

   protected override void MouseDoubleClicked(Point position, bool isRightClick)
   {
      if (Map.SelectedRenderLayer is not IVectorRenderLayer vectorRl)
      {
         return;
      }

      vectorRl.Select(Map.GetHitTestArgs(position), SelectMode.Toggle);
   }

   #endregion

   /// <summary>
   /// _line holds the whole traced path; _drawLine and _linePointAddTimes are parallel lists of the
   /// recent trail and the time each of its points was added, each created with room for 100 items.
   /// </summary>
   private Polyline _line = new Polyline(100);
   private Polyline _drawLine = new Polyline(100);
   private List<DateTime> _linePointAddTimes = new List<DateTime>(100);
   private VectorID _lineVectorID;

   protected void Draw()
   {
      if (!IsMouseDown)
      {
         Map.VectorManager.TryDeleteVector(ref _lineVectorID);
         return;
      }

      // The trail and its times must have equal counts, or the oldest-first trimming below would
      // drop the wrong points.
      if (_drawLine.Count != _linePointAddTimes.Count)
      {
         throw new InvalidOperationException();
      }

      DateTime time = DateTime.Now;
      // Times are added in order, so the oldest point is at the front. For example, with points
      // added at 0, 100 and 300 ms and Draw at 400 ms, the first two are 400 and 300 ms old and
      // are removed, and one point is left.
      while (_linePointAddTimes.Count > 0 && (time - _linePointAddTimes[0]).TotalMilliseconds > 250)
      {
         _drawLine.RemoveAt(0);
         _linePointAddTimes.RemoveAt(0);
      }

      Map.VectorManager.AddOrUpdateVector(ref _lineVectorID, _drawLine,
                                          IntersectionSelectionSymbology,
                                          VectorType.Line);
   }

   private void SelectCurrentSelection()
   {
      if (Map.SelectedRenderLayer is not IVectorRenderLayer vectorRl)
      {
         return;
      }

      // A path whose extent is not valid queues no selection.
      if (!_line.Extent.IsValid())
      {
         return;
      }

      // The lambda reads the _line field when the queued update runs, so it sees any points added
      // or cleared since this call.
      Map.QueueUpdate(() =>
      {
         vectorRl.Select(_line, SelectMode.Append);
      });
   }

   protected override System.Threading.Tasks.ValueTask Update()
   {
      Draw();

      // The trail is drawn or removed first; a selection is queued only while the tool is active.
      if (!IsActive)
      {
         return System.Threading.Tasks.ValueTask.CompletedTask;
      }

      SelectCurrentSelection();

      return System.Threading.Tasks.ValueTask.CompletedTask;
   }
}
