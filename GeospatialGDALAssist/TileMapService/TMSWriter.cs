/*
 * Fills an SQLite tile store with raster tiles for one dataset and time slice over a Mercator
 * bounding box. It first counts the tiles across zoom levels 1 to maxZoom so progress can be given
 * as a percentage, then opens the store, writes the dataset's metadata and table, and walks every
 * zoom, column and row in the box. For each tile it asks the caller's callback for image bytes and
 * writes non-empty results. Tiles already stored for the same time are skipped unless overwriting
 * is requested. A cancel through the reporter returns at once.
 */
using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Linq;
using Utility.Progress;
using Geospatial.IO.TileMapService;

namespace Geospatial.GDALAssist.TileMapService
{
    public static class TMSWriter
    {
        /// <summary>
        /// GetRasterBytesZXY receives (zoom, column, row) and returns encoded tile bytes; null or
        /// empty means no tile. Zoom 0 is never requested because both loops start at 1.
        /// </summary>
        public static void CreateOrAddTileDB(string destDBFilename, Extent mercatorBBox, 
            string datasetID, string pjctName, string planName, string mapType, string legendValsCSV, string legendColsCSV, string time,
            int maxZoom, Func<int, int, int, byte[]> GetRasterBytesZXY, bool OverwriteExistingTiles = false, ProgressReporter reporter = null)
        {
            if (reporter == null)
                reporter = ProgressReporter.None();
            
            int total = 0;
            // Uses the same bounds as the write loop so total matches the tiles visited. Skipped
            // existing tiles are never counted as done, so progress can end below 100.
            for (int z = 1; z <= maxZoom; z++)
            {
                int left, right, top, bot, numHorTiles, numVerTiles;

                left = MercatorTiledRegion.GetLeftTileIdx(z, mercatorBBox);
                right = MercatorTiledRegion.GetRightTileIdx(z, mercatorBBox);
                top = MercatorTiledRegion.GetTopTileIdx(z, mercatorBBox);
                bot = MercatorTiledRegion.GetBotTileIdx(z, mercatorBBox);

                // Tile indices are inclusive, hence the +1: left 3 and right 5 give 3 columns.
                numHorTiles = (right - left + 1);
                numVerTiles = (bot - top + 1);

                total += numHorTiles * numVerTiles;
            }

            using (SQLiteImageTMS tms = new SQLiteImageTMS(destDBFilename))
            {
                tms.AddRASMetadata(datasetID, pjctName, planName, mapType, legendValsCSV, legendColsCSV);

                tms.AddIndexedRasterTable(datasetID);

                int incomplete = 0;

                // Where is lazy, so each Count() below re-enumerates the sequence from
                // GetAllTileDescriptions through the zoom, column and row filters.
                IEnumerable<GoogleCacheTile> TileDescripts = tms.GetAllTileDescriptions(datasetID).Where(g => g.TimeName == time);

                for (int z = 1; z <= maxZoom; z++)
                {
                    IEnumerable<GoogleCacheTile> TilesWZ = TileDescripts.Where(g => g.ZoomLevel == z);
                    int left, right, top, bot;

                    left = MercatorTiledRegion.GetLeftTileIdx(z, mercatorBBox);
                    right = MercatorTiledRegion.GetRightTileIdx(z, mercatorBBox);
                    top = MercatorTiledRegion.GetTopTileIdx(z, mercatorBBox);
                    bot = MercatorTiledRegion.GetBotTileIdx(z, mercatorBBox);

                    for (int x = left; x <= right; x++)
                    {

                        IEnumerable<GoogleCacheTile> TilesWXZ = TilesWZ.Where(g => g.Column == x);

                        for (int y = top; y <= bot; y++)
                        {
                            IEnumerable<GoogleCacheTile> TilesWXYZ = TilesWXZ.Where(g => g.Row == y);

                            // A count of zero means no tile is stored yet at this zoom, column and
                            // row for this time.
                            if(OverwriteExistingTiles || TilesWXYZ.Count() <= 0)
                            {
                                byte[] raw = GetRasterBytesZXY(z, x, y);
                                
                                // A null or empty result writes nothing but still counts toward
                                // progress.
                                if (raw != null && raw.Length != 0)
                                {
                                    //Write to table 
                                    tms.StreamWriteTile(datasetID, time, z, x, y, raw);
                                }
                                incomplete++;
                                // For example, 5 tiles done out of a total of 20 reports 25.
                                reporter.ReportProgress((int)(100f * ((float)incomplete / (float)total)));
                                // Returning inside the using block still disposes tms, which
                                // closes the connection.
                                if (reporter.CancelRequested)
                                    return;
                            }
                        }
                    }
                }
            }
        }

        

    }
}
