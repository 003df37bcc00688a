namespace Geospatial.IO.TileMapService;

using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using GDALAssist;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Microsoft.Extensions.Logging;
using Utility.Extensions;
using Utility.Memory;
using Utility.Web;

/// <summary>
/// A tile provider that acts as a service for receiving tiles from the web.
/// </summary>
public class NetworkTileProvider : IMultiBandPyramidTileProvider<byte>
{
    /// <summary>
    /// A static logger for the class
    /// </summary>
    private static readonly ILogger _logger = Utility.Logging.LogHelper.GetLogger("NetworkTileProvider");

    /// <summary>
    /// https://wiki.openstreetmap.org/wiki/Tile_servers
    /// 
    /// The name of the Google service to display on the map
    /// </summary>
    public static string GoogleName = "Google Hybrid";

    /// <summary>
    /// The GoogleBaseAddress of the service endpoint
    /// </summary>
    public static string GoogleBaseAddress = "http://mt.google.com/";

    /// <summary>
    /// The maximum pyramid level for the Google service
    /// </summary>
    public static int GoogleMaxPyramidLevel = 22;

    /// <summary>
    /// The name of the USGS Shaded Relief service to display on the map
    /// </summary>
    public static string USGSShadedReliefName = "USGS Shaded Relief";

    /// <summary>
    /// The USGSShadedReliefAddress of the USGS Shaded Relief service endpoint
    /// </summary>
    public static string USGSShadedReliefAddress = "https://basemap.nationalmap.gov/arcgis/rest/services/USGSShadedReliefOnly/MapServer/WMTS/tile/1.0.0/USGSShadedReliefOnly/default/GoogleMapsCompatible/";

    /// <summary>
    /// The maximum pyramid level for the USGS Shaded Relief service
    /// </summary>
    public static int USGSShadedReliefMaxPyramidLevel = 23;

    /// <summary>
    /// Template for getting the request at the end of the URL for a specific tile.
    /// </summary>
    /// <param name="x"></param>
    /// <param name="y"></param>
    /// <param name="z"></param>
    /// <returns></returns>
    public delegate string FormatXYZForRequestURL(int x, int y, int z);

    /// <summary>
    /// The URL request template for the Google service.
    /// </summary>
    public static FormatXYZForRequestURL GoogleGetTile
    {
        get
        {
            return (int x, int y, int z) => $"vt/lyrs=s&x={x}&y={y}&z={z}";
        }
    }
    /// <summary>
    /// The URL request template for the USGS Shaded Relief service.  This might have been helpful: 
    /// https://stackoverflow.com/questions/5039655/openstreetmap-tile-url-format
    /// </summary>
    public static FormatXYZForRequestURL USGSShadedReliefGetTile
    {
        get
        {
            // This service takes the path order zoom, row, column.
            return (int x, int y, int z) => $"{z}/{y}/{x}";
        }
    }

    /// <summary>
    /// The width of the resulting image request.  Google appears to use 256 only.
    /// </summary>
    public const int TileWidth = 256;

    /// <summary>
    /// Backing field for singleton instance of ShadedReliefInstance
    /// </summary>
    private static NetworkTileProvider? _shadedReliefInstance;

    /// <summary>
    /// Backing field for singleton instance of SatelliteInstance
    /// </summary>
    private static NetworkTileProvider? _satelliteInstance;

    /// <summary>
    /// A network tile provider for rendering a Shaded Relief capability to the user
    /// interface.
    /// </summary>
    public static NetworkTileProvider ShadedReliefInstance
    {
        // The lock ensures concurrent first callers share one instance and so one cache and one
        // failure set.
        get
        {
            lock (_shadedReliefInstanceLock)
            {
                // Shaded relief is served with a single band, so it exposes one profile.
                _shadedReliefInstance ??= new(USGSShadedReliefName, USGSShadedReliefAddress, USGSShadedReliefGetTile, USGSShadedReliefMaxPyramidLevel, 1);
                return _shadedReliefInstance;
            }
        }
    }

    /// <summary>
    /// A network tile provider for rendering a Satellite capability to the user
    /// interface.
    /// </summary>
    public static NetworkTileProvider SatelliteInstance
    {
        get
        {
            lock (_satelliteInstanceLock)
            {
                _satelliteInstance ??= new(GoogleName, GoogleBaseAddress, GoogleGetTile, GoogleMaxPyramidLevel, 3);
                return _satelliteInstance;
            }
        }
    }

    /// <summary>
    /// A cache that stores numerous tiles.  The cache manager will remove items from the cache
    /// if the maximum cache size is exceeded.
    /// </summary>
    private readonly CacheManager<Rendering.TiledRenderingSystem.TileKey, NetworkTileData> _cache;

    /// <summary>
    /// The name of the service
    /// </summary>
    private string _name;

    /// <summary>
    /// The base url to send requests
    /// </summary>
    private string _baseUrl;

    /// <summary>
    /// Maximum number of zoom levels
    /// </summary>
    private int _maxPyramidLevel;
    /// <summary>
    /// The function that will provide the url ending based on the tile requested by the user.
    /// </summary>
    private FormatXYZForRequestURL _getUrlEndingForTile;

    public IMultiBandTileProvider<byte>[] PyramidLevel { get; }

    ConcurrentDictionary<int, IPyramidTileProvider<byte>> IMultiBandPyramidTileProvider<byte>.CachedBands => _cachedBands;

    private ConcurrentDictionary<int, IPyramidTileProvider<byte>> _cachedBands = new();

    /// <summary>
    /// Represents the number of bands to fetch from the network service.
    /// </summary>
    public int ProfileCount { get; init; }

    /// <summary>
    /// Gets the valid extent
    /// </summary>
    public Extent ValidExtent { get { return MercatorTiledRegion.FullExtent(); } }

    public byte? NoDataValue { get { return (byte?)null; } }

    /// <summary>
    /// Bad Responses are cached so they aren't sent twice.
    /// </summary>
    private readonly HashSet<Rendering.TiledRenderingSystem.TileKey> _badResponse = new(new Rendering.TiledRenderingSystem.TileKey.Comparer());

    /// <summary>
    /// The constructor for the tile provider.
    /// </summary>
    /// <param name="name">The name of the service provider</param>
    /// <param name="baseUrl">The baseurl for the request.  This should not include any dynamic request content.  Any dynamic part of the request should go through the getUrlEndingForTile</param>
    /// <param name="getUrlEndingForTile">A function that produces the before described dynamic content.</param>
    /// <param name="maxPyramidLevel">The maximum zoom level to request from the backend service.</param>
    /// <param name="profileCount">The number of 8 bit bands this provider exposes.</param>
    private NetworkTileProvider(string name, string baseUrl, FormatXYZForRequestURL getUrlEndingForTile, int maxPyramidLevel, int profileCount = 3)
    {
        ProfileCount = profileCount;
        _name = name;
        _maxPyramidLevel = maxPyramidLevel;
        _baseUrl = baseUrl;
        _getUrlEndingForTile = getUrlEndingForTile;
        // Each entry is costed at BandCount × 256 × 256 bytes, one byte per pixel per band, so a
        // four-band tile counts as 262144 bytes.
        _cache = new((data) => (data.BandCount * TileWidth * TileWidth), new Rendering.TiledRenderingSystem.TileKey.Comparer(), true);
        _cache.OnItemEvicted += _cache_OnItemEvicted;

        // 256 MiB, about 1024 four-band tiles.
        _cache.MaxCacheSizeBytes = 268435456;

        _cache.LogIdentifier = name;

        // Holds one entry per level from 0 to _maxPyramidLevel inclusive.
        PyramidLevel = new IMultiBandTileProvider<byte>[_maxPyramidLevel + 1];
        for (int pLevel = 0; pLevel <= _maxPyramidLevel; pLevel++)
        {
            // Pyramid index counts the other way from map zoom: pyramid level 0 is the most
            // detailed. With a maximum of 22, pyramid level 0 maps to zoom 21 and pyramid level 22
            // to -1.
            int mercatorPyramidLevel = _maxPyramidLevel - pLevel - 1;
            // All levels share one cache and one failure set, so a failed tile key is skipped at
            // every level that builds the same key.
            PyramidLevel[pLevel] = new WebMercPyramidLevel(mercatorPyramidLevel, _baseUrl, getUrlEndingForTile, _cache, _badResponse);
        }
    }

    private void _cache_OnItemEvicted(Rendering.TiledRenderingSystem.TileKey key, NetworkTileData value)
    {
    }

    /// <summary>
    /// Locks required for accessing singleton instance rasters.
    /// </summary>
    private static Object _shadedReliefInstanceLock = new();

    /// <summary>
    /// Locks required for accessing singleton instance rasters.
    /// </summary>
    private static Object _satelliteInstanceLock = new();

    /// <summary>
    /// A class to represent the data in an image that was parsed from a network response.
    /// </summary>
    private class NetworkTileData
    {
        public bool Success;
        public Geospatial.Rendering.TiledRenderingSystem.TileKey TileKey;
        public Memory<byte> TileData;
        public int BandCount;
    }

    /// <summary>
    /// Serves one zoom level; a block index picks a tile, and a profile index picks one band of
    /// that tile.
    /// </summary>
    private class WebMercPyramidLevel : IMultiBandTileProvider<byte>
    {
        private readonly int _pyramidLevel;
        private readonly CacheManager<Geospatial.Rendering.TiledRenderingSystem.TileKey, NetworkTileData> _cache;
        private readonly string _baseUrl;
        public const int BandCount = 4;

        private NetworkTileProvider.FormatXYZForRequestURL _getUrlEndingForTile;

        public BlockSize BlockSize => new BlockSize(MercatorTiledRegion.TileWidth, MercatorTiledRegion.TileWidth); // 256 x 256

        public int ProfileCount => 3;

        public BlockSize VerticallyChunkedBlockSize => throw new NotSupportedException();
        public RasterDefinition RasterDefinition { get; }

        public Extent ValidExtent => MercatorTiledRegion.FullExtent();

        public byte? NoDataValue => (byte?)null;

        public int TileSize => TileWidth;

        public RasterDefinition TiledRasterDefinition { get; }

        protected HashSet<Geospatial.Rendering.TiledRenderingSystem.TileKey> _badResponse = new(new Geospatial.Rendering.TiledRenderingSystem.TileKey.Comparer());

        private const int DefaultBufferSize = 30720;

        /// <summary>
        /// One stream per thread so concurrent reads never share a buffer.
        /// </summary>
        private readonly ThreadLocal<MemoryStream> _memStreams = new(() => new MemoryStream(DefaultBufferSize));

        public WebMercPyramidLevel(int pLevel,
            string baseUrl,
            NetworkTileProvider.FormatXYZForRequestURL getUrlEndingForTile,
            CacheManager<Geospatial.Rendering.TiledRenderingSystem.TileKey, NetworkTileData> cache,
            HashSet<Geospatial.Rendering.TiledRenderingSystem.TileKey> badResponse)
        {
            _getUrlEndingForTile = getUrlEndingForTile;
            TiledRasterDefinition = MercatorTiledRegion.GetTileDefinitionForPyramidLevel(pLevel);
            RasterDefinition = MercatorTiledRegion.GetRasterDefinitionForPyramidLevel(pLevel);
            _pyramidLevel = pLevel;
            _baseUrl = baseUrl;
            _cache = cache;
            _badResponse = badResponse;
        }

        /// <summary>
        /// Returns false without touching block when the tile is out of range, previously failed,
        /// or could not be downloaded or decoded.
        /// </summary>
        public bool ReadBlock(int profileIndex, long blockIndex, Memory<byte> block)
        {
            if (!TiledRasterDefinition.IsValid())
            {
                return false;
            }
            int level = _pyramidLevel;
            Pixel index2D = TiledRasterDefinition.CellIndex2D(blockIndex);
            int x = index2D.X;
            int y = index2D.Y;
            int tilesPerEdge = MercatorTiledRegion.NumTilesWide(level);
            // Only the upper bounds are checked; the block index comes from the tile grid of this
            // level.
            if (x >= tilesPerEdge || y >= tilesPerEdge)
            {
                _logger.LogWarning($"Querying tile that cannot exist: {{Z}}, ({{X}},{{Y}})", level, x, y);
                return false;
            }

            // Pixel takes the row first, so TileIndex.X is the column x and TileIndex.Y the row y,
            // matching the x and y that the URL below passes to the service.
            Geospatial.Rendering.TiledRenderingSystem.TileKey key = new Geospatial.Rendering.TiledRenderingSystem.TileKey(level, new Pixel(y, x));


            // The set is shared across threads and levels, so every access takes its lock.
            lock (_badResponse)
            {
                if (_badResponse.Contains(key))
                {
                    return false;
                }
            }
            // Download Mercator Tile for selected coordinates.
            ReadBlockData model = new ReadBlockData
            {
                BaseURL = _baseUrl,
                Key = key,
                GetUrlEndingForTile = _getUrlEndingForTile
            };
            // Download and decode happen at most once per cached key; failed results are cached
            // too, with Success false.
            NetworkTileData tileData = _cache.GetOrMake(key, model, (model) =>
            {
                string baseUrl = model.BaseURL;
                NetworkTileProvider.FormatXYZForRequestURL? getUrlEndingForTile = model.GetUrlEndingForTile;
                string url = baseUrl + getUrlEndingForTile?.Invoke(model.Key.TileIndex.X, model.Key.TileIndex.Y, model.Key.Level);

                NetworkTileData item = new NetworkTileData { Success = false, TileKey = model.Key };

                using WebHelper.RentedMemoryNetworkResult networkResult = WebHelper.DownloadMemoryEfficientSync(url);

                // An empty response is stored as a failure, and the key then goes into the failure
                // set below, so it is never requested again during this process.
                if (networkResult.IsEmpty())
                {
                    return item;
                }
                Memory<byte> mem = networkResult.MemoryOwner.Memory.Slice(0, networkResult.Length);

                try
                {
                    using GDALRaster raster = GDALRaster.FromMemory(mem.Span);
                    item.BandCount = raster.GetBandCount();
                    // Assumes the decoded image is 256 by 256; the bands are laid out one after
                    // another, so band n starts at n × 65536.
                    byte[] bytes = new byte[MercatorTiledRegion.TileWidth * MercatorTiledRegion.TileHeight * item.BandCount];
                    raster.ReadRaster<byte>(bytes);
                    item.TileData = bytes;
                    item.Success = true;
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "Error parsing network image.");
                }

                return item;
            });

            if (tileData.Success)
            {
                // Copies one 65536-byte band plane; a profileIndex at or beyond the decoded band
                // count reads nothing.
                if (profileIndex >= tileData.BandCount)
                {
                    return false;
                }
                tileData.TileData.Slice(MercatorTiledRegion.TileWidth * MercatorTiledRegion.TileHeight * profileIndex, MercatorTiledRegion.TileWidth * MercatorTiledRegion.TileHeight).CopyTo(block);
            }
            else
            {
                // Remembering the failure stops repeat network requests for a tile that has
                // already failed.
                lock (_badResponse)
                {
                    _badResponse.Add(key);
                }
            }

            return tileData.Success;
        }

        public bool ReadVerticalBlock(int verticalBlockIndex, Memory<byte> block)
        {
            throw new NotSupportedException();
        }

        private struct ReadBlockData
        {
            public string BaseURL;
            public Rendering.TiledRenderingSystem.TileKey Key;
            public FormatXYZForRequestURL? GetUrlEndingForTile;
        }

        public void EvictCache()
        {
        }
    }
}
