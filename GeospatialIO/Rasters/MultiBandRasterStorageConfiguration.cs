/*
 * Names the two storage layouts for multi-band rasters. Because the values 0 and 1 are explicit,
 * each member keeps its number even if the members are reordered.
 */
using System.Collections.Concurrent;
using System.IO.Compression;
using System.Reflection.Metadata;
using System.Security.AccessControl;
using System.Text.Json;
using H5Assist;
using Geospatial;
using Geospatial.Rasters;
using GeoTiffReading;
using GeoTiffWriting;
using Utility.Logging;
using static H5Assist.H5WriteRequests;
using XmlReader = System.Xml.XmlReader;

namespace Geospatial.IO.Rasters
{
	public enum MultiBandRasterStorageConfiguration
	{
		Tiled = 0,
		Contiguous = 1
	}
}
