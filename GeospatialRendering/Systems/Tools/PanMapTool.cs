/*
 * Pans the map by the offset from the press while an action is active, finishes the pan once the
 * action ends, selects on click and recenters on a left double click.
 */
using Geospatial.Core;
using Geospatial.Rendering.Layers;
using Geospatial.Rendering.TiledRenderingSystem;
using Geospatial.Vectors;
using Utility.Systems;

namespace Geospatial.Rendering.Systems.Tools;

public class PanMapTool : MapTool
{
    /// <summary>
    /// Isolated action with inertia on by default, so by default a release does not finish the
    /// action by itself.
    /// </summary>
    public PanMapTool(PyramidedTileManager map, Func<KeyCode, bool> isKeyPressedFunc, bool isInertial = true)
        : base(map, true, isKeyPressedFunc, isInertial)
    {
    }

    protected override void MouseClicked(Point position, bool isRightClick)
    {
        // Selection applies only when the selected layer is a vector render layer.
        if (Map.SelectedRenderLayer is not IVectorRenderLayer selectable)
        {
            return;
        }
        if(isRightClick)
        {
            selectable.Select(Map.GetHitTestArgs(position), SelectMode.EnsureIncluded);
        }
        else
        {
            // Holding Control toggles the hit feature in the selection; otherwise it replaces the
            // selection.
            selectable.Select(Map.GetHitTestArgs(position), IsKeyPressed(KeyCode.Control) ? SelectMode.Toggle : SelectMode.Replace);
        }
    }

    protected override void MouseDoubleClicked(Point screenPosition, bool isRightClick)
    {
        if(isRightClick)
        {
            return;
        }
        // Sets a new window from the current extent, using 0.25 and the clicked point converted to
        // world coordinates.
        Map.SetWindow(Map.LiveScreenRaster.Extent.Ratio(0.25, Map.ConvertScreenPointToWorldCoordinate(screenPosition)), true);
    }

    protected override ValueTask Update()
    {
        if(!IsMouseDownValid())
        {
            return ValueTask.CompletedTask;
        }

        if (IsActive)
        {
            // The offset is measured from the press, not from the last move; for example down at
            // (100, 100) and now at (130, 90) gives PartialPan(30, -10).
            double dx = CurrentPoint.X - MouseDownPoint.X;
            double dy = CurrentPoint.Y - MouseDownPoint.Y;
            
            Map.PartialPan(dx, dy);
            QueueRender();
        }
        else
        {
            FinishPanEventAsync();
        }
        return ValueTask.CompletedTask;
    }

    public void FinishPanEventAsync(double dxPixel = double.NaN, double dyPixel = double.NaN)
    {
        // An extra offset is applied only when both values are given.
        if(!double.IsNaN(dxPixel) && !double.IsNaN(dyPixel))
        {
            Map.PartialPan(dxPixel, dyPixel);
        }

        Map.FinishPan();
        QueueRender();

        // Resetting MouseDownPoint to NaN makes later Update calls return early until the next
        // press.
        MouseDownPoint = new Point(double.NaN, double.NaN);
    }
}
