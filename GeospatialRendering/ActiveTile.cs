/*
 * Pairs one render task with its render tile so that a tile being drawn can be tracked, shown in
 * the debugger by level, index and state, and hashed. Both fields are set once, in the
 * constructor.
 */
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using Geospatial.Rendering.TiledRenderingSystem;
using Geospatial.Rasters;
using Utility.Arrays;
using Utility.DataStructures;
using Utility.Extensions;

namespace Geospatial.Rendering;

[DebuggerDisplay("{DebuggerDisplayString()}")]
public class ActiveTile
{
    public readonly RenderTask? RenderTask;
    public readonly RenderTile? RenderTile;

    public PyramidLevel PyramidLevel => RenderTile.PyramidLevel;

    public bool IsNull => RenderTask == null && RenderTile == null;
    public ActiveTile(RenderTask rtask, RenderTile rtile)
    {
        RenderTask = rtask;
        RenderTile = rtile;
    }

    private string DebuggerDisplayString()
    {
        return "PyramidLevel: " + PyramidLevel.Level +", " +
               "TileIndex: " + RenderTask.TileIndex + ", " +
               "RenderState: " + RenderTask.GlobalRenderState + " ";
    }

    public override int GetHashCode()
    {
        // The hash comes from a TileKey built over the task alone, so two ActiveTiles sharing a
        // task hash alike whatever their tiles.
        return new TileKey(RenderTask).GetHashCode();
    }

}
