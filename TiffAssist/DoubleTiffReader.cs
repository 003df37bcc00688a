/*
 * Reads TIFF rasters whose samples are doubles, with no behaviour beyond the generic reader.
 */
namespace TiffAssist;

public class DoubleTiffReader : TiffReader<double>
{
    public DoubleTiffReader(string filename) : base(filename) { }
}
