/*
 * Measuring tool that maps pointer gestures onto commands for its MeasureEditLayer. A left click
 * opens a feature when none is open and otherwise interacts with the open one. Right clicks do
 * nothing, and a double click closes the feature.
 */
using Geospatial.Downloading;
using Geospatial.Rendering.Editing;
using Geospatial.Rendering.TiledRenderingSystem;
using Geospatial.Vectors;
using Geospatial.Rendering.Layers;
using Microsoft.Extensions.Logging;
using Utility.Logging;
using Utility.Systems;
using static Geospatial.Rendering.Editing.MeasureEditLayer;

namespace Geospatial.Rendering.Systems.Tools;

public class MeasureMapTool : EditMapTool
{
    /// <summary>
    /// Hides the inherited _logger with a logger named after EditMapTool.
    /// </summary>
    private static new readonly ILogger _logger = LogHelper.GetLogger(nameof(EditMapTool));

    public MeasureEditLayer EditLayer;

    public MeasureMapTool(PyramidedTileManager map, Func<KeyCode, bool> isKeyPressedFunc, MeasureMode mode, GetSlopeDelegate getSlope = null, MapTool rightClickMapTool = null, MapTool failoverMapTool = null)
        : base(map, isKeyPressedFunc, rightClickMapTool, failoverMapTool)
    {
        // Each tool builds its own layer with a new SelectedSet and the given mode and slope
        // callback.
        EditLayer = new MeasureEditLayer(new SelectedSet(), mode, getSlope);
    }

    protected override void MouseClicked(Point screenPosition, bool isRightClick)
    {
        if(isRightClick)
        {
            return;
        }

        if (!EditLayer.HasOpenFeature)
        {
            ExecuteCommand(CommandType.OpenOrClose, screenPosition);
        }
        else
        {
            ExecuteCommand(CommandType.Interact, screenPosition);
        }
    }

    /// <summary>
    /// Closes for either button, unlike MouseClicked, which ignores right clicks.
    /// </summary>
    protected override void MouseDoubleClicked(Point screenPosition, bool isRightClick)
    {
        ExecuteCommand(CommandType.Close, screenPosition);
    }
}
