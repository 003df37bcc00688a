/*
 * Converts GML vector files to KML with ogr2ogr, reprojecting to EPSG:4326, then reloads the KML
 * with XmlDocument to attach styles. It can also merge several KML files into one. A conversion
 * styles the result only if ogr2ogr wrote the output file. Polygons get one shared line-and-fill
 * style; other geometries get a normal/highlight style map that every Placemark points to. Colours
 * are KML's hex strings in alpha, blue, green, red order, which the GetColorABGR helpers build
 * from channel values. Each styling pass reads and rewrites the file on disk.
 */
using System;
using System.Linq;
using System.IO;
using System.Xml;

namespace Geospatial.GDALAssist
{
    public static class KML
    {
        /// <summary>
        /// GetAltitudeModeStr maps each member to the string passed to the KML driver.
        /// </summary>
        public enum AltitudeMode
        {
            Absolute = 0, // Altitude is relative to the zero plane being 0m where the 0m height of the model
            Relative = 1 // Altitude is relative to the ground as per the DEM
        }

        /// <summary>
        /// Writes each channel as two upper-case hex digits in alpha, blue, green, red order. For
        /// example, R=255, G=128, B=0, A=255 gives "FF0080FF".
        /// </summary>
        public static string GetColorABGR(int R, int G, int B, int A)
        {
            return A.ToString("X").PadLeft(2, '0') + B.ToString("X").PadLeft(2, '0') + G.ToString("X").PadLeft(2, '0') + R.ToString("X").PadLeft(2, '0');
        }

        /// <summary>
        /// Scales channels in the range 0 to 1 by 255 and truncates. For example, 0.5 becomes
        /// (int)127.5 = 127, hex "7F", and 1.0 becomes "FF".
        /// </summary>
        public static string GetColorABGR(float R, float G, float B, float A)
        {
            return ((int)(A * 255)).ToString("X").PadLeft(2, '0') + ((int)(B * 255)).ToString("X").PadLeft(2, '0') + ((int)(G * 255)).ToString("X").PadLeft(2, '0') + ((int)(R * 255)).ToString("X").PadLeft(2, '0');
        }

        /// <summary>
        /// Same layout as the int overload; a byte always fits in two hex digits.
        /// </summary>
        public static string GetColorABGR(byte R, byte G, byte B, byte A)
        {
            return A.ToString("X").PadLeft(2, '0') + B.ToString("X").PadLeft(2, '0') + G.ToString("X").PadLeft(2, '0') + R.ToString("X").PadLeft(2, '0');
        }

        /// <summary>
        /// A value outside the two members returns an empty string, which then goes into the
        /// AltitudeMode option as is.
        /// </summary>
        public static string GetAltitudeModeStr(AltitudeMode mode)
        {
            string altMode = "";

            switch (mode)
            {
                case AltitudeMode.Absolute:
                    altMode = "absolute";
                    break;
                case AltitudeMode.Relative:
                    altMode = "relativeToGround";
                    break;
            }

            return altMode;
        }

        /// <summary>
        /// The source SRS is an EPSG code, so 26915 becomes "EPSG:26915". This overload always
        /// converts in 2-D, and the error text ogr2ogr returns is not passed back.
        /// </summary>
        public static void GMLToKML(string GMLInputFile, 
            int EPSGSourceCode, 
            bool IsPolygon,  
            string ABGRLine="ffff0000", 
            int WidthLine = 2, 
            string ABGRHighlight="ff0000ff", 
            int WidthHighlight=4, 
            string KMLOutputFile=null)
        {
            string std_err = "";
            GMLToKMLInternal(GMLInputFile, "EPSG:" + EPSGSourceCode.ToString(), IsPolygon, ABGRLine, WidthLine, ABGRHighlight, WidthHighlight, KMLOutputFile, ref std_err);
        }

        /// <summary>
        /// The source SRS comes from an ESRI projection file, passed with the ESRI:: prefix and
        /// quoted so that paths with spaces stay one argument. ogr2ogr's error output is returned
        /// through stdErr.
        /// </summary>
        public static void GMLToKML(string GMLInputFile, 
            string ESRISourceFile, 
            bool IsPolygon, 
            ref string stdErr, 
            string ABGRLine="ffff0000", 
            int WidthLine = 2, 
            string ABGRHighlight="ff0000ff", 
            int WidthHighlight=4,
            string KMLOutputFile = null,
            bool hasZ = false,
            AltitudeMode mode = AltitudeMode.Absolute)
        {
            GMLToKMLInternal(GMLInputFile, "ESRI::\"" + ESRISourceFile + "\"", IsPolygon, ABGRLine, WidthLine, ABGRHighlight, WidthHighlight, KMLOutputFile, ref stdErr, hasZ, mode);
        }

        /// <summary>
        /// A null output path becomes the input path with a kml extension, so roads.gml gives
        /// roads.kml.
        /// </summary>
        private static void GMLToKMLInternal(string GMLInputFile, string SourceString, bool IsPolygon, string ABGRLine, int WidthLine, string ABGRSecondary, int WidthSecondary, string KMLOutputFile, ref string stdErr, bool hasZ = false, AltitudeMode mode = AltitudeMode.Absolute)
        {
            if (KMLOutputFile == null)
            {
                KMLOutputFile = Path.ChangeExtension(GMLInputFile, "kml");
            }

            // The old output is deleted first so that the File.Exists check below only finds a
            // file this ogr2ogr run wrote.
            File.Delete(KMLOutputFile);

            string altMode = GetAltitudeModeStr(mode);
            string output = "";
            // With hasZ, -dim 3 keeps Z values and the AltitudeMode creation option sets how they
            // are read. Without it the 2-D command runs and mode has no effect.
            if (hasZ)
            {
                Executables.Ogr2ogr(" -f \"KML\" \"" + KMLOutputFile + "\" -s_srs " + SourceString + " -t_srs EPSG:4326 -dim 3 -dsco AltitudeMode=" + altMode + " \"" + GMLInputFile + "\"", out output, out stdErr);
            }
            else
            {
                Executables.Ogr2ogr(" -f \"KML\" \"" + KMLOutputFile + "\" -s_srs " + SourceString + " -t_srs EPSG:4326 \"" + GMLInputFile + "\"", out output, out stdErr);
            }
            // If ogr2ogr wrote nothing, styling is skipped without an exception; the caller sees
            // the failure only through stdErr.
            if (File.Exists(KMLOutputFile))
            {
                if(IsPolygon)
                {
                    KMLAddColor(ABGRLine, WidthLine, ABGRSecondary, WidthSecondary, KMLOutputFile);
                }
                else
                {
                    KMLAddStyle(ABGRLine, WidthLine, ABGRSecondary, WidthSecondary, KMLOutputFile);
                }
            }
        }

        /// <summary>
        /// Writes an empty kml root to disk and reloads it, so new elements can take that root's
        /// namespace. It then copies each input file's first Document into one Folder; input files
        /// that do not exist are skipped. Any failure is rethrown as an Exception naming only the
        /// output file, without the original as inner exception.
        /// </summary>
        public static void CombineKML(string[] KMLInputFiles, string KMLOutputFile, string GoogleEarthFolderName = "GARNEMEX RAS Places")
        {
            try
            {
                if (File.Exists(KMLOutputFile))
                {
                    File.Delete(KMLOutputFile);
                }

                File.WriteAllLines(KMLOutputFile, new string[] {
                    "<?xml version=\"1.0\" encoding=\"utf-8\"?>",
                    "<kml xmlns=\"http://www.opengis.net/kml/2.2\" xmlns:gx=\"http://www.google.com/kml/ext/2.2\" xmlns:kml=\"http://www.opengis.net/kml/2.2\" xmlns:atom=\"http://www.w3.org/2005/Atom\">",
                    "</kml>"});

                XmlDocument mdd = new XmlDocument();
                mdd.Load(KMLOutputFile);

                // The elements are created in the root's namespace. Without it they would be
                // written with an empty xmlns and fall outside the KML namespace.
                XmlNode folderNode = mdd.CreateElement("Folder", mdd.DocumentElement.NamespaceURI);
                XmlNode favNameNode = mdd.CreateElement("name", mdd.DocumentElement.NamespaceURI);
                favNameNode.InnerText = GoogleEarthFolderName;
                XmlNode favVisibleNode = mdd.CreateElement("open", mdd.DocumentElement.NamespaceURI);
                favVisibleNode.InnerText = "1";
                folderNode.AppendChild(favNameNode);
                folderNode.AppendChild(favVisibleNode);

                foreach(var iFile in KMLInputFiles)
                {
                    if (System.IO.File.Exists(iFile))
                    {
                        XmlDocument tempmdt = new XmlDocument();
                        tempmdt.Load(iFile);

                        // Only the first Document of each input is taken; a file without one adds
                        // nothing.
                        XmlNodeList environmentPropertyList = tempmdt.GetElementsByTagName("Document");
                        if (environmentPropertyList.Count > 0)
                        {
                            // ImportNode with deep=true copies the whole subtree into this
                            // document, because a node from another XmlDocument cannot be appended
                            // directly.
                            System.Xml.XmlNode tempNode = mdd.ImportNode(environmentPropertyList[0], true);
                            bool hasName = false;
                            // Each direct name child is overwritten with the input's file name, so
                            // a path ending in roads.kml gives "roads.kml". This tells the folder
                            // entries apart by source file.
                            foreach (System.Xml.XmlNode childnode in tempNode.ChildNodes)
                            {
                                if (childnode.LocalName == "name")
                                {
                                    childnode.InnerText = System.IO.Path.GetFileName(iFile);
                                    hasName = true;
                                }
                            }
                            if(!hasName)
                            {
                                var nameNode = mdd.CreateElement("name", mdd.DocumentElement.NamespaceURI);
                                nameNode.InnerText = System.IO.Path.GetFileName(iFile);
                                tempNode.AppendChild(nameNode);
                            }
                            folderNode.AppendChild(tempNode);
                        }
                    }
                }

                // The root written above is named kml, so this list has an entry and the folder
                // goes directly under it.
                XmlNodeList propertyList = mdd.GetElementsByTagName("kml");
                if (propertyList.Count > 0)
                {
                    propertyList[0].AppendChild(folderNode);
                }
                
                mdd.Save(KMLOutputFile);
            }
            catch
            {
                throw new Exception("Unable to create KML Output file: " + KMLOutputFile);
            }
        }

        /// <summary>
        /// Replaces each Placemark's inline Style with a styleUrl to one shared MapStyle, then
        /// appends that style to the first Document. The line colour and width go into LineStyle,
        /// and the secondary colour becomes the PolyStyle fill colour.
        /// </summary>
        private static void KMLAddColor(string ABGRLine,  int WidthNormal, string ABGRSecondary, int WidthHighlight, string KMLOutputFile)
        {
            XmlDocument doc = new XmlDocument();    
            doc.Load(KMLOutputFile);
            string kmlNs = doc.DocumentElement.NamespaceURI;

            XmlNodeList elemList = doc.GetElementsByTagName("Placemark");
            foreach (XmlNode elem in elemList)
            {
                foreach (XmlNode n in elem.ChildNodes)
                {
                    if (n.LocalName == "Style")
                    {
                        // The styleUrl takes the old Style's place in the Placemark and refers to
                        // the MapStyle element added below.
                        XmlNode newChild = doc.CreateNode("element", "styleUrl", kmlNs);
                        newChild.InnerText = "#MapStyle";
                        elem.ReplaceChild(newChild, n);
                    }
                }
            }

            XmlElement styleNode = doc.CreateElement("Style", kmlNs);
            styleNode.SetAttribute("id", "MapStyle");
            XmlElement lineStyleNode = doc.CreateElement("LineStyle", kmlNs);
            XmlElement lineColor = doc.CreateElement("color", kmlNs);
            lineColor.InnerText = ABGRLine;
            XmlElement lineWidth = doc.CreateElement("width", kmlNs);
            // The document's xmlns is set on width and color elements.
            lineWidth.SetAttribute("xmlns", kmlNs);
            lineWidth.InnerText = WidthNormal.ToString();
            lineStyleNode.AppendChild(lineColor);
            lineStyleNode.AppendChild(lineWidth);

            XmlElement polyStyleNode = doc.CreateElement("PolyStyle", kmlNs);
            XmlElement polyFill = doc.CreateElement("fill", kmlNs);
            polyFill.InnerText = "1";
            XmlElement polyColor = doc.CreateElement("color", kmlNs);
            polyColor.SetAttribute("xmlns", kmlNs);
            polyColor.InnerText = ABGRSecondary;
            polyStyleNode.AppendChild(polyFill);
            polyStyleNode.AppendChild(polyColor);

            styleNode.AppendChild(lineStyleNode);
            styleNode.AppendChild(polyStyleNode);
            // Requires a Document element; with none, this line throws.
            doc.GetElementsByTagName("Document")[0].AppendChild(styleNode);

            doc.Save(KMLOutputFile);
        }

        /// <summary>
        /// Builds a normal style with icon scale 1.1 and the normal line colour and width, and a
        /// highlight style with scale 1.3 and the highlight values. A StyleMap ties the two
        /// together. Every Placemark's own Style and styleUrl are then removed, and each Placemark
        /// is pointed at the map. The ids carry new GUIDs, so they differ on every run, and two
        /// styled files combined into one do not share ids.
        /// </summary>
        private static void KMLAddStyle(string ABGRNormal, int WidthNormal, string ABGRHighlight, int WidthHighlight, string KMLOutputFile)
        {
            string _NORMAL_STYLE_ = "RegularStyle" + System.Guid.NewGuid().ToString();
            string _HIGHLIGHT_STYLE_ = "HighlightStyle" + System.Guid.NewGuid().ToString();
            string _STYLEMAP_ = "StyleMap" + System.Guid.NewGuid().ToString();

            XmlDocument mdd = new XmlDocument();
            mdd.Load(KMLOutputFile);

            XmlNode root = mdd.DocumentElement;

            #region  name
            XmlNode name = mdd.CreateNode(XmlNodeType.Element, "name", root.NamespaceURI);
            name.InnerText = KMLOutputFile;
            // root.FirstChild is taken as the Document that ogr2ogr wrote. The name, both styles
            // and the map are all appended there, and the name is the output path exactly as
            // given.
            root.FirstChild.AppendChild(name);
            #endregion
            #region 样式
            //样式
            XmlNode stylenode = mdd.CreateNode(XmlNodeType.Element, "Style", root.NamespaceURI);
            XmlAttribute idattribute = mdd.CreateAttribute("id");
            idattribute.Value = _NORMAL_STYLE_;
            stylenode.Attributes.Append(idattribute);

            XmlNode iconstylenode = mdd.CreateNode(XmlNodeType.Element, "IconStyle", root.NamespaceURI);
            XmlNode scale = mdd.CreateNode(XmlNodeType.Element, "scale", root.NamespaceURI);
            scale.InnerText = "1.1";
            XmlNode icon = mdd.CreateNode(XmlNodeType.Element, "Icon", root.NamespaceURI);
            XmlNode href = mdd.CreateNode(XmlNodeType.Element, "href", root.NamespaceURI);
            href.InnerText = "http://maps.google.com/mapfiles/kml/pushpin/ylw-pushpin.png";

            XmlNode hotspotnode = mdd.CreateNode(XmlNodeType.Element, "hotSpot", root.NamespaceURI);
            XmlAttribute hotx = mdd.CreateAttribute("x");
            hotx.Value = "20";
            hotspotnode.Attributes.Append(hotx);
            XmlAttribute hoty = mdd.CreateAttribute("y");
            hoty.Value = "2";
            hotspotnode.Attributes.Append(hoty);
            XmlAttribute hotxunits = mdd.CreateAttribute("xunits");
            hotxunits.Value = "pixels";
            hotspotnode.Attributes.Append(hotxunits);
            XmlAttribute hotyunits = mdd.CreateAttribute("yunits");
            hotyunits.Value = "pixels";
            hotspotnode.Attributes.Append(hotyunits);

            XmlNode linestylenode = mdd.CreateNode(XmlNodeType.Element, "LineStyle", root.NamespaceURI);
            XmlNode colornode = mdd.CreateNode(XmlNodeType.Element, "color", root.NamespaceURI);
            colornode.InnerText = ABGRNormal;
            linestylenode.AppendChild(colornode);
            XmlNode widthnode = mdd.CreateNode(XmlNodeType.Element, "width", root.NamespaceURI);
            widthnode.InnerText = WidthNormal.ToString();
            linestylenode.AppendChild(widthnode);

            icon.AppendChild(href);
            iconstylenode.AppendChild(scale);
            iconstylenode.AppendChild(icon);
            iconstylenode.AppendChild(hotspotnode);
            // AppendChild moves a node that already has a parent. After the next line the
            // LineStyle sits directly under Style, not under IconStyle.
            iconstylenode.AppendChild(linestylenode);
            stylenode.AppendChild(iconstylenode);
            stylenode.AppendChild(linestylenode);

            root.FirstChild.AppendChild(stylenode);
            //添加第二个样式
            XmlNode stylenode2 = mdd.CreateNode(XmlNodeType.Element, "Style", root.NamespaceURI);
            XmlAttribute idattribute2 = mdd.CreateAttribute("id");
            idattribute2.Value = _HIGHLIGHT_STYLE_;
            stylenode2.Attributes.Append(idattribute2);

            XmlNode iconstylenode2 = mdd.CreateNode(XmlNodeType.Element, "IconStyle", root.NamespaceURI);
            XmlNode scale2 = mdd.CreateNode(XmlNodeType.Element, "scale", root.NamespaceURI);
            scale2.InnerText = "1.3";
            XmlNode icon2 = mdd.CreateNode(XmlNodeType.Element, "Icon", root.NamespaceURI);
            XmlNode href2 = mdd.CreateNode(XmlNodeType.Element, "href", root.NamespaceURI);
            href2.InnerText = "http://maps.google.com/mapfiles/kml/pushpin/ylw-pushpin.png";

            XmlNode hotspotnode2 = mdd.CreateNode(XmlNodeType.Element, "hotSpot", root.NamespaceURI);
            XmlAttribute hotx2 = mdd.CreateAttribute("x");
            hotx2.Value = "20";
            hotspotnode2.Attributes.Append(hotx2);
            XmlAttribute hoty2 = mdd.CreateAttribute("y");
            hoty2.Value = "2";
            hotspotnode2.Attributes.Append(hoty2);
            XmlAttribute hotxunits2 = mdd.CreateAttribute("xunits");
            hotxunits2.Value = "pixels";
            hotspotnode2.Attributes.Append(hotxunits2);
            XmlAttribute hotyunits2 = mdd.CreateAttribute("yunits");
            hotyunits2.Value = "pixels";
            hotspotnode2.Attributes.Append(hotyunits2);

            XmlNode linestylenode2 = mdd.CreateNode(XmlNodeType.Element, "LineStyle", root.NamespaceURI);
            XmlNode colornode2 = mdd.CreateNode(XmlNodeType.Element, "color", root.NamespaceURI);
            colornode2.InnerText = ABGRHighlight;
            linestylenode2.AppendChild(colornode2);
            XmlNode widthnode2 = mdd.CreateNode(XmlNodeType.Element, "width", root.NamespaceURI);
            widthnode2.InnerText = WidthHighlight.ToString();
            linestylenode2.AppendChild(widthnode2);

            icon2.AppendChild(href2);
            iconstylenode2.AppendChild(scale2);
            iconstylenode2.AppendChild(icon2);
            iconstylenode2.AppendChild(hotspotnode2);
            iconstylenode2.AppendChild(linestylenode2);
            stylenode2.AppendChild(iconstylenode2);
            // The same move applies here, so the highlight LineStyle ends up under its Style.
            stylenode2.AppendChild(linestylenode2);

            root.FirstChild.AppendChild(stylenode2);
            // The normal and highlight keys select which of the two styles a viewer shows for each
            // state.
            XmlNode stylemapnode = mdd.CreateNode(XmlNodeType.Element, "StyleMap", root.NamespaceURI);
            XmlNode pair = mdd.CreateNode(XmlNodeType.Element, "Pair", root.NamespaceURI);
            XmlNode key = mdd.CreateNode(XmlNodeType.Element, "key", root.NamespaceURI);
            key.InnerText = "normal";
            pair.AppendChild(key);
            XmlNode styleUrl = mdd.CreateNode(XmlNodeType.Element, "styleUrl", root.NamespaceURI);
            styleUrl.InnerText = "#" + _NORMAL_STYLE_;
            pair.AppendChild(styleUrl);

            XmlNode pair2 = mdd.CreateNode(XmlNodeType.Element, "Pair", root.NamespaceURI);
            XmlNode key2 = mdd.CreateNode(XmlNodeType.Element, "key", root.NamespaceURI);
            key2.InnerText = "highlight";
            pair2.AppendChild(key2);
            XmlNode styleUrl2 = mdd.CreateNode(XmlNodeType.Element, "styleUrl", root.NamespaceURI);
            styleUrl2.InnerText = "#" + _HIGHLIGHT_STYLE_;
            pair2.AppendChild(styleUrl2);

            stylemapnode.AppendChild(pair);
            stylemapnode.AppendChild(pair2);
            XmlAttribute stylemapid = mdd.CreateAttribute("id");
            stylemapid.Value = _STYLEMAP_;
            stylemapnode.Attributes.Append(stylemapid);

            root.FirstChild.AppendChild(stylemapnode);
            #endregion
            #region 添加自定义图标样式
            // GetElementsByTagName returns a live list, so removing a node shifts the nodes after
            // it. Setting i to -1 makes the loop's i++ restart the scan at 0 after each removal.
            // The scan ends only when no Style with a Placemark parent is left. The styles just
            // added sit under the Document, so they are kept.
            XmlNodeList stylenodes = mdd.GetElementsByTagName("Style");//会获取所有子元素
            for (int i = 0; i < stylenodes.Count; i++)
            {
                XmlNode xx = stylenodes[i] as XmlNode;
                if (xx.ParentNode.Name == "Placemark")
                {
                    i = -1;
                    xx.ParentNode.RemoveChild(xx);
                }
            }
            // The same restart loop removes every styleUrl directly under a Placemark before the
            // new ones are added.
            XmlNodeList styleUrlnodes = mdd.GetElementsByTagName("styleUrl");//会获取所有子元素
            for (int i = 0; i < styleUrlnodes.Count; i++)
            {
                XmlNode xx = styleUrlnodes[i] as XmlNode;
                if (xx.ParentNode.Name == "Placemark")
                {
                    i = -1;
                    xx.ParentNode.RemoveChild(xx);
                }
            }
            // Each Placemark gets a styleUrl to the StyleMap id, which chooses between the normal
            // and highlight styles.
            XmlNodeList placenodes = mdd.GetElementsByTagName("Placemark");
            foreach (XmlNode n in placenodes)
            {
                XmlNode styleUrlnode = mdd.CreateElement("styleUrl", root.NamespaceURI);
                styleUrlnode.InnerText = "#" + _STYLEMAP_;
                n.AppendChild(styleUrlnode);
            }
            #endregion
            mdd.Save(KMLOutputFile);
        }
    }
}
