using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using H5Assist;
using Utility.Progress;

namespace Geospatial.Terrain
{
    /// <summary>
    /// Values of a cell in a terrain mask: a render block (the square between four cell centres) is
    /// drawn when all four of its corners hold data.
    /// </summary>
    public enum MaskGen_Values : byte
    {
        NODATA = 0,
        DATA = 1
    }

    /// <summary>
    /// Bits added to a DATA mask cell whose neighbour on that side is NODATA.
    /// </summary>
    [Flags]
    public enum MaskGen_Edge : byte
    {
        PERIMETER_B = 1 << 1,
        PERIMETER_R = 1 << 2,
        PERIMETER_L = 1 << 3,
        PERIMETER_U = 1 << 4
    }

    /// <summary>
    /// Builds a terrain .hdf from tiled GeoTIFFs that lie beside it. Each TIFF gets the group
    /// /Terrain/{name} (attributes File, File Last-Write, Priority) and, per pyramid level, the
    /// datasets "Min Max" (min, max, 1 when the tile holds no data), "Perimeter" (per tile, the
    /// column to its right and the row below it, corner last) and "Mask" (one byte per render block).
    /// A TIFF earlier in the list has priority over the later ones where they overlap.
    /// </summary>
    public static class Terrain
    {
        public const string TerrainGroup = "/Terrain";

        public static string GetGroupName(string tiffFilename)
        {
            return TerrainGroup + "/" + Path.GetFileNameWithoutExtension(tiffFilename);
        }

        public static string GetLevelGroupName(string tiffFilename, int pyramidLevel)
        {
            return GetGroupName(tiffFilename) + "/" + pyramidLevel.ToString(CultureInfo.InvariantCulture);
        }

        public static string GetMinMaxName(string tiffFilename, int pyramidLevel)
        {
            return GetLevelGroupName(tiffFilename, pyramidLevel) + "/Min Max";
        }

        public static string GetPerimeterName(string tiffFilename, int pyramidLevel)
        {
            return GetLevelGroupName(tiffFilename, pyramidLevel) + "/Perimeter";
        }

        public static string GetMaskName(string tiffFilename, int pyramidLevel)
        {
            return GetLevelGroupName(tiffFilename, pyramidLevel) + "/Mask";
        }

        /// <summary>
        /// Rows of XA, YA, ZA, XB, YB, ZB and cell size: the level-0 render block edges that border no data.
        /// </summary>
        public static string GetStitchesName()
        {
            return "/Stitches";
        }

        public static string GetStitchTinName()
        {
            return "/Stitch TIN";
        }

        public static void GenerateTerrain(string terrainFilename, IList<string> tiffFilenames, ProgressReporter reporter = null, bool writeStitches = true)
        {
            if (reporter == null) reporter = ProgressReporter.None();
            if (File.Exists(terrainFilename)) File.Delete(terrainFilename);

            var rasters = new List<Raster>();
            try
            {
                using (var h5w = new H5Writer(terrainFilename))
                {
                    h5w.CreateGroup(TerrainGroup);
                    for (int i = 0; i < tiffFilenames.Count; i++)
                    {
                        string tiff = tiffFilenames[i];
                        string group = GetGroupName(tiff);
                        h5w.CreateGroup(group);
                        h5w.WriteAttribute(group, "File", Path.GetFileName(tiff));
                        h5w.WriteAttribute(group, "File Last-Write", File.GetLastWriteTimeUtc(tiff).ToString("o", CultureInfo.InvariantCulture));
                        h5w.WriteAttribute(group, "Priority", i);

                        var raster = new Raster(h5w, tiff, rasters.ToList(), i);
                        rasters.Add(raster);
                        for (int level = 0; level < raster.GetNumDirectories(); level++)
                        {
                            h5w.CreateGroup(GetLevelGroupName(tiff, level));
                            WriteStatsAndPerimeter(h5w, raster, level);
                        }
                        reporter.ReportProgress(20 * (i + 1) / tiffFilenames.Count);
                        if (reporter.CancelRequested) return;
                    }

                    int totalTiles = rasters.Sum(r => Enumerable.Range(0, r.GetNumDirectories()).Sum(l => r.GetNumTilesWide(l) * r.GetNumTilesTall(l)));
                    int tilesDone = 0;
                    Action<int> report = n =>
                    {
                        int done = Interlocked.Add(ref tilesDone, n);
                        reporter.ReportProgress(20 + (int)(75L * done / Math.Max(1, 2 * totalTiles)));
                    };

                    // Higher priorities go first: each mask blocks the cells that the masks before it cover.
                    var tileStats = new byte[rasters.Count][][];
                    foreach (var raster in rasters)
                    {
                        for (int level = 0; level < raster.GetNumDirectories(); level++)
                        {
                            raster.CreatePrioritizedRenderblockOnOffMask(level, tileStats, report, reporter);
                            if (reporter.CancelRequested) return;
                        }
                    }
                    foreach (var raster in rasters)
                    {
                        raster.ConvertOnOffMaskToPerimeterMaskParallel(tileStats[raster.RasterPriorityLevel], report, reporter);
                        if (reporter.CancelRequested) return;
                    }

                    if (writeStitches) WriteStitches(h5w, rasters);
                    reporter.ReportProgress(100);
                }
            }
            finally
            {
                foreach (var raster in rasters) raster.Dispose();
            }
        }

        /// <summary>
        /// Reads one row of tiles at a time, plus the row below it for the perimeter values. Cells
        /// outside the image count as no data.
        /// </summary>
        private static void WriteStatsAndPerimeter(H5Writer h5w, Raster raster, int level)
        {
            string tiff = raster.GetTiffName();
            int tileW = raster.GetTileWidth(level), tileH = raster.GetTileHeight(level);
            int tilesWide = raster.GetNumTilesWide(level), tilesTall = raster.GetNumTilesTall(level);
            int rows = raster.GetNumRows(level), cols = raster.GetNumCols(level);
            float noData = raster.GetNoData(level);
            int tileCount = tilesWide * tilesTall;
            int perimLength = tileW + tileH + 1;

            var stats = new float[tileCount, 3];
            string perimName = GetPerimeterName(tiff, level);
            int rowsPerChunk = Math.Min(tileCount, 256);
            h5w.Create2dExtendibleDataset(perimName, typeof(float), rowsPerChunk, perimLength);

            float[][] ReadTileRow(int tY) => tY >= tilesTall ? null
                : Enumerable.Range(0, tilesWide).Select(tX => raster.GetTile(tY * tilesWide + tX, level)).ToArray();

            // The value of the cell at global row r and column c, or no data outside the image.
            float Value(float[][] tileRow, int tY, int r, int c)
            {
                if (tileRow == null || r >= rows || c >= cols) return noData;
                return tileRow[c / tileW][(r - tY * tileH) * tileW + (c % tileW)];
            }

            float[][] current = ReadTileRow(0);
            for (int tY = 0; tY < tilesTall; tY++)
            {
                float[][] below = ReadTileRow(tY + 1);
                var perim = new float[tilesWide, perimLength];
                for (int tX = 0; tX < tilesWide; tX++)
                {
                    int tileIdx = tY * tilesWide + tX;
                    float min = float.MaxValue, max = float.MinValue;
                    for (int r = tY * tileH; r < Math.Min(rows, (tY + 1) * tileH); r++)
                    {
                        for (int c = tX * tileW; c < Math.Min(cols, (tX + 1) * tileW); c++)
                        {
                            float v = Value(current, tY, r, c);
                            if (v == noData) continue;
                            if (v < min) min = v;
                            if (v > max) max = v;
                        }
                    }
                    bool empty = min > max;
                    stats[tileIdx, 0] = empty ? noData : min;
                    stats[tileIdx, 1] = empty ? noData : max;
                    stats[tileIdx, 2] = empty ? 1f : 0f;

                    int rightCol = (tX + 1) * tileW;
                    for (int r = 0; r < tileH; r++)
                    {
                        perim[tX, r] = Value(current, tY, tY * tileH + r, rightCol);
                    }
                    for (int c = 0; c <= tileW; c++)
                    {
                        perim[tX, tileH + c] = Value(below, tY + 1, (tY + 1) * tileH, tX * tileW + c);
                    }
                }
                h5w.AddRows(perimName, perim, tilesWide, tY * tilesWide);
                current = below;
            }
            h5w.WriteArray(GetMinMaxName(tiff, level), stats);
        }

        /// <summary>
        /// The edges of the level-0 render blocks that carry a perimeter bit, from cell centre to
        /// cell centre with the elevations there.
        /// </summary>
        private static void WriteStitches(H5Writer h5w, List<Raster> rasters)
        {
            var stitches = new List<double[]>();
            foreach (var raster in rasters)
            {
                string tiff = raster.GetTiffName();
                int tileW = raster.GetTileWidth(0), tileH = raster.GetTileHeight(0), tilesWide = raster.GetNumTilesWide(0);
                int tileCount = tilesWide * raster.GetNumTilesTall(0);
                double cs = raster.GetCellSize(0);
                double left = raster.GetCorners().UpperLeft.X, top = raster.GetCorners().UpperLeft.Y;
                byte[,] mask = null;
                float[,] perim = null;
                for (int tileIdx = 0; tileIdx < tileCount; tileIdx++)
                {
                    h5w.ReadRows(raster.GetMaskName(0), tileIdx, 1, ref mask);
                    bool anyEdge = false;
                    for (int k = 0; k < tileW * tileH && !anyEdge; k++) anyEdge = (mask[0, k] & 0x1E) != 0;
                    if (!anyEdge) continue;

                    h5w.ReadRows(GetPerimeterName(tiff, 0), tileIdx, 1, ref perim);
                    float[] z = Raster.CombineTileWithPerim(raster.GetTile(tileIdx, 0), perim, tileH, tileW);
                    int col0 = tileIdx % tilesWide * tileW, row0 = tileIdx / tilesWide * tileH;

                    double[] Corner(int j, int i) => new[] { left + (col0 + i + 0.5) * cs, top - (row0 + j + 0.5) * cs, z[j * (tileW + 1) + i] };
                    void Add(double[] a, double[] b) => stitches.Add(new[] { a[0], a[1], a[2], b[0], b[1], b[2], cs });

                    for (int j = 0; j < tileH; j++)
                    {
                        for (int i = 0; i < tileW; i++)
                        {
                            var edges = (MaskGen_Edge)mask[0, j * tileW + i];
                            if (edges.HasFlag(MaskGen_Edge.PERIMETER_U)) Add(Corner(j, i), Corner(j, i + 1));
                            if (edges.HasFlag(MaskGen_Edge.PERIMETER_B)) Add(Corner(j + 1, i), Corner(j + 1, i + 1));
                            if (edges.HasFlag(MaskGen_Edge.PERIMETER_L)) Add(Corner(j, i), Corner(j + 1, i));
                            if (edges.HasFlag(MaskGen_Edge.PERIMETER_R)) Add(Corner(j, i + 1), Corner(j + 1, i + 1));
                        }
                    }
                }
            }

            h5w.Create2dExtendibleDataset(GetStitchesName(), typeof(double), Math.Max(1, Math.Min(stitches.Count, 25000)), 7);
            if (stitches.Count == 0) return;
            var rows = new double[stitches.Count, 7];
            for (int n = 0; n < stitches.Count; n++)
                for (int k = 0; k < 7; k++) rows[n, k] = stitches[n][k];
            h5w.AddRows(GetStitchesName(), rows, stitches.Count, 0);
        }
    }
}
