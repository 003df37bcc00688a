/*
 * Selects features of the selected vector render layer by dragging a box or by clicking. A press
 * starts the ExtentSelector at the world point. The release ends it, and the selector then calls
 * back SelectCurrentSelection with the box. Update redraws the box preview every frame while the
 * button is held and removes it otherwise.
 */
using Geospatial.Rendering.Layers;
using Geospatial.Rendering.Systems.Vector;
using Geospatial.Rendering.TiledRenderingSystem;
using Geospatial.Vectors;
using System.Windows.Media;
using Utility.Systems;

namespace Geospatial.Rendering.Systems.Tools;

public class ExtentSelectionMapTool : MapTool
{
   #region Static

   public static readonly VectorSymbology IntersectionSelectionSymbology = new VectorSymbology(
      edgeColor: Color.FromArgb(255, 3, 127, 252),
      edgeWeight: 2.0d,
      fillColor: Color.FromArgb(64, 3, 127, 252));

   #endregion

   #region  Properties

   /// <summary>
   /// Read only when a hold starts; click selection checks KeyCode.Menu itself, so changing this
   /// does not affect clicks.
   /// </summary>
   public KeyCode MultiSelectKey { get; set; } = KeyCode.Menu;

   #endregion

   #region Fields

   private ExtentSelector _selector;

   #endregion

   public ExtentSelectionMapTool(PyramidedTileManager map, Func<KeyCode, bool> isKeyPressedFunc)
      : base(map, true, isKeyPressedFunc, false, true)
   {
      _selector = new ExtentSelector(map.VectorManager, SelectCurrentSelection);
   }

   private void SelectCurrentSelection(Extent selectExtent, SelectMode mode)
   {
      if (Map.SelectedRenderLayer is not IVectorRenderLayer vectorRl)
      {
         return;
      }

      // An infinite extent is ignored here.
      if (selectExtent.IsInfinite())
      {
         return;
      }

      // The selection is queued on the map rather than run at once, against the layer that was
      // selected when the drag ended.
      Map.QueueUpdate(() =>
      {
         vectorRl.Select(selectExtent, mode);
      });
   }

   #region Protected Methods

   protected override void MouseHoldStarted(Point mouseDownScreen, bool isRightClick)
   {
      // Right-button holds neither clear the selection nor start a box.
      if (isRightClick)
      {
         return;
      }

      if (Map.SelectedRenderLayer is IVectorRenderLayer vectorRl && !IsKeyPressed(MultiSelectKey))
      {
         vectorRl.Select(Extent.Infinite, SelectMode.Remove);
      }

      _selector.Begin(Map.ConvertScreenPointToWorldCoordinate(mouseDownScreen));
   }

   protected override void MouseClicked(Point position, bool isRightClick)
   {
      if (Map.SelectedRenderLayer is not IVectorRenderLayer vectorRl)
      {
         return;
      }

      SelectMode selectMode;
      if (isRightClick)
      {
         selectMode = SelectMode.EnsureIncluded;
      }
      else
      {
         // A right click only ensures the hit feature is included; a left click toggles it, or
         // appends it when Menu is held.
         selectMode = IsKeyPressed(KeyCode.Menu) ? SelectMode.Append : SelectMode.Toggle;
      }

      vectorRl.Select(Map.GetHitTestArgs(position), selectMode);
   }

   protected override void MouseDoubleClicked(Point position, bool isRightClick)
   {
      if (Map.SelectedRenderLayer is not IVectorRenderLayer vectorRl)
      {
         return;
      }

      if (isRightClick)
      {
         return;
      }

      vectorRl.Select(Map.GetHitTestArgs(position), SelectMode.Toggle);
   }

   protected override void MouseHoldEnded(Point screenPosition, bool isRightClick)
   {
      if (isRightClick)
      {
         return;
      }

      // Always appends, because MouseHoldStarted already cleared the selection unless the
      // multi-select key was held.
      _selector.End(Map.ConvertScreenPointToWorldCoordinate(screenPosition), SelectMode.Append);
   }

   #endregion

   protected void Draw()
   {
      // The preview is removed whenever the button is up, and otherwise redrawn out to the current
      // point.
      if (!IsMouseDown)
      {
         _selector.Clear();
         return;
      }

      _selector.Render(Map.ConvertScreenPointToWorldCoordinate(CurrentPoint));
   }

   protected override System.Threading.Tasks.ValueTask Update()
   {
      Draw();

      return System.Threading.Tasks.ValueTask.CompletedTask;
   }
}
