/*
 * Converts between a square world extent of ±MERCATOR_EDGE and a pyramid of 256-by-256 tiles,
 * where zoom z splits each edge into 2^z tiles. NumTilesWide feeds every other calculation: tile
 * size is the world width divided by that count, cell size is tile size divided by TileWidth, and
 * the raster definitions, bounding boxes and tile indices all derive from these. Columns grow
 * eastward from the left edge and rows grow southward from the top edge, so tile (0,0) is the
 * upper-left corner. No state is held, and every member is a static calculation.
 */
namespace Geospatial.IO.TileMapService;

using Geospatial.Vectors;
using Geospatial.Rasters;
using System;

public static class MercatorTiledRegion
{
    public const double MERCATOR_EDGE = 20037508.342789244;

    public const int TileWidth = 256;
    public const int TileHeight = 256;

    public static RasterDefinition GetTileDefinitionForPyramidLevel(int pLevel)
    {
        // Each cell of the returned raster is a whole tile, so a block index in it maps to one
        // tile; zoom 2 gives a 4-by-4 grid with a cell size of about 10018754.17.
        int edgeDivisions = NumTilesWide(pLevel);
        Point upperLeft = new Point(-MERCATOR_EDGE, MERCATOR_EDGE);
        double CELL_SIZE = GetTileSize(pLevel);

        return new RasterDefinition(upperLeft, CELL_SIZE, edgeDivisions, edgeDivisions);
    }

    public static RasterDefinition GetRasterDefinitionForPyramidLevel(int pLevel)
    {
        int edgeDivisions = NumTilesWide(pLevel);
        // Zoom 1 gives 2 tiles per edge, so 512 cells per edge at GetCellSize(1), about 78271.52
        // units each.
        int edgeCellCount = edgeDivisions * TileWidth;

        Point upperLeft = new Point(-MERCATOR_EDGE, MERCATOR_EDGE);
        double CELL_SIZE = GetCellSize(pLevel);

        return new RasterDefinition(upperLeft, CELL_SIZE, edgeCellCount, edgeCellCount);
    }

    public static Extent FullExtent()
    {
        return new Extent(-MERCATOR_EDGE, MERCATOR_EDGE, 
                          -MERCATOR_EDGE, MERCATOR_EDGE);
    }

    /// <summary>
    /// Tile indices come from the box's fractional position across the world times the tile count;
    /// a coordinate exactly on the right or bottom world edge yields the last tile index.
    /// </summary>
    public static int GetLeftTileIdx(int zoom, Extent mercatorBBox)
    {
        int wide = NumTilesWide(zoom);
        // Example at zoom 1, with 2 tiles: an X of 0 gives proportion 0.5 and index 1, and an X of
        // -MERCATOR_EDGE gives index 0.
        double leftProportion = (mercatorBBox.UpperLeft.X + MERCATOR_EDGE) / (MERCATOR_EDGE * 2);
        return (int)Math.Floor(leftProportion * wide);
    }
    public static int GetRightTileIdx(int zoom, Extent mercatorBBox)
    {
        int wide = NumTilesWide(zoom);
        double rightProportion = (mercatorBBox.UpperRight.X + MERCATOR_EDGE) / (MERCATOR_EDGE * 2);
        // The clamp turns an X equal to MERCATOR_EDGE into index 1 at zoom 1, where proportion 1
        // would otherwise give a raw index of 2.
        return Math.Min((int)Math.Floor(rightProportion * wide), wide - 1);
    }
    public static int GetTopTileIdx(int zoom, Extent mercatorBBox)
    {
        int wide = NumTilesWide(zoom);
        // Rows count down from the top, so the proportion is measured from +MERCATOR_EDGE; a Y of
        // MERCATOR_EDGE gives row 0.
        double topProportion = (MERCATOR_EDGE - mercatorBBox.UpperRight.Y) / (MERCATOR_EDGE * 2);
        return (int)Math.Floor(topProportion * wide);
    }
    public static int GetBotTileIdx(int zoom, Extent mercatorBBox)
    {
        int wide = NumTilesWide(zoom);
        double botProportion = (MERCATOR_EDGE - mercatorBBox.LowerRight.Y) / (MERCATOR_EDGE * 2);
        return Math.Min((int)Math.Floor(botProportion * wide), wide - 1);
    }

    public static int NumTilesWide(int zoom)
    {
        return (int)Math.Round(Math.Pow(2, zoom));
    }

    public static Extent GetTileMercatorBBox(int zoom, int tileX, int tileY)
    {
        int numTiles = NumTilesWide(zoom);
        double leftMercCoord = GetLeftMercCoord(numTiles, tileX);
        double rightMercCoord = GetRightMercCoord(numTiles, tileX);
        double topMercCoord = GetTopMercCoord(numTiles, tileY);
        double botMercCoord = GetBotMercCoord(numTiles, tileY);
        // Arguments follow the left, right, bottom, top order also used by FullExtent; at zoom 1,
        // tile (0,0) spans X from -MERCATOR_EDGE to 0 and Y from 0 to MERCATOR_EDGE.
        return new Extent(leftMercCoord, rightMercCoord,
                          botMercCoord, topMercCoord);
    }

    private static double GetLeftMercCoord(int tilesPerEdge, int tileX)
    {
        double proportion = tileX / (double)tilesPerEdge;
        return -MERCATOR_EDGE + (MERCATOR_EDGE * 2) * proportion;
    }
    private static double GetRightMercCoord(int tilesPerEdge, int tileX)
    {
        return GetLeftMercCoord(tilesPerEdge, tileX + 1);
    }
    private static double GetTopMercCoord(int tilesPerEdge, int tileY)
    {
        double proportion = tileY / (double)tilesPerEdge;
        return MERCATOR_EDGE - (MERCATOR_EDGE * 2) * proportion;
    }
    private static double GetBotMercCoord(int tilesPerEdge, int tileY)
    {
        return GetTopMercCoord(tilesPerEdge, tileY + 1);
    }

    public static double GetTileSize(int zoom)
    {
        int numTiles = NumTilesWide(zoom);
        return MERCATOR_EDGE / (numTiles / 2.0);
    }
    public static double GetCellSize(int zoom)
    {
        return GetTileSize(zoom) / TileWidth;
    }

    public static int GetZoomLevel(double cellSize)
    {
        // Cell size halves with each zoom, starting near 156543.03 at zoom 0, so this returns the
        // first zoom whose cells are strictly finer than cellSize. A cellSize of 100000 gives 1,
        // and any value at or below zoom 20's size falls through to 20.
        for (int z = 0; z <= 20; z++)
        {
            double cs = GetCellSize(z);
            if (cs < cellSize)
            {
                return z;
            }
        }

        return 20;
    }
}
