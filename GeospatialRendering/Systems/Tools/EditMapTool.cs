/*
 * Sends mouse input on the map to the current edit context as edit commands, and hands
 * right-button holds to an optional right-click tool. Each mouse event becomes one CommandType and
 * goes through ExecuteCommand. ExecuteCommand hit-tests the screen point, runs the command with
 * the current modifier keys, queues tile rendering when something changed, and always refreshes
 * the edit preview. Update does no per-frame work, so editing is driven only by these events.
 */
using Geospatial.Rendering.Layers;
using Geospatial.Rendering.TiledRenderingSystem;
using Geospatial.Vectors;
using Microsoft.Extensions.Logging;
using System;
using Geospatial.Rendering.Editing;
using Utility.Logging;
using Utility.Systems;

namespace Geospatial.Rendering.Systems.Tools;

public class EditMapTool : MapTool
{
   #region Fields

   private static readonly ILogger _logger = LogHelper.GetLogger("EditMapTool");

   private readonly MapTool _rightClickMapTool;
   private MapTool _failoverMapTool;

   #endregion

   public EditMapTool(PyramidedTileManager map,
                      Func<KeyCode, bool> isKeyPressedFunc,
                      MapTool rightClickMapTool = null,
                      MapTool failoverMapTool = null)
      : base(map, true, isKeyPressedFunc, false, false)
   {
      _rightClickMapTool = rightClickMapTool;
      _failoverMapTool = failoverMapTool;
   }

   /// <summary>
   /// The current failover tool goes through the cancel helper before the new one replaces it.
   /// </summary>
   public void ChangeFailoverTool(MapTool newTool)
   {
      CancelFailoverMapTool();
      _failoverMapTool = newTool;
   }

   #region Protected Methods

   protected override void MouseHoldStarted(Point screenPosition, bool isRightClick)
   {
      base.MouseHoldStarted(screenPosition, isRightClick);
      // Right-button holds go only to the right-click tool, if one was given, and no
      // BeginInteraction command is sent for them.
      if (isRightClick)
      {
         _rightClickMapTool?.ForceMouseHoldStarted(screenPosition, isRightClick: true);
         return;
      }

      bool anyUpdated = ExecuteCommand(CommandType.BeginInteraction, screenPosition);
   }

   protected override void MouseHoldEnded(Point screenPosition, bool isRightClick)
   {
      base.MouseHoldEnded(screenPosition, isRightClick);
      if (isRightClick)
      {
         _rightClickMapTool?.ForceMouseHoldEnded(screenPosition, isRightClick: true);
         return;
      }

      bool anyUpdated = ExecuteCommand(CommandType.FinishInteraction, screenPosition);
   }

   protected override void MouseDoubleClicked(Point screenPosition, bool isRightClick)
   {
      base.MouseDoubleClicked(screenPosition, isRightClick);
      // Unlike holds, double-clicks of either button reach the edit context, and isRightClick is
      // carried into the modifiers.
      ExecuteCommand(CommandType.OpenOrClose, screenPosition, isRightClick);
   }

   protected override void MouseClicked(Point screenPosition, bool isRightClick)
   {
      base.MouseClicked(screenPosition, isRightClick);
      ExecuteCommand(CommandType.Interact, screenPosition, isRightClick);
   }

   protected override void MousePositionChanged(Point screenPosition)
   {
      base.MousePositionChanged(screenPosition);
      // While the right-click tool reports active, the move goes to it and no ContinueInteraction
      // command is sent.
      if (_rightClickMapTool?.IsActive ?? false)
      {
         _rightClickMapTool?.ForceMouseHoldStarted(screenPosition, isRightClick: true);
         return;
      }

      bool anyUpdated = ExecuteCommand(CommandType.ContinueInteraction, screenPosition);
   }

   protected override System.Threading.Tasks.ValueTask Update()
   {
      return System.Threading.Tasks.ValueTask.CompletedTask;
   }

   #endregion

   protected bool ExecuteCommand(CommandType cmdToExecute, Point ptToExecuteAt, bool isRightClick = false)
   {
      // With no edit context, no command runs and no preview is drawn.
      if (Map.EditSystem.EditContext == null)
      {
         return false;
      }

      bool anyUpdated = false;

      // The same hit-test result feeds both the command and the preview below.
      HitTestArgs htArgs = Map.GetHitTestArgs(ptToExecuteAt);

      var editCommand = new EditCommand(cmdToExecute, htArgs, GetEditModifiers(isRightClick));

      anyUpdated = anyUpdated || Map.EditSystem.EditContext.Execute(editCommand);

      if (anyUpdated)
      {
         Map.QueueRenderTiles();
      }

      // The preview is refreshed whether or not the command changed anything.
      Map.EditSystem.RenderEditLayerPreview(htArgs, GetEditModifiers(isRightClick));

      // Both cancel helpers return at once when their tool is unset or not active.
      if (anyUpdated)
      {
         CancelFailoverMapTool();
         CancelRightClickMapTool();
      }

      return anyUpdated;
   }

   private void CancelFailoverMapTool()
   {
      if (_failoverMapTool == null) return;
      if (!_failoverMapTool.IsActive) return;

      throw new NotImplementedException("Solve this when we need to use it.");
   }

   private void CancelRightClickMapTool()
   {
      if (_rightClickMapTool == null)
      {
         return;
      }

      if (!_rightClickMapTool.IsActive)
      {
         return;
      }

      throw new NotImplementedException("Solve this when we need to use it.");
   }

   #region Virtual methods

   /// <summary>
   /// Menu stands for Alt, and only the left Shift and left Control keys are checked. For example,
   /// a right click with left Shift held gives isShiftDown and isRightClick true and the other two
   /// false.
   /// </summary>
   protected virtual EditModifiers GetEditModifiers(bool isRightClick)
   {
      return new EditModifiers(
         isAltDown: IsKeyPressed(KeyCode.Menu),
         isShiftDown: IsKeyPressed(KeyCode.LeftShift),
         isCtrlDown: IsKeyPressed(KeyCode.LeftControl),
         isRightClick: isRightClick);
   }

   #endregion
}
