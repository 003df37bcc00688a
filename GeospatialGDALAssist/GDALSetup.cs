using System;
using System.Diagnostics;
using System.IO;
using Utility;
using Geospatial.Core;
using OSGeo.GDAL;
using OSGeo.OGR;
using OSGeo.OSR;
using System.Xml;
using System.Runtime.InteropServices;

namespace Geospatial.GDALAssist
{
    /// <summary>
    /// Process-wide GDAL/OGR/PROJ configuration; initialization runs once until Dispose resets the
    /// flag.
    /// </summary>
    public static class GDALSetup
    {
        #region Variables
        public static bool IsInitialized;
        internal static string MappingDirectory;
        internal static string XMLDirectory;
        internal static string ToolDirectory;
        internal static string TempDirectory;
        internal static string GARNEMEXAppDataDirectory;
        public static string RAS_VERSION_NUMBER = "6.0";
        #endregion

        #region Getters
        public static string[] ResamplingMethodNames()
        {
            return new string[]{
                "near",
                "average",
                "bilinear",
                "cubic",
                "cubicspline",
                "lanczos"
            };
        }
        public static string[] ResamplingMethodLabels()
        {
            return new string[]{
                "Near",
                "Average",
                "Bilinear",
                "Cubic",
                "Cubic Spline",
                "Lanczos"
            };
        }
        #endregion

        #region Initialization

        /// <summary>
        /// Initializes the GDAL environment using the standard subdirectories of the given directory.
        /// </summary>
        /// <param name="gdalDirectory"></param>
        public static void Initialize(string gdalDirectory)
        {
            // Expects the single-platform layout where bin, data, plugins and Web Map Services sit
            // directly under one folder.
            Initialize(gdalDirectory + "\\bin", gdalDirectory + "\\data", gdalDirectory + "\\bin\\gdalplugins", gdalDirectory + "\\Web Map Services");
        }

        public static void InitializeMultiplatform(string gdalDirectory)
        {
            if (IsInitialized)
            {
                return;
            }

            // Off Windows GDAL is the system's: gdal-bin's tools in /usr/bin, gdal-data's files,
            // and the plugins GDAL finds by itself.
            if (!OperatingSystem.IsWindows())
            {
                Initialize("/usr/bin", "/usr/share/gdal", null, Path.Combine(gdalDirectory, "common", "Web Map Services"));
                return;
            }

            if (!System.IO.Directory.Exists(gdalDirectory))
            {
                throw new DirectoryNotFoundException(gdalDirectory);
            }
            var commonDir = System.IO.Path.Combine(gdalDirectory, "common");
            if (!System.IO.Directory.Exists(commonDir))
            {
                throw new DirectoryNotFoundException(commonDir);
            }

            string binDir;
            // Picks native binaries matching the process bitness, since loading a DLL of the other
            // bitness fails.
            if (Environment.Is64BitProcess)
            {
                binDir = System.IO.Path.Combine(gdalDirectory, "bin64");
            }
            else
            {
                binDir = System.IO.Path.Combine(gdalDirectory, "bin32");
            }

            var dataDir = System.IO.Path.Combine(commonDir, "data");
            var XML_WMSDirectory = System.IO.Path.Combine(commonDir, "Web Map Services");
            var pluginDir = System.IO.Path.Combine(binDir, "gdalplugins");
            Initialize(binDir, dataDir, pluginDir, XML_WMSDirectory);
        }
        public static void InitializeMultiplatform()
        {
            if (IsInitialized)
            {
                return;
            }

            // Uses the current working directory, which may differ from the executable's folder.
            var dir = Path.Combine(Directory.GetCurrentDirectory(), "GDAL");
            InitializeMultiplatform(dir);
        }

        /// <summary>
        /// Sets up the environment variables for GDAL and checks to see if there are needed data files and directories.
        /// </summary>
        public static void Initialize(string GDALToolDirectory, string GDALDataDirectory, string GDALPluginDirectory, String XML_WMSDirectory)
        {
            if (IsInitialized)
            {
                return;
            }

            if (!System.IO.Directory.Exists(GDALToolDirectory))
            {
                throw new DirectoryNotFoundException(GDALToolDirectory);
            }

            if (!System.IO.Directory.Exists(GDALDataDirectory))
            {
                throw new DirectoryNotFoundException(GDALDataDirectory);
            }

            // Set before any GDAL call so overview tiling picks up the 256 block size.
            Environment.SetEnvironmentVariable("GDAL_TIFF_OVR_BLOCKSIZE", "256");

            // Set up the temp directory for all commandline and other associated outputfiles
            TempDirectory = Path.Combine(Path.GetTempPath(), "GARNEMEX_RAS_IMAGES") + Path.DirectorySeparatorChar;
            // Leftover files are deleted best-effort; a file still locked by another process is
            // silently left in place.
            try
            {
                if (Directory.Exists(TempDirectory))
                {
                    // kill all the image files (if they exist) still left behind from prior sessions
                    String[] files = Directory.GetFiles(TempDirectory);
                    foreach (String fileName in files)
                        File.Delete(fileName);
                }
            }
            catch { }

            if (!Directory.Exists(TempDirectory))
            {
                Directory.CreateDirectory(TempDirectory);
            }

            // The lambda reads ToolDirectory when called, so these start infos use its value at
            // this point in the method, before it is assigned further down.
            Func<string, ProcessStartInfo> createPsi = exeName => new ProcessStartInfo(ToolDirectory + (OperatingSystem.IsWindows() ? exeName : Path.GetFileNameWithoutExtension(exeName)))
            {
                CreateNoWindow = true,
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };

            Executables.PsiWarp = createPsi("gdalwarp.exe");
            Executables.PsiTranslate = createPsi("gdal_translate.exe");
            Executables.PsiOgr = createPsi("ogr2ogr.exe");
            Executables.PsiGdalInfo = createPsi("gdalinfo.exe");
            Executables.PsiOgrInfo = createPsi("ogrinfo.exe");
            Executables.PsiAddo = createPsi("gdaladdo.exe");
            Executables.PsiDem = createPsi("gdaldem.exe");
            Executables.PsiContour = createPsi("gdal_contour.exe");
            Executables.PsiVRT = createPsi("gdalbuildvrt.exe");
            Executables.PsiRasterize = createPsi("gdal_rasterize.exe");

            // See if the GARNEMEX_APP_DATA directory exists
            // If not, create one
            string currentUserLocalApplicationData = Environment.GetEnvironmentVariable("LOCALAPPDATA");
            // Falls back to roaming APPDATA when LOCALAPPDATA is unset.
            if (string.IsNullOrEmpty(currentUserLocalApplicationData))
            {
                currentUserLocalApplicationData = Environment.GetEnvironmentVariable("APPDATA") ?? Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            }
            GARNEMEXAppDataDirectory = Path.Combine(currentUserLocalApplicationData, "GARNEMEX");
            MappingDirectory = Path.Combine(GARNEMEXAppDataDirectory, "Mapping");
            // Including the version number keeps XML copies for different versions apart.
            XMLDirectory = Path.Combine(MappingDirectory, RAS_VERSION_NUMBER, "XML");

            if (!System.IO.Directory.Exists(GARNEMEXAppDataDirectory))
                System.IO.Directory.CreateDirectory(GARNEMEXAppDataDirectory);

            if (!System.IO.Directory.Exists(MappingDirectory))
                System.IO.Directory.CreateDirectory(MappingDirectory);

            if (!System.IO.Directory.Exists(XMLDirectory))
                System.IO.Directory.CreateDirectory(XMLDirectory);

            // Make sure that the various XML files have been copied into the user directory.
            if (System.IO.Directory.Exists(XML_WMSDirectory))
            {
                var files = System.IO.Directory.GetFiles(XML_WMSDirectory);
                foreach (var file in files)
                {
                    if (string.Equals(System.IO.Path.GetExtension(file), ".xml", StringComparison.CurrentCultureIgnoreCase))
                    {
                        try
                        {
                            XmlTextReader reader = new XmlTextReader(file);
                            // Clearing the resolver stops external entities or DTDs from being
                            // fetched while loading.
                            reader.XmlResolver = null;
                            var doc = new XmlDocument();
                            doc.Load(reader);
                            var nodes = doc.GetElementsByTagName("Path");
                            // Every Path element is rewritten to the per-user mapping directory
                            // before the copy is saved.
                            foreach (var node in nodes)
                            {
                                ((XmlNode)node).InnerText = MappingDirectory;
                            }

                            reader.Close();

                            string xmlFile = XMLDirectory + "//" + System.IO.Path.GetFileName(file);
                            doc.Save(xmlFile);
                        }
                        catch
                        {

                        }
                    }
                }
            }

            ToolDirectory = GDALToolDirectory;
            // Guarantees a trailing separator so exe names can be appended directly; an empty
            // directory string would throw here.
            if(ToolDirectory[ToolDirectory.Length-1] != Path.DirectorySeparatorChar)
            {
                ToolDirectory += Path.DirectorySeparatorChar;
            }

            OS.PrependToPathIfDNE(GDALToolDirectory);

            Environment.SetEnvironmentVariable("GDAL_DATA", GDALDataDirectory);
            // Each setting is applied both to the environment and as a GDAL config option,
            // covering code that reads either source.
            Gdal.SetConfigOption("GDAL_DATA", GDALDataDirectory);
            Environment.SetEnvironmentVariable("GDAL_DRIVER_PATH", GDALPluginDirectory);
            Gdal.SetConfigOption("GDAL_DRIVER_PATH", GDALPluginDirectory);
            string projDir = OperatingSystem.IsWindows() ? GDALDataDirectory : "/usr/share/proj";
            Environment.SetEnvironmentVariable("PROJ_LIB", projDir);
            Gdal.SetConfigOption("PROJ_LIB", projDir);
            // On Windows the PROJ search path is the GDAL data directory, so PROJ resource files
            // must live there too; elsewhere it is proj-data's folder.
            Osr.SetPROJSearchPath(projDir);
            // 256 * 1024 * 1024 = 268435456 bytes of raster block cache.
            Gdal.SetCacheMax(256 * 1024 * 1024); // 256MB

            // Set the temporary file directory that gdal uses to the root of the c drive (elsewhere the temp folder).
            Gdal.SetConfigOption("CPL_TMPDIR", OperatingSystem.IsWindows() ? "c:\\" : Path.GetTempPath());
            // Register all of the GDAL drivers possible
            Gdal.AllRegister();

            // Register all of the OGR drivers possible
            Ogr.RegisterAll();

            // Set last so a failure in any step above leaves the setup retryable.
            IsInitialized = true;
        }

        #endregion
        /// <summary>
        /// Signature matches a GDAL error callback; class and code are ignored and only the message
        /// text is written.
        /// </summary>
        public static void ErrorHandler(int eclass, int code, IntPtr msg)
        {
            if (msg != IntPtr.Zero)
            {
                Console.WriteLine(" Message:" + Marshal.PtrToStringAnsi(msg));
            }
        }

        public static void EnsureInitialized()
        {
            if (!IsInitialized)
            {
                throw new Exception("GDALSetup has not been initialied!");
            }
        }

        /// <summary>
        /// Destroy any open GDAL drivers and delete any still working temporary files created by GDAL.
        /// </summary>
        public static void Dispose()
        {
            // Destroy all registered GDAL drivers
            Gdal.GDALDestroyDriverManager();

            // Delete the temporary directory (along with any data in it).
            try
            {
                if (Directory.Exists(TempDirectory))
                {
                    Directory.Delete(TempDirectory, true);
                }
            }
            catch { }

            Projection.DisposeAll();

            // Cleared so Initialize can run again after Dispose.
            IsInitialized = false;
        }
    }
}
