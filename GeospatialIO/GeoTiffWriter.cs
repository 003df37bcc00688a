/*
 * Writes a tiled TIFF with one level per raster definition, then adds location and projection when
 * disposed. The constructor builds one tag set per level for a single shared TiffFileWriter and
 * wraps each level in a TiffTileWriter, so Writers[i] is level i and Writers[0] holds the base
 * data. ComputeOverviewsFromBaseData can fill levels 1 and up from level 0. Dispose must run last,
 * because it closes the TIFF and then applies the level-0 location and the projection through
 * GDALRaster by file name.
 */
using System.IO.Compression;
using Geospatial.GDALAssist;
using Geospatial.Rasters;
using TiffBinaryReader;
using Utility.Progress;

namespace Geospatial.IO
{
    public class GeoTiffWriter<T> : IDisposable where T : unmanaged, IEquatable<T>
    {
        private readonly string _filename;
        private readonly TiffFileWriter _writer;

        private readonly IList<RasterDefinition> _exportRasterDefs;
        private readonly Projection? _prj;
        private bool _isDisposed;

        public List<ITileReaderWriter<T>> Writers { get; }

        public ITileReaderWriter<T> BaseWriter => Writers[0];

        public static GeoTiffWriter<T> WithDefaultOverviews(string filename, RasterDefinition baseRaster,
                                                            T? noDataValue, Projection? prj = null) {
            // DefaultOverviews leaves out the base raster, so it is inserted at index 0 to become
            // level 0 and BaseWriter.
            var rDefsets = baseRaster.DefaultOverviews();

            rDefsets.Insert(0, baseRaster);
            return new GeoTiffWriter<T>(filename, rDefsets, noDataValue, prj);
        }


        public static GeoTiffWriter<T> JustBaseLevel(string filename, RasterDefinition baseRaster,
                                                     T? noDataValue, Projection? prj = null) {
            return new GeoTiffWriter<T>(filename, [baseRaster], noDataValue, prj);
        }

        public GeoTiffWriter(string filename, IList<RasterDefinition> pyramidLevelRDefs, T? noDataValue, Projection? prj = null) {
            // Every later use of index 0 depends on there being at least one level, so a null or
            // empty list throws here.
            if (pyramidLevelRDefs == null || pyramidLevelRDefs.Count < 1) throw new ArgumentException(nameof(pyramidLevelRDefs));


            _filename = filename;
            _exportRasterDefs = pyramidLevelRDefs;
            _prj = prj;

            List<TagMetadata> tags = [];

            for (int i = 0; i < pyramidLevelRDefs.Count; i++) {
                var rDef = pyramidLevelRDefs[i];

                // The boolean is false only for level 0 and true for every level after it.
                var tag = TiffBinaryReader.TagMetadata.ForWriting<T>(rDef.Cols, rDef.Rows, i != 0, noDataValue);


                tags.Add(tag);
            }


            _writer =
                new TiffFileWriter(filename, tags, CompressionLevel.Optimal);

            Writers = new List<ITileReaderWriter<T>>(pyramidLevelRDefs.Count);
            for (var i1 = 0; i1 < pyramidLevelRDefs.Count; i1++) {
                // All tile writers share the one _writer and differ only by level index and raster
                // definition.
                Writers.Add(new TiffTileWriter<T>(_writer, i1, pyramidLevelRDefs[i1], noDataValue));
            }
        }


        public void ComputeOverviewsFromBaseData(ProgressReporter? pr = null) {
            // With only the base level there are no overviews to compute, so nothing is done.
            if (Writers.Count == 1) return;
            // Only float rasters are supported, because the writers are cast to their float
            // interfaces for ExportEngine; any other T throws NotImplementedException.
            if (typeof(T) == typeof(float)) {
                ExportEngine.CreateOverviews((ITileProvider<float>)Writers[0],
                                             Writers.Skip(1).Select(w => w as ITileReaderWriter<float>).ToArray()!, pr);
            }
            else {
                throw new NotImplementedException();
            }
        }

        protected virtual void Dispose(bool disposing) {
            if (!_isDisposed) {
                if (disposing) {
                    // The TIFF writer is closed before the GDALRaster calls open the finished file
                    // by name; location comes from level 0.
                    _writer?.Dispose();

                    // finalize the file with geospatial header
                    GDALRaster.SetLocation(_filename, _exportRasterDefs[0]);
                    if (_prj != null) GDALRaster.SetProjection(_filename, _prj);
                }

                // Dispose(false) does no cleanup and only marks the instance disposed.
                _isDisposed = true;
            }
        }
        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
