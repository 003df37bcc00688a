/*
 * Works out tile coverage across pyramid levels, where each next level doubles the tile index, so
 * tile (r, c) covers (2r..2r+1, 2c..2c+1) one level up. Callers pass their model, a lookup of
 * existing tiles and delegates that list the tiles at a level, remove a tile and give the
 * on-screen range at a level. One check tests whether finer tiles fully cover a tile's on-screen
 * area. Two sweeps remove finer tiles inside a tile, or coarser ancestors already covered by finer
 * data.
 */
using Geospatial.Rasters;

namespace Geospatial.Rendering.TiledRenderingSystem;

public class TileSystemHelpers
{
    /**************************************************************************/
    public delegate IList<TileKey> GetTilesAtPyramidLevel<Model>(Model model, int pyramidLevel);
    /**************************************************************************/
    public delegate bool RemoveTile<Model>(Model model, TileKey key);
    /**************************************************************************/
    public delegate PixelRange GetPixelRangeForScreenAtPyramidLevel<Model>(Model model, int pyramidLevel);
    /**************************************************************************/
    /// <summary>
    /// Checks whether the space under a tile (xy) is completely covered with data at higher pyramid levels
    /// </summary>
    public static bool DoesTileSpaceHaveQualityData<Model>(
        Model model,
        TileKey tile,
        ICollection<TileKey> tileLookup,
        GetPixelRangeForScreenAtPyramidLevel<Model> getOnScreenTilesForPyramidLevel,
        int pyramidLevelCount,
        TilingScheme tileScheme = TilingScheme.XYZ)
    {
        // Starts as a base tile, so the tile's own presence in the lookup does not count as
        // coverage; only finer tiles do.
        return DoesTileSpaceHaveQualityData(model, tile, tileLookup, getOnScreenTilesForPyramidLevel, pyramidLevelCount, tileScheme, isBaseTile: true);
    }
    /**************************************************************************/
    private static bool DoesTileSpaceHaveQualityData<Model>(
        Model model,
        TileKey tile,
        ICollection<TileKey> tileLookup,
        GetPixelRangeForScreenAtPyramidLevel<Model> getOnScreenTilesForPyramidLevel,
        int pyramidLevelCount,
        TilingScheme tileScheme = TilingScheme.XYZ,
        bool isBaseTile = true)
    {
        var tileIdx = tile.TileIndex;
        var tilePyramidLevel = tile.Level;
        // A descendant tile that already exists covers its whole area, so its own children are not
        // checked.
        if (!isBaseTile && tileLookup.Contains(tile))
        {
            return true;
        }

        // At the finest level there are no children to supply coverage, so a missing tile there
        // means no coverage.
        if (tilePyramidLevel == pyramidLevelCount)
        {
            return false;
        }

        var onScreenTilesForPyramidLevel = getOnScreenTilesForPyramidLevel(model, tilePyramidLevel + 1);
        // No on-screen range at the next level counts as not covered.
        if (onScreenTilesForPyramidLevel.IsNull())
        {
            return false;
        }

        var possibleChildPixels = new PixelRange();
        // Children span rows 2r to 2r+1 and columns 2c to 2c+1, clipped to the on-screen range.
        // Tile (3, 5) has children in rows 6–7 and columns 10–11, and if the screen ends at row 6,
        // only row 6 is checked.
        if (tileScheme == TilingScheme.XYZ)
        {
            var uLPossibleTileIdx = tileIdx.Row * 2;
            var lRPossibleTileIdx = tileIdx.Row * 2 + 1;
            var lLPossibleTileIdx = tileIdx.Column * 2;
            var rLPossibleTileIdx = tileIdx.Column * 2 + 1;
            possibleChildPixels = new PixelRange(
                Math.Max(uLPossibleTileIdx, onScreenTilesForPyramidLevel.MinRow),
                Math.Min(lRPossibleTileIdx, onScreenTilesForPyramidLevel.MaxRow),
                Math.Max(lLPossibleTileIdx, onScreenTilesForPyramidLevel.MinCol),
                Math.Min(rLPossibleTileIdx, onScreenTilesForPyramidLevel.MaxCol)
                );
        }
        else
        {
            var uLPossibleTileIdxRow = tileIdx.Row * 2;
            var lRPossibleTileIdxRow = tileIdx.Row * 2 + 1;
            var lLPossibleTileIdxCol = tileIdx.Column * 2;
            var rLPossibleTileIdxCol = tileIdx.Column * 2 + 1;
            possibleChildPixels = new PixelRange(
                Math.Max(uLPossibleTileIdxRow, onScreenTilesForPyramidLevel.MinRow),
                Math.Min(lRPossibleTileIdxRow, onScreenTilesForPyramidLevel.MaxRow),
                Math.Max(lLPossibleTileIdxCol, onScreenTilesForPyramidLevel.MinCol),
                Math.Min(rLPossibleTileIdxCol, onScreenTilesForPyramidLevel.MaxCol)
                );
        }

        // Each on-screen child must be covered, and the loops stop at the first child that is not.
        // If no child is on screen, nothing is checked and the result is true.
        var allChildQuality = true;
        for (var col = 0; col < 2; col++)
        {
            for (var row = 0; row < 2; row++)
            {
                var possibleTIdx = new Pixel(tileIdx.Row * 2 + row, tileIdx.Column * 2 + col);
                if (possibleChildPixels.InRange(possibleTIdx))
                {
                    allChildQuality &= DoesTileSpaceHaveQualityData(
                        model,
                        new TileKey(tilePyramidLevel + 1, possibleTIdx),
                        tileLookup,
                        getOnScreenTilesForPyramidLevel,
                        pyramidLevelCount,
                        tileScheme,
                        false);
                    if (!allChildQuality)
                    {
                        break;
                    }
                }
            }
            if (!allChildQuality)
            {
                break;
            }
        }
        return allChildQuality;
    }
    /**************************************************************************/
    // Clears tiles at higher pyramid levels that lie within the space of this tile
    public static void TryClearHigherQualityTiles<Model>(
        Model model,
        TileKey tile,
        ICollection<TileKey> tileLookup,
        GetTilesAtPyramidLevel<Model> getTilesAtPyramidLevel,
        RemoveTile<Model> removeTile,
        int pyramidLevelCount)
    {
        // Walks every finer level from the next one through pyramidLevelCount, removing tiles that
        // lie inside this tile's footprint.
        var tileIdx = tile.TileIndex;
        var tilePyramidLevel = tile.Level;
        for (var i = tilePyramidLevel + 1; i <= pyramidLevelCount; i++)
        {
            var higherQualityTilesForPyramidLevel = getTilesAtPyramidLevel(model, i);
            if (higherQualityTilesForPyramidLevel.Count == 0)
            {
                continue;
            }
            // At a level difference d, a tile covers 2^d × 2^d finer positions; the square is
            // taken in long so that large differences do not overflow int.
            var scale = GetScale(i, tilePyramidLevel);
            long numPossibleTilesBeneathThis = scale;
            // Picks the cheaper scan. With scale 4 there are 16 positions, so 10 existing tiles
            // are scanned directly, while 40 lead to probing the 16 positions in tileLookup.
            var checkAllPossibleTilesBelow = higherQualityTilesForPyramidLevel.Count < numPossibleTilesBeneathThis * numPossibleTilesBeneathThis;
            if (checkAllPossibleTilesBelow)
            {
                for (var j = 0; j < higherQualityTilesForPyramidLevel.Count; j++)
                {
                    var i2 = higherQualityTilesForPyramidLevel[j];
                    if (TileContains(tileIdx, tilePyramidLevel, i2.TileIndex, i2.Level))
                    {
                        var result = removeTile(model, i2);
                        if (result)
                        {
                            // Stepping back keeps the next entry from being skipped when a removal
                            // shrinks the list being scanned.
                            j--;
                        }
                    }
                }
            }
            else
            {
                for (var col = 0; col < scale; col++)
                {
                    for (var row = 0; row < scale; row++)
                    {
                        var tIdx = new Pixel(tileIdx.Row * scale + row, tileIdx.Column * scale + col);
                        var subTile = new TileKey(i, tIdx);
                        if (tileLookup.Contains(subTile))
                        {
                            removeTile(model, subTile);
                        }
                    }
                }
            }
        }
    }
    /**************************************************************************/
    public static void TryClearLowerQualityTilesInternal<Model>(
        Model model,
        TileKey tile,
        ICollection<TileKey> tileLookup,
        GetTilesAtPyramidLevel<Model> getTilesAtPyramidLevel,
        RemoveTile<Model> removeTile,
        GetPixelRangeForScreenAtPyramidLevel<Model> getPixelRangeForScreenAtPyramidLevel,
        int pyramidLevelCount,
        TilingScheme tileScheme = TilingScheme.XYZ,
        bool isBaseTile = true)
    {
        // Recurses one level coarser at a time until the level drops below 0, so a start at level
        // L makes L + 2 calls.
        var pyramidLevel = tile.Level;
        var tileIdx = tile.TileIndex;
        if (pyramidLevel < 0)
        {
            return;
        }
        // An ancestor is removed only if it exists, its level has tiles, and finer data fully
        // covers its on-screen area; the starting tile itself is never removed here.
        if (!isBaseTile &&
            getTilesAtPyramidLevel(model, pyramidLevel).Count != 0 &&
            tileLookup.Contains(tile))
        {
            if (DoesTileSpaceHaveQualityData(model, tile, tileLookup, getPixelRangeForScreenAtPyramidLevel, pyramidLevelCount, tileScheme))
            {
                removeTile(model, tile);
            }
        }
        double scale = 2;
        pyramidLevel--;
        // The parent index is the floor of half of each index: (5, 6) at level 3 has parent (2, 3)
        // at level 2, then (1, 1) and (0, 0).
        var parentTileIdx = new Pixel((int)Math.Floor(tileIdx.Row / scale), (int)Math.Floor(tileIdx.Column / scale));
        var parentTile = new TileKey(pyramidLevel, parentTileIdx);
        TryClearLowerQualityTilesInternal(model, parentTile, tileLookup, getTilesAtPyramidLevel, removeTile, getPixelRangeForScreenAtPyramidLevel, pyramidLevelCount, tileScheme, false);
    }
    /**************************************************************************/
    private static int GetScale(int activeTilePyramidLevelIndex, int tileIndexPyramidLevelIndex)
    {
        // Two to the power of the level difference: levels 5 and 2 give 1 << 3 = 8.
        return 1 << (activeTilePyramidLevelIndex - tileIndexPyramidLevelIndex);
    }
    /**************************************************************************/
    private static bool TileContains(Pixel aTileIndex, int aPyramidLevel, Pixel bTileIndex, int bPyramidLevel)
    {
        var scaleFactor = GetScale(bPyramidLevel, aPyramidLevel);
        var aTileRangeMinX = aTileIndex.X * scaleFactor;
        var aTileRangeMinY = aTileIndex.Y * scaleFactor;
        var bTileX = bTileIndex.X;
        var bTileY = bTileIndex.Y;
        // b lies inside a when its X and Y fall in a's scaled span. For a = (1, 2) at level 1 and
        // b at level 3, the scale is 4, so X must be 4–7 and Y must be 8–11.
        return (bTileX >= aTileRangeMinX) && (bTileX < (aTileRangeMinX + scaleFactor)) &&
               (bTileY >= aTileRangeMinY) && (bTileY < (aTileRangeMinY + scaleFactor));
    }
    /**************************************************************************/
}
