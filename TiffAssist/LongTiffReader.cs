/*
 * Reads tiles of 64-bit integer samples through the generic TiffReader.
 */
namespace TiffAssist
{
    public class LongTiffReader : TiffReader<long>
    {
        public LongTiffReader(string filename) : base(filename) { }
    }

}
