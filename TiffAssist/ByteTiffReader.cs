/*
 * Reads TIFF rasters whose samples are bytes, adding nothing to the generic reader.
 */
namespace TiffAssist;

public class ByteTiffReader : TiffReader<byte>
{
    public ByteTiffReader(string filename) : base(filename) { }
}
