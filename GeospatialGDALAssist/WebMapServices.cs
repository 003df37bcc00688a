/*
 * Works with GDAL WMS description XML files kept in GDALSetup.XMLDirectory. GenerateWMS runs
 * gdalinfo on a server URL and pairs each subdataset's NAME and DESC lines. For each pair,
 * GenerateXML writes a GDAL_WMS file built from that layer URL's query parameters and a second
 * gdalinfo run. GetWMSFileList lists the XML files there that parse, and IsServerActive test-reads
 * one of them through GDALRaster. GetServerIcon derives a host name from a file's ServerUrl and
 * downloads that host's favicon.
 */
using Geospatial.Vectors;
using Geospatial.Rasters;
using System.Xml;
using System.IO;
using System;
using System.Linq;
using System.Collections.Generic;
#nullable enable

namespace Geospatial.GDALAssist;
public static class WebMapServices
{
    /// <summary>
    /// Throws unless the extension is exactly ".xml", so ".XML" also throws. If reading or parsing
    /// fails, the URL stays empty and null is returned. When the file has several ServerUrl
    /// elements, the last one wins.
    /// </summary>
    public static Stream? GetServerIcon(string WMSFile)
    {
        string baseServerURL = "";
        if (Path.GetExtension(WMSFile) == ".xml")
        {
            try
            {
                XmlTextReader xr = new XmlTextReader(WMSFile);
                // A null resolver stops the reader from fetching external entities or DTDs.
                xr.XmlResolver = null;
                XmlDocument xd = new XmlDocument();
                xd.Load(xr);
                foreach (XmlNode xn in xd.GetElementsByTagName("ServerUrl"))
                    baseServerURL = (xn.InnerText);
                xr.Close();
            }
            catch { }
        }
        else throw new Exception("Not an XML file.");

        if (baseServerURL == "")
            return null;

        if (baseServerURL.Contains(".com/"))
        {
            string? host = null;
            string[] parts = baseServerURL.Split('.');
            for (int i = 0; i < parts.Length; i++)
            {
                if (parts[i].StartsWith("com", StringComparison.Ordinal))
                {
                    host = parts[i - 1];
                    break;
                }
            }
            if (host == null) return null;
            baseServerURL = baseServerURL.Substring(baseServerURL.IndexOf(host), host.Length + 4);
        }
        else if (baseServerURL.Contains(".net/"))
        {
            string? host = null;
            string[] parts = baseServerURL.Split('.');
            for (int i = 0; i < parts.Length; i++)
            {
                if (parts[i].StartsWith("net", StringComparison.Ordinal))
                {
                    host = parts[i - 1];
                    break;
                }
            }
            if (host == null) return null;
            baseServerURL = baseServerURL.Substring(baseServerURL.IndexOf(host), host.Length + 4);
        }
        else if (baseServerURL.Contains(".org/"))
        {
            string? host = null;
            string[] parts = baseServerURL.Split('.');
            for (int i = 0; i < parts.Length; i++)
            {
                if (parts[i].StartsWith("org", StringComparison.Ordinal))
                {
                    host = parts[i - 1];
                    break;
                }
            }
            if (host == null) return null;
            baseServerURL = baseServerURL.Substring(baseServerURL.IndexOf(host), host.Length + 4);
        }
        else if (baseServerURL.Contains(".gov/"))
        {
            string? host = null;
            string[] parts = baseServerURL.Split('.');
            for (int i = 0; i < parts.Length; i++)
            {
                if (parts[i].StartsWith("gov", StringComparison.Ordinal))
                {
                    host = parts[i - 1];
                    break;
                }
            }
            if (host == null) return null;
            baseServerURL = baseServerURL.Substring(baseServerURL.IndexOf(host), host.Length + 4);
        }
        else return null;

        // Subdomains are dropped: the icon is requested over plain HTTP from the shortened host
        // name, with a 3000 ms timeout.
        string faviconSite = "http://" + baseServerURL + "/favicon.ico";
        System.Net.WebRequest request = System.Net.WebRequest.Create(faviconSite);
        request.Timeout = 3000;
        try
        {
            using (System.Net.WebResponse response = request.GetResponse())
            {
                // An unknown (-1) or zero Content-Length is treated as no icon.
                if (response.ContentLength <= 0)
                    return null;
                else
                {
                    var stream = response.GetResponseStream();
                    // The body is copied into a MemoryStream so it outlives the disposed response;
                    // after CopyTo its position is at the end, so callers rewind it before
                    // reading.
                    MemoryStream ms = new MemoryStream();
                    stream.CopyTo(ms);
                    return ms;
                }
            }
        }
        catch
        {
            // Any request failure, timeouts included, gives null.
            return null;
        }
    }

    /// <summary>
    /// Reads the full native extent as bytes on a grid from ComputeRasterDefinition with argument
    /// 256. Returns true only if the data and every band come back. Non-byte rasters, null results
    /// and any exception give false.
    /// </summary>
    public static bool IsServerActive(string XMLFileName)
    {
        try
        {
            using (var src = new GDALRaster(XMLFileName))
                if (src.GetDataType() == typeof(byte))
                {
                    var def = RasterDefinition.ComputeRasterDefinition(src.GetFullNativeExtents(), 256);
                    var data = src.ReadRaster<byte>(def, null);
                    if (data == null) return false;

                    foreach (var band in data.Bands)
                        if (band == null) return false;
                    return true;
                }
        }
        catch
        {
        }

        return false;
    }

    /// <summary>
    /// Keeps only the XML files in GDALSetup.XMLDirectory that load as XML documents. When a file
    /// fails, it is removed and the index steps back so the next file is not skipped.
    /// </summary>
    public static string[] GetWMSFileList()
    {
        var files = Directory.GetFiles(GDALSetup.XMLDirectory, "*.xml").ToList();
        for (int i = 0; i < files.Count; i++)
            try
            {
                XmlTextReader xr = new XmlTextReader(files[i]);
                xr.XmlResolver = null;
                XmlDocument xd = new XmlDocument();
                xd.Load(xr);
                xr.Close();
            }
            catch
            {
                files.RemoveAt(i);
                i--;
            }

        return files.ToArray();
    }

    /// <summary>
    /// Parses the gdalinfo output for the server URL. A 'Size is' line sets the block size passed
    /// on, which defaults to 512 by 512. SUBDATASET lines are taken in pairs: the NAME line gives
    /// the layer URL, and the following DESC line triggers GenerateXML.
    /// </summary>
    public static void GenerateWMS(string BaseServerURL, bool overwrite = true)
    {
        string terminalOut = "", errOut = "";
        // Double quotes in the URL are percent-encoded, so the whole argument can be wrapped in
        // quotes.
        Executables.GdalInfo("\"WMS:" + BaseServerURL.Replace("\"", "%22") + "\"", out terminalOut, out errOut);

        bool useName = true, skipNextLine = false;
        string name = "";
        string blockX = "512", blockY = "512";

        // Carriage returns are removed so that CRLF output splits cleanly on newline.
        terminalOut = terminalOut.Replace("\r", "");
        string[] lines = terminalOut.Split('\n');
        for (int i = 0; i < lines.Length; i++)
        {
            string sizeFlag = "Size is ";
            if (lines[i].Length > sizeFlag.Length && lines[i].Substring(0, sizeFlag.Length) == sizeFlag)
            {
                // For example, 'Size is 1024, 768' gives blockX '1024' and blockY '768'.
                string[] vals = lines[i].Substring(sizeFlag.Length).Replace(" ", "").Split(',');
                blockX = vals[0];
                blockY = vals[1];
            }

            if (skipNextLine)
                skipNextLine = false;
            else
                try
                {
                    if (!lines[i].Contains("SUBDATASET_")) continue;
                    if (useName)
                        name = lines[i].Substring(lines[i].IndexOf("NAME=WMS:") + 9);
                    if (!useName)
                        GenerateXML(BaseServerURL, lines[i].Substring(lines[i].IndexOf("DESC=") + 5), name, blockX, blockY, overwrite);
                    // Flips after each handled line, so NAME and DESC lines are expected to
                    // alternate.
                    useName = !useName;
                }
                catch
                {
                    // If a NAME line fails, its DESC line is skipped. If a DESC line fails, the
                    // next SUBDATASET line is read as a NAME.
                    if (useName)
                        skipNextLine = true;
                    else
                        useName = true;
                }
        }
    }

    /// <summary>
    /// Writes a GDAL_WMS description for one layer URL. The file name comes from the description,
    /// with spaces and dots turned into underscores and slashes into hyphens.
    /// </summary>
    private static void GenerateXML(string baseServerURL, string description, string layeredURL, string blockX, string blockY, bool overwrite)
    {
        description = description.Replace(' ', '_').Replace('.', '_').Replace('/', '-');
        string xmlFileLocation = GDALSetup.XMLDirectory + "\\" + description;
        int i = 0;
        try
        {
            // With overwrite set, any existing file of that name is deleted first, and deletion
            // errors are ignored.
            if (overwrite)
                File.Delete(xmlFileLocation + ".xml");
        }
        catch { }

        // If the name is still taken, a numeric suffix counting up from 0 is added until the name
        // is free. For example, with Roads.xml and Roads0.xml present, Roads1.xml is used.
        if (File.Exists(xmlFileLocation + ".xml"))
        {
            for (; File.Exists(xmlFileLocation + i.ToString() + ".xml"); i++) ;
            xmlFileLocation += i.ToString();
        }
        xmlFileLocation += ".xml";

        XmlDocument x = new XmlDocument();

        XmlElement gdalWMS = x.CreateElement("GDAL_WMS");

        XmlElement service = x.CreateElement("Service");
        XmlAttribute wms = x.CreateAttribute("Name");
        wms.Value = "WMS";
        service.Attributes.Append(wms);

        XmlElement version = x.CreateElement("Version");
        version.InnerText = GetURLVar(layeredURL, "Version");
        service.AppendChild(version);

        XmlElement serverURL = x.CreateElement("ServerUrl");
        serverURL.InnerText = baseServerURL;
        service.AppendChild(serverURL);

        var projInfo = "";
        // WMS 1.3.0 names the reference system parameter CRS, while other versions use SRS; its
        // value also fills the Projection element.
        if (version.InnerText == "1.3.0")
        {
            XmlElement crsQuery = x.CreateElement("CRS");
            crsQuery.InnerText = GetURLVar(layeredURL, "CRS");
            service.AppendChild(crsQuery);
            projInfo = crsQuery.InnerText;
        }
        else
        {
            XmlElement srsQuery = x.CreateElement("SRS");
            srsQuery.InnerText = GetURLVar(layeredURL, "SRS");
            service.AppendChild(srsQuery);
            projInfo = srsQuery.InnerText;
        }

        XmlElement imageFormat = x.CreateElement("ImageFormat");
        // The requested image format is always PNG.
        imageFormat.InnerText = "image/png";
        service.AppendChild(imageFormat);

        XmlElement layerQuery = x.CreateElement("Layers");
        layerQuery.InnerText = GetURLVar(layeredURL, "layers");
        service.AppendChild(layerQuery);

        gdalWMS.AppendChild(service);

        XmlElement imgQuery = x.CreateElement("DataWindow");

        XmlElement upperLeftX = x.CreateElement("UpperLeftX");
        XmlElement upperLeftY = x.CreateElement("UpperLeftY");
        XmlElement lowerRightX = x.CreateElement("LowerRightX");
        XmlElement lowerRightY = x.CreateElement("LowerRightY");

        // BBOX is read as minX,minY,maxX,maxY, and any other part count throws. For example,
        // '-180,-90,180,90' gives UpperLeft (-180, 90) and LowerRight (180, -90).
        string[] boundingBox = GetURLVar(layeredURL, "bbox").Split(',');
        if (boundingBox.Length != 4) throw new Exception("BBOX incorrect.");
        upperLeftX.InnerText = boundingBox[0];
        upperLeftY.InnerText = boundingBox[3];
        lowerRightX.InnerText = boundingBox[2];
        lowerRightY.InnerText = boundingBox[1];

        imgQuery.AppendChild(upperLeftX);
        imgQuery.AppendChild(upperLeftY);
        imgQuery.AppendChild(lowerRightX);
        imgQuery.AppendChild(lowerRightY);

        XmlElement sizeX = x.CreateElement("SizeX");
        XmlElement sizeY = x.CreateElement("SizeY");

        string terminalOut = "", errOut = "";
        // A second gdalinfo run on the layer URL supplies the raster size, taken from its first
        // 'Size is' line.
        Executables.GdalInfo("\"WMS:" + layeredURL.Replace("\"", "%22") + "\"", out terminalOut, out errOut);
        terminalOut = terminalOut.Replace("\r", "");
        string[] lines = terminalOut.Split('\n');
        foreach (string line in lines)
        {
            string sizeFlag = "Size is ";
            if (line.Length > sizeFlag.Length && line.Substring(0, sizeFlag.Length) == sizeFlag)
            {
                string[] vals = line.Substring(sizeFlag.Length).Replace(" ", "").Split(',');
                sizeX.InnerText = vals[0];
                sizeY.InnerText = vals[1];
                break;
            }
        }

        imgQuery.AppendChild(sizeX);
        imgQuery.AppendChild(sizeY);

        gdalWMS.AppendChild(imgQuery);

        XmlElement overviewCount = x.CreateElement("OverviewCount");
        //Compute overview count from the gdalinfo results.
        foreach (var line in lines)
        {
            // The first line containing 'Overviews: ' sets the count to the number of 'x'
            // separators in it, so 'Overviews: 512x256, 256x128' gives 2. Without such a line, the
            // element stays empty.
            var overviewFlag = "Overviews: ";
            if (line.Contains(overviewFlag))
            {
                var overviewSizes = line.Split('x');
                if (overviewSizes.Length == 0)
                    break;

                overviewCount.InnerText = (overviewSizes.Length - 1).ToString();
                break;
            }
        }
        gdalWMS.AppendChild(overviewCount);

        XmlElement blockXQuery = x.CreateElement("BlockSizeX");
        XmlElement blockYQuery = x.CreateElement("BlockSizeY");
        // These are the values GenerateWMS found in the server-level gdalinfo output.
        blockXQuery.InnerText = blockX;
        blockYQuery.InnerText = blockY;

        gdalWMS.AppendChild(blockXQuery);
        gdalWMS.AppendChild(blockYQuery);

        XmlElement projectionQuery = x.CreateElement("Projection");
        projectionQuery.InnerText = projInfo;
        gdalWMS.AppendChild(projectionQuery);

        XmlElement cacheQuery = x.CreateElement("Cache");
        XmlElement pathQuery = x.CreateElement("Path");
        // The tile cache is placed in GDALSetup.MappingDirectory.
        pathQuery.InnerText = GDALSetup.MappingDirectory;
        cacheQuery.AppendChild(pathQuery);
        gdalWMS.AppendChild(cacheQuery);

        x.AppendChild(gdalWMS);

        x.Save(xmlFileLocation);
    }

    /// <summary>
    /// Splits the URL on '&amp;' and returns the text after the first segment's upper-cased 'NAME='
    /// prefix, or null if no segment matches. Because only the name is upper-cased, lower-case keys
    /// in the URL do not match. For example, 'layers' in 'SERVICE=WMS&amp;LAYERS=roads' gives
    /// 'roads'.
    /// </summary>
    private static string? GetURLVar(string URL, string param)
    {
        param = param.ToUpper();
        string[] commands = URL.Split('&');
        foreach (string command in commands)
        {
            if (command.Substring(0, param.Length + 1) == (param + "="))
                return command.Substring(param.Length + 1);
        }
        return null;
    }
}
