using System.IO;

namespace Geospatial.GDALAssist
{
    /// <summary>
    /// Wraps an ESRI Projection.
    /// </summary>
    public class ESRIProjection : Projection
    {
        /// <summary>
        /// The associated file name for this spatial reference.
        /// </summary>
        public string Filename { get; }

        /// <summary>
        /// Instantiate a new ESRI projection from a valid ESRI shape file.
        /// </summary>
        /// <param name="file"></param>
        public ESRIProjection(string file)
        {
            Filename = file;
            // The .prj file is read once here, but the command-line string below points at the
            // file itself, so the file must still exist when that string is used.
            _srs.ImportFromESRI(File.ReadAllLines(Filename));
            if (UseGlobalStaticSRSList) GlobalSRSLookup(ref _srs);//No duplication here
            // The ESRI:: prefix makes the command-line tools read the projection straight from the
            // .prj file.
            _cmdLineProjection = "ESRI::\"" + Filename + "\"";//This is for some reason this way.
        }
    }
}
