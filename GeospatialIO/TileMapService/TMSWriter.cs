/*
 * Fills one dataset table of a tile database for a given time, covering zoom levels 1 through
 * maxZoom over a Mercator box. A first pass counts the tiles in the box so progress can be shown
 * as a percentage. The second pass asks the callback for each missing tile, or for every tile when
 * overwriting is requested, and streams non-empty results into SQLiteImageTMS. The using block
 * makes sure buffered tiles and metadata are written on any exit, including cancellation.
 */
using Geospatial.GDALAssist;
using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Progress;

namespace Geospatial.IO.TileMapService
{
    public static class TMSWriter
    {
        public static void CreateOrAddTileDB(string destDBFilename, Extent mercatorBBox, string datasetID, string pjctName, string planName, string mapType, string legendValsCSV, string legendColsCSV, 
                                                string time, int maxZoom, Func<int, int, int, byte[]> GetRasterBytesZXY, bool OverwriteExistingTiles = false, ProgressReporter reporter = null)
        {
            if (reporter == null) reporter = ProgressReporter.None();

            // Counts the tiles at each zoom as an inclusive column range times an inclusive row
            // range; for example, columns 0 to 1 and rows 0 to 1 give 4 tiles.
            int tilesTotal = 0;
            for (int zoom = 1; zoom <= maxZoom; zoom++)
            {
                var left = MercatorTiledRegion.GetLeftTileIdx(zoom, mercatorBBox);
                var right = MercatorTiledRegion.GetRightTileIdx(zoom, mercatorBBox);
                var top = MercatorTiledRegion.GetTopTileIdx(zoom, mercatorBBox);
                var bot = MercatorTiledRegion.GetBotTileIdx(zoom, mercatorBBox);

                var width = right - left + 1;
                var height = bot - top + 1;

                tilesTotal += width * height;
            }

            //open metadata database
            using (SQLiteImageTMS db = new SQLiteImageTMS(destDBFilename))
            {
                db.AddRASMetadata(datasetID, pjctName, planName, mapType, legendValsCSV, legendColsCSV);

                //Make sure main table is created
                db.AddIndexedRasterTable(datasetID);
                int tilesDone = 0;

                // Existing tile keys are read once and then filtered by time, zoom, column and
                // row, so a tile stored under a different time does not stop this time's tile from
                // being generated.
                List<GoogleCacheTile> allTilesInDB = db.GetAllTileDescriptions(datasetID);
                var tilesAtTime = allTilesInDB.Where(g => g.TimeName == time);

                for (int zoom = 1; zoom <= maxZoom; zoom++)
                {
                    var tilesAtZoom = tilesAtTime.Where(g => g.ZoomLevel == zoom);

                    var left = MercatorTiledRegion.GetLeftTileIdx(zoom, mercatorBBox);
                    var right = MercatorTiledRegion.GetRightTileIdx(zoom, mercatorBBox);
                    var top = MercatorTiledRegion.GetTopTileIdx(zoom, mercatorBBox);
                    var bot = MercatorTiledRegion.GetBotTileIdx(zoom, mercatorBBox);

                    for (int i = left; i <= right; i++)
                    {
                        var tilesAtCol = tilesAtZoom.Where(g => g.Column == i);
                        
                        for (int j = top; j <= bot; j++)
                        {
                            var tilesAtRow = tilesAtCol.Where(g => g.Row == j);

                            if (OverwriteExistingTiles || tilesAtRow.Count() <= 0)
                            {
                                //Has not been saved yet, write it!
                                Byte[] imgData = GetRasterBytesZXY.Invoke(zoom, i, j);

                                // Null or empty bytes are not stored but still count as done for
                                // progress.
                                if (imgData != null && imgData.Length != 0)
                                {
                                    db.StreamWriteTile(datasetID, time, zoom, i, j, imgData);
                                }                                

                                tilesDone++;
                                reporter.ReportProgress((int)(100.0 * ((float)tilesDone / (float)tilesTotal)));
                                // Returning inside the using block still disposes the database, so
                                // tiles already generated are written.
                                if (reporter.CancelRequested) return;
                            }
                        }
                    }
                }
            }
        }
    }
}
