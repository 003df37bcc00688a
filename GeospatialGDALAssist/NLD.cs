using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Net;
using System.Text;

namespace Geospatial.GDALAssist
{
    /// <summary>
    /// Used to access the National Levee Database
    /// </summary>
    public static class NLD
    {
        /// <summary>
        /// Local temporary filenames for centerline features.
        /// </summary>
        public static string[] CenterlineFilenames { get; private set; }
        /// <summary>
        /// Local temporary filenames for floodwall features.
        /// </summary>
        public static string[] FloodwallFilenames { get; private set; }
        /// <summary>
        /// Local temporary filenames for leveed area features.
        /// </summary>
        public static string[] LeveedAreaFilenames { get; private set; }
        /// <summary>
        /// Download format type.
        /// </summary>
        public static FormatType Format = FormatType.GML;

        /// <summary>
        /// Returns file names for a web request to the complete NDL server.
        /// </summary>
        /// <param name="minX">Precise minimum X extent for query in any projection.</param>
        /// <param name="maxX">Precise maximum X extent for query in any projection.</param>
        /// <param name="minY">Precise minimum Y extent for query in any projection.</param>
        /// <param name="maxY">Precise maximum Y extent for query in any projection.</param>
        /// <returns>Returns all Levee System file names from the NLD.</returns>
        public static string[] GetNLDTableNames(double minX, double maxX, double minY, double maxY)
        {
            // Coordinates are rounded to 3 decimals before they go into the query, so 123.45678 is
            // sent as 123.457. The query base is expected to end with a separator such as "?",
            // because the parameters are appended straight after it.
            return GetNLDTableNames(TryGetQueryServerName() + 
                "minx=" + Math.Round(minX, 3).ToString(CultureInfo.InvariantCulture) +
                "&miny=" + Math.Round(minY, 3).ToString(CultureInfo.InvariantCulture) +
                "&maxx=" + Math.Round(maxX, 3).ToString(CultureInfo.InvariantCulture) +
                "&maxy=" + Math.Round(maxY, 3).ToString(CultureInfo.InvariantCulture));
        }

        /// <summary>
        /// Returns file names for a web request to the complete NDL server.
        /// </summary>
        /// <param name="URL">HTML query.</param>
        /// <returns>Returns all Levee System file names from the NLD.</returns>
        private static string[] GetNLDTableNames(string URL)
        {
            string result = "";
            try //Get list of levees from NLD.
            {
                HttpWebRequest req = (HttpWebRequest)WebRequest.Create(URL);
                req.Accept = "*/*";
                req.AllowAutoRedirect = true; // good to follow redirects
                req.UserAgent = "http_requester/0.1";
                req.Timeout = 60000; // 60 seconds, since ESRI takes a while to sort out all the curvature.
                // Any failure, including the 60 second timeout, is rethrown below as a general
                // exception that keeps only the message.
                HttpWebResponse webResponse = (HttpWebResponse)req.GetResponse();
                if (webResponse.StatusCode == HttpStatusCode.OK)
                {
                    // A response that is not 200 OK leaves result empty, so the method returns an
                    // empty array rather than throwing.
                    result = new StreamReader(webResponse.GetResponseStream()).ReadToEnd();
                }
                webResponse.Close();
            }
            catch (Exception exc)
            {
                throw new Exception("Web request error: " + exc.Message);
            }
            // Table names come back separated by newline, "<br>", newline; empty pieces are
            // dropped.
            return result.Split(new string[] { "\n<br>\n" }, StringSplitOptions.RemoveEmptyEntries);
        }

        /// <summary>
        /// Gets NLD features for one NLD table.
        /// </summary>
        /// <param name="NLDTableName">Table name.</param>
        /// <param name="serverName">NLD server name.</param>
        /// <param name="ESRIFilename">Target projection ESRI projection.</param>
        /// <param name="DownloadDirectory">Directory for temp files.</param>
        /// <param name="index">Index of current levee table.</param>
        /// <param name="fType">Download format type.</param>
        /// <param name="reporter">Progress reporter.</param>
        /// <param name="SetProcess">Setter for process objects.</param>
        private static void GetNLDLevee(string NLDTableName, string serverName, string ESRIFilename,
             string DownloadDirectory, int index, FormatType fType = FormatType.GML,
             Utility.Progress.ProgressReporter reporter = null,
             Action<Process> SetProcess = null)
        {
            // The three feature types are fetched one after another, and cancellation is checked
            // after each fetch. If cancelled, nothing is written at index, so that slot keeps its
            // previous value, which is null in a freshly allocated array.
            if (reporter == null) reporter = Utility.Progress.ProgressReporter.None();
            var Cline = GetNLDLevee(NLDTableName, serverName, DownloadDirectory, "ESRI::\"" + ESRIFilename + "\"", FeatureName.CenterLine, fType, SetProcess);
            if (reporter.CancelRequested) return;
            var Floodw = GetNLDLevee(NLDTableName, serverName, DownloadDirectory, "ESRI::\"" + ESRIFilename + "\"", FeatureName.Floodwall, fType, SetProcess);
            if (reporter.CancelRequested) return;
            var Levee = GetNLDLevee(NLDTableName, serverName, DownloadDirectory, "ESRI::\"" + ESRIFilename + "\"", FeatureName.LeveedArea, fType, SetProcess);
            if (reporter.CancelRequested) return;
            // The three arrays are always locked in the same order so that concurrent callers
            // writing different indexes cannot deadlock. The index must fall inside the arrays
            // allocated by GetNLDLeveesSerial.
            lock (CenterlineFilenames) lock (FloodwallFilenames) lock (LeveedAreaFilenames)
                {
                    CenterlineFilenames[index] = Cline;
                    FloodwallFilenames[index] = Floodw;
                    LeveedAreaFilenames[index] = Levee;
                }
        }

        /// <summary>
        /// Serial iterative download of NLD Levee Systems.
        /// </summary>
        /// <param name="NLDTableNames">NLD table names to download.</param>
        /// <param name="ESRIFilename">Target projection ESRI Shape file.</param>
        /// <param name="DownloadDirectory">Directory for temporary files.</param>
        /// <param name="centerlineFiles">Output centerline files.</param>
        /// <param name="floodwallFiles">Output floodwall files.</param>
        /// <param name="leveedAreaFiles">Output leveed area files.</param>
        /// <param name="reporter">Progress Reporter</param>
        public static void GetNLDLeveesSerial(string[] NLDTableNames, string ESRIFilename,
            string DownloadDirectory,
            ref string[] centerlineFiles, ref string[] floodwallFiles, ref string[] leveedAreaFiles,
            Utility.Progress.ProgressReporter reporter = null,
            Action<Process> SetProcess = null)
        {
            if (reporter == null) reporter = Utility.Progress.ProgressReporter.None(); // Don't default parameters, as they cannot change between calls.
            if (!Directory.Exists(DownloadDirectory)) Directory.CreateDirectory(DownloadDirectory);
            // The static arrays are reallocated on each call, so results of an earlier call are
            // discarded here.
            CenterlineFilenames = new string[NLDTableNames.Length];
            FloodwallFilenames = new string[NLDTableNames.Length];
            LeveedAreaFilenames = new string[NLDTableNames.Length];

            string serverName = TryGetServerName();
            for (int i = 0; i < NLDTableNames.Length; i++)
            {
                // This method always downloads shapefiles, whatever the Format field holds.
                GetNLDLevee(NLDTableNames[i], serverName, ESRIFilename, DownloadDirectory, i, FormatType.ShapeFile, reporter, SetProcess);
                // On cancellation this returns before the ref arrays are assigned, so the caller's
                // arrays keep their incoming values.
                if (reporter.CancelRequested) return;
                // Progress is the percentage of tables completed: with 4 tables, finishing the
                // third reports 75.
                reporter.ReportProgress((int)((float)(100 * (i + 1)) / (float)NLDTableNames.Length));
            }
            centerlineFiles = new string[NLDTableNames.Length];
            floodwallFiles = new string[NLDTableNames.Length];
            leveedAreaFiles = new string[NLDTableNames.Length];
            CenterlineFilenames.CopyTo(centerlineFiles, 0);
            FloodwallFilenames.CopyTo(floodwallFiles, 0);
            LeveedAreaFilenames.CopyTo(leveedAreaFiles, 0);
        }

        /// <summary>
        /// Get featurs of one NLD Levee Table.
        /// </summary>
        /// <param name="NLDTableName">NLD Table Name.</param>
        /// <param name="serverName">Server name.</param>
        /// <param name="DownloadDirectory">Download directory for temp files.</param>
        /// <param name="Projection">Projection certer string.</param>
        /// <param name="featureName">Type of feature to download.</param>
        /// <param name="myFormat">Format to download.</param>
        /// <param name="SetProcess">Set process object for internal exe call.</param>
        /// <returns>Temporary file path.</returns>
        private static string GetNLDLevee(string NLDTableName, string serverName, string DownloadDirectory, string Projection, FeatureName featureName, FormatType myFormat,
            Action<Process> SetProcess = null)
        {
            string tableView = "";
            switch (featureName)
            {
                case FeatureName.CenterLine:
                    tableView = "LEVEE_CENTERLINE_SYSTEM_VIEW";
                    break;
                case FeatureName.Floodwall:
                    tableView = "LEVEE_FLOODWALL_SYSTEM_VIEW";
                    break;
                case FeatureName.LeveedArea:
                    tableView = "LEVEED_AREA_SYSTEM_VIEW";
                    break;
            }
            // Spaces become underscores, and line breaks and slashes are removed, so "Upper River
            // / East" becomes "Upper_River__East_CenterLine". Names that differ only in these
            // characters map to the same file and overwrite each other.
            string OutFileName = NLDTableName.Replace(" ", "_").Replace("\r", "").Replace("\n", "").Replace("/", "") +
                "_" + featureName.ToString();
            if (myFormat == FormatType.GML) OutFileName = OutFileName + ".gml";
            else if (myFormat == FormatType.ShapeFile)
                OutFileName = OutFileName + ".shp";
            else throw new NotImplementedException();
            OutFileName = DownloadDirectory + "\\" + OutFileName; // Output New Filename
            // Source features are read as EPSG:4326 and reprojected to the target given by the
            // caller.
            string args = "-t_srs " + Projection + " -s_srs EPSG:4326 -f ";
            if (myFormat == FormatType.GML) args = args + "\"GML\" -dsco FORMAT=GML3";
            else args = args + "\"ESRI Shapefile\"";
            args = args + " " + QuoteArgument(OutFileName);
            // The server string is trimmed so that a trailing newline from the fetched value does
            // not end up in the data source name. An unmatched feature name leaves tableView
            // empty.
            args = args + " " + QuoteArgument("oci:" + serverName.Trim() + "." + tableView);
            // Single quotes are doubled for the SQL literal, so O'Neil is sent as
            // system_name='O''Neil'.
            args = args + " -where " + QuoteArgument("system_name='" + NLDTableName.Replace("'", "''") + "'");
            // The tool's output streams are not inspected, so a failed export still returns the
            // planned file path.
            Executables.Ogr2ogr(args, out var StdOut, out var StdErr, null, null, SetProcess);

            return OutFileName;
        }

        /// <summary>
        /// Wraps a value as a single double-quoted command line argument.
        /// </summary>
        /// <param name="value">Argument value.</param>
        /// <returns>Quoted argument.</returns>
        private static string QuoteArgument(string value)
        {
            var sb = new StringBuilder("\"");
            int backslashes = 0;
            foreach (char c in value)
            {
                // Backslashes are counted rather than written, because how many to emit depends on
                // the character that follows them.
                if (c == '\\') { backslashes++; continue; }
                if (c == '"') sb.Append('\\', backslashes * 2 + 1);
                else sb.Append('\\', backslashes);
                sb.Append(c);
                backslashes = 0;
            }
            sb.Append('\\', backslashes * 2);
            return sb.Append('"').ToString();
        }

        /// <summary>
        /// Uses the Radius query server cache value, if possible.
        /// </summary>
        /// <returns>Server name extracted from the radius query server cache value, otherwise it uses a default</returns>
        private static string TryGetQueryServerName()
        {
            // This is the fallback used when the lookup fails. A fetched value replaces it only
            // when its declared length is between 1 and 1024 bytes, and any exception keeps the
            // fallback.
            string queryLoc = "https://levees.example/nldp/nld_dwp.get_nld_system_list?";
            HttpWebRequest req = null;
            try
            {
                req = (HttpWebRequest)WebRequest.Create("https://links.example/fwlink/?linkid=5&type=string");
                req.Timeout = 5000; // 5 second timeout
                HttpWebResponse response = (HttpWebResponse)req.GetResponse();
                HttpStatusCode hsc = response.StatusCode;
                {
                    if (response.ContentLength > 0 && response.ContentLength <= 1024)
                    {
                        var bites = new byte[response.ContentLength];
                        using (Stream stream = response.GetResponseStream())
                        {
                            stream.Read(bites, 0, (int)response.ContentLength);
                            queryLoc = new System.Text.ASCIIEncoding().GetString(bites);
                        }
                    }
                }
            }
            catch (Exception) { }
            return queryLoc;
        }

        /// <summary>
        /// Uses the Radius server cache value, if possible.
        /// </summary>
        /// <returns>Server name extracted from the radius server cache value, otherwise it uses a default</returns>
        private static string TryGetServerName()
        {
            // This is the fallback used when the lookup fails. A fetched value replaces it under
            // the same 1 to 1024 byte rule, and any exception keeps the fallback.
            string result = "<user>/<password>@203.0.113.10:1524/pdbnld:nld_dwp";
            HttpWebRequest req = null;
            try
            {
                req = (HttpWebRequest)WebRequest.Create("https://links.example/fwlink/?linkid=4&type=string");
                req.Timeout = 5000; // 5 second timeout
                HttpWebResponse response = (HttpWebResponse)req.GetResponse();
                HttpStatusCode hsc = response.StatusCode;
                {
                    if (response.ContentLength > 0 && response.ContentLength <= 1024)
                    {
                        var bites = new byte[response.ContentLength];
                        using (Stream stream = response.GetResponseStream())
                        {
                            stream.Read(bites, 0, (int)response.ContentLength);
                            result = new System.Text.ASCIIEncoding().GetString(bites);
                        }
                    }
                }
            }
            catch (Exception) { }
            return result;
        }

    }
}
