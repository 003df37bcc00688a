/*
 * Writes double rasters as floating-point tiles, optionally rounding values and gathering per-tile
 * statistics before the bytes go to the base writer. The rounding function is picked once in the
 * constructor from the metadata's rounding setting; each WriteTile overload rounds the caller's
 * array in place, only within the valid region of the current directory, skipping cells equal to
 * NoData. When statistics are tracked, rows are processed in parallel, each producing its own
 * Stats, and these are combined into the tile's entry in TileStats.
 */
using System.Collections.Concurrent;
using BitMiracle.LibTiff.Classic;

using Geospatial.Rasters;

using Utility;
using Parallel = System.Threading.Tasks.Parallel;

namespace TiffAssist;

public class DoubleTiffWriter : TiffWriter<double>
{
    /// <summary>
    /// Null means values are written unchanged.
    /// </summary>
    private readonly Func<double, double>? ROUND = null;

    public DoubleTiffWriter(string filename, int imageWidth, int imageHeight, TiffMetadata<double> metadata, bool deleteExistingFile = true)
        : base(filename, imageWidth, imageHeight, SampleFormat.IEEEFP, false, metadata, "", deleteExistingFile)
    {
        // A NaN NoData would compare unequal to every cell, so no cell would ever be skipped as
        // NoData.
        if (double.IsNaN(metadata.NoDataValue)) throw new ArgumentException("Cannot have input value NaN for NoData.");
        switch (this.Metadata.Rounding)
        {
            case RoundTo.None:
                ROUND = null;
                break;
            case RoundTo.Decimal1:
                ROUND = (double f) => Math.Round(f, 1);
                break;
            case RoundTo.Decimal2:
                ROUND = (double f) => Math.Round(f, 2);
                break;
            case RoundTo.Decimal3:
                ROUND = (double f) => Math.Round(f, 3);
                break;
            case RoundTo.Nearest16:
                // Nearest-fraction modes snap to multiples of 1/n; for example 1.03 × 16 = 16.48
                // rounds to 16, giving 1.0. Math.Round's default sends midpoints to the even
                // integer.
                ROUND = (double f) => Math.Round(f * 16) / 16;
                break;
            case RoundTo.Nearest32:
                ROUND = (double f) => Math.Round(f * 32) / 32;
                break;
            case RoundTo.Nearest64:
                ROUND = (double f) => Math.Round(f * 64) / 64;
                break;
            case RoundTo.Nearest128:
                ROUND = (double f) => Math.Round(f * 128) / 128;
                break;
            case RoundTo.Nearest1024:
                ROUND = (double f) => Math.Round(f * 1024) / 1024;
                break;
            default:
                throw new Exception("Round Type not supported.");
        }
    }

    public override void WriteTile(int TileNumber, double[] data)
    {
        Stats stats;
        if (TrackStats == true)
        {
            // Rounding mutates data itself, so the caller's array holds the rounded values after
            // the call.
            stats = RoundTileWithStats(data, TileNumber);
            TileStats[TileNumber] = stats;
        }
        else RoundTileNoStats(data, TileNumber);

        var dataOut = new byte[data.Length * SizeOfT];
        Buffer.BlockCopy(data, 0, dataOut, 0, dataOut.Length);
        WriteTileInternal(TileNumber, dataOut);
    }

    public override void WriteTile(int TileNumber, double[,] data)
    {
        Stats stats;
        if (TrackStats == true)
        {
            stats = RoundTileWithStats(data, TileNumber);
            TileStats[TileNumber] = stats;
        }
        else RoundTileNoStats(data, TileNumber);

        var dataOut = new byte[data.Length * SizeOfT];
        Buffer.BlockCopy(data, 0, dataOut, 0, dataOut.Length);
        WriteTileInternal(TileNumber, dataOut);
    }

    private void RoundTileNoStats(double[] tile, int TileNumber)
    {

        if (ROUND == null) return;
        var noData = Metadata.NoDataValue;
        var actualWidth = Metadata.TileWidth;
        // Only the valid width and height are rounded, so cells beyond them in the tile buffer are
        // left untouched.
        GetValidRegion(this.CurrentDir, TileNumber, out int validWidth, out int validHeight);
        Parallel.For(0, validHeight, (int i) =>
        {
            for (int j = 0; j < validWidth; j++)
            {
                // The stride is the full tile width, not the valid width: with a 256-wide tile,
                // row 2, column 5 is index 517.
                int indexInTile = i * actualWidth + j;
                if (tile[indexInTile] != noData) tile[indexInTile] = ROUND(tile[indexInTile]);
            }
        });
    }

    private void RoundTileNoStats(double[,] tile, int TileNumber)
    {
        if (ROUND == null) return;
        var noData = Metadata.NoDataValue;
        GetValidRegion(this.CurrentDir, TileNumber, out int validWidth, out int validHeight);
        Parallel.For(0, validHeight, (int i) =>
        {
            for (int j = 0; j < validWidth; j++)
            {
                if (tile[i, j] != noData) tile[i, j] = ROUND(tile[i, j]);
            }
        });
    }

    private Stats RoundTileWithStats(double[] tile, int TileNumber)
    {
        var noData = Metadata.NoDataValue;
        var actualWidth = Metadata.TileWidth;
        GetValidRegion(this.CurrentDir, TileNumber, out int validWidth, out int validHeight);
        // Each parallel row builds its own Stats and adds it to a concurrent bag, so no statistics
        // object is shared between threads.
        var rows = new ConcurrentBag<Stats>();
        Parallel.For(0, validHeight, (int i) =>
        {
            var rowStats = new Stats(noData, 0);
            for (int j = 0; j < validWidth; j++)
            {
                int indexInTile = i * actualWidth + j;
                if (ROUND != null && tile[indexInTile] != noData) tile[indexInTile] = ROUND(tile[indexInTile]);
            }
            // The row's statistics are taken after rounding, over its first validWidth cells only.
            rowStats.InsertRange(tile, i * actualWidth, validWidth);
            rows.Add(rowStats);
        });

        return Stats.Combine(rows.ToArray());
    }

    private Stats RoundTileWithStats(double[,] tile, int TileNumber)
    {
        var noData = Metadata.NoDataValue;
        GetValidRegion(this.CurrentDir, TileNumber, out int validWidth, out int validHeight);
        var rows = new ConcurrentBag<Stats>();
        Parallel.For(0, validHeight, (int i) =>
        {
            var rowStats = new Stats(Metadata.NoDataValue, 0);
            for (int j = 0; j < validWidth; j++)
            {
                if (ROUND != null && tile[i, j] != noData) tile[i, j] = ROUND(tile[i, j]);
                rowStats.Insert(tile[i, j]);
            }
            rows.Add(rowStats);
        });

        return Stats.Combine(rows.ToArray());
    }
}
