namespace Geospatial.GDALAssist
{
    /// <summary>
    /// Wraps an EPSG Projection.
    /// </summary>
    public class EPSGProjection : Projection
    {
        /// <summary>
        /// Instantiate a new EPSG projection using an EPSG projection code.
        /// </summary>
        /// <param name="EPSGCode"></param>
        public EPSGProjection(int EPSGCode)
        {
            // The axis strategy is already set by the base constructor, before the import and
            // before any swap for a cached object.
            _srs.ImportFromEPSG(EPSGCode);
            if (UseGlobalStaticSRSList) GlobalSRSLookup(ref _srs);//No duplication here
            // Command-line tools receive the bare authority code, for example "EPSG:4326".
            _cmdLineProjection = "EPSG:" + EPSGCode.ToString();
        }
    }

    /// <summary>
    /// Wraps a Proj4 Projection.
    /// </summary>
    public class Proj4Projection : Projection
    {
        /// <summary>
        /// Instantiates a new Proj4 projection using its proj4 string.
        /// </summary>
        /// <param name="Proj4String">Any valid proj4 string.</param>
        public Proj4Projection(string Proj4String)
        {
            _srs.ImportFromProj4(Proj4String);
            if (UseGlobalStaticSRSList) GlobalSRSLookup(ref _srs);//No duplication here
            _cmdLineProjection = "\"" + Proj4String + "\"";
        }
    }

    /// <summary>
    /// Wraps a Well Known Text/OGC compliant projection.
    /// </summary>
    public class WKTProjection : Projection
    {
        /// <summary>
        /// Instantiates a new WKT projection from its string.
        /// OGC Compliance is 
        /// 1. PROJCS open bracket followed by a comma seperated string of the name of the projection in double quotes.
        ///    PROJCS should be followed immediately by either GEOGCS or PROJECTION
        /// 2. GEOGCS on which the PROJCS is based on in square brackets.
        ///    Will always have the subvalues of DATUM, PRIMEM (and AXIS and UNIT if using GEOGUCS2).
        /// 3. Projection name in square brackets.
        /// 4. Projection parameters. PARAMETER["name",value]
        /// 5. Projection Unit Type. UNIT["name",value]
        /// 6. Projection AXIS Direction AXIS["name", direction]
        /// </summary>
        /// <param name="WellKnownText">OGC Compliant Well Known Text (WKT) String</param>
        public WKTProjection(string WellKnownText)
        {
            // The command-line text is taken before the import, because the WKT is passed to GDAL
            // by reference.
            _cmdLineProjection = "WKT\"" + WellKnownText + "\"";
            _srs.ImportFromWkt(ref WellKnownText);
            if (UseGlobalStaticSRSList) GlobalSRSLookup(ref _srs);//No duplication here
        }
    }
}
