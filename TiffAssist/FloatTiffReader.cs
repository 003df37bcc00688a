/*
 * Recognises a particular style of float TIFF through a chain of checks that returns false at the
 * first failure. Cheap file-level checks come first, then histogram and statistics reads, and only
 * then is the file opened to confirm a 32-bit, tiled 256 × 256 layout.
 */
namespace TiffAssist;

public class FloatTiffReader : TiffReader<float>
{
    public static bool IsRASTiff(string filename)
    {
        if (Path.GetExtension(filename) != ".tif") return false;
        if (TiffBase.IsBigTiff(filename)) return false;
        if (!TiffBase.IsIEEFPData(filename)) return false;
        var hist = GetHistogram(filename);
        if (hist == null || hist.Length < 3) return false;
        ReadGDALStats(filename, 0, out var min, out var max, out var mean, out var std, out var cells);
        if (double.IsNaN(min)
            || double.IsNaN(max)
            || double.IsNaN(mean)
            || double.IsNaN(std)
            || double.IsNaN(cells))
        {
            return false;
        }
        using var test = new FloatTiffReader(filename);
        if (test.GetNumBitsPerSample() != 32) return false;
        if (!test.IsTiled()) return false;
        if (test.GetTileHeight() != 256 || test.GetTileWidth() != 256) return false;
        var numDirs = test.GetNumDirectories();
        // numDirs - 1 selects the last directory, counting from zero.
        var numTiles = test.GetNumTiles(numDirs - 1);
        if (numTiles >= 10) return false;

        return true;
    }

    public FloatTiffReader(string TiffFileName) : base(TiffFileName) { }
}
