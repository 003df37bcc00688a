using Geospatial.Rendering.Systems.Tools;
using Geospatial.Vectors;

namespace RenderingTests;

public class MapToolTests
{
    // A tool that keeps its action open after release until MouseUpFinalized, as a panning tool
    // with inertia does; the base hooks draw nothing, so no map is needed.
    private sealed class InertialTool() : MapTool(null!, true, null, allowInertia: true);

    [Fact]
    public async Task APressBeforeTheInertialFinishIsDownAndItsReleaseIsTaken()
    {
        var tool = new InertialTool();
        await tool.MouseDown(new Point(0, 0), false);
        await tool.MouseUp(new Point(5, 0), false);
        Assert.Equal((true, false), (tool.IsActive, tool.IsMouseDown));

        await tool.MouseDown(new Point(7, 0), false);
        Assert.True(tool.IsMouseDown);
        Assert.Equal(0, tool.MouseDownPoint.X); // the earlier origin is kept

        await tool.MouseUp(new Point(9, 0), false);
        Assert.Equal((false, 9.0), (tool.IsMouseDown, tool.MouseUpPoint.X));
        await tool.MouseUpFinalized(tool.MouseUpPoint, false);
        Assert.False(tool.IsActive);
    }
}
