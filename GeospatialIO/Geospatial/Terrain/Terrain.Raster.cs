/*
 * Builds per-tile byte masks in an HDF5 file for one tiled TIFF raster and its pyramid levels (one
 * TIFF directory per level), using geometry cached per level when the object is constructed.
 * CreatePrioritizedRenderblockOnOffMask makes an on/off mask for each tile from the TIFF's no-data
 * values and a stored perimeter dataset. It then zeros cells already covered by intersecting
 * higher-priority rasters, using their masks and tile stats, and records a stat per tile.
 * ConvertOnOffMaskToPerimeterMask and its parallel variant read that mask back and OR edge flags
 * into data cells that border no-data. All dataset names come from Terrain helpers keyed on the
 * TIFF path and pyramid level. The TIFF stays open until Dispose.
 */
using System;
using TiffBinaryReader;
using System.Collections.Generic;
using Geospatial.Vectors;
using H5Assist;
using System.Threading.Tasks;
using System.Threading;
using Utility.Progress;
using Geospatial.Rasters;
using System.IO;
using Geospatial.IO;
using H5Assist.Identifiers;
using System.Linq;
using RasterDefinition = Geospatial.Rasters.RasterDefinition;

namespace Geospatial.Terrain
{

    public class Raster : IDisposable
    {
        /// <summary>
        /// Shared HDF5 access for the stats, perimeter and mask datasets; the parallel methods
        /// funnel every call on it through a single local lock object.
        /// </summary>
        private H5Writer _h5w;

        /// <summary>
        /// Open TIFF reader; Directories[pLevel] is the pyramid level used throughout, and it is
        /// released by Dispose.
        /// </summary>
        private TiffFile _ftr;

        /// <summary>
        /// Extent read from the file by RasterReader; every level's no-dead-space extent is set to
        /// this value, and GetCorners returns it.
        /// </summary>
        private Extent _storedExtent;

        private string _tiffFileIn;

        /// <summary>
        /// A tile grid covers tileWidth * numTilesWide columns, which can exceed the image width.
        /// The "with dead space" extent is stretched right and down to cover the whole grid, while
        /// the other stops at the image edge.
        /// </summary>
        private Extent[] _extentsWithDeadSpace, _extentsNoDeadSpace;
        private double[] _cellsize;
        private float[] _nodata;
        /// <summary>
        /// Per-level tables indexed by pyramid level, each of length _numPLevels and filled from
        /// directory metadata in the constructor.
        /// </summary>
        private int[] _imgHeight, _imgWidth, _numTiles, _tileWidth, _tileHeight, _numTilesWide, _numTilesTall;

        /// <summary>
        /// Only the higher-priority rasters whose level-0 extent, padded by half their cell size,
        /// overlaps this raster's level-0 extent; mask creation blocks cells against these.
        /// </summary>
        private List<Raster> _intersectingRasters;

        private int _numPLevels;

        /// <summary>
        /// Index into the first dimension of the stats arrays passed to
        /// CreatePrioritizedRenderblockOnOffMask, where this raster's own per-level tile stats are
        /// stored and read back by lower-priority rasters.
        /// </summary>
        public int RasterPriorityLevel;

        /// <summary>
        /// Tile stat set by CreatePrioritizedRenderblockOnOffMask when no cell of the tile's mask
        /// equals 1.
        /// </summary>
        public const int TILE_STATS_ALL_NODATA = 0;

        /// <summary>
        /// Tile stat for a mask whose cells are all exactly 1; lower-priority rasters block such a
        /// tile's whole clipped extent without reading its mask.
        /// </summary>
        public const int TILE_STATS_ALL_DATA = 1;

        /// <summary>
        /// Tile stat for a mask holding both 1 cells and other values; lower-priority rasters read
        /// this tile's mask row by row.
        /// </summary>
        public const int TILE_STATS_MIXED = 4;

        /// <summary>
        /// Set by the parallel perimeter pass on a tile that needed no edge flag. It differs from
        /// 1, so tests comparing a stat with 1 do not treat it as plain data.
        /// </summary>
        public const int TILE_STATS_ALL_INTERNAL_DATA = 129;



        /// <summary>
        /// Opens the TIFF and caches geometry per level. Cell size is the stored extent's width
        /// over the level's image width, so an extent 1000 units wide over 500 columns gives 2.0.
        /// The dead-space extent is then widened: with 256-wide tiles, 3 tiles across and 700
        /// columns, it grows right by (768 - 700) * cellsize. Throws when the extent cannot be read
        /// or when lower-left Y is above upper-left Y. Last, it keeps only the overlapping
        /// higher-priority rasters.
        /// </summary>
        public Raster(H5Writer Writer, string TiffFileIn, List<Raster> HigherPriorityRasters, int thisPriorityLevel)
        {
            this._h5w = Writer;
            this._tiffFileIn = TiffFileIn;
            this.RasterPriorityLevel = thisPriorityLevel;


            _ftr = new TiffFile(TiffFileIn);
            _numPLevels = _ftr.Directories.Count;

            _imgHeight = new int[_numPLevels];
            _imgWidth = new int[_numPLevels];
            _numTiles = new int[_numPLevels];
            _tileWidth = new int[_numPLevels];
            _tileHeight = new int[_numPLevels];
            _numTilesWide = new int[_numPLevels];
            _numTilesTall = new int[_numPLevels];
            _nodata = new float[_numPLevels];
            _cellsize = new double[_numPLevels];
            _extentsWithDeadSpace = new Extent[_numPLevels];
            _extentsNoDeadSpace = new Extent[_numPLevels];

            for (int pLevel = 0; pLevel < _numPLevels; pLevel++)
            {
                _imgHeight[pLevel] = (int)_ftr.Directories[pLevel].Metadata.ImageHeight;
                _imgWidth[pLevel] = (int)_ftr.Directories[pLevel].Metadata.ImageWidth;
                _numTiles[pLevel] = _ftr.Directories[pLevel].Metadata.TileCount;
                _tileWidth[pLevel] = _ftr.Directories[pLevel].Metadata.TileWidth;
                _tileHeight[pLevel] = _ftr.Directories[pLevel].Metadata.TileHeight;
                _numTilesWide[pLevel] = _ftr.Directories[pLevel].Metadata.TilesWide;
                _numTilesTall[pLevel] = _ftr.Directories[pLevel].Metadata.TilesTall;
                // float.Parse uses the current culture and throws if the directory's NoData text
                // is missing or not a number, so construction fails for such a file.
                _nodata[pLevel] = float.Parse(_ftr.Directories[pLevel].Metadata.NoData);
                // The extent comes from the whole file rather than from this directory, so every
                // level gets the same extent, and levels differ in cell size only through their
                // image width.
                RasterDefinition def = Geospatial.IO.RasterReader.TryReadRasterInfo(TiffFileIn);
                if (def != null)
                {
                    _storedExtent = def.Extent;
                }
                else
                {
                    throw new Exception("Malformed Tiff Input? Couldn't read the extents.");
                }

                _extentsNoDeadSpace[pLevel] = _storedExtent;
                _cellsize[pLevel] = (_extentsNoDeadSpace[pLevel].UpperRight.X-_extentsNoDeadSpace[pLevel].UpperLeft.X)/_imgWidth[pLevel];
                _extentsWithDeadSpace[pLevel] = _extentsNoDeadSpace[pLevel];
                // Both extensions are measured in whole cells of this level: the unused columns of
                // the rightmost tile column and the unused rows of the bottom tile row.
                _extentsWithDeadSpace[pLevel] = _extentsWithDeadSpace[pLevel].ExtendRight((_tileWidth[pLevel] * _numTilesWide[pLevel] - _imgWidth[pLevel]) * _cellsize[pLevel]);
                _extentsWithDeadSpace[pLevel] = _extentsWithDeadSpace[pLevel].ExtendDown((_tileHeight[pLevel] * _numTilesTall[pLevel] - _imgHeight[pLevel]) * _cellsize[pLevel]);

                // The rest of the class measures rows downward from UpperLeft.Y, so a flipped
                // geotransform is rejected here rather than giving inverted tile extents.
                if (_extentsWithDeadSpace[pLevel].LowerLeft.Y > _extentsWithDeadSpace[pLevel].UpperLeft.Y)
                {
                    throw new Exception("This dataset needs to be georeferenced in such a way that LowerLeft.Y < UpperLeft.Y");
                }
            }

            this._intersectingRasters = new List<Raster>();
            if (HigherPriorityRasters != null)
            {
                //refine the list.
                foreach (Raster ras in HigherPriorityRasters)
                {
                    // Compares level 0 of both rasters. The other raster's extent is padded by
                    // half its own cell size first, so rasters that touch within half a cell still
                    // count as intersecting.
                    Extent oth = ras.GetExtentsNoDeadSpace(0);
                    double othCellSize = ras.GetCellSize(0);
                    oth=oth.Extend(0.5 * othCellSize);

                    if (oth.Overlaps(this._extentsNoDeadSpace[0])) {
                        this._intersectingRasters.Add(ras);
                    }
                }
            }

        }



        /// <summary>
        /// Closes only the TIFF reader; the H5Writer given to the constructor is not disposed here.
        /// </summary>
        public void Dispose()
        {
            _ftr.Dispose();
        }








        /// <summary>
        /// Reads the whole min/max stats dataset for a level. The empty array is passed by ref for
        /// ReadDataset to fill or replace, and the result is indexed [tile, column].
        /// </summary>
        public float[,] ReadStoredStats(int pLevel)
        {
            float[,] stats = new float[0,0];
            _h5w.ReadDataset(Terrain.GetMinMaxName(_tiffFileIn, pLevel), ref stats);
            return stats;
        }


        /// <summary>
        /// Inclusive run of mask columns, Start to Stop, in one row of a tile;
        /// CreatePrioritizedRenderblockOnOffMask turns each run into one rectangle to block.
        /// </summary>
        internal struct Intersect
        {
            public Intersect(int start, int stop) { Start = start; Stop = stop; }
            public int Start;
            public int Stop;
        }








        /// <summary>
        /// Allocates a (tileH + 1) x (tileW + 1) grid, since tile.Length + perim.Length equals that
        /// when perim holds tileW + tileH + 1 values, and fills it with the overload below.
        /// </summary>
        public static float[] CombineTileWithPerim(float[] tile, float[,] perim, int tileH, int tileW)
        {
            float[] combined = new float[tile.Length + perim.Length];
            CombineTileWithPerim(tile, perim, tileH, tileW, ref combined);
            return combined;
        }

        /// <summary>
        /// The perimeter's first tileH values become an extra right column and the next tileW + 1
        /// values an extra bottom row, corner included. For tileW = tileH = 2, tile rows land at
        /// offsets 0 and 3, perim[0,0] and perim[0,1] at 2 and 5, and perim[0,2..4] at 6..8.
        /// </summary>
        public static void CombineTileWithPerim(float[] tile, float[,] perim, int tileH, int tileW, ref float[] tileWithPerim)
        {
            // An existing buffer of the right length is reused; otherwise a new one is made and
            // handed back through the ref.
            if (tileWithPerim == null || tileWithPerim.Length != (tile.Length + perim.Length))
            {
                tileWithPerim = new float[tile.Length + perim.Length];
            }
            //top then right.
            for (int row = 0; row < tileH; row++)
            {
                // Buffer.BlockCopy counts bytes, so element offsets are multiplied by 4, the size
                // of a float; each output row is one element wider than a tile row.
                Buffer.BlockCopy(tile, row * (tileW) * 4, tileWithPerim, row * (tileW + 1) * 4, (tileW) * 4);
                tileWithPerim[row * (tileW + 1) + tileW] = perim[0, row];
            }
            // Byte offset 4 * tileH skips the right-column values in perim; the destination starts
            // at element tileH * (tileW + 1), the first cell of the extra row.
            Buffer.BlockCopy(perim, 4 * tileH, tileWithPerim, 4 * tileH * (tileW + 1), (tileW + 1) * 4);
        }
       
        /// <summary>
        /// Zeros every mask cell whose index range covers blockExtents, measuring X from the mask's
        /// left edge and Y down from its top. Stop indices are floored and inclusive: with cell
        /// size 2, a mask left at 0 and a block from X 3 to 8 clear columns 1 through 4. Indices
        /// outside the mask are skipped, so a block that is only partly over the tile clears just
        /// its overlap.
        /// </summary>
        private void Block(byte[,] curMask, Extent curMaskExtents, Extent blockExtents, int maskCellsWide, int maskCellsTall, double curCellSize)
        {
            double corXStart = blockExtents.LowerLeft.X - curMaskExtents.LowerLeft.X;
            double corXStop = blockExtents.LowerRight.X - curMaskExtents.LowerLeft.X;
            double corYStart = curMaskExtents.UpperLeft.Y - blockExtents.UpperLeft.Y;
            double corYStop = curMaskExtents.UpperLeft.Y - blockExtents.LowerLeft.Y;

            int cellXStart = (int)Math.Floor(corXStart / curCellSize);
            int cellXStop = (int)Math.Floor(corXStop / curCellSize);
            int cellYStart = (int)Math.Floor(corYStart / curCellSize);
            int cellYStop = (int)Math.Floor(corYStop / curCellSize);
            

            int j = cellYStart;
            int i = cellXStart;

            for (j = cellYStart; j <= cellYStop; j++)
            {
                for (i = cellXStart; i <= cellXStop; i++)
                {
                    if (j >= 0 && j < maskCellsTall && i >= 0 && i < maskCellsWide)
                    {
                        // The mask is a single row of maskCellsWide * maskCellsTall bytes in
                        // row-major order, matching one dataset row.
                        int ind = j * maskCellsWide + i;
                        curMask[0,ind] = 0;
                    }
                }
            }

            return;
        }

        /// <summary>
        /// Cell X counts right from the left edge and cell Y down from the top. With left X 100,
        /// top Y 50 and size 2, cell (3, 1) spans X 106..108 and Y 46..48.
        /// </summary>
        private static Extent GetCellExtents(Extent TileCorners, double cellSize, int cellX, int cellY)
        {
            double cellLeft = TileCorners.LowerLeft.X + cellSize * cellX;
            double cellRight = TileCorners.LowerLeft.X + cellSize * (cellX + 1);
            double cellTop = TileCorners.UpperLeft.Y - cellSize * cellY;
            double cellBot = TileCorners.UpperLeft.Y - cellSize * (cellY + 1);
            return new Extent(cellLeft, cellRight, cellBot, cellTop);
        }

        /// <summary>
        /// Builds a one-row mask for a tile: a cell is 1 only when its sample and the samples to
        /// its right, below, and diagonally below-right all differ from NoData, otherwise 0.
        /// Neighbours past the tile's right and bottom come from the perimeter dataset row for this
        /// tile.
        /// </summary>
        private byte[,] CreateNaiiveRenderBlockMask(int TileNumber, int PyramidLevel)
        {
            string perimDataset = Terrain.GetPerimeterName(this._tiffFileIn, PyramidLevel);
            float NoData = GetNoData(PyramidLevel);
            int tileWidth = GetTileWidth(PyramidLevel);
            int tileHeight = GetTileHeight(PyramidLevel);
            int numTilesWide = GetNumTilesWide(PyramidLevel);
            int numTilesTall = GetNumTilesTall(PyramidLevel);
            int numCols = GetNumCols(PyramidLevel);
            int numRows = GetNumRows(PyramidLevel);
            // Tiles are numbered row-major across the grid, so tile 7 in a grid 3 tiles wide is
            // column 1, row 2.
            int tX= TileNumber % numTilesWide;
            int tY= TileNumber / numTilesWide;


            float[] tile = new float[tileWidth * tileHeight];
            float[,] rightPerim = new float[1, tileWidth + tileHeight + 1];
            _ftr.Directories[PyramidLevel].GetTile(TileNumber, ref tile);
            int lastTileRow = tileHeight * (tY + 1) - 1;
            // Only tiles that run past the last image column or row are patched. With 700 columns,
            // 256-wide tiles and tX = 2, lastValidCol is 700 - 512 - 1 = 187, so local columns
            // 188..255 become NoData.
            if (tileWidth * (tX + 1) - 1 >= numCols || lastTileRow >= numRows)
            {
                //cells beyond the image are treated as no data.
                int tileStartRow = tileHeight * tY;
                int tileStartCol = tileWidth * tX;
                int lastValidCol = numCols - tileStartCol - 1;
                int lastValidRow = numRows - tileStartRow - 1;
                for (int j = 0; j < tileHeight; j++)
                {
                    for (int i = 0; i < tileWidth; i++)
                    {
                        if (j > lastValidRow || i > lastValidCol)
                        {
                            tile[j * tileWidth + i] = NoData;
                        }
                    }
                }
            }
            // One perimeter row per tile, read at the tile's own index; CombineTileWithPerim
            // expects tileW + tileH + 1 values in it.
            _h5w.ReadRows(perimDataset, TileNumber, 1, ref rightPerim);
            float[] tilePlusRight = CombineTileWithPerim(tile, rightPerim, tileHeight, tileWidth);
            byte[,] mask = new byte[1, tileHeight*tileWidth];

            for (int j = 0; j < tileHeight; j++)
            {
                for (int i = 0; i < tileWidth; i++)
                {
                    int maskInd = j * tileWidth + i;
                    // Indices into the combined grid, which is tileWidth + 1 wide: the cell
                    // itself, its right neighbour, the one below, and the one diagonally
                    // below-right.
                    int ind= j * (tileWidth + 1) + i;
                    int ind2 = ind + 1;
                    int ind3 = ind + (tileWidth + 1);
                    int ind4 = ind2 + (tileWidth + 1);
                    if (tilePlusRight[ind] == NoData || tilePlusRight[ind2] == NoData || tilePlusRight[ind3] == NoData || tilePlusRight[ind4] == NoData)
                    {
                        mask[0,maskInd] = 0;
                    }
                    else
                    {
                        mask[0,maskInd] = 1;
                    }
                }
            }
            return mask;
        }

        /// <summary>
        /// Serial pass that ORs edge flags into a level's on/off mask. A window up to 20 tile rows
        /// by 2 tile columns slides right one tile at a time. After each window only its leftmost
        /// tile column is written and dropped, and each new strip overlaps the last by one tile
        /// row. EarlyExitCheck is polled per level and per window, and ReportTile is called once
        /// per tile written or skipped.
        /// </summary>
        public void ConvertOnOffMaskToPerimeterMask(Action ReportTile, Func<bool> EarlyExitCheck)
        {
            for (int PyramidLevel = 0; PyramidLevel < this._numPLevels; PyramidLevel++)
            {

                if (EarlyExitCheck())
                {
                    return;
                }

                string dataset = Terrain.GetMaskName(this._tiffFileIn, PyramidLevel);
                int tilesWide = GetNumTilesWide(PyramidLevel);
                int tilesTall = GetNumTilesTall(PyramidLevel);
                int tileWidth = GetTileWidth(PyramidLevel);
                int tileHeight = GetTileHeight(PyramidLevel);
                int numRows = GetNumRows(PyramidLevel);
                int numCols = GetNumCols(PyramidLevel);
                // Tile cache indexed by tile number; null means not loaded. Tiles loaded for one
                // window stay cached, so the next window sees the flags already added.
                byte[][,] tiles = new byte[tilesWide * tilesTall][,];
                // One zeroed tile shared by reference for every tile whose stats mark it as
                // skipped; such tiles are never flagged or written.
                byte[,] emptyTile = new byte[1, tileWidth * tileHeight];
                for (int i = 0; i < (tileWidth * tileHeight); i++) { emptyTile[0, i] = 0; }

                int startTX = 0;
                int startTY = 0;
                int stripHeight = Math.Min(tilesTall, 20);
                int stripWidth = Math.Min(tilesWide, 2);
                float[,] stats = new float[0, 0];
                // Column 2 of each tile's stats row decides skipping: a value of exactly 1.0 marks
                // the tile empty.
                _h5w.ReadDataset(Terrain.GetMinMaxName(this._tiffFileIn, PyramidLevel), ref stats);
                bool[,] tileEmpty = new bool[tilesTall, tilesWide];
                for (int ty = 0; ty < tilesTall; ty++)
                {
                    for (int tx = 0; tx < tilesWide; tx++)
                    {
                        if (stats[(ty * tilesWide + tx), 2] == 1.0f)
                        {
                            tileEmpty[ty, tx] = true;
                        }
                        else
                        {
                            tileEmpty[ty, tx] = false;
                        }
                    }
                }
                while (true)
                {
                    if (EarlyExitCheck())
                    {
                        return;
                    }
                    //load the entire strip.
                    for (int ty = startTY; ty < startTY+stripHeight; ty++)
                    {
                        for (int tx = startTX; tx < startTX+stripWidth; tx++)
                        {
                            int tileInd = ty * tilesWide + tx;
                            // Tiles already loaded by an earlier window are kept as they are, so
                            // their edits survive.
                            if (tiles[tileInd] == null)
                            {
                                if (tileEmpty[ty, tx]==true)
                                {
                                    tiles[tileInd] = emptyTile;
                                }
                                else
                                {
                                    byte[,] tempXXX = new byte[0, 0];
                                    _h5w.ReadRows(dataset, tileInd, 1, ref tempXXX);
                                    tiles[tileInd] = tempXXX;
                                }
                            }
                        }
                    }

                    //compute.
                    int memStartY = startTY * tileHeight;
                    // Cell bounds of the whole window; a cell on these bounds has no loaded
                    // neighbour on that side, so its test on that side is skipped.
                    int memStopY = (startTY + stripHeight) * tileHeight;
                    int memStartX = startTX * tileWidth;
                    int memStopX = (startTX + stripWidth) * tileWidth;

                    for (int ty = startTY; ty < startTY + stripHeight; ty++)
                    {
                        for (int tx = startTX; tx < startTX + stripWidth; tx++)
                        {
                            if (tileEmpty[ty, tx] == false)
                            {
                                // In this loop c walks cell rows and r walks cell columns,
                                // whatever the X and Y in the bound names say.
                                int cellStartX = ty * tileHeight;
                                int cellStopX = (ty + 1) * tileHeight;
                                int cellStartY = tx * tileWidth;
                                if (tx == startTX && startTX != 0)
                                {
                                    // On strips after the first, the left column's edge was
                                    // already handled, so only its last column is revisited.
                                    cellStartY += tileWidth - 1;
                                }
                                int cellStopY = (tx + 1) * tileWidth;
                                for (int c = cellStartX; c < cellStopX; c++)
                                {
                                    for (int r = cellStartY; r < cellStopY; r++)
                                    {
                                        int curGlobalTileX = r / tileWidth;
                                        int curGlobalTileY = c / tileHeight;
                                        int tileInd = curGlobalTileY * tilesWide + curGlobalTileX;

                                        int localTileStartX = curGlobalTileX * tileWidth;
                                        int localTileStartY = curGlobalTileY * tileHeight;
                                        int locTileIndex = (c - localTileStartY) * tileWidth + (r - localTileStartX);

                                        byte val = tiles[tileInd][0, locTileIndex];
                                        if (val != 0)
                                        {
                                            bool topEdge = c == memStartY;
                                            bool leftEdge = r == memStartX;
                                            bool rightEdge = r == memStopX - 1;
                                            bool botEdge = c == memStopY - 1;
                                            // Neighbour cells can lie in another cached tile, so
                                            // each test below recomputes the tile index and local
                                            // offset. Only a zero neighbour sets a flag.
                                            if (!topEdge) //get cell above.
                                            {
                                                int upc = r;
                                                int upr = c - 1;
                                                int upTX = upc / tileWidth;
                                                int upTY = upr / tileHeight;
                                                int upTileInd = upTY * tilesWide + upTX;
                                                int upLocalTileStartX = upTX * tileWidth;
                                                int upLocalTileStartY = upTY * tileHeight;
                                                int upLocalTileIndex = (upr - upLocalTileStartY) * tileWidth + (upc - upLocalTileStartX);
                                                if (tiles[upTileInd][0, upLocalTileIndex] == 0)
                                                {
                                                    val |= (byte)(1 << 4); //MaskGen_Edge.PERIMETER_U = 1 << 4;
                                                }
                                            }
                                            if (!leftEdge)
                                            {
                                                int upc = r - 1;
                                                int upr = c;
                                                int upTX = upc / tileWidth;
                                                int upTY = upr / tileHeight;
                                                int upTileInd = upTY * tilesWide + upTX;
                                                int upLocalTileStartX = upTX * tileWidth;
                                                int upLocalTileStartY = upTY * tileHeight;
                                                int upLocalTileIndex = (upr - upLocalTileStartY) * tileWidth + (upc - upLocalTileStartX);
                                                if (tiles[upTileInd][0, upLocalTileIndex] == 0)
                                                {
                                                    val |= (byte)(1 << 3); //MaskGen_Edge.PERIMETER_L = 1 << 3;
                                                }
                                            }
                                            if (!rightEdge)
                                            {
                                                int upc = r + 1;
                                                int upr = c;
                                                int upTX = upc / tileWidth;
                                                int upTY = upr / tileHeight;
                                                int upTileInd = upTY * tilesWide + upTX;
                                                int upLocalTileStartX = upTX * tileWidth;
                                                int upLocalTileStartY = upTY * tileHeight;
                                                int upLocalTileIndex = (upr - upLocalTileStartY) * tileWidth + (upc - upLocalTileStartX);
                                                if (tiles[upTileInd][0, upLocalTileIndex] == 0)
                                                {
                                                    val |= (byte)(1 << 2); //MaskGen_Edge.PERIMETER_R = 1 << 2;
                                                }
                                            }
                                            if (!botEdge)
                                            {
                                                int upc = r;
                                                int upr = c + 1;
                                                int upTX = upc / tileWidth;
                                                int upTY = upr / tileHeight;
                                                int upTileInd = upTY * tilesWide + upTX;
                                                int upLocalTileStartX = upTX * tileWidth;
                                                int upLocalTileStartY = upTY * tileHeight;
                                                int upLocalTileIndex = (upr - upLocalTileStartY) * tileWidth + (upc - upLocalTileStartX);
                                                if (tiles[upTileInd][0, upLocalTileIndex] == 0)
                                                {
                                                    val |= (byte)(1 << 1); //MaskGen_Edge.PERIMETER_B = 1 << 1;
                                                }
                                            }

                                            //Also mark the edges of the overall maskst in any perimeter case.
                                            bool isTopEdge = c == 0;
                                            bool isLeftEdge = r == 0;
                                            bool isRightEdge = r == numCols - 1;
                                            bool isBotEdge = c == numRows - 1;
                                            if (isTopEdge) { val |= (byte)(1 << 4); }
                                            if (isLeftEdge) { val |= (byte)(1 << 3); }
                                            if (isRightEdge) { val |= (byte)(1 << 2); }
                                            if (isBotEdge) { val |= (byte)(1 << 1); }
                                            int glbTX = r / tileWidth;
                                            int glbTY = c / tileHeight;
                                            int glbInd = glbTY * tilesWide + glbTX;
                                            int glbLocTileStartX = glbTX * tileWidth;
                                            int glbLocTileStartY = glbTY * tileHeight;
                                            int glbLocTileIndex = (c - glbLocTileStartY) * tileWidth + (r - glbLocTileStartX);
                                            if (c > numRows || r > numCols) //This ensures border tiles are all zeros outside the raster.
                                            {
                                                if (val != 0)
                                                {
                                                    val = 0;
                                                }
                                            }
                                            // Flags are ORed only into nonzero values and
                                            // neighbour tests only check for zero, so cells
                                            // updated earlier in this window do not change later
                                            // tests.
                                            tiles[glbInd][0, glbLocTileIndex] = val;

                                        }
                                    }
                                }
                            }

                        }
                    }


                    //write out the strip.
                    for (int tY = startTY; tY < startTY + stripHeight; tY++)
                    {
                        int curTileInd = tY * tilesWide + startTX; //only write out the first file in the row, since the rest of the algorith doesn't need them.
                        if (tileEmpty[tY, startTX] == false)
                        {
                            // Tiles marked empty by the stats are never written back; their rows
                            // keep what the dataset already holds.
                            _h5w.AddRows(dataset, tiles[curTileInd], 1, curTileInd);
                        }
                        tiles[curTileInd] = null;
                        ReportTile();
                    }
                    // Window width stays 2 while possible, so the right tile column of this window
                    // becomes the left column of the next. With 3 tiles across, windows start at
                    // columns 0, 1 and 2 (width 1), then column 3 gives width 0 and a new strip.
                    startTX++;
                    stripWidth = Math.Min(tilesWide - startTX, 2);
                    if (stripWidth == 0)
                    {
                        startTX = 0;
                        stripWidth = Math.Min(tilesWide, 2);
                        // Strips overlap by one tile row. With 45 tile rows, strips start at rows
                        // 0, 19, 38 and 44, and the last has height 1, which ends the level.
                        startTY += stripHeight - 1;
                        stripHeight = Math.Min(tilesTall - startTY, 20);
                        if (stripHeight == 1) {
                            break;
                        }
                    }

                }
            }
            return;
        }

        /// <summary>
        /// Parallel version of the edge-flag pass, working on whole HDF5 chunks of tile rows.
        /// Before a tile is processed, its chunk and every chunk holding one of its four neighbours
        /// are loaded. A chunk is written back and dropped only when it and all those neighbour
        /// chunks are complete. pyramidTileStats[level][tile] is read and updated in place.
        /// Cancellation is checked only between levels.
        /// </summary>
        public void ConvertOnOffMaskToPerimeterMaskParallel(byte[][] pyramidTileStats, Action<int> ReportTiles, Utility.Progress.ProgressReporter reporter)
        {
            if (reporter == null) { reporter = ProgressReporter.None(); }
            var h5lock = new object();
            // Template for tiles in an all-data chunk; BlockCopy from it throws if a tile has more
            // than 65536 cells.
            byte[] allDataTileBuf = new byte[256 * 256];
            for (int i = 0; i < allDataTileBuf.Length; i++) { allDataTileBuf[i] = ((byte)MaskGen_Values.DATA); }
            for (int pyramidLevel = 0; pyramidLevel < this._numPLevels; pyramidLevel++)
            {
                if (reporter.CancelRequested) { return; }
                string dataset = Terrain.GetMaskName(this._tiffFileIn, pyramidLevel);
                using (var DATASET = this._h5w.OpenDataset(dataset, 0)) 
                {
                    var tilesWide = GetNumTilesWide(pyramidLevel);
                    var tilesTall = GetNumTilesTall(pyramidLevel);
                    var tileCount = tilesTall * tilesWide;
                    var tileWidth = GetTileWidth(pyramidLevel);
                    var tileHeight = GetTileHeight(pyramidLevel);
                    var cellsPerTile = tileWidth * tileHeight;
                    var tileStats = pyramidTileStats[pyramidLevel];
                    var tileChanged = new bool[tileCount];
                    var tileArrays = new byte[tileCount][];
                    var chunkSize = this._h5w.GetChunkSize(dataset);
                    // Each dataset row holds one tile, so the first chunk dimension is the number
                    // of tiles that are loaded and written together.
                    var rowsPerChunk = (int)chunkSize[0];
                    // Rounded up, so 10 tiles with 4 rows per chunk make 3 chunks.
                    var chunkCount = (int)Math.Ceiling((double)tileCount / (double)rowsPerChunk);

                    var tileComplete = new bool[tileCount];
                    var chunksComplete = new bool[chunkCount];
                    var chunksLoaded = new bool[chunkCount];
                    var chunkLocks = new object[chunkCount];

                    Func<int,int>ChunkIndexFromTileIndex=(tileIdx)=>{return tileIdx/rowsPerChunk;};
                    // Only the last chunk can be short: with 10 tiles and 4 per chunk it holds 4 -
                    // (12 - 10) = 2 tiles.
                    Func<int, int> GetLocalRowCountFromChunk = (chunkIdx) =>
                    {
                        int count = rowsPerChunk;
                        if (chunkIdx == chunkCount - 1) //the last chunk is special.
                        {
                            count -= (chunkCount * rowsPerChunk - tileCount);
                        }
                        return count;
                    };

                    // True when every tile stat in the chunk has no bit outside value. With value
                    // 5, stats 1, 4 and 5 pass and 2 fails.
                    Func<int, byte, bool> IsEntireChunkValue = (chunkIdx, value) =>
                    {
                        var startRow = chunkIdx * rowsPerChunk;
                        var rowCount = GetLocalRowCountFromChunk(chunkIdx);
                        for (int i = 0; i < rowCount; i++)
                        {
                            var tileIdx = startRow + i;
                            if ((tileStats[tileIdx] | value) != value)
                            {
                                return false;
                            }
                        }
                        return true;
                    };

                    // For each chunk, the other chunks that contain a four-neighbour of any of its
                    // tiles; duplicates and the chunk itself are removed.
                    var chunkDependencies = new int[chunkCount][];
                    for (int chunkIdx = 0; chunkIdx < chunkCount;chunkIdx++)
                    {
                        chunkLocks[chunkIdx] = new object();

                        int cCount = GetLocalRowCountFromChunk(chunkIdx);
                        HashSet<int> chnkDepsA=new HashSet<int>();
                        for (int tCount = 0; tCount < cCount;tCount++)
                        {
                            int tInd = chunkIdx * rowsPerChunk + tCount;
                            var tX = tInd % tilesWide;
                            var tY = tInd / tilesWide;
                            var isTopEdge = tY==0;
                            var isBotEdge = tY == tilesTall - 1;
                            var isLeftEdge = tX == 0;
                            var isRightEdge = tX == tilesWide - 1;

                            if (!isLeftEdge)  { chnkDepsA.Add(tInd - 1); }
                            if (!isRightEdge) { chnkDepsA.Add(tInd + 1);    }
                            if (!isTopEdge)   { chnkDepsA.Add(tInd - tilesWide); }
                            if (!isBotEdge)   { chnkDepsA.Add(tInd + tilesWide); }

                        }
                        chunkDependencies[chunkIdx] = chnkDepsA.Select(tIdx => ChunkIndexFromTileIndex(tIdx)).Distinct().Where(tIdx => tIdx != chunkIdx).ToArray();
                        // A chunk whose tiles all pass the NODATA test starts complete and is
                        // never loaded, so it never blocks a neighbour's unload.
                        if (IsEntireChunkValue(chunkIdx, (byte)MaskGen_Values.NODATA))
                        {
                            chunksComplete[chunkIdx] = true;
                        }
                    }

                    // Declared null first so the lambda can call itself for neighbouring chunks.
                    Action<int> UnloadChunkIfPossible=null;
                    UnloadChunkIfPossible = (chunkIdx)=>
                    {
                        // Cheap check outside the lock; it is repeated inside because another
                        // thread may unload the chunk in between.
                        if (!chunksLoaded[chunkIdx]) { return; }
                        lock (chunkLocks[chunkIdx])
                        {
                            if (!chunksLoaded[chunkIdx]) { return; } //Another thread already unloaded this chunk.
                            if (!chunksComplete[chunkIdx]) { return; } //Some thread is still operating on a tile int this chunk, so we can't unload it.
                            // Neighbour chunks must also be complete, because their tiles still
                            // read this chunk's edge cells while computing their own flags.
                            foreach (int neighChunkIdx in chunkDependencies[chunkIdx])
                            {
                                if (!chunksComplete[neighChunkIdx]) { return; }
                            }

                            //the chunk is done, write out and unload
                            chunksLoaded[chunkIdx]=false;
                            var cCount = GetLocalRowCountFromChunk(chunkIdx);
                            bool anythingUpdated = false;
                            for (int cInd = 0; cInd < cCount; cInd++)
                            {
                                int tInd = chunkIdx * rowsPerChunk + cInd;
                                if (tileChanged[tInd])
                                {
                                    anythingUpdated = true;
                                }
                            }
                            if (anythingUpdated) ///Don't go through the penalty of writing out the tile if it hasn't changed at all.
                            {
                                // The output starts zeroed, so rows for tiles with a NODATA stat
                                // are written as all zeros.
                                var output = new byte[cCount, tileWidth * tileHeight];
                                for (int cInd = 0; cInd < cCount; cInd++)
                                {
                                    int tInd = chunkIdx * rowsPerChunk + cInd;
                                    if (tileStats[tInd] != (byte)MaskGen_Values.NODATA)
                                    {
                                        byte[] tile = tileArrays[tInd];
                                        Buffer.BlockCopy(tile, 0, output, cInd * tile.Length, tile.Length);
                                    }
                                }
                                // Every HDF5 call in this method runs under h5lock, since the
                                // writer is shared by all threads.
                                lock (h5lock)
                                {
                                    this._h5w.AddRows(DATASET, output, cCount, chunkIdx * rowsPerChunk);
                                }
                            }
                            // Arrays are released even when nothing was written, which frees
                            // memory for chunks that needed no change.
                            for (int cInd=0; cInd<cCount; cInd++)
                            {
                                int tInd = chunkIdx * rowsPerChunk + cInd;
                                tileArrays[tInd] = null;
                            }
                        }
                        // After this chunk is unloaded, each neighbour gets another try, since it
                        // may have been waiting only on this chunk. The recursion stops at chunks
                        // that are no longer loaded.
                        foreach(var neighChunkIdx in chunkDependencies[chunkIdx])
                        {
                            UnloadChunkIfPossible(neighChunkIdx);
                        }
                    };

                    Action<int, bool> FinishedTile=null;

                    Action<int> LoadChunkIfNecessary = (chunkIdx) =>
                    {
                        // All-NODATA chunks stay unloaded. Their tileArrays entries remain null,
                        // and OperateOnTile reads neighbours only where the stats show data.
                        if (IsEntireChunkValue(chunkIdx, (byte)MaskGen_Values.NODATA)) { return; }
                        lock (chunkLocks[chunkIdx])
                        {
                            if (chunksLoaded[chunkIdx]) { return; } // Some other thread could have won the lock race and loaded this tile already.

                            var startRow = chunkIdx * rowsPerChunk;
                            var rowCount = GetLocalRowCountFromChunk(chunkIdx);
                            //is the entire chunk data?
                            bool entireChunkIsData = IsEntireChunkValue(chunkIdx,(byte)MaskGen_Values.DATA);
                            // When every stat in the chunk passes the DATA test, tiles are filled
                            // from the template and nothing is read from the file.
                            if (entireChunkIsData)
                            {
                                for (int cInd = 0; cInd < rowCount; cInd++)
                                {
                                    var tInd = startRow + cInd;
                                    tileArrays[tInd] = new byte[cellsPerTile];
                                    Buffer.BlockCopy(allDataTileBuf, 0, tileArrays[tInd], 0, cellsPerTile);
                                }
                            } else
                            {
                                var input=new byte[rowCount, cellsPerTile];

                                lock (h5lock)
                                {
                                    _h5w.ReadRows(DATASET, startRow, rowCount, ref input);
                                }

                                for (int cRow = 0; cRow < rowCount; cRow++)
                                {
                                    int tInd = startRow + cRow;
                                    // Tiles with a NODATA stat are left null even when their rows
                                    // were read.
                                    if (tileStats[tInd] != (byte)MaskGen_Values.NODATA)
                                    {
                                        byte[] tileCopy = new byte[cellsPerTile];
                                        Buffer.BlockCopy(input, cRow * cellsPerTile, tileCopy, 0, cellsPerTile);
                                        tileArrays[tInd] = tileCopy;
                                    }
                                }
                            }
                            chunksLoaded[chunkIdx]=true;
                        }
                    };

                    // Loads the tile's own chunk and every chunk holding one of its four
                    // neighbours, so each neighbour array that OperateOnTile reads is present.
                    Action<int> PrepareChunkAndNeighbors = (chunkIdx) =>
                    {
                        LoadChunkIfNecessary(chunkIdx);
                        foreach (int neighChunkIdx in chunkDependencies[chunkIdx])
                        {
                            LoadChunkIfNecessary(neighChunkIdx);
                        }
                    };

                    Action<int> EnsurePrepareTile = (tileIdx) =>
                    {
                        PrepareChunkAndNeighbors(ChunkIndexFromTileIndex(tileIdx));
                    };
                    
                    // Marks a tile done under its chunk lock; once every tile in the chunk is
                    // done, the chunk becomes complete and an unload is tried.
                    FinishedTile = (tileIdx, changesMade) =>
                    {
                        var chunkIdx = ChunkIndexFromTileIndex(tileIdx);
                        var tResInc = GetLocalRowCountFromChunk(chunkIdx);
                        lock (chunkLocks[chunkIdx])
                        {
                            tileComplete[tileIdx] = true;
                            tileChanged[tileIdx] = changesMade;
                            for (int tResInd = 0; tResInd < tResInc; tResInd++)
                            {
                                int tInd = chunkIdx * rowsPerChunk + tResInd;
                                if (!tileComplete[tInd]) { return; } //tile still being computed.
                            }
                            chunksComplete[chunkIdx] = true;
                        }
                        UnloadChunkIfPossible(chunkIdx);
                    };

                    Action<int> OperateOnTile = (tileIdx) =>
                    {
                        // NODATA tiles finish at once without loading anything, which also keeps
                        // all-NODATA chunks unloaded.
                        if (tileStats[tileIdx] == (byte)MaskGen_Values.NODATA) { FinishedTile(tileIdx, false); return; }
                        var tX = (tileIdx % tilesWide);
                        var tY = (tileIdx / tilesWide);
                        var isLeftEdge = tX == 0;
                        var isRightEdge = tX == tilesWide - 1;
                        var isTopEdge = tY == 0;
                        var isBotEdge = tY == tilesTall - 1;
                        //do a simple test.
                        if (tileStats[tileIdx] == 1 && !isLeftEdge && !isRightEdge && !isBotEdge && !isTopEdge)
                        {
                            //neighbors must all be DATA or it will fall through.
                            var test1 = tileStats[tileIdx - 1];
                            var test2 = tileStats[tileIdx + 1];
                            var test3 = tileStats[tileIdx - tilesWide];
                            var test4 = tileStats[tileIdx + tilesWide];
                            if (test1 == 1 && test2 == 1 && test3 == 1 && test4 == 1)
                            {
                                // The stats array is shared with other threads working on
                                // neighbouring tiles. Those threads test neighbour stats with x ==
                                // 1, and 129 fails that test, so a neighbour that was
                                // already promoted makes them fall through to the full check
                                // instead of taking the shortcut.
                                tileStats[tileIdx] = TILE_STATS_ALL_INTERNAL_DATA;
                                // Takes the shortcut without loading the tile: an interior data
                                // tile whose four neighbours are also data has no edge to flag.
                                FinishedTile(tileIdx,false);
                                return;
                            }
                        }

                        // From here the tile's chunk and all neighbour chunks are loaded, so the
                        // neighbour arrays below are present wherever the stats show data.
                        EnsurePrepareTile(tileIdx);

                        //It could still be all internal data (no perim tiles) or something with edge or all external data
                        byte[] me = tileArrays[tileIdx];
                        byte[] left=null, right=null, top=null, bot=null;
                        if (!isLeftEdge) { left=tileArrays[tileIdx - 1]; }
                        if (!isRightEdge) { right = tileArrays[tileIdx + 1]; }
                        if (!isTopEdge) { top=tileArrays[tileIdx - tilesWide]; }
                        if (!isBotEdge) { bot=tileArrays[tileIdx + tilesWide]; }


                        // These flags guard reads of neighbour arrays, which are null for NODATA
                        // tiles, and make such neighbours count as no-data.
                        bool leftData = !isLeftEdge && tileStats[tileIdx - 1] != (byte)MaskGen_Values.NODATA;
                        bool rightData = !isRightEdge && tileStats[tileIdx + 1] != (byte)MaskGen_Values.NODATA;
                        bool topData = !isTopEdge && tileStats[tileIdx - tilesWide] != (byte)MaskGen_Values.NODATA;
                        bool botData = !isBotEdge && tileStats[tileIdx + tilesWide] != (byte)MaskGen_Values.NODATA;
                        bool changedAny = false;
                        for (int ty = 0; ty < tileHeight; ty++)
                        {
                            bool isTopRow = ty == 0;
                            bool isBotRow = ty == tileHeight - 1;
                            for (int tx = 0; tx < tileWidth; tx++)
                            {
                                int localTileStartX = ty * tileWidth;
                                int idx = localTileStartX + tx;
                                byte val = me[idx];
                                if (val != (byte)MaskGen_Values.NODATA)
                                {
                                    bool isLeftCol = tx == 0;
                                    bool isRightCol = tx == tileWidth - 1;
                                    byte tileLeftVal;
                                    // A cell in the first column takes its left neighbour from the
                                    // last column of the left tile, same row; a raster or no-data
                                    // edge counts as NODATA.
                                    if (isLeftCol) { if (isLeftEdge || !leftData) { tileLeftVal = (byte)MaskGen_Values.NODATA; } else { tileLeftVal = left[tileWidth * ty + (tileWidth - 1)]; } }
                                    else { tileLeftVal = me[idx - 1]; }
                                    // Each side whose neighbour is NODATA adds that side's flag,
                                    // so a lone data cell surrounded by no-data gets all four.
                                    if (tileLeftVal == (byte)MaskGen_Values.NODATA)
                                    {
                                        changedAny = true;
                                        val |= (byte)MaskGen_Edge.PERIMETER_L;
                                    }
                                    byte tileRightVal;
                                    if (isRightCol) { if (isRightEdge || !rightData) { tileRightVal = (byte)MaskGen_Values.NODATA; } else { tileRightVal = right[tileWidth * ty]; } }
                                    else { tileRightVal = me[idx + 1]; }
                                    if (tileRightVal == (byte)MaskGen_Values.NODATA)
                                    {
                                        changedAny = true;
                                        val |= (byte)MaskGen_Edge.PERIMETER_R;
                                    }
                                    byte tileUpVal;
                                    if (isTopRow) { if (isTopEdge || !topData) { tileUpVal = (byte)MaskGen_Values.NODATA; } else { tileUpVal = top[tileWidth * (tileHeight - 1) + tx]; } }
                                    else { tileUpVal = me[idx - tileWidth]; }
                                    if (tileUpVal == (byte)MaskGen_Values.NODATA)
                                    {
                                        changedAny = true;
                                        val |= (byte)MaskGen_Edge.PERIMETER_U;
                                    }
                                    byte tileDownVal;
                                    if (isBotRow) { if (isBotEdge || !botData) { tileDownVal = (byte)MaskGen_Values.NODATA; } else { tileDownVal = bot[tx]; } }
                                    else { tileDownVal = me[idx + tileWidth]; }
                                    if (tileDownVal == (byte)MaskGen_Values.NODATA)
                                    {
                                        changedAny = true;
                                        val |= (byte)MaskGen_Edge.PERIMETER_B;
                                    }
                                    // Written in place in the shared array; concurrent threads
                                    // working on neighbour tiles read these cells as their
                                    // neighbours.
                                    me[idx] = val;
                                }
                            }
                        }

                        //Invalidate myself, and unlock dependent chunks if neccessary.
                        if (changedAny)
                        {
                            FinishedTile(tileIdx, true);
                        } else
                        {
                            // A tile that got no flag is marked 129 and reported unchanged, so its
                            // chunk can skip the write when no other tile changed.
                            tileStats[tileIdx] = TILE_STATS_ALL_INTERNAL_DATA;
                            FinishedTile(tileIdx, false);
                        }

                    };

                    // The tile row each task processes is taken from this shared counter, so rows
                    // start in increasing order whatever the Parallel.For index is.
                    int activeRowCounter=0;
                    ParallelOptions opts = new ParallelOptions();
                    opts.MaxDegreeOfParallelism = 16;
                    
                    Action<int> RunTile = (tileLocalIndex) =>
                    {
                        var tileIndex = Interlocked.Increment(ref activeRowCounter) - 1;
                        for (int tX=0; tX<tilesWide; tX++) {
                            OperateOnTile(tileIndex*tilesWide + tX);
                        }
                        ReportTiles(tilesWide);
                    };

                    // Each iteration handles one full tile row, then reports tilesWide tiles done.
                    Parallel.For(0, tilesTall, opts, (tileLocalIndex)=>RunTile(tileLocalIndex));
                }
            }
        }



        /// <summary>
        /// Builds this raster's on/off mask for one level and its tile stats. The mask dataset is
        /// recreated and chunks of tiles are processed in parallel. Each tile starts from its naive
        /// mask, then cells covered by intersecting rasters are zeroed. Their all-data tiles block
        /// the clipped tile extent, and their mixed tiles block each run of 1s from their mask.
        /// Those rasters' stats in inOutRenderBlockTileStats and their mask datasets must already
        /// exist for the chosen level.
        /// </summary>
        public void CreatePrioritizedRenderblockOnOffMask(int pyramidLevel, byte[][][] inOutRenderBlockTileStats, Action<int> ReportTilesDone, Utility.Progress.ProgressReporter reporter)
        {
            var curNoData = GetNoData(pyramidLevel);
            var numCols = GetNumCols(pyramidLevel);
            var numRows = GetNumRows(pyramidLevel);
            var tileWidth = GetTileWidth(pyramidLevel);
            var tileHeight = GetTileHeight(pyramidLevel);
            var cellsPerTile = tileWidth * tileHeight;
            var tilesWide = GetNumTilesWide(pyramidLevel);
            var tilesTall = GetNumTilesTall(pyramidLevel);
            var tileCount = tilesTall * tilesWide;
            var curCellSize = GetCellSize(pyramidLevel);

            if (inOutRenderBlockTileStats[RasterPriorityLevel]==null)
            {
                inOutRenderBlockTileStats[RasterPriorityLevel] = new byte[_numPLevels][];
            }
            // Stats for this level are allocated fresh on each call; every entry is set once its
            // chunk finishes.
            inOutRenderBlockTileStats[RasterPriorityLevel][pyramidLevel] = new byte[tileCount];

            //Get the perimeter dataset
            string perimDataset = Terrain.GetPerimeterName(this._tiffFileIn, pyramidLevel);



            //Create render mask dataset.
            string maskDataset = Terrain.GetMaskName(this._tiffFileIn, pyramidLevel);
            // Any mask from a previous run is deleted before the dataset is created again with
            // this level's chunking.
            _h5w.Delete(maskDataset);
            // Keeps a chunk near 2^22 cells: 256 x 256 tiles give 64 tiles per chunk, and a raster
            // with fewer tiles than that gets a single chunk.
            int rowsPerChunk = Math.Min(tilesWide * tilesTall, (4194304 / (tileWidth*tileHeight))); //2^22
            var numChunks = (int)Math.Ceiling((float)tileCount / (float)rowsPerChunk);
            _h5w.Create2dExtendibleDataset(maskDataset, typeof(byte), rowsPerChunk , tileWidth * tileHeight);
            Object h5lock = new Object();
            // Opened once and shared by every chunk task; each AddRows on it is made under h5lock.
            var EXPERIMENTAL_WRITER = this._h5w.OpenDataset(maskDataset, rowsPerChunk * tileWidth * tileHeight * 16);
            // One read buffer per thread, so concurrent tasks never overwrite each other's copy of
            // a higher-priority mask tile.
            ThreadLocal<byte[,]> tlGetByteMaskBuffer = new ThreadLocal<byte[,]>(() => new byte[1, tileWidth * tileHeight]);

            int[] pLevelsHigher = new int[this._intersectingRasters.Count];

            float[][,] higherRenderBlockTiles = new float[this._intersectingRasters.Count][,];

            Extent[][] higherRenderBlockTileCornersPerRaster = new Extent[this._intersectingRasters.Count][];
            Extent[][] higherRenderBlockTileCornersExtendedPerRaster = new Extent[this._intersectingRasters.Count][];

            var EXPERIMENTAL_READERS = new H5DatasetID[this._intersectingRasters.Count];
            for (int dataInd = 0; dataInd < this._intersectingRasters.Count; dataInd++)
            {
                var curRast = this._intersectingRasters[dataInd];
                // At level 0 the other raster's level 0 is used; otherwise the last of its levels
                // whose cell size is below ours. With our cell size 4 and its sizes 1, 2, 4, 8,
                // the walk stops at index 2 and keeps level 1.
                int higherPLevel = 0;
                if (pyramidLevel == 0) { higherPLevel = 0; } else
                {
                    for (int rPLevel = 0; rPLevel < curRast._numPLevels; rPLevel++)
                    {
                        if (curCellSize <= curRast.GetCellSize(rPLevel)) { break; }
                        higherPLevel = rPLevel;
                    }
                }
                pLevelsHigher[dataInd] = higherPLevel;


                float[,] curRenderBlockTiles = curRast.ReadStoredStats(higherPLevel);
                var curRenderCellSize = curRast.GetCellSize(higherPLevel);
                var numTiles = curRast.GetNumTiles(higherPLevel);
                var tileWidthRen = curRast.GetTileWidth(higherPLevel);
                var tileHeightRen = curRast.GetTileHeight(higherPLevel);
                var tilesWideRen = curRast.GetNumTilesWide(higherPLevel);
                var tilesTallRen = curRast.GetNumTilesTall(higherPLevel);
                var numRowsRen = curRast.GetNumRows(higherPLevel);
                var numColsRen = curRast.GetNumCols(higherPLevel);

                higherRenderBlockTileCornersPerRaster[dataInd] = new Extent[numTiles];
                higherRenderBlockTileCornersExtendedPerRaster[dataInd] = new Extent[numTiles];
                string maskNameShorHigherZoom = curRast.GetMaskName(higherPLevel);
                EXPERIMENTAL_READERS[dataInd] = this._h5w.OpenDataset(maskNameShorHigherZoom, 0);
                for (int tileIndRen = 0; tileIndRen < numTiles; tileIndRen++)
                {
                    var ren_tX = tileIndRen % tilesWideRen;
                    var ren_tY = tileIndRen / tilesWideRen;
                    var ren_curTileCorners = curRast.GetTileExtents(higherPLevel, ren_tX, ren_tY);
                    ren_curTileCorners = ren_curTileCorners.MoveDown(0.5 * curRenderCellSize);
                    ren_curTileCorners = ren_curTileCorners.MoveRight(0.5 * curRenderCellSize);
                    higherRenderBlockTileCornersPerRaster[dataInd][tileIndRen]=ren_curTileCorners;
                    // The quarter-cell pad is used only for the overlap test; blocking uses the
                    // unpadded corners.
                    var ren_curTileCornersEXT = ren_curTileCorners.Extend(0.25 * curRenderCellSize);
                    higherRenderBlockTileCornersExtendedPerRaster[dataInd][tileIndRen]=ren_curTileCornersEXT;
                }
            }

            if (reporter==null) { reporter = ProgressReporter.None(); }

            try
            {
                ParallelOptions opts = new ParallelOptions();
                opts.MaxDegreeOfParallelism = 16;
                Parallel.For(0, numChunks, opts,(chunkNum) =>
                {
                    if (reporter.CancelRequested) { return; }
                    byte[][,] chunk = new byte[rowsPerChunk][,];
                    int actualRowsPerChunk = rowsPerChunk;
                    if (chunkNum == numChunks - 1)
                    {
                        // Only the last chunk can be short, by the tiles past tileCount.
                        actualRowsPerChunk -= (numChunks * rowsPerChunk - tileCount);
                    }
                    int lowestTX = int.MaxValue;
                    int lowestTY = int.MaxValue;
                    int highestTX = int.MinValue;
                    int highestTY = int.MinValue;
                    for (int tileInd = 0; tileInd < actualRowsPerChunk; tileInd++)
                    {
                        var fullTileInd = chunkNum * rowsPerChunk + tileInd;
                        var tX = fullTileInd % tilesWide;
                        var tY = fullTileInd / tilesWide;
                        lowestTX = Math.Min(tX,lowestTX);
                        highestTX = Math.Max(tX,highestTX);
                        highestTY = Math.Max(tY,highestTY);
                        lowestTY = Math.Min(tY,lowestTY);
                    }
                    for (int tileInd = 0; tileInd < actualRowsPerChunk; tileInd++)
                    {
                        var fullTileInd = chunkNum * rowsPerChunk + tileInd;
                        byte[,] mask;
                        // Built under h5lock because it reads the perimeter dataset through the
                        // shared writer and the TIFF reader shared by all tasks.
                        lock (h5lock)
                        {
                            mask = this.CreateNaiiveRenderBlockMask(fullTileInd, pyramidLevel);
                        }
                        chunk[tileInd] = mask;
                        var tileCorners = GetTileExtents(pyramidLevel, fullTileInd % tilesWide, fullTileInd / tilesWide);
                        tileCorners = tileCorners.MoveDown(0.5*curCellSize);
                        tileCorners = tileCorners.MoveRight(0.5 * curCellSize);
                        for (int dataInd = 0; dataInd < this._intersectingRasters.Count; dataInd++) {
                            var curRast = _intersectingRasters[dataInd];
                            var higherPLevel=pLevelsHigher[dataInd];
                            var curRenderCellSize = curRast.GetCellSize(higherPLevel);
                            var numTiles = curRast.GetNumTiles(higherPLevel);
                            var tileWidthRen = curRast.GetTileWidth(higherPLevel);
                            var tileHeightRen = curRast.GetTileHeight(higherPLevel);
                            var tilesWideRen = curRast.GetNumTilesWide(higherPLevel);
                            var tilesTallRen = curRast.GetNumTilesTall(higherPLevel);
                            var numRowsRen = curRast.GetNumRows(higherPLevel);
                            var numColsRen = curRast.GetNumCols(higherPLevel);
                            var statsForThatLevel = inOutRenderBlockTileStats[curRast.RasterPriorityLevel][higherPLevel];

                            // Every tile of the other raster is tested against this tile's shifted
                            // extent, so the work per tile grows with that raster's tile count.
                            for (int tileIndRen = 0; tileIndRen < numTiles; tileIndRen++)
                            {
                                var ren_tX = tileIndRen % tilesWideRen;
                                var ren_tY = tileIndRen / tilesWideRen;
                                var rendCorners = higherRenderBlockTileCornersPerRaster[dataInd][tileIndRen];
                                var rendCornersExtended = higherRenderBlockTileCornersExtendedPerRaster[dataInd][tileIndRen];

                                if (rendCornersExtended.Overlaps(tileCorners))
                                {
                                    // Stat 1 means the other tile's mask is all 1, so its whole
                                    // extent is blocked after clipping.
                                    if (statsForThatLevel[tileIndRen] == 1)
                                    {
                                        rendCorners = higherRenderBlockTileCornersPerRaster[dataInd][tileIndRen];
                                        // Clipping to the other raster's real extent keeps its
                                        // dead space from blocking cells here.
                                        rendCorners = curRast.RestrictExtentsToRaster(rendCorners, higherPLevel);
                                        this.Block(mask, tileCorners, rendCorners, tileWidth, tileHeight, curCellSize);
                                    }
                                    else if(statsForThatLevel[tileIndRen] != 0)
                                    {
                                        // Any stat other than 0 or 1 means a mixed tile, so its
                                        // mask is read and blocked run by run.
                                        var maskRenBuffer = tlGetByteMaskBuffer.Value;
                                        lock (h5lock)
                                        {
                                            _h5w.ReadRows(EXPERIMENTAL_READERS[dataInd], tileIndRen, 1, ref maskRenBuffer);
                                        }

                                        // Each row is scanned for runs of cells exactly equal to
                                        // 1; any other value ends a run. A row 0 1 1 0 1 gives
                                        // runs (1, 2) and (4, 4).
                                        List<Intersect> intersects = new List<Intersect>();
                                        for (int pY = 0; pY < tileHeightRen; pY++)
                                        {
                                            Intersect I = new Intersect();
                                            for (int pX = 0; pX < tileWidthRen; pX++)
                                            {
                                                var maskIndex = pY * tileWidthRen + pX;
                                                if (maskRenBuffer[0, maskIndex] == 1)
                                                {
                                                    if (pX == 0 || maskRenBuffer[0, maskIndex - 1] == 0)
                                                    {
                                                        I.Start = pX;
                                                    }
                                                }
                                                if (maskRenBuffer[0, maskIndex] == 1)
                                                {
                                                    if (pX == tileWidthRen - 1 || maskRenBuffer[0, maskIndex + 1] == 0)
                                                    {
                                                        I.Stop = pX;
                                                        intersects.Add(I);
                                                        I = new Intersect();
                                                    }
                                                }
                                            }
                                            foreach (var interior in intersects)
                                            {
                                                var st = GetCellExtents(rendCorners, curRenderCellSize, interior.Start, pY);
                                                var sp = GetCellExtents(rendCorners, curRenderCellSize, interior.Stop, pY);
                                                // One rectangle per run, from the start cell's left
                                                // edge to the stop cell's right edge within that
                                                // row, padded by a quarter cell before blocking.
                                                var tlt = new Extent(st.Left, sp.Right, sp.Bot, st.Top);
                                                tlt = tlt.Extend(0.25f * curRenderCellSize);
                                                Block(mask, tileCorners, tlt, tileWidth, tileHeight, curCellSize);
                                            }
                                            // Runs are cleared per row, so each row blocks only
                                            // its own runs.
                                            intersects.Clear();
                                        }
                                    }
                                }
                            }
                        }
                    }

                    var limit = tileWidth * tileHeight;
                    // Tiles are packed into one contiguous array so the chunk is written with a
                    // single AddRows call.
                    var chunkMask = new byte[actualRowsPerChunk, limit];
                    for (int tileInd = 0; tileInd < actualRowsPerChunk; tileInd++)
                    {
                        var fullTileInd = chunkNum * rowsPerChunk + tileInd;
                        Buffer.BlockCopy(chunk[tileInd], 0, chunkMask, tileInd * limit, limit);
                        bool allDataCritera = true;
                        bool allNoDataCritera = true;
                        var chunkTile = chunk[tileInd];
                        // Classification: a cell equal to 1 counts as data and any other value as
                        // not data; the scan stops once both kinds have been seen.
                        for (int y = 0; y < chunkTile.GetLength(0); y++)
                        {
                            for (int x = 0; x < chunkTile.GetLength(1); x++)
                            {
                                if (chunkTile[y, x] == 1)
                                {
                                    allNoDataCritera = false;
                                }
                                else
                                {
                                    allDataCritera = false;
                                }
                                if (!allDataCritera && !allNoDataCritera)
                                {
                                    break;
                                }
                            }
                            if (!allDataCritera && !allNoDataCritera)
                            {
                                break;
                            }
                        }
                        if (allDataCritera)
                        {
                            inOutRenderBlockTileStats[RasterPriorityLevel][pyramidLevel][fullTileInd] = TILE_STATS_ALL_DATA;
                        }
                        else if(allNoDataCritera)
                        {
                            inOutRenderBlockTileStats[RasterPriorityLevel][pyramidLevel][fullTileInd] = TILE_STATS_ALL_NODATA;
                        } else { ///I don't know yet but I need to preserve those perimeter conditions.
                            inOutRenderBlockTileStats[RasterPriorityLevel][pyramidLevel][fullTileInd] = TILE_STATS_MIXED;
                        }
                    }
                    lock (h5lock)
                    {
                        _h5w.AddRows(EXPERIMENTAL_WRITER, chunkMask, actualRowsPerChunk, chunkNum * rowsPerChunk);
                    }
                    // Progress is reported per chunk, in tiles.
                    ReportTilesDone(actualRowsPerChunk);
                });
            }
            catch (Exception exp)
            {
                throw;
            }
            finally
            {
                // The writer and reader handles are disposed even when a task throws or the run is
                // cancelled.
                EXPERIMENTAL_WRITER.Dispose();
                foreach (var mReader in EXPERIMENTAL_READERS) { mReader.Dispose(); }
            }
            
            
            return;
        }


        /// <summary>
        /// Writes a level's mask as one byte per cell in row-major order plus a header beside it.
        /// Old output files are deleted first; File.Delete does not throw when a file is absent,
        /// and CreateNew then makes a new file.
        /// </summary>
        public void ExportMaskToBIL(int plevel, string MaskFileOut)
        {
            var hdr = Path.ChangeExtension(MaskFileOut, "hdr");
            File.Delete(MaskFileOut);
            File.Delete(hdr);

            string dataset = Terrain.GetMaskName(_tiffFileIn, plevel);
            double cellSizeX = 0;
            int numCols = 0, numRows = 0;

            using (FileStream fs = new FileStream(MaskFileOut, FileMode.CreateNew))
            {
                using (BinaryWriter bw = new BinaryWriter(fs))
                {
                    float NoData = this.GetNoData(plevel);
                    numCols = GetNumCols(plevel);
                    numRows = GetNumRows(plevel);
                    var tileWidth = GetTileWidth(plevel);
                    var tileHeight = GetTileHeight(plevel);
                    var numTilesWide = GetNumTilesWide(plevel);
                    var numTilesTall = GetNumTilesTall(plevel);
                    cellSizeX = GetCellSize(plevel);
                    var numTiles = numTilesWide * numTilesTall;
                    byte[,] TILE = null;
                    for (int tileIdx = 0; tileIdx < numTiles; tileIdx++)
                    {
                        int tx = tileIdx % numTilesWide;
                        int ty = tileIdx / numTilesWide;

                        // Border tiles are clipped to the image: with 700 columns, 256-wide tiles
                        // and tx = 2, only 188 columns are copied.
                        int x = Math.Min(tileWidth, numCols - (tileWidth * tx));
                        int y = Math.Min(tileHeight, numRows - (tileHeight * ty));

                        // TILE starts null and is filled through ref by ReadRows; each dataset row
                        // is one tile of tileWidth * tileHeight bytes.
                        this._h5w.ReadRows(dataset, tileIdx, 1, ref TILE);
                        // The BIL is row-major over the whole image. A tile starts at row
                        // tileHeight * ty and column tileWidth * tx, so each line after the first
                        // skips numCols - x bytes. The offset is computed in 64 bits and applied
                        // to the underlying stream.
                        long offset = ((long)numCols * tileHeight * ty + tileWidth * tx);
                        bw.BaseStream.Seek(offset, System.IO.SeekOrigin.Begin);
                        for (int j = 0; j < y; j++)
                        {
                            byte[] line = new byte[x];
                            // Tile rows are stored at full tile width, so row j starts at j *
                            // tileWidth even when only x bytes are copied.
                            Buffer.BlockCopy(TILE, j * tileWidth, line, 0, line.Length);
                            bw.Write(line);
                            if (j + 1 < y)
                            {
                                bw.Seek(numCols - x, SeekOrigin.Current);
                            }
                        }
                    }
                }
            }

            // The header corner is shifted half a cell right and down, the same shift used on tile
            // corners in mask creation; the X cell size is used for both directions.
            Extent C = GetCorners();
            C = C.MoveRight(cellSizeX * 0.5);
            C = C.MoveDown(cellSizeX * 0.5);
            HDR.MakeHDR(C, cellSizeX, numCols, numRows, hdr, 0.0f);
        }


        public Extent GetCorners()
        {
            return _storedExtent; 
        }

        /// <summary>
        /// Reads one tile's samples from the given level; the empty array is passed by ref for the
        /// reader to fill or replace.
        /// </summary>
        public float[] GetTile(int tileIdx, int pLevel)
        {
            float[] v = new float[0];
            _ftr.Directories[pLevel].GetTile(tileIdx, ref v);
            return v;
        }

        public string GetMaskName(int pyrLevel=0)
        {
            return Terrain.GetMaskName(this._tiffFileIn, pyrLevel);
        }
        public string GetStatsName()
        {
            return Terrain.GetMinMaxName(this._tiffFileIn, (int)0); ///Assume the stats are the same at each pyramid level, so grab the zeroth.
        }


        public string GetTiffName()
        {
            return _tiffFileIn;
        }

        public int GetNumDirectories()
        {
            return this._ftr.Directories.Count;
        }

        public double GetCellSize(int Plevel)
        {
            return this._cellsize[Plevel];
        }

        /// <summary>
        /// Splits the dead-space extent in proportion to tile position. With a grid 768 units wide
        /// made of 3 tiles of 256 cells, tile 1 spans left + 256 to left + 512, and Y counts down
        /// from the top.
        /// </summary>
        private Extent GetTileExtents(int plevel, int tileNumX, int tileNumY)
        {
            int tileWidth = GetTileWidth(plevel);
            int tileHeight = GetTileHeight(plevel);
            int totalHeight = tileHeight * GetNumTilesTall(plevel);
            int totalWidth = tileWidth * GetNumTilesWide(plevel);
            double dataWidth = _extentsWithDeadSpace[plevel].UpperRight.X - _extentsWithDeadSpace[plevel].UpperLeft.X;
            double dataHeight = _extentsWithDeadSpace[plevel].UpperRight.Y - _extentsWithDeadSpace[plevel].LowerRight.Y;
            double left = _extentsWithDeadSpace[plevel].UpperLeft.X + dataWidth * ((double)(tileNumX * tileWidth) / (double)totalWidth);
            double right = _extentsWithDeadSpace[plevel].UpperLeft.X + dataWidth * ((double)((tileNumX + 1) * tileWidth) / (double)totalWidth);
            double top = _extentsWithDeadSpace[plevel].UpperLeft.Y - dataHeight * ((double)(tileNumY * tileHeight) / (double)totalHeight);
            double bot = _extentsWithDeadSpace[plevel].UpperLeft.Y - dataHeight * ((double)((tileNumY + 1) * tileHeight) / (double)totalHeight);
            return new Extent(left, right, bot, top);
        }


        /// <summary>
        /// Clips an extent to this level's real image area, so the dead space of border tiles is
        /// excluded.
        /// </summary>
        public Extent RestrictExtentsToRaster(Extent extents, int pLevel)
        {
            return _extentsNoDeadSpace[pLevel].Intersection(extents);
        }

        /// <summary>
        /// These accessors all index the per-level tables filled in the constructor; a level
        /// outside 0 to _numPLevels - 1 throws IndexOutOfRangeException.
        /// </summary>
        public int GetNumRows(int Plevel)
        {
            return this._imgHeight[Plevel];
        }
        public int GetNumCols(int Plevel)
        {
            return this._imgWidth[Plevel];
        }
        public int GetNumTiles(int Plevel)
        {
            return this._numTiles[Plevel];
        }
        public int GetTileWidth(int Plevel)
        {
            return this._tileWidth[Plevel];
        }
        public int GetTileHeight(int Plevel)
        {
            return this._tileHeight[Plevel];
        }
        public int GetNumTilesWide(int Plevel)
        {
            return this._numTilesWide[Plevel];
        }
        public int GetNumTilesTall(int Plevel)
        {
            return this._numTilesTall[Plevel];
        }
        public float GetNoData(int Plevel)
        {
            return this._nodata[Plevel];
        }
        public Extent GetExtentsNoDeadSpace(int PLevel)
        {
            return this._extentsNoDeadSpace[PLevel];
        }

    }
}
