using OSGeo.GDAL;
using OSGeo.OGR;
using OSGeo.OSR;
using System;
using System.Collections.Generic;
using System.IO;

namespace Geospatial.GDALAssist
{
    /// <summary>
    /// Represents a single geographic projection.
    /// </summary>
    public class Projection
    {
        /// <summary>
        /// Flag to avoid the stacking of multiple projection objects.  Pulls an existing object if one exists.
        /// </summary>
        public static bool UseGlobalStaticSRSList = true;
        /// <summary>
        /// Static list of all references to projection objects to help reduce spareous object creation.
        /// </summary>
        protected static List<SpatialReference> StoredProjections = new List<SpatialReference>();
        /// <summary>
        /// The string sent to command line executables.
        /// </summary>
        protected string _cmdLineProjection = "";
        /// <summary>
        /// The wrapped spatial reference object.
        /// </summary>
        protected SpatialReference _srs = new SpatialReference(null);

        /// <summary>
        /// Sets default OGC GIS coordinate direction representations.
        /// </summary>
        protected Projection()
        {
            // Traditional GIS order keeps X as longitude or easting and Y as latitude or northing,
            // whatever axis order the authority defines. Transforms in Projector rely on this.
            _srs.SetAxisMappingStrategy(AxisMappingStrategy.OAMS_TRADITIONAL_GIS_ORDER);
        }

        /// <summary>
        /// Instantiate any Assist Projection class from a projection file.
        /// A WKT can be represented in anothe type of file, called .WKT
        /// A proj4 can be represented in a .proj4 file.
        /// An EPSG fcan be wrapped in a simple text file with the extension .EPSG.
        /// </summary>
        /// <param name="fn">Full path to a projection file or file containing the projection string.</param>
        /// <returns>Projection object of the instantiated type.</returns>
        public static Projection FromFile(string fn)
        {
            // Extensions are compared case-insensitively. An unknown extension, or an .epsg file
            // whose text is not an integer, returns null rather than throwing.
            if (Path.GetExtension(fn).ToLower() == ".prj") return new ESRIProjection(fn);
            if (Path.GetExtension(fn).ToLower() == ".wkt") return new WKTProjection(File.ReadAllText(fn));
            if (Path.GetExtension(fn).ToLower() == ".proj4") return new Proj4Projection(File.ReadAllText(fn));
            if (Path.GetExtension(fn).ToLower() == ".epsg")
            {
                if (int.TryParse(File.ReadAllText(fn), out var code)) return new EPSGProjection(code);
                else
                    return null;
            }
            return null;
        }

        /// <summary>
        /// Looks up the global static spatial reference cache to check for an existing object.
        /// </summary>
        /// <param name="srs">Reference spatial reference object.</param>
        protected static void GlobalSRSLookup(ref SpatialReference srs)
        {
            // When a match is found, the new object is disposed and replaced by the cached one, so
            // several Projection instances can share one SpatialReference. Changing one, for
            // example with SetVertical, changes all of them. Only objects that validate cleanly
            // are added to the cache.
            bool foundSRS = false;
            foreach (SpatialReference testG in StoredProjections)
            {
                if (IsSame(srs, testG))
                {
                    srs.Dispose();
                    srs = testG;
                    foundSRS = true;
                    break;
                }
            }
            if (!foundSRS && srs.Validate() == 0) StoredProjections.Add(srs);
        }

        /// <summary>
        /// A poorly considered degree of equality between two spatial reference objects.
        /// </summary>
        /// <param name="lhs">Left hand projection.</param>
        /// <param name="rhs">Right hand projection.</param>
        /// <returns>True if there is some degree of equality.</returns>
        protected static bool IsSame(SpatialReference lhs, SpatialReference rhs)
                    => lhs.IsSame(rhs, null) != 0 && lhs.Validate() == rhs.Validate();

        /// <summary>
        /// Derived types instantiate Projection wrappers using an existing OSGeo spatial reference object.
        /// </summary>
        /// <param name="SRS">Spatial reference object.</param>
        internal Projection(SpatialReference SRS)
        {
            // The argument is cloned, so the caller keeps ownership of its object.
            _srs = SRS.Clone();
            _srs.SetAxisMappingStrategy(AxisMappingStrategy.OAMS_TRADITIONAL_GIS_ORDER);
            if (UseGlobalStaticSRSList) GlobalSRSLookup(ref _srs);//No duplicates.
            string outputExport;
            // The command-line string prefers Proj4. If that export throws it falls back to WKT,
            // and if both fail it becomes an empty quoted string.
            try
            {
                _srs.ExportToProj4(out outputExport);
            }
            catch
            {
                try
                {
                    _srs.ExportToWkt(out outputExport, null);
                }
                catch { outputExport = ""; }
            }
            _cmdLineProjection = "\"" + outputExport + "\"";
        }

        /// <summary>
        /// Disposes of all global SRSes.
        /// </summary>
        internal static void DisposeAll()
        {
            // Disposing here affects every Projection still holding a cached object.
            foreach (SpatialReference srs in StoredProjections)
                srs?.Dispose();
            StoredProjections.Clear();
        }

        /// <summary>
        /// Returns an OSGeo (GDAL) SpatialReference object of this Projection.
        /// </summary>
        /// <returns>An OSGeo (GDAL) SpatialReference object of this Projection.</returns>
        internal SpatialReference GetSRS() => _srs;

        /// <summary>
        /// Clear the stored global projections.
        /// </summary>
        public static void ClearStoredSRS() => StoredProjections.Clear();
        /// <summary>
        /// Returns the projection as a command line friendly string.
        /// </summary>
        /// <returns>Command line friendly string.</returns>
        public string GetCommandLineString() => _cmdLineProjection;

        /// <summary>
        /// Returns WKT string.
        /// </summary>
        /// <returns>Well known text string.</returns>
        public string GetWKT()
        {
            _srs.ExportToWkt(out var result, null);
            return result;
        }

        /// <summary>
        /// Returns Proj4 string.
        /// </summary>
        /// <returns>Proj4 string.</returns>
        public string GetProj4()
        {
            _srs.ExportToProj4(out var result);
            return result;
        }

        /// <summary>
        /// Determine if two projections have an equal degree of equality.
        /// </summary>
        /// <param name="prj">Projection to test.</param>
        /// <returns>True if there is some degree of equality.</returns>
        public bool IsEqual(Projection prj)
        {
            if (prj == null) return false;
            return IsSame(_srs, prj.GetSRS());
        }

        /// <summary>
        /// Set the vertical dimension of the projection.
        /// </summary>
        /// <param name="uselessCSName">Annnyying un-needed cs name.</param>
        /// <param name="datumName">Name of the vertical datum.</param>
        /// <param name="datumType">Type of the datum: See Osgeo.Gdal.Constants.VertCS</param>
        public void SetVertical(string uselessCSName, string datumName, int datumType)
        {
            _srs.SetVertCS(uselessCSName, datumName, datumType);
        }

        /// <summary>
        /// Get the ESRI name of the linear units of the projection.
        /// </summary>
        /// <returns>Name of the unit: such as 'Feet', 'US-Foot', 'Meters', 'Meteres', 'Degrees'</returns>
        public string GetLinearUnitsName()
        {
            return _srs.GetLinearUnitsName();
        }

        /// <summary>
        /// Gets the name of horizontal datum units in 'Feet,' 'Meters,' 'Degrees,' or 'Unknown Units'.
        /// </summary>
        /// <returns>The name of horizontal datum units in 'Feet,' 'Meters,' 'Degrees,' or 'Unknown Units'.</returns>
        public string GetHorizDatumUnits()
        {
            try
            {
                if (IsValid() != SRSValidation.Corrupt)
                {
                    // Only the first UNIT node is read. A missing node makes ToLower throw, which
                    // falls through to the catch and asks GDAL for the unit name instead.
                    string UnitsString = GetAttrValue("UNIT").ToLower();
                    switch (UnitsString)
                    {
                        case "us foot":
                        case "us-ft":
                        case "foot":
                        case "feet":
                        case "us-foot":
                        case "us survey foot":
                        case "u.s. survey foot":
                        case "foot (international)":
                        case "foot_us":
                        case "ft":
                            return "Feet";
                        case "meter":
                        case "meters":
                        case "m":
                        case "metre":
                        case "metres":
                            return "Meters";
                        case "degree":
                        case "degrees":
                        case "decimal degrees":
                            return "Degrees";
                        default:
                            // Substring matches are checked in this order, so any name containing
                            // "foot" or "ft" gives Feet, and any containing "meter", such as
                            // kilometer, gives Meters.
                            if (UnitsString.Contains("foot")) return "Feet";
                            else if (UnitsString.Contains("ft")) return "Feet";
                            else if (UnitsString.Contains("meter")) return "Meters";
                            else if (UnitsString.Contains("degree")) return "Degrees";
                            else return "Unknown Units";
                    }
                }
                else return "Unknown Units";
            }
            catch
            {
                try
                {
                    return _srs.GetLinearUnitsName();
                }
                catch
                {
                    return "Unknown Units";
                }
            }
        }

        /// <summary>
        /// Returns true if the projection is a projected coordinate system. False for geographic coordinate system.
        /// </summary>
        /// <returns></returns>
        public bool IsProjected()
        {
            if (_srs.IsProjected() != 0) return true; else return false;
        }

        /// <summary>
        /// Returns true if the projection is a geographic coordinate system (degrees/feet/meters). False for a projected coordinate system (UTM Zone).
        /// </summary>
        /// <returns></returns>
        public bool IsGeographic()
        {
            if (_srs.IsGeographic() != 0) return true; else return false;
        }

        /// <summary>
        /// Returns value of a spatial reference attribute. See GDAL SpatialReference class.
        /// </summary>
        /// <param name="value">Value to get state of. i.e. 'PROJECTION'</param>
        /// <returns>Attribute value for that item</returns>
        public string GetAttrValue(string value) => _srs.GetAttrValue(value, 0);

        /// <summary>
        /// Retrieves true if the projection contains vertical information.
        /// </summary>
        /// <returns>Retrieves true if the projection contains vertical information.</returns>
        public bool IsVertical()
        {
            if (_srs.IsVertical() != 0) return true; else return false;
        }

        /// <summary>
        /// Returns the validation state of the projection.
        /// </summary>
        public SRSValidation IsValid()
        {
            // Only these three validation codes are expected; any other code throws.
            int result = _srs.Validate();
            if (result == 0) return SRSValidation.Valid;
            else if (result == Ogr.OGRERR_UNSUPPORTED_SRS) return SRSValidation.Unsupported;
            else if (result == Ogr.OGRERR_CORRUPT_DATA) return SRSValidation.Corrupt;
            else throw new Exception("SpatialReference.Validate() produced an unexpected result.");
        }

        /// <summary>
        /// Export the projection as an ESRI projection file.
        /// </summary>
        /// <param name="esrifile">File name.</param>
        public void ExportEsri(string esrifile)
        {
            // The ESRI morph is applied to a clone so the possibly shared _srs keeps its OGC form.
            var sp = _srs.Clone();
            sp.MorphToESRI();
            sp.ExportToWkt(out var text, null);
            File.WriteAllText(esrifile, text);
        }

        /// <summary>
        /// Sets a file's projection without altering the underlying data.
        /// </summary>
        /// <param name="filename">Filename to set.</param>
        public void SetFileToThisProjection(string filename)
        {
            using (Dataset ds = Gdal.OpenShared(filename, Access.GA_ReadOnly))
            {
                _srs.ExportToWkt(out var wkt, null);
                ds.SetProjection(wkt);
            }
        }

    }

}
