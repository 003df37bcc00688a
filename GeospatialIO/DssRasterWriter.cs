/*
 * Reads gridded rasters from DSS, TIFF and HDF5 files and exposes them as raster data sources for
 * the rest of the geospatial code. The static DssRasterWriter wraps DssTimeSeriesRasterDataSource
 * construction in Try methods that turn any exception into an error message and a null result, and
 * builds accumulated rasterizers from a DSS grid's data type and units. Each DSS or HDF5 source
 * either keeps one reader open, uses a reader the caller supplied, or opens a fresh reader for
 * every read, and only disposes readers it owns. FloatTiffDataSource gives each TIFF directory a
 * tile provider whose cache keys are prefixed by level, and optionally by file.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Rasters;
using Garnemex.Dss;
using Utility.Progress;
using Geospatial.Vectors;
using Utility;
using Geospatial.PairedData;
using System.IO;
using Utility.Units;
using Utility.Memory;
using Utility.Extensions;
using H5Assist;
using Grid = Garnemex.Dss.Grid;
using Time = Utility.Units.Time;

namespace Geospatial.IO
{
    public static class DssRasterWriter
    {
        public const DssReader.MethodID DefaultMethodID = DssReader.MethodID.MTHD_AVAILABLE;
        public const DssReader.LevelID DefaultLevelID = DssReader.LevelID.LEVEL_AVAILABLE;

        public static void WriteTimeSeriesRaster(string filename, ITimeSeriesRaster<float> raster, string pathname, DateTime firstGridStartTime,
            ProgressReporter pr = null)
        {
            using (DssWriter dssWriter = new DssWriter(filename, DssReader.MethodID.MTHD_AVAILABLE, DssReader.LevelID.LEVEL_AVAILABLE))
            {
                DssPath dpath = new DssPath(pathname);
                for (int i = 0; i < raster.ProfileCount; i++)
                {
                    DateTime startTime;
                    if (i == 0)
                        startTime = firstGridStartTime;
                    else
                        startTime = raster.Times[i - 1];

                    var timestamp = raster.Times[i];

                    dpath.Dpart = GetDtString(startTime);
                    dpath.Epart = GetDtString(timestamp);
                }

                throw new NotSupportedException();
            }
        }

        /// <summary>
        /// Returns null instead of throwing when construction fails, for example when the pathname
        /// matches no time-parsable records; the exception message goes to errMessages, or nowhere
        /// when none is given.
        /// </summary>
        public static DssTimeSeriesRasterDataSource TryReadTimeSeriesRaster(DssReader dssr, string pathname, ProgressReporter errMessages = null)
        {
            if (errMessages == null) errMessages = ProgressReporter.None();

            try
            {
                return new DssTimeSeriesRasterDataSource(dssr, pathname);
            }
            catch (Exception e)
            {
                errMessages.ReportMessage(e.Message, MessageType.Error);
                return null;
            }
        }

        /// <summary>
        /// Checks that the file exists before opening it; a missing file, like any exception from
        /// the constructor, gives null plus one error message. keepFileHandleOpen decides whether
        /// the source holds one reader for its lifetime or reopens the file on every read.
        /// </summary>
        public static DssTimeSeriesRasterDataSource TryReadTimeSeriesRaster(string filename, string pathname, bool keepFileHandleOpen, ProgressReporter errMessages = null)
        {
            if (errMessages == null) errMessages = ProgressReporter.None();
            if (!File.Exists(filename))
            {
                errMessages.ReportMessage("File does not exist: " + filename, MessageType.Error);
                return null;
            }
            try
            {
                return new DssTimeSeriesRasterDataSource(filename, pathname, keepFileHandleOpen);
            }
            catch (Exception e)
            {
                errMessages.ReportMessage(e.Message, MessageType.Error);
                return null;
            }
        }

        /// <summary>
        /// Opens only the first profile's grid and uses its header to decide how values accumulate
        /// over time; the grid data itself is not read here. Any exception, including one from the
        /// datasource, is reported and turns into null.
        /// </summary>
        public static IAccumulatedRasterizer<float> TryReadAccumulatedRaster(DssTimeSeriesRasterDataSource datasource,
            ProgressReporter errMessages = null)
        {
            if (errMessages == null) errMessages = ProgressReporter.None();

            try
            {
                if (datasource.ProfileCount == 0)
                {
                    errMessages.ReportMessage("No profiles available.", MessageType.Error);
                    return null;
                }

                Grid grd = null;
                // Passes false and uses only header fields (DataType, DataUnits), unlike
                // ReadBlock, which passes true and then reads grid.Data.
                datasource.UseReader(dssr => { grd = dssr.GetGrid(datasource.Pathnames[0], false); });

                TimeSeriesDataType dataType;
                Time timeUnits;

                // Period-average and instantaneous values are treated as rates, so their time unit
                // must come from the unit string; a unit string that does not parse ends the call
                // with null.
                if (grd.DataType == DssDataType.PER_AVER || grd.DataType == DssDataType.INST_VAL)
                {
                    dataType = TimeSeriesDataType.Rate;
                    PeriodAveragePrecipitation paFormat = PeriodAveragePrecipitation.TryParse(grd.DataUnits);
                    if (paFormat == null)
                    {
                        errMessages.ReportMessage("Could not parse data units: " + grd.DataUnits, MessageType.Error);
                        return null;
                    }
                    else
                    {
                        var vertUnit = paFormat.VerticalUnits;
                        timeUnits = paFormat.TimeUnits;
                    }
                }
                else if (grd.DataType == DssDataType.PER_CUM)
                {
                    dataType = TimeSeriesDataType.Delta;
                    PeriodCumulativePrecipitation pcFormat = PeriodCumulativePrecipitation.TryParse(grd.DataUnits);
                    if (pcFormat == null)
                    {
                        errMessages.ReportMessage("Could not parse data units: " + grd.DataUnits, MessageType.Error);
                        return null;
                    }
                    else
                    {
                        var vertUnit = pcFormat.VerticalUnits;
                        timeUnits = Time.Hours;
                    }
                }
                else if (grd.DataType == DssDataType.INST_CUM)
                {
                    dataType = TimeSeriesDataType.Amount;
                    PeriodCumulativePrecipitation icFormat = PeriodCumulativePrecipitation.TryParse(grd.DataUnits);
                    if (icFormat == null)
                    {
                        errMessages.ReportMessage("Could not parse data units: " + grd.DataUnits, MessageType.Error);
                        return null;
                    }
                    else
                    {
                        var vertUnit = icFormat.VerticalUnits;
                        timeUnits = Time.Hours;
                    }
                }
                else
                {
                    errMessages.ReportMessage("Could not parse data type: " + grd.DataType, MessageType.Error);
                    return null;
                }

                return datasource.AsTimeSeriesRasterizer().AsAccumulatedRasterizer(dataType, timeUnits);
            }
            catch (Exception e)
            {
                errMessages.ReportMessage(e.Message, MessageType.Error);
                return null;
            }
        }

        /// <summary>
        /// Converts a DateTime with the DSS library's own date and time formatting and joins the
        /// two strings with one space, the form used for D and E parts.
        /// </summary>
        private static string GetDtString(DateTime dt)
        {
            string date, time;
            Garnemex.Dss.Time.DateTimeToGarnemexDateTime(dt, out date, out time);
            return date + " " + time;
        }

        private static void PopulateGrid(Grid grd, RasterDefinition rdef)
        {
            grd.CellSize = (float)rdef.CellSize;
        }
    }

    /// <summary>
    /// Presents every DSS grid record that shares one pathname apart from its time parts as one
    /// time series raster, ordered by time, with one whole-grid block per profile. Metadata is
    /// loaded once in the constructor through LoadPaths.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("{GetDebuggerDisplay(),nq}")]
    public class DssTimeSeriesRasterDataSource : ITimeSeriesRasterDataSource<float>
    {
        public const DssReader.MethodID DefaultMethodID = DssReader.MethodID.MTHD_AVAILABLE;
        public const DssReader.LevelID DefaultLevelID = DssReader.LevelID.LEVEL_AVAILABLE;
        
        private readonly string _filename;
        private readonly string _pathname;
        private readonly DssReader _dssr;
        /// <summary>
        /// Supplied means the caller owns _dssr, Owned means this object opened and must dispose
        /// it, and Disabled means _dssr is null and every read opens its own reader.
        /// </summary>
        private readonly NativeResourceMode _resourceMode;

        private bool _isDisposed;
        public string Filename => _filename;
        public string RootPathname => _pathname;
        public string SRSDefinition { get; private set; }

        private readonly List<string> _paths = new List<string>();
        private readonly List<DateTime> _times = new List<DateTime>();
        private IReadOnlyList<string> _ro;
        /// <summary>
        /// Wraps _paths once and caches the wrapper; the list only changes in LoadPaths during
        /// construction.
        /// </summary>
        public IReadOnlyList<string> Pathnames
        {
            get
            {
                if (_ro == null)
                {
                    _ro = _paths.AsReadOnly();
                }

                return _ro;
            }
        }

        /// <summary>
        /// Each profile is one full-raster block, so BlockSize covers the whole grid and ReadBlock
        /// accepts only block index 0.
        /// </summary>
        public bool CanReadBlocksInParallel => false;
        public BlockSize BlockSize => RasterDefinition.FullBlockSize();
        public int ProfileCount { get; private set; }
        public BlockSize VerticallyChunkedBlockSize => BlockSize.NullBlockSize;
        public RasterDefinition RasterDefinition { get; private set; }
        /// <summary>
        /// Falls back to NullExtent while RasterDefinition is unset, which can only be seen before
        /// LoadPaths has finished.
        /// </summary>
        public Extent ValidExtent { get { return RasterDefinition?.Extent ?? Extent.NullExtent; } }
        /// <summary>
        /// Matches the value CorrectGridData writes for DSS undefined and null cells.
        /// </summary>
        public float? NoDataValue => -9999f;
        public IReadOnlyList<DateTime> Times { get; private set; }

        /// <summary>
        /// Uses the caller's reader and never disposes it; the time parts of pathname are cleared
        /// so it matches every time step in the catalog.
        /// </summary>
        public DssTimeSeriesRasterDataSource(DssReader dssr, string pathname)
        {
            _dssr = dssr;
            _filename = dssr.Filename;
            _pathname = CleanOutTimeParts(pathname);
            _resourceMode = NativeResourceMode.Supplied;
            Init();
        }

        /// <summary>
        /// With keepOpen the reader lives until Dispose; without it no reader is stored and
        /// UseReader opens the file for each action, including the initial LoadPaths.
        /// </summary>
        public DssTimeSeriesRasterDataSource(string filename, string pathname, bool keepOpen = true)
        {
            _filename = filename;
            _pathname = CleanOutTimeParts(pathname);

            if (keepOpen)
            {
                _dssr = new DssReader(filename, DssReader.MethodID.MTHD_AVAILABLE, DssReader.LevelID.LEVEL_AVAILABLE);
                _resourceMode = NativeResourceMode.Owned;
            }
            else
            {
                _resourceMode = NativeResourceMode.Disabled;
            }

            Init();
        }

        private void Init()
        {
            UseReader(LoadPaths);
        }

        /// <summary>
        /// Every read in this class goes through here, so readAction must not keep the reader: in
        /// Disabled mode it is disposed as soon as the action returns.
        /// </summary>
        public void UseReader(Action<DssReader> readAction)
        {
            if (_resourceMode == NativeResourceMode.Disabled)
            {
                using (DssReader dssr = new DssReader(_filename, DssReader.MethodID.MTHD_AVAILABLE, DssReader.LevelID.LEVEL_AVAILABLE))
                {
                    readAction(dssr);
                }
            }
            else
            {
                readAction(_dssr);
            }
        }

        public Grid GetGrid(int profileIndex)
        {
            Grid grd = null;
            UseReader(dssr => { grd = dssr.GetGrid(_paths[profileIndex], false); });
            return grd;
        }

        /// <summary>
        /// Reads the grid record for the profile with its data and turns it into the row order and
        /// no-data value the raster code expects. blockIndex must be 0 because the block is the
        /// whole grid.
        /// </summary>
        public void ReadBlock(int profileIndex, int blockIndex, ref float[] block)
        {
            if (blockIndex != 0) throw new ArgumentOutOfRangeException();

            Grid grid = null;
            UseReader(dssr => { grid = dssr.GetGrid(_paths[profileIndex], true); });

            CorrectGridData(grid, ref block);
        }

        /// <summary>
        /// Flips the grid vertically, since output row 0 is taken from the last stored row, and
        /// replaces the grid's undefined and null markers with -9999. For a 3-row, 2-column grid,
        /// output row 0 (indices 0 and 1) takes stored indices 4 and 5. values is resized to at
        /// least the data length and can be reused between calls.
        /// </summary>
        public static void CorrectGridData(Grid grid, ref float[] values)
        {
            var orig = grid.Data;
            Utility.Buffers.EnsureArraySize(ref values, orig.Length);

            for (int row = 0; row < grid.NumberOfCellsY; row++)
            {
                int otherRow = grid.NumberOfCellsY - row - 1;

                for (int col = 0; col < grid.NumberOfCellsX; col++)
                {
                    int origIdx = otherRow * grid.NumberOfCellsX + col;
                    int destIdx = row * grid.NumberOfCellsX + col;

                    float val = orig[origIdx];

                    if (val == grid.UndefinedValue || val == grid.NullValue) values[destIdx] = -9999f;
                    else values[destIdx] = val;
                }
            }
        }

        /// <summary>
        /// Blanks the D and E parts so the pathname becomes a pattern for every time step; a string
        /// DssPath cannot parse is returned unchanged rather than thrown.
        /// </summary>
        public static string CleanOutTimeParts(string dssPath)
        {
            try
            {
                var sb = new DssPath(dssPath);
                sb.Dpart = "";
                sb.Epart = "";
                return sb.FullPath;
            }
            catch
            {
                return dssPath;
            }
        }

        /// <summary>
        /// RasterDefinition takes the row count (Y cells) before the column count (X cells).
        /// </summary>
        public static RasterDefinition GetNativeRaster(Grid grid)
        {
            int xct = grid.NumberOfCellsX;
            int yct = grid.NumberOfCellsY;
            return new RasterDefinition(GetNativeExtent(grid), yct, xct);
        }

        /// <summary>
        /// DSS grids place their origin by cell index, so bounds are cell indices multiplied by
        /// cell size. With LowerLeftCellX 10, 5 cells in X and a cell size of 2000, xmin is 20000
        /// and xmax is 30000; Y works the same way.
        /// </summary>
        public static Extent GetNativeExtent(Grid grid)
        {
            float celSz = grid.CellSize;

            int xCt = grid.NumberOfCellsX;
            int yCt = grid.NumberOfCellsY;

            double xmin = grid.LowerLeftCellX * celSz;
            double xmax = (grid.LowerLeftCellX + xCt) * celSz;
            double ymin = grid.LowerLeftCellY * celSz;
            double ymax = (grid.LowerLeftCellY + yCt) * celSz;

            return new Extent(xmin, xmax, ymin, ymax);
        }

        private string GetDebuggerDisplay()
        {
            return this._filename + " - " + this._pathname + " (" + ProfileCount + " Profiles)";
        }

        public void ReadVerticalBlock(int verticalBlockIndex, ref float[] block)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Only a reader this object opened is disposed; a supplied reader stays open for its
        /// caller and Disabled mode holds none.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_isDisposed)
            {
                if (disposing)
                {
                    if (_resourceMode == NativeResourceMode.Owned)
                        _dssr?.Dispose();
                }
                _isDisposed = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Expands the time-free pathname against the catalog, gives each matching record a time
        /// from its E part or, failing that, its D part, and drops records where neither parses.
        /// Two records that parse to the same time make Dictionary.Add throw, and so does an empty
        /// result once _paths[0] is indexed, so either case fails construction.
        /// </summary>
        private void LoadPaths(DssReader dssr)
        {
            DssPath mpath = new DssPath(_pathname);
            List<DssPath> paths = dssr.GetCatalog(false).ExpandPath(mpath, true);
            Dictionary<DateTime, string> paired = new Dictionary<DateTime, string>();
            DateTime tmpDt = default(DateTime);

            for (int i = 0; i < paths.Count; i++)
            {
                var pth = paths[i];
                var fullPath = pth.FullPath;
                if (pth.TryParseEPartAsDateTime(out tmpDt))
                {
                    paired.Add(tmpDt, fullPath);
                    continue;
                }

                if (pth.TryParseDPartAsDateTime(out tmpDt))
                {
                    paired.Add(tmpDt, fullPath);
                    continue;
                }
            }

            // Dictionary order is not time order, so profiles are sorted by time here, and paths
            // and times are filled from the same sequence so index i refers to the same record in
            // both.
            var ary = paired.OrderBy(tup => tup.Key);

            _paths.AddRange(ary.Select(tup => tup.Value));
            _times.AddRange(ary.Select(tup => tup.Key));

            ProfileCount = _paths.Count;

            // Grid size, extent and spatial reference come from the earliest profile only and are
            // applied to every profile.
            var grd = dssr.GetGrid(_paths[0], false);

            RasterDefinition = GetNativeRaster(grd);
            SRSDefinition = grd.SRSDefinition;
            Times = _times.AsReadOnly();
        }
    }

    /// <summary>
    /// Float GeoTIFF source with one tile provider per TIFF directory, each caching decoded tiles
    /// in a shared cache manager whose entries are sized in bytes.
    /// </summary>
    public class FloatTiffDataSource : TiffDataSource<float>, IDisposable
    {
        private readonly TiffBinaryReader.TiffFile _reader;
        private readonly ICacheManager<Tuple<int, int>, float[]> _cacheManager;
        public override ITileProvider<float>[] PyramidLevel { get; protected set; }
        public override ICacheManager<Tuple<int, int>, float[]> CacheManager => _cacheManager;
        
        /// <summary>
        /// Without a supplied cache, a private one is made that counts each tile as its length
        /// times 4 bytes, the size of a float.
        /// </summary>
        public FloatTiffDataSource(string filename, ICacheManager<Tuple<int, int>, float[]> cache = null) 
        {
            _reader = new TiffBinaryReader.TiffFile(filename);

            if (cache == null)
            {
                _cacheManager = new CacheManager<Tuple<int, int>, float[]>(arr => arr.Length * 4);
            }
            else
            {
                _cacheManager = cache;
            }

            Initialize(_reader);
        }

        /// <summary>
        /// Returns null when the file does not exist; other open errors from the constructor are
        /// not caught here.
        /// </summary>
        public static FloatTiffDataSource TryLoad(string filename)
        {
            if (!ValidateFile(filename)) return null;

            return new FloatTiffDataSource(filename);
        }

        private static bool ValidateFile(string filename)
        {
            if (!File.Exists(filename)) return false;
            return true;
        }

        /// <summary>
        /// With useSharedCache, every file's tiles go into one cache keyed by (file index, level,
        /// tile), and missing files are skipped without using up an index, so indices count only
        /// opened files. Without it, each source gets its own cache, and one missing file makes the
        /// call return null rather than a partial list.
        /// </summary>
        public static List<FloatTiffDataSource> TryLoad(IList<string> filenames, bool useSharedCache, ProgressReporter dbg = null)
        {
            List<FloatTiffDataSource> rasters = new List<FloatTiffDataSource>();

            if (useSharedCache)
            {
                int rasterIdx = 0;
                CacheManager<Tuple<int, int, int>, float[]> cache = new CacheManager<Tuple<int, int, int>, float[]>(arr => arr.Length * 4);
                cache.DebugMessageReporter = dbg;

                for (int i = 0; i < filenames.Count; i++)
                {
                    var filename = filenames[i];
                    if (!ValidateFile(filename)) continue;

                    // A fresh array per file holds the index the view's key function reads later,
                    // after rasterIdx has moved on.
                    int[] idx = { rasterIdx };

                    FloatTiffDataSource fdr = new FloatTiffDataSource(filename,
                        cache.GetView<Tuple<int, int>>(newKey => new Tuple<int, int, int>(idx[0], newKey.Item1, newKey.Item2)));

                    rasters.Add(fdr);

                    rasterIdx++;
                }
            }
            else
            {
                for (int i = 0; i < filenames.Count; i++)
                {
                    var filename = filenames[i];
                    if (!File.Exists(filename)) return null;

                    FloatTiffDataSource fdr =
                        new FloatTiffDataSource(filename);

                    rasters.Add(fdr);
                }
            }

            return rasters;
        }

        /// <summary>
        /// Each directory is one pyramid level; its cache view prefixes tile keys with the level,
        /// so tile 3 of level 0 and tile 3 of level 1 get different entries.
        /// </summary>
        private void Initialize(TiffBinaryReader.TiffFile tbr)
        {
            PyramidLevel = new ITileProvider<float>[tbr.Directories.Count];

            for (int i = 0; i < PyramidLevel.Length; i++)
            {
                // Gives each iteration's key function its own copy of the level, so it does not
                // read the shared loop variable i after the loop has advanced it.
                int[] idx = new[] {i};

                var view = _cacheManager.GetView<int>(tIdx => Tuple.Create(idx[0], tIdx));

                PyramidLevel[i] = new FloatTiffTileProvider(tbr.Directories[i], _reader, view);
            }
        }


        #region IDisposable Support
        private bool _disposedValue = false; // To detect redundant calls

        /// <summary>
        /// Disposes the TIFF reader that the tile providers share; the cache manager, which may be
        /// shared with other sources, is left alone.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposedValue)
            {
                if (disposing)
                {
                    _reader.Dispose();
                }

                _disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }

    /// <summary>
    /// Reads a two-dimensional HDF5 dataset in which each row is one whole raster profile, with an
    /// optional companion dataset chunked for reads that cut across profiles. Raster definition,
    /// NoData and sizes are read once in Init and then kept.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("{GetDebuggerDisplay(),nq}")]
    public class H5BandedRasterDataSource<T> : IBandedRasterDataSource<T> where T : struct, IEquatable<T>
    {
        protected readonly string _filename;
        protected readonly string _datasetName;
        private readonly H5Assist.H5Reader _hr;
        /// <summary>
        /// True only when this object created _hr, so a caller's reader is never disposed here.
        /// </summary>
        private readonly bool _shouldDisposeH5R;
        private H5Assist.Identifiers.H5DatasetID _h5Dataset;
        private H5Assist.Identifiers.H5DatasetID _vertDataset;
        private string _vertDatasetName;
        /// <summary>
        /// When set, the file and datasets are closed after Init and every read opens them again
        /// through the UseReader methods.
        /// </summary>
        private readonly bool _openOnDemand;
        private bool _isDisposed;

        public int ProfileCount { get; private set; }
        public BlockSize BlockSize { get; private set; }
        public Extent ValidExtent => RasterDefinition.Extent;
        public T? NoDataValue { get; private set; }
        public RasterDefinition RasterDefinition { get; private set; }

        public bool CanReadBlocksInParallel => false;
        public BlockSize VerticallyChunkedBlockSize { get; private set; }

        /// <summary>
        /// Borrows an open reader and keeps the dataset open for the source's lifetime; the reader
        /// must stay open as long as this source is used.
        /// </summary>
        public H5BandedRasterDataSource(H5Assist.H5Reader hr, string datasetName)
        {
            if (hr == null || hr.IsDisposed)
                throw new ArgumentException("hr is null or disposed.");
            if (!hr.ExistsAsDataset(datasetName))
                throw new ArgumentException(datasetName + " not found in " + hr.Filename);

            _hr = hr;
            _filename = hr.Filename;
            _datasetName = datasetName;
            _shouldDisposeH5R = false;
            _openOnDemand = false;
            Init();
        }

        /// <summary>
        /// Opens its own reader; with keepOpen false the reader is closed again once Init has read
        /// the metadata.
        /// </summary>
        public H5BandedRasterDataSource(string filename, string datasetName, bool keepOpen = true)
        {
            if (!File.Exists(filename)) throw new ArgumentException(filename.InDoubleQuotes() + " is null or disposed.");
            _hr = new H5Assist.H5Reader(filename);

            if (!_hr.ExistsAsDataset(datasetName))
                throw new ArgumentException(datasetName + " not found in " + filename);

            _filename = _hr.Filename;
            _datasetName = datasetName;
            _shouldDisposeH5R = true;

            _openOnDemand = !keepOpen;
            Init();

            if (_openOnDemand)
            {
                _hr.Dispose();
            }
        }

        /// <summary>
        /// Throws when the dataset has no stored raster definition, is not two-dimensional, or has
        /// a row length different from the raster's cell count. A 100 by 50 raster with 24 profiles
        /// needs dimensions [24, 5000], which gives ProfileCount 24.
        /// </summary>
        private void Init()
        {
            _h5Dataset = _hr.OpenDataset(_datasetName);

            RasterDefinition rDef = HDF5VectorReader.TryReadRasterDefinition(_hr,_datasetName);
            if (rDef == null)
            {
                _h5Dataset?.Dispose();
                throw new Exception("Malformed Raster Dataset " + _datasetName + " in " + _filename.InDoubleQuotes() +
                                    ". No Raster Definition attribute saved.");
            }
            RasterDefinition = rDef;

            BlockSize = RasterDefinition.FullBlockSize();
            // The NoData attribute is optional; without it NoDataValue stays null.
            if (_hr.TryReadAttributeScalar(_datasetName, "NoData", out T ndVal)) NoDataValue = ndVal;
            else NoDataValue = null;

            long[] dims = _hr.GetDatasetDimensions(_h5Dataset);

            if (dims.Length != 2) throw new Exception("Dataset has incorrect dimensions: " + _datasetName + " in " + _filename.InDoubleQuotes());

            ProfileCount = (int)dims[0];

            if (RasterDefinition.CellCount != dims[1])
                throw new Exception("Bad Raster Definition on " + _datasetName + " in " + _filename.InDoubleQuotes());


            // Vertical
            _vertDatasetName = H5RasterWriter.TryGetVerticalDataset(_hr, _datasetName);
            // A vertical dataset is optional; its chunk shape becomes VerticallyChunkedBlockSize,
            // and without one the size is the null block size that ReadVerticalBlock checks.
            if (!string.IsNullOrEmpty(_vertDatasetName))
            {
                _vertDataset = _hr.OpenDataset(_vertDatasetName);
                var vertDsDims = _hr.GetDatasetDimensions(_vertDatasetName);
                if(vertDsDims.Length != 2) throw new Exception("Dataset has incorrect dimensions: " + _datasetName + " in " + _filename.InDoubleQuotes());

                var chunkSize = _hr.GetChunkSize(_vertDatasetName);
                VerticallyChunkedBlockSize = new BlockSize((int)chunkSize[0], (int)chunkSize[1]);

                if (_openOnDemand)
                {
                    _vertDataset.Dispose();
                }
            }
            else
            {
                VerticallyChunkedBlockSize = BlockSize.NullBlockSize;
            }

            if (_openOnDemand)
            {
                _h5Dataset.Dispose();
            }
        }

        /// <summary>
        /// Reads row profileIndex, which holds that profile's whole raster. The ref parameter is
        /// copied to a local because lambdas cannot capture ref parameters, then copied back so the
        /// caller sees the array the reader produced.
        /// </summary>
        public void ReadBlock(int profileIndex, int blockIndex, ref T[] block)
        {
            if (blockIndex != 0) throw new ArgumentOutOfRangeException("blockIndex");

            T[] buffer = block;
            UseReader((hr, ds) => { hr.ReadRow(ds, profileIndex, out buffer); });
            block = buffer;
        }

        /// <summary>
        /// Reads one chunk of the vertical dataset at chunk offset {0, verticalBlockIndex}, using
        /// the same local-copy pattern as ReadBlock.
        /// </summary>
        public void ReadVerticalBlock(int verticalBlockIndex, ref T[] block)
        {
            if (VerticallyChunkedBlockSize.IsNull())
                throw new Exception("This file does not have a vertically chunked dataset.");

            T[] buffer = block;
            UseVerticalReader((hr, vds) => { hr.ReadChunkDirect<T>(vds, new [] { 0, verticalBlockIndex }, out buffer); });
            block = buffer;
        }

        protected void UseReader(Action<H5Assist.H5Reader> readAction)
        {
            if (_openOnDemand)
            {
                using (H5Assist.H5Reader hr = new H5Assist.H5Reader(_filename))
                {
                    readAction(hr);
                }
            }
            else
            {
                readAction(_hr);
            }
        }

        /// <summary>
        /// In open-on-demand mode both the reader and the main dataset are opened for this action
        /// and closed after it, so readAction must not keep either.
        /// </summary>
        protected void UseReader(Action<H5Assist.H5Reader, H5Assist.Identifiers.H5DatasetID> readAction)
        {
            if (_openOnDemand)
            {
                using (H5Assist.H5Reader hr = new H5Assist.H5Reader(_filename))
                {
                    using (H5Assist.Identifiers.H5DatasetID ds = hr.OpenDataset(_datasetName))
                    {
                        readAction(hr, ds);
                    }
                }
            }
            else
            {
                readAction(_hr, _h5Dataset);
            }
        }

        /// <summary>
        /// Same as the dataset overload but opens the vertical dataset, so it is only meaningful
        /// when a vertical dataset was found in Init.
        /// </summary>
        protected void UseVerticalReader(Action<H5Assist.H5Reader, H5Assist.Identifiers.H5DatasetID> readAction)
        {
            if (_openOnDemand)
            {
                using (H5Assist.H5Reader hr = new H5Assist.H5Reader(_filename))
                {
                    using (H5Assist.Identifiers.H5DatasetID ds = hr.OpenDataset(_vertDatasetName))
                    {
                        readAction(hr, ds);
                    }
                }
            }
            else
            {
                readAction(_hr, _vertDataset);
            }
        }


        private string GetDebuggerDisplay()
        {
            return System.IO.Path.GetFileName( _hr.Filename) + " (" + ProfileCount + " Profiles)";
        }

        /// <summary>
        /// Closes both dataset handles and, only when this object opened it, the reader.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_isDisposed)
            {
                if (disposing)
                {
                    _h5Dataset?.Dispose();
                    _vertDataset?.Dispose();
                    if (_shouldDisposeH5R)
                    {
                        _hr?.Dispose();
                    }
                }

                _isDisposed = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
