/*
 * Reads ESRI shapefiles into in-memory feature collections and writes points, polylines and
 * polygons out through GDAL/OGR. A public TryReadShapefile overload picks the geometry container
 * and, if asked, builds a reprojection transformer from the .prj sidecar. It then hands a parsing
 * callback to the base TryReadShapefileInternal. That method checks that the .shp, .shx and .dbf
 * files exist and loads the SHP bytes and header, the SHX record offsets and the DBF attribute
 * table on three concurrent tasks. It checks the header's shape type, then runs the callback,
 * whose LoadFeatures overload decodes each record through LoadRawData or a LoadPoints variant and
 * transforms coordinates in place. DBF fields are parsed from the header first, the table is built
 * on one thread, and the rows are filled in parallel.
 */
using Geospatial.Features;
using Geospatial.GDALAssist;
using Geospatial.Transformers;
using Geospatial.Vectors;
using Microsoft.Extensions.Logging;
using OSGeo.OGR;
using OSGeo.OSR;
using Feature = OSGeo.OGR.Feature;
using System.Buffers.Binary;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Text;
using Utility.Extensions;
using Utility.Logging;
using Utility.Memory;
using Utility.Progress;
using static Utility.Buffers;

namespace Geospatial.IO
{
    /// <summary>
    /// The class holds no per-call state; its static fields are constants, message definitions and
    /// the logger declared at the bottom, so reads of different files can run at the same time.
    /// </summary>
    public static class ShapefileWriter
    {
        /// <summary>
        /// Filter string in the "description|pattern" form used by file dialogs, for callers that
        /// let the user pick a .shp file.
        /// </summary>
        public const string sFileFilter = "Shapefile (*.shp)|*.shp";
        /// <summary>
        /// The DBF main header is 32 bytes, and the record count, header length and record length
        /// fields are read from fixed offsets inside it.
        /// </summary>
        private const int DbfHeaderLength = 32;   // Size of DBF file header.
        /// <summary>
        /// Each field descriptor after the DBF main header takes 32 bytes, so the field count and
        /// the start of the data records are both derived from this value.
        /// </summary>
        private const int DbfRecordLength = 32;    // Size of DBF records in header.
        /// <summary>
        /// Stride of each SHX index entry: a 4-byte big-endian offset followed by a 4-byte
        /// big-endian content length, both counted in 16-bit words.
        /// </summary>
        private const int RecordHeaderLength = 8;   // 8 bytes per record.

        #region MessageCodes
        /// <summary>
        /// Message definitions used when a read fails; each Get helper fills the named placeholders
        /// of its template, in order, with the file name and, for the shape-type mismatch, the
        /// expected and actual types.
        /// </summary>
        public static class MessageCodes
        {
            public static Message GetErrorParsingDBFHeader(string filename) =>
                ErrorParsingDBFHeader.Create(filename);
            public static Message GetErrorParsingShpHeader(string filename) =>
                ErrorParsingShpHeader.Create(filename);

            public static Message GetErrorParsingShpHeaderBadShpType(string filename, ShapeType expectedShpType, ShapeType actualShpType) =>
                ErrorParsingShpHeaderBadShpType.Create(filename, expectedShpType, actualShpType);

            public static readonly MessageClass ErrorParsingDBFHeader = new MessageClass(
                "ShpWriter_ErrParsingDbfHeader", MessageSeverity.Error, "Error parsing DBF header for \"{Filename}\".");
            public static readonly MessageClass ErrorParsingShpHeader = new MessageClass(
                "ShpWriter_ErrParsingShpHeader", MessageSeverity.Error, "Error parsing SHP header for \"{Filename}\".");
            public static readonly MessageClass ErrorParsingShpHeaderBadShpType = new MessageClass(
                "ShpWriter_UnexpectedShpSubtype", MessageSeverity.Error, "Error parsing SHP header for \"{Filename}\". " +
                "Shapefile subtype doesn't match expected value. Expected: '{ExpectedShapeType}', Actual: '{ActualShapeType}'.");
        }
        #endregion

        #region Filename utilities
        public static string DBFFilename(string shpFilename) => Path.ChangeExtension(shpFilename, "dbf");
        public static string SHXFilename(string shpFilename) => Path.ChangeExtension(shpFilename, "shx");
        public static string PRJFilename(string shpFilename) => Path.ChangeExtension(shpFilename, "prj");
        #endregion

        #region Check / Delete
        /// <summary>
        /// Checks the .shp and its required .dbf and .shx sidecars without stopping at the first
        /// missing one, so a failed result carries one file-not-found message for each file that is
        /// absent. A missing .prj is not treated as an error. Any exception becomes a failed result
        /// with an exception message instead of propagating.
        /// </summary>
        public static OperationResult CheckDependencies(string shpFilename)
        {
            OperationResult rv = new OperationResult();
            // The result starts as success and each check can only set it to false, so the order
            // of the checks does not affect the outcome.
            rv.Result = true;   // Init.
            try
            {
                if (!File.Exists(shpFilename))
                {
                    rv.AddMessage(FileMessageCodes.GetFileNotFound(shpFilename));
                    rv.Result = false;
                }

                string dbf = DBFFilename(shpFilename);
                if (!File.Exists(dbf))
                {
                    rv.AddMessage(FileMessageCodes.GetFileNotFound(dbf));
                    rv.Result = false;
                }

                string shx = SHXFilename(shpFilename);
                if (!File.Exists(shx))
                {
                    rv.AddMessage(FileMessageCodes.GetFileNotFound(shx));
                    rv.Result = false;
                }

                return rv;
            }
            catch (Exception ex)
            {
                rv.AddMessage(GeneralMessageCodes.GetExceptionOccurred("Reading Shapefile", ex));
                rv.Result = false;
                return rv;
            }
        }
        /// <summary>
        /// Removes the .shp, .shx, .dbf and .prj files that exist, in that order. Errors are
        /// swallowed, so if one deletion throws, the files after it are left in place and the
        /// caller is not told.
        /// </summary>
        public static void Delete(string shpFilename)
        {
            try
            {
                if (File.Exists(shpFilename))
                    File.Delete(shpFilename);

                string shx = SHXFilename(shpFilename);
                if (File.Exists(shx))
                    File.Delete(shx);

                string dbf = DBFFilename(shpFilename);
                if (File.Exists(dbf))
                    File.Delete(dbf);

                string prj = PRJFilename(shpFilename);
                if (File.Exists(prj))
                    File.Delete(prj);
            }
            catch { }
        }
        #endregion

        #region Read

        #region Type determination
        /// <summary>
        /// Reads and validates only the 100-byte header; a missing file, a file shorter than 100
        /// bytes or a header that fails validation returns false instead of a failed result. The
        /// other Is*Shapefile methods follow the same pattern and differ only in the
        /// ShapeTypeHelper test.
        /// </summary>
        public static bool IsPolygonShapefile(string shpFilename)
        {
            OperationResult header_ok = TryParseShapefileHeader(shpFilename, out ShapefileHeader? header);
            if (!header_ok.Result)
                return false;

            // The header is non-null here because TryParseShapefileHeader only reports success
            // after it has filled the header.
            return ShapeTypeHelper.IsPolygonType(header!.ShpTypeCode);
        }
        public static bool IsPolylineShapefile(string shpFilename)
        {
            OperationResult header_ok = TryParseShapefileHeader(shpFilename, out ShapefileHeader? header);

            if (!header_ok.Result)
                return false;

            return ShapeTypeHelper.IsPolylineType(header!.ShpTypeCode);
        }
        public static bool IsPointShapefile(string shpFilename)
        {
            OperationResult header_ok = TryParseShapefileHeader(shpFilename, out ShapefileHeader? header);

            if (!header_ok.Result)
                return false;

            return ShapeTypeHelper.IsPointType(header!.ShpTypeCode);
        }
        public static bool IsMultipointShapefile(string shpFilename)
        {
            OperationResult header_ok = TryParseShapefileHeader(shpFilename, out ShapefileHeader? header);

            if (!header_ok.Result)
                return false;

            return ShapeTypeHelper.IsMultipointType(header!.ShpTypeCode);
        }
        #endregion

        #region Read Point
        /// <summary>
        /// Reads point records with no coordinate transformation.
        /// </summary>
        public static OperationResult TryReadShapefile(string shpFilename, out PointFeatureCollection? collection, ProgressReporter? prog = null) =>
            TryReadShapefileInternal(shpFilename, out collection, null, prog);
        /// <summary>
        /// Reprojects only when a destination projection is given and a .prj file sits beside the
        /// .shp. If either is missing, the points are read in their stored coordinates and the
        /// result does not say that no reprojection happened.
        /// </summary>
        public static OperationResult TryReadShapefile(string shpFilename, out PointFeatureCollection? collection, Projection? destProj, ProgressReporter? prog = null)
        {
            if (destProj is null)
                return TryReadShapefileInternal(shpFilename, out collection, null, prog);

            // Check for projection file. Can't do a transform without it.
            string prjFilename = PRJFilename(shpFilename);
            if (!File.Exists(prjFilename))
                return TryReadShapefileInternal(shpFilename, out collection, null, prog);   // No projection file.

            // Good to go
            ESRIProjection srcProj = new ESRIProjection(prjFilename);

            // Disposing the transformer at the end of the using block is fine because the internal
            // read waits for all its work and runs the callback synchronously before it returns.
            using (ReprojectionTransformer trans = new ReprojectionTransformer(srcProj, destProj))
                return TryReadShapefileInternal(shpFilename, out collection, trans, prog);
        }
        /// <summary>
        /// Caller-supplied transformer overload; the transformer stays owned by the caller and is
        /// not disposed here.
        /// </summary>
        public static OperationResult TryReadShapefile(string shpFilename, out PointFeatureCollection? collection, ISpatialTransformer? reprojectTransform, ProgressReporter? prog = null) =>
            TryReadShapefileInternal(shpFilename, out collection, reprojectTransform, prog);
        /// <summary>
        /// The lambda assigns the point, Z and M arrays to these captured locals. The base reader
        /// calls it only after the header and SHX offsets have loaded and the header shape type
        /// matches Point.
        /// </summary>
        private static OperationResult TryReadShapefileInternal(string shpFilename, out PointFeatureCollection? collection, ISpatialTransformer? reprojectTransform, ProgressReporter? prog)
        {
            if (prog is null)
                prog = ProgressReporter.None();

            Point[]? pts = null;
            double[]? z = null;
            double[]? m = null;

            // Z and M are present or absent according to the header's ShapeOordinates, which
            // LoadFeatures uses to choose between the XY, XYM and XYZM loaders.
            OperationResult result = TryReadShapefileInternal(shpFilename, ShapeType.Point, (shpBytes, records, header) =>
            {
                LoadFeatures(shpBytes, records, header.ShapeOordinates, reprojectTransform, out pts, out z, out m);
            }, prog, out Geospatial.Table? tbl);

            // A true result means the callback ran, so pts was assigned, and the DBF table loaded,
            // which justifies the null-forgiving operators below.
            if (result.Result)
            {
                // For plain XY files z and m are both null; for XYM files only z is null.
                PointCollection pc = PointCollection.CreateWithBuffer(pts!, z, m);
                collection = new PointFeatureCollection(pc, tbl!);
            }
            else
                collection = null;

            return result;
        }
        #endregion

        #region Read Polyline

        #region Read Polyline / Multipolyline
        /// <summary>
        /// Single-part polyline read: only the first part of each record is kept, and records with
        /// more parts are counted and logged once by LoadFeatures.
        /// </summary>
        public static OperationResult TryReadShapefile(string shpFilename, out PolylineFeatureCollection? collection, ISpatialTransformer? reprojectTransform = null, ProgressReporter? prog = null)
        {
            if (prog is null)
                prog = ProgressReporter.None();

            Polyline[]? plines = null;

            // ShapeType.Line is the expected header type; a file whose header has any other base
            // shape type fails before any geometry is parsed.
            OperationResult result = TryReadShapefileInternal(shpFilename, ShapeType.Line, (shpBytes, records, header) =>
            {
                LoadFeatures(shpBytes, records, header.ShapeOordinates, reprojectTransform, out plines);
            }, prog, out Geospatial.Table? tbl);

            if (result.Result)
            {
                PolylineCollection pc = new PolylineCollection(plines!);
                collection = new PolylineFeatureCollection(pc, tbl!);
            }
            else
                collection = null;

            return result;
        }

        /// <summary>
        /// Multipart polyline read without reprojection: every part of a record becomes one
        /// Polyline inside that record's PolylineCollection.
        /// </summary>
        public static OperationResult TryReadShapefile(string shpFilename, out MultiPartPolylineFeatureCollection? collection, ProgressReporter? prog = null) =>
            TryReadShapefileInternal(shpFilename, out collection, null, prog);
        /// <summary>
        /// Same projection handling as the point overload: without a destination projection or a
        /// .prj file, coordinates are returned untransformed.
        /// </summary>
        public static OperationResult TryReadShapefile(string shpFilename, out MultiPartPolylineFeatureCollection? collection, Projection? destProj, ProgressReporter? prog = null)
        {
            if (destProj is null)
                return TryReadShapefileInternal(shpFilename, out collection, null, prog);

            // Check for projection file. Can't do a transform without it.
            string prjFilename = PRJFilename(shpFilename);
            if (!File.Exists(prjFilename))
                return TryReadShapefileInternal(shpFilename, out collection, null, prog);   // No projection file.

            // Good to go
            ESRIProjection srcProj = new ESRIProjection(prjFilename);

            using (ReprojectionTransformer trans = new ReprojectionTransformer(srcProj, destProj))
                return TryReadShapefileInternal(shpFilename, out collection, trans, prog);
        }
        public static OperationResult TryReadShapefile(string shpFilename, out MultiPartPolylineFeatureCollection? collection, ISpatialTransformer? reprojectTransform, ProgressReporter? prog = null) =>
            TryReadShapefileInternal(shpFilename, out collection, reprojectTransform, prog);
        /// <summary>
        /// Each record yields one PolylineCollection holding all its parts in file order, and the
        /// collections line up by index with the DBF rows.
        /// </summary>
        private static OperationResult TryReadShapefileInternal(string shpFilename, out MultiPartPolylineFeatureCollection? collection, ISpatialTransformer? reprojectTransform, ProgressReporter? prog)
        {
            if (prog is null)
                prog = ProgressReporter.None();

            PolylineCollection[]? plines = null;

            OperationResult result = TryReadShapefileInternal(shpFilename, ShapeType.Line, (shpBytes, records, header) =>
            {
                LoadFeatures(shpBytes, records, header.ShapeOordinates, reprojectTransform, out plines);
            }, prog, out Geospatial.Table? tbl);

            if (result.Result)
            {
                MultiPartPolylineCollection pc = new MultiPartPolylineCollection(plines!);
                collection = new MultiPartPolylineFeatureCollection(pc, tbl!);
            }
            else
                collection = null;

            return result;
        }
        #endregion

        #endregion

        #region Read Polygon

        #region Read Polygon / MultiPartPolygon
        /// <summary>
        /// Single-ring polygon read without reprojection; extra rings of a record are dropped and
        /// counted.
        /// </summary>
        public static OperationResult TryReadShapefile(string shpFilename, out PolygonFeatureCollection? collection, ProgressReporter? prog = null) =>
            TryReadShapefileInternal(shpFilename, out collection, null, prog);
        /// <summary>
        /// Reprojects only when a destination projection and a .prj file are both available;
        /// otherwise the polygons keep their stored coordinates.
        /// </summary>
        public static OperationResult TryReadShapefile(string shpFilename, out PolygonFeatureCollection? collection, Projection? destProj, ProgressReporter? prog = null)
        {
            if (destProj is null)
                return TryReadShapefileInternal(shpFilename, out collection, null, prog);

            // Check for projection file. Can't do a transform without it.
            string prjFilename = PRJFilename(shpFilename);
            if (!File.Exists(prjFilename))
                return TryReadShapefileInternal(shpFilename, out collection, null, prog);   // No projection file.

            // Good to go
            ESRIProjection srcProj = new ESRIProjection(prjFilename);

            using (ReprojectionTransformer trans = new ReprojectionTransformer(srcProj, destProj))
                return TryReadShapefileInternal(shpFilename, out collection, trans, prog);
        }
        public static OperationResult TryReadShapefile(string shpFilename, out PolygonFeatureCollection? collection, ISpatialTransformer? reprojectTransform, ProgressReporter? prog = null) =>
            TryReadShapefileInternal(shpFilename, out collection, reprojectTransform, prog);
        /// <summary>
        /// Polygon records are decoded with their closing vertex removed, so each Polygon holds its
        /// distinct vertices only.
        /// </summary>
        private static OperationResult TryReadShapefileInternal(string shpFilename, out PolygonFeatureCollection? collection, ISpatialTransformer? reprojectTransform, ProgressReporter? prog)
        {
            if (prog is null)
                prog = ProgressReporter.None();

            Polygon[]? pgons = null;

            OperationResult result = TryReadShapefileInternal(shpFilename, ShapeType.Polygon, (shpBytes, records, header) =>
            {
                LoadFeatures(shpBytes, records, header.ShapeOordinates, reprojectTransform, out pgons);
            }, prog, out Geospatial.Table? tbl);

            // The PolygonCollection index matches the DBF row index, because both are produced in
            // record order.
            if (result.Result)
                collection = new PolygonFeatureCollection(new PolygonCollection(pgons!), tbl!);
            else
                collection = null;

            return result;
        }

        /// <summary>
        /// Multipart polygon read without reprojection: every ring of a record, outer or inner,
        /// becomes one Polygon in that record's PolygonCollection.
        /// </summary>
        public static OperationResult TryReadShapefile(string shpFilename, out MultiPartPolygonFeatureCollection? collection, ProgressReporter? prog = null) =>
            TryReadShapefileInternal(shpFilename, out collection, null, prog);
        public static OperationResult TryReadShapefile(string shpFilename, out MultiPartPolygonFeatureCollection? collection, ISpatialTransformer? reprojectTransform, ProgressReporter? prog = null) =>
            TryReadShapefileInternal(shpFilename, out collection, reprojectTransform, prog);
        /// <summary>
        /// Same projection handling as the other Projection overloads; the transformer is disposed
        /// once the read has finished.
        /// </summary>
        public static OperationResult TryReadShapefile(string shpFilename, out MultiPartPolygonFeatureCollection? collection, Projection? destProj, ProgressReporter? prog = null)
        {
            if (destProj is null)
                return TryReadShapefileInternal(shpFilename, out collection, null, prog);

            // Check for projection file. Can't do a transform without it.
            string prjFilename = PRJFilename(shpFilename);
            if (!File.Exists(prjFilename))
                return TryReadShapefileInternal(shpFilename, out collection, null, prog);   // No projection file.

            // Good to go
            ESRIProjection srcProj = new ESRIProjection(prjFilename);

            using (ReprojectionTransformer trans = new ReprojectionTransformer(srcProj, destProj))
                return TryReadShapefileInternal(shpFilename, out collection, trans, prog);
        }
        /// <summary>
        /// A null or malformed record becomes a collection holding a single null polygon, so
        /// indexes stay aligned with the attribute table.
        /// </summary>
        private static OperationResult TryReadShapefileInternal(string shpFilename, out MultiPartPolygonFeatureCollection? collection, ISpatialTransformer? reprojectTransform, ProgressReporter? prog)
        {
            if (prog is null)
                prog = ProgressReporter.None();

            PolygonCollection[]? pgons = null;

            OperationResult result = TryReadShapefileInternal(shpFilename, ShapeType.Polygon, (shpBytes, records, header) =>
            {
                LoadFeatures(shpBytes, records, header.ShapeOordinates, reprojectTransform, out pgons);
            }, prog, out Geospatial.Table? tbl);

            if (result.Result)
            {
                MultiPartPolygonCollection pc = new MultiPartPolygonCollection(pgons!);
                collection = new MultiPartPolygonFeatureCollection(pc, tbl!);
            }
            else
                collection = null;

            return result;
        }
        #endregion

        #endregion

        #region Read Point/MultiPoint
        /// <summary>
        /// Multipoint read; it has no Projection overload, so reprojection needs a caller-supplied
        /// transformer.
        /// </summary>
        public static OperationResult TryReadShapefile(string shpFilename, out MultiPointFeatureCollection? collection, ISpatialTransformer? reprojectTransform = null, ProgressReporter? prog = null)
        {
            if (prog is null)
                prog = ProgressReporter.None();

            PointCollection[]? pts = null;

            // Multipoint records are treated as single-part by LoadRawData: the point count is at
            // byte 36 and the XY data starts at byte 40.
            OperationResult result = TryReadShapefileInternal(shpFilename, ShapeType.Multipoint, (shpBytes, records, header) =>
            {
                LoadFeatures(shpBytes, records, header.ShapeOordinates, reprojectTransform, out pts);
            }, prog, out Geospatial.Table? tbl);

            if (result.Result)
            {
                MultiPointCollection pc = new MultiPointCollection(pts!);
                collection = new MultiPointFeatureCollection(pc, tbl!);
            }
            else
                collection = null;

            return result;
        }
        #endregion
        #region Base implementation
        /// <summary>
        /// Shared reader. It fails early if a sidecar file is missing, then starts three tasks:
        /// read the whole .shp and parse its header, parse the .dbf into a table, and read the .shx
        /// offsets. It waits for the header first so a wrong file type is rejected before geometry
        /// work, then waits for the offsets, runs parseFeatures on the calling thread, and finally
        /// waits for the attributes. An exception in any task comes out of its Wait call as an
        /// AggregateException and ends in the catch below.
        /// </summary>
        private static OperationResult TryReadShapefileInternal(string shpFilename, ShapeType expectedShape, Action<byte[], int[], ShapefileHeader> parseFeatures, ProgressReporter prog, out Geospatial.Table? tbl)
        {
            // This is the most compute intensive part. It can be done in parallel.
            // Booleans have to be retrieved, so can't use action-style of parallel functions.
            OperationResult check_ok = CheckDependencies(shpFilename);
            if (!check_ok.Result)
            {
                tbl = null;
                return check_ok;
            }
            string dbf = DBFFilename(shpFilename);

            try
            {
                // ====== I/O ======
                // from SHP
                byte[]? shpBytes = null;
                ShapefileHeader? header = null;
                bool shpHeaderSuccess = true;
                // The task writes the success flag and the out values into captured locals. They
                // are read only after Wait, which makes them visible to this thread.
                Task shpFileHeader = Task.Run(() => shpHeaderSuccess = ReadFileParseHeader(shpFilename, out shpBytes, out header));

                // from DBF
                Geospatial.Table? attrTable = null;
                // Starts as a failure result, assigned through the implicit bool conversion, and
                // is replaced by the task's own result once TryReadDbf returns.
                OperationResult dbfSuccess = false;
                Task dbfAttributes = Task.Run(() => dbfSuccess = TryReadDbf(dbf, out attrTable));

                int[]? records = null;
                // The offsets are byte positions of each record header within the .shp, one per
                // record, in SHX order.
                Task shxOffsetsFromFile = Task.Run(() => records = LoadOffsetsFromSHX(SHXFilename(shpFilename)));

                // Wait for header metadata
                shpFileHeader.Wait();
                // Header validation failure covers a wrong magic number, non-zero reserved words,
                // a version other than 1000, or a file shorter than 100 bytes.
                if (!shpHeaderSuccess)
                {
                    tbl = null;
                    return OperationResult.Fail(MessageCodes.GetErrorParsingShpHeader(shpFilename));
                }

                // The header's shape type must match what the chosen container can hold; for
                // example, reading a polyline file into a PolygonFeatureCollection fails here with
                // both types in the message.
                if (header!.ShapeType != expectedShape)
                {
                    tbl = null;
                    return OperationResult.Fail(MessageCodes.GetErrorParsingShpHeaderBadShpType(shpFilename, expectedShape, header.ShapeType));
                }

                // Wait for facts about which bytes to read
                shxOffsetsFromFile.Wait();

                // Runs only after both the SHP bytes and the SHX offsets are ready. Exceptions
                // thrown while decoding, such as out-of-range slices from a truncated file, reach
                // the catch below.
                parseFeatures(shpBytes!, records!, header);

                // Wait for attributes
                dbfAttributes.Wait();
                // A DBF failure is returned as the DBF reader's own result, so its message (too
                // small or header error) reaches the caller even though geometry was parsed.
                if (!dbfSuccess.Result)
                {
                    tbl = null;
                    return dbfSuccess;
                }
                tbl = attrTable;
                // Converted implicitly from bool to a successful OperationResult.
                return true;
            }
            catch (Exception ex)
            {
                tbl = null;
                // The exception text goes to the progress reporter, and the returned result
                // carries no message.
                prog.ReportMessage("Unknown error: " + ex.Message);
                return false;
            }
        }
        #endregion

        #endregion

        #region Write

        #region Point
        /// <summary>
        /// Writes each point as its own OGR feature, with no spatial reference and no attribute
        /// fields. Each feature's Z argument is 0. A feature that OGR rejects is logged and
        /// skipped, and the loop carries on with the rest. The nested using blocks dispose the
        /// feature definition, layer, data source and driver from innermost to outermost.
        /// </summary>
        public static void WriteShapefile(string fn, string layerName, Memory<Point> points)
        {
            using (Driver driver = Ogr.GetDriverByName(@"ESRI Shapefile"))
            {
                using (DataSource src = driver.CreateDataSource(fn, null))
                {
                    using (Layer layer = src.CreateLayer(layerName, null, wkbGeometryType.wkbPoint, null))
                    {
                        using (FeatureDefn layerdefn = layer.GetLayerDefn())
                        {
                            // The span is taken once outside the loop, so a Memory backed by an
                            // array is read without copying.
                            Span<Point> spPts = points.Span;
                            for (int n = 0; n < spPts.Length; n++)
                            {
                                Point p = spPts[n];

                                using (Geometry geom = new Geometry(wkbGeometryType.wkbPoint))
                                {
                                    // Index 0 sets the single vertex of a point geometry.
                                    geom.SetPoint(0, p.X, p.Y, 0);
                                    using (Feature feat = new Feature(layerdefn))
                                    {
                                        feat.SetGeometry(geom);

                                        int error = layer.CreateFeature(feat);
                                        if (error != 0)
                                            _logger.LogWarning("Could not write point feature.");
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }
        #endregion

        #region Polyline
        /// <summary>
        /// Writes each Polyline as an OGR line string with no attributes or spatial reference. A
        /// Polyline with no points produces an empty geometry. Rejected features are logged and
        /// skipped.
        /// </summary>
        public static void WriteShapefile(string fn, string layerName, Memory<Polyline> polylines)
        {
            using (Driver driver = Ogr.GetDriverByName(@"ESRI Shapefile"))
            {
                using (DataSource src = driver.CreateDataSource(fn, null))
                {
                    using (Layer layer = src.CreateLayer(layerName, null, wkbGeometryType.wkbLineString, null))
                    {
                        using (FeatureDefn layerdefn = layer.GetLayerDefn())
                        {
                            Span<Polyline> spPolylines = polylines.Span;
                            for (int n = 0; n < spPolylines.Length; n++)
                            {
                                Polyline plin = spPolylines[n];

                                using (Geometry geom = new Geometry(wkbGeometryType.wkbLineString))
                                {
                                    // SetPoint with consecutive indexes 0, 1, 2 and so on builds
                                    // the line vertex by vertex in the Polyline's order, each with
                                    // Z of 0.
                                    for (int pn = 0; pn < plin.Count; pn++)
                                    {
                                        Point p = plin[pn];
                                        geom.SetPoint(pn, p.X, p.Y, 0);
                                    }

                                    using (Feature feat = new Feature(layerdefn))
                                    {
                                        feat.SetGeometry(geom);

                                        int error = layer.CreateFeature(feat);
                                        if (error != 0)
                                            _logger.LogWarning("Could not write polyline feature.");
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }
        #endregion

        #region Polygon
        /// <summary>
        /// Writes each Polygon as an OGR polygon with exactly one exterior ring built from its
        /// vertices. Holes and multiple parts are not represented. Rejected features are logged and
        /// skipped.
        /// </summary>
        public static void WriteShapefile(string fn, string layerName, Memory<Polygon> polygons)
        {
            using (Driver driver = Ogr.GetDriverByName(@"ESRI Shapefile"))
            {
                using (DataSource src = driver.CreateDataSource(fn, null))
                {
                    using (Layer layer = src.CreateLayer(layerName, null, wkbGeometryType.wkbPolygon, null))
                    {
                        using (FeatureDefn layerdefn = layer.GetLayerDefn())
                        {
                            Span<Polygon> spPolygons = polygons.Span;
                            for (int n = 0; n < spPolygons.Length; n++)
                            {
                                Polygon pgon = spPolygons[n];

                                using (Geometry ring = new Geometry(wkbGeometryType.wkbLinearRing))
                                {
                                    for (int pn = 0; pn < pgon.Count; pn++)
                                    {
                                        Point p = pgon[pn];
                                        // AddPoint appends, so the ring follows the Polygon's
                                        // vertex order; polygons read by this class have had their
                                        // closing vertex removed.
                                        ring.AddPoint(p.X, p.Y, 0);
                                    }
                                    // CloseRings adds the first vertex again at the end if the
                                    // ring is not already closed, which restores the closing point
                                    // the shapefile format expects.
                                    ring.CloseRings();

                                    // The polygon geometry is disposed in the finally block, and
                                    // the ring is disposed by its own using block.
                                    Geometry geom = new Geometry(wkbGeometryType.wkbPolygon);
                                    try
                                    {
                                        geom.AddGeometry(ring);

                                        using (Feature feat = new Feature(layerdefn))
                                        {
                                            feat.SetGeometry(geom);

                                            int error = layer.CreateFeature(feat);
                                            if (error != 0)
                                                _logger.LogWarning("Could not write polygon feature.");
                                        }
                                    }
                                    finally
                                    {
                                        geom?.Dispose();
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }
        #endregion

        #region TIN
        /// <summary>
        /// Dumps the parts of a TIN as five shapefiles into a directory, creating it if needed:
        /// vertices, every edge as a two-point line, all triangles, and the deleted and kept
        /// triangles separately. The deleted and kept files come from TriangleDefinition indexes
        /// that are used to look up Triangles, so both collections must be indexed the same way.
        /// </summary>
        public static void DebugWriteTin(string directory, Tin tin)
        {
            if (!Directory.Exists(directory))
                Directory.CreateDirectory(directory);

            // Points
            string ptsFilename = Path.Combine(directory, "TIN Points.shp");
            // The point array converts implicitly to Memory<Point>, which selects the point
            // overload.
            WriteShapefile(ptsFilename, "TIN Points", tin.Points.ToArray());

            // Edges
            string edgesFilename = Path.Combine(directory, "TIN Edges.shp");
            // Each edge definition is turned into its segment and then into a two-vertex Polyline,
            // so the edge file holds one line feature per edge.
            WriteShapefile(edgesFilename, "TIN Edges", tin.GetAllEdgeDefinitions().Select(ed => tin.GetEdgeSegment(ed).AsPolyline()).ToArray());

            // All Triangles
            string allTrisFilename = Path.Combine(directory, "TIN Triangles (All).shp");
            WriteShapefile(allTrisFilename, "TIN Triangles", tin.Triangles.Select(t => t.AsPolygon()).ToArray().AsMemory());

            // Deleted triangles
            string deletedTrisFilename = Path.Combine(directory, "TIN Triangles (Deleted).shp");
            // WhereByIndex yields the indexes of definitions flagged as deleted, and each index
            // looks up the matching triangle's polygon.
            WriteShapefile(deletedTrisFilename, "TIN Triangles", tin.TriangleDefinition.WhereByIndex(td =>
                td.IsDeleted).Select(tIdx => tin.Triangles[tIdx].AsPolygon()).ToArray().AsMemory());

            string keptTrisFilename = Path.Combine(directory, "TIN Triangles (Kept).shp");
            // The complement of the deleted set: together, the deleted and kept files cover every
            // triangle in TriangleDefinition.
            WriteShapefile(keptTrisFilename, "TIN Triangles", tin.TriangleDefinition.WhereByIndex(td =>
               !td.IsDeleted).Select(tIdx => tin.Triangles[tIdx].AsPolygon()).ToArray().AsMemory());
        }
        /// <summary>
        /// Writes the factory's current Tin in the same way as the Tin overload.
        /// </summary>
        public static void DebugWriteTin(string directory, TinFactory tinFac)
        {
            if (!Directory.Exists(directory))
                Directory.CreateDirectory(directory);

            DebugWriteTin(directory, tinFac.Tin);
        }
        #endregion
        #endregion

        #region Implementation helpers

        #region Shapefile
        /// <summary>
        /// Loads the entire .shp into memory so LoadRawData can slice records by offset without
        /// further I/O. The bytes are returned even when header parsing fails.
        /// </summary>
        private static bool ReadFileParseHeader(string shpFilename, out byte[] shpBytes, out ShapefileHeader? header)
        {
            shpBytes = File.ReadAllBytes(shpFilename);

            return TryParseShapefileHeaderInternal(shpBytes, out header);
        }
        #endregion

        #region DBF

        #region Read
        /// <summary>
        /// Describes one DBF field and parses its fixed-width ASCII text. The static tables hold
        /// powers of ten so that parsing builds a value digit by digit without calling a general
        /// number parser.
        /// </summary>
        [DebuggerDisplay("{Name}")]
        private struct DBFField
        {
            const byte SPACE = 32;
            const byte DASH = (byte)'-';
            const byte DOT = (byte)'.';
            const byte ASCZERO = (byte)'0';
            static readonly double[] Base10;
            static readonly long[] Base10LNG;

            static readonly double[] SubBase10;

            /// <summary>
            /// Base10 and SubBase10 hold 10^0 to 10^29 and 10^0 to 10^-29; Base10LNG holds 10^n
            /// produced by repeated long multiplication in IntPow.
            /// </summary>
            static DBFField()
            {
                Base10 = new double[30] { 1E0, 1E1, 1E2, 1E3, 1E4, 1E5, 1E6, 1E7, 1E8, 1E9, 1E10, 1E11, 1E12, 1E13, 1E14, 1E15, 1E16, 1E17, 1E18, 1E19, 1E20, 1E21, 1E22, 1E23, 1E24, 1E25, 1E26, 1E27, 1E28, 1E29 };
                SubBase10 = new double[30] { 1E0, 1E-1, 1E-2, 1E-3, 1E-4, 1E-5, 1E-06, 1E-07, 1E-08, 1E-09, 1E-10, 1E-11, 1E-12, 1E-13, 1E-14, 1E-15, 1E-16, 1E-17, 1E-18, 1E-19, 1E-20, 1E-21, 1E-22, 1E-23, 1E-24, 1E-25, 1E-26, 1E-27, 1E-28, 1E-29 };

                Base10LNG = new long[30];
                for (int n = 0; n < Base10LNG.Length; n++)
                    Base10LNG[n] = IntPow(10, n);
            }
            private static long IntPow(long x, int pow)
            {
                long ret = 1;
                for (long i = 0; i < pow; i++)
                    ret = ret * x;
                return ret;
            }

            public string Name;
            public string TypeID;
            public Type Type;
            public int Length;
            public int NumDecimal;

            /// <summary>
            /// Expects a right-aligned value whose decimal point sits exactly NumDecimal characters
            /// from the end; spaces are skipped, a dash makes the result negative, and other bytes
            /// are taken as digits. For example, with Length 8 and NumDecimal 2, "  -12.50" gives
            /// intLen 5 and fltBufferLen 4. The first loop adds 1×10 and 2×1 to reach 12, the
            /// second adds 5×0.1, and the sign turns the result into -12.5.
            /// </summary>
            public double ParseNumeric(byte[] buf, int pos)
            {
                int intLen = Length - NumDecimal - 1; // -1 for the decimal point
                int fltBufferLen = Length - NumDecimal - 2; // -2 for the decimal point and zero align
                double sign = 1;    // Assume number is +. Change if we see a '-'
                double rv = 0;
                // Get the non-decimal parts first
                for (int n = 0; n < intLen; n++)
                {
                    byte b = buf[pos + n];
                    if (b == SPACE)
                        continue;
                    if (b == DASH)
                    {
                        sign = -1;
                        continue;
                    }
                    int bInt = b - ASCZERO;
                    rv = rv + (bInt * Base10[fltBufferLen - n]);
                }

                // Get the decimal parts
                for (int n = intLen + 1; n < Length; n++)       // +1 for the decimal point.
                {
                    byte b = buf[pos + n];
                    if (b == SPACE)
                        continue;
                    int bInt = b - ASCZERO;
                    rv = rv + (bInt * SubBase10[n - intLen]);   // Note we're mod'ing against SubBase10, not Base10
                }

                return rv * sign;
            }
            /// <summary>
            /// Scans from the rightmost byte leftwards, giving each digit the next power of ten;
            /// the scan stops at the first space, and a dash negates what has been gathered so far.
            /// For example, "  -42" yields 2 then 40, and the dash turns the sum into -42. A space
            /// in the last position stops the scan at once and gives 0. A byte that is not a digit
            /// logs a warning and returns -1.
            /// </summary>
            public long ParseInteger(Span<byte> buf)
            {
                int pow = buf.Length - 1;
                long rv = 0;

                for (int n = buf.Length - 1; n >= 0; n--)
                {
                    byte b = buf[n];
                    if (b == SPACE)
                        break;
                    if (b == DASH)
                    {
                        rv = rv * -1;
                        break;
                    }

                    int bInt = b - ASCZERO;
                    if (bInt > 9 || bInt < 0)
                    {
                        _logger.LogWarning($"Possible DBF parse error in ParseInteger. Returning -1.");
                        return -1;
                    }
                    rv = rv + (bInt * Base10LNG[pow - n]);
                }
                return rv;
            }
        }
        /// <summary>
        /// Returns the index of the first byte that is not a space, or the span length when the
        /// span is empty or all spaces; ReadAttributes uses that length to detect blank strings.
        /// </summary>
        private static int FirstNonSpaceCharacter(Span<byte> buf)
        {
            for (int n = 0; n < buf.Length; n++)
                if (buf[n] != (byte)' ')
                    return n;
            return buf.Length;
        }
        #endregion

        /// <summary>
        /// The SHX file length at byte 24 is big-endian and counted in 16-bit words, so it is
        /// doubled to get bytes. The 100-byte header is subtracted and the rest divided into 8-byte
        /// entries. For example, a length of 54 words is 108 bytes, which gives (108 - 100) / 8 = 1
        /// record. Each entry's first int is the record's SHP offset in words, which is doubled to
        /// a byte offset; the entry's content length is not read.
        /// </summary>
        private static int[] LoadOffsetsFromSHX(string shxFilename)
        {
            Span<byte> b = File.ReadAllBytes(shxFilename);
            int shxFileLen = IntBE(b.Slice(24)) * 2;         // May understate - doesn't appear to count us loading the headers.
            int records = (shxFileLen - 100) / RecordHeaderLength;
            int[] offsets = new int[records];

            int pos = 100;
            for (int n = 0; n < records; n++)
            {
                offsets[n] = (IntBE(b.Slice(pos)) * 2);
                pos = pos + RecordHeaderLength;
            }
            return offsets;
        }
        /// <summary>
        /// Takes only the content length, the second big-endian int of an SHP record header,
        /// converted from words to bytes. It does not include the 8-byte header itself. The record
        /// number is not parsed and is always -1.
        /// </summary>
        private static void RecordHeader(Span<byte> b, out int recordNumber, out int shapeLength)
        {
            recordNumber = -1;
            shapeLength = IntBE(b.Slice(4)) * 2;
        }

        #endregion

        #region Feature bytes parsing
        /// <summary>
        /// Picks the point loader by the header's oordinates: XY leaves Z and M null, XYM fills M
        /// only, and XYZM fills both. Any other value throws NotSupportedException, which the base
        /// reader catches. The transformer is then applied in place to the whole array, including
        /// entries set to Point.NullPoint for null records.
        /// </summary>
        private static void LoadFeatures(Memory<byte> shpBytes, Memory<int> recordOffsets, ShapeOordinates oord,
            ISpatialTransformer? spatialTransform, out Point[] points, out double[]? z, out double[]? m)
        {
            points = new Point[recordOffsets.Length];
            if (oord == ShapeOordinates.XY)
            {
                z = null;
                m = null;
                LoadPoints(shpBytes, recordOffsets, points);
            }
            else if (oord == ShapeOordinates.XYM)
            {
                z = null;
                m = new double[recordOffsets.Length];
                LoadPointsM(shpBytes, recordOffsets, points, m);
            }
            else if (oord == ShapeOordinates.XYZM)
            {
                z = new double[recordOffsets.Length];
                m = new double[recordOffsets.Length];
                LoadPointsZM(shpBytes, recordOffsets, points, z, m);
            }
            else
                throw new NotSupportedException(oord.ToString());

            // Check to see if we need to do a spatial transformation (eg. reprojection)
            spatialTransform?.Transform(points, points);
        }

        /// <summary>
        /// Each multipoint record becomes one PointCollection. Null, mismatched or malformed
        /// records become NullPointCollection so the array index still matches the record index.
        /// </summary>
        private static void LoadFeatures(Memory<byte> shpBytes, Memory<int> recordOffsets, ShapeOordinates oord,
            ISpatialTransformer? spatialTransform, out PointCollection[] multipoints)
        {
            multipoints = new PointCollection[recordOffsets.Length];
            PointCollection[] pl = multipoints;

            LoadRawData(shpBytes, recordOffsets, oord, ShapeType.Multipoint, (n, subN, pts, z, m) =>
            {
                if (subN > 0)
                {
                    _logger.LogWarning("Multipart Multipoints not allowed per spec.");
                    return;
                }

                if (pts is null)
                {
                    pl[n] = PointCollection.NullPointCollection();
                    return;
                }

                // Check to see if we need to do a spatial transformation (eg. reprojection)
                spatialTransform?.Transform(pts, pts);

                // The buffers passed in are freshly allocated by LoadRawData for each call, so the
                // collection can take them over without another copy.
                pl[n] = PointCollection.CreateWithBuffer(pts!, z, m);
            });
        }

        /// <summary>
        /// Keeps only the first part (subN 0) of each record; later parts are counted and reported
        /// in one warning after the loop instead of once per part.
        /// </summary>
        private static void LoadFeatures(Memory<byte> shpBytes, Memory<int> recordOffsets, ShapeOordinates oord,
            ISpatialTransformer? spatialTransform, out Polyline[] polylines)
        {
            polylines = new Polyline[recordOffsets.Length];
            Polyline[] pl = polylines;
            // The count is changed only inside the callback, which LoadRawData calls on this
            // thread, so no synchronisation is needed.
            int nMultipartSkips = 0;

            LoadRawData(shpBytes, recordOffsets, oord, ShapeType.Line, (n, subN, pts, z, m) =>
            {
                if (subN > 0)
                {
                    nMultipartSkips++;
                    return;
                }

                if (pts is null)
                {
                    pl[n] = Polyline.NullPolyline();
                    return;
                }

                // Check to see if we need to do a spatial transformation (eg. reprojection)
                spatialTransform?.Transform(pts, pts);

                pl[n] = Polyline.CreateWithBuffer(pts!, z, m);
            });

            if (nMultipartSkips > 0)
                _logger.LogWarning("Attempted to read multipart polygons into Polygon container - skipping internal rings. ({SkipCount}) occurrences).", nMultipartSkips);
        }

        /// <summary>
        /// Gathers every part of a record into that record's PolylineCollection. The collection is
        /// created on the first callback for the record, and LoadRawData delivers parts in
        /// ascending subN order, so parts keep their file order.
        /// </summary>
        private static void LoadFeatures(Memory<byte> shpBytes, Memory<int> recordOffsets, ShapeOordinates oord,
            ISpatialTransformer? spatialTransform, out PolylineCollection[] polylines)
        {
            polylines = new PolylineCollection[recordOffsets.Length];
            PolylineCollection[] pl = polylines;

            LoadRawData(shpBytes, recordOffsets, oord, ShapeType.Line, (n, subN, pts, z, m) =>
            {
                var thisPL = pl[n];
                if (thisPL is null)
                {
                    thisPL = new PolylineCollection();
                    pl[n] = thisPL;
                }

                if (pts is null)
                {
                    // A null or invalid record still gets a collection, holding one null polyline,
                    // so no array slot is left null.
                    thisPL.Add(Polyline.NullPolyline());
                    return;
                }

                // Check to see if we need to do a spatial transformation (eg. reprojection)
                spatialTransform?.Transform(pts, pts);

                thisPL.Add(Polyline.CreateWithBuffer(pts!, z, m));
            });
        }


        /// <summary>
        /// Keeps only the first ring (subN 0) of each polygon record and drops the others. Each
        /// dropped ring adds one to the count that is logged after parsing.
        /// </summary>
        private static void LoadFeatures(Memory<byte> shpBytes, Memory<int> recordOffsets, ShapeOordinates oord,
            ISpatialTransformer? spatialTransform, out Polygon[] polygons)
        {
            polygons = new Polygon[recordOffsets.Length];
            Polygon[] pl = polygons;
            int nMultipartSkips = 0;

            LoadRawData(shpBytes, recordOffsets, oord, ShapeType.Polygon, (n, subN, pts, z, m) =>
            {
                if (subN > 0)
                {
                    nMultipartSkips++;
                    return;
                }

                if (pts is null)
                {
                    pl[n] = Polygon.NullPolygon();
                    return;
                }

                // Check to see if we need to do a spatial transformation (eg. reprojection)
                spatialTransform?.Transform(pts, pts);

                // The points arrive without the closing vertex, which LoadRawData has already
                // removed for polygon records.
                pl[n] = Polygon.CreateWithBuffer(pts!, z, m);
            });

            if (nMultipartSkips > 0)
                _logger.LogWarning("Attempted to read multipart polygons into Polygon container - skipping internal rings. ({SkipCount}) occurrences).", nMultipartSkips);
        }

        /// <summary>
        /// Gathers every ring of a polygon record, outer and inner alike, as separate Polygon
        /// entries in one PolygonCollection per record, in file order.
        /// </summary>
        private static void LoadFeatures(Memory<byte> shpBytes, Memory<int> recordOffsets, ShapeOordinates oord,
            ISpatialTransformer? spatialTransform, out PolygonCollection[] polygons)
        {
            polygons = new PolygonCollection[recordOffsets.Length];
            PolygonCollection[] pl = polygons;

            LoadRawData(shpBytes, recordOffsets, oord, ShapeType.Polygon, (n, subN, pts, z, m) =>
            {
                var thisPoly = pl[n];
                if (thisPoly is null)
                {
                    thisPoly = new PolygonCollection();
                    pl[n] = thisPoly;
                }

                if (pts is null)
                {
                    thisPoly.Add(Polygon.NullPolygon());
                    return;
                }

                // Check to see if we need to do a spatial transformation (eg. reprojection)
                spatialTransform?.Transform(pts, pts);

                thisPoly.Add(Polygon.CreateWithBuffer(pts!, z, m));
            });
        }
        #endregion

        #region SHP Bytes
        /// <summary>
        /// Decodes each SHP record at its SHX offset and calls onLoad once per part with (record
        /// index, part index, XY points, Z, M). A null shape, a shape type other than expectedType,
        /// or a failed bounds check produces a single call with null arrays for part 0. Polygon and
        /// Line records have a 32-byte box after the type, then part count, point count, part start
        /// indexes and XY pairs. Other types are read as one part with the point count at byte 36.
        /// </summary>
        private static void LoadRawData(Memory<byte> shpBytes, Memory<int> records, ShapeOordinates oords, ShapeType expectedType, Action<int, int, Point[]?, double[]?, double[]?> onLoad)
        {
            int recordCount = records.Length;
            Span<int> spanRecords = records.Span;
            Span<byte> shpSpan = shpBytes.Span;
            for (int n = 0; n < recordCount; n++)
            {
                int pos = spanRecords[n];
                // The 8-byte record header gives the content length, and the content slice starts
                // right after it; a content length that runs past the end of the file throws here.
                RecordHeader(shpSpan.Slice(pos, 8),
                    out int recordNumber, out int contentLen);
                Span<byte> recordBytes = shpSpan.Slice(pos + 8, contentLen);

                int shapeType = IntLE(recordBytes);
                if (shapeType == (int)ShapeType.Null)
                {
                    onLoad.Invoke(n, 0, null, null, null);
                    continue;
                }

                ShapeType type = ShapeTypeHelper.GetShapeType(shapeType);
                if (type != expectedType)
                {
                    _logger.LogWarning("ShapeType given ({TypeInFile}) doesn't match expected {ExpectedType}", type, expectedType);

                    onLoad.Invoke(n, 0, null, null, null);
                    continue;
                }

                int nParts = 1;
                int numPoints = 0;
                int pointStart = 0;
                Span<int> partOffsets;
                if (expectedType == ShapeType.Polygon || expectedType == ShapeType.Line)
                {
                    // For polygon and line records the part count is at byte 36 and the point
                    // count at byte 40, both little-endian, after the 4-byte type and 32-byte
                    // bounding box.
                    nParts = IntLE(recordBytes.Slice(36));
                    numPoints = IntLE(recordBytes.Slice(40));

                    // The part count must fit in the bytes after the 44-byte fixed prefix, 4 bytes
                    // per part index, so a corrupt count cannot cause an oversized allocation.
                    if (nParts < 0 || nParts > (recordBytes.Length - 44) / 4)
                    {
                        _logger.LogWarning("Malformed Shapefile. Part count exceeds the size of the shape.");
                        onLoad.Invoke(n, 0, null, null, null);
                        continue;
                    }

                    // Part start indices are in groups of 4 bytes.
                    partOffsets = new int[nParts];
                    for (int partN = 0; partN < nParts; partN++)
                        partOffsets[partN] = IntLE(recordBytes.Slice(44 + partN * 4));

                    // XY data follows the part index array, for example at byte 48 for a
                    // single-part shape.
                    pointStart = 44 + (nParts * 4);
                }
                else
                {
                    // assume one part
                    partOffsets = new int[1];
                    // For a multipoint, the point count sits right after the bounding box and the
                    // XY pairs start at byte 40; the single part offset stays 0.
                    numPoints = IntLE(recordBytes.Slice(36));
                    pointStart = 40;
                }

                Span<byte> ptBytes = recordBytes.Slice(pointStart);
                // Each XY pair takes 16 bytes, so the point count may not exceed the bytes left
                // after pointStart divided by 16.
                if (numPoints < 0 || numPoints > ptBytes.Length / 16)
                {
                    _logger.LogWarning("Malformed Shapefile. Not enough bytes remaining in the shape to read point XY data.");
                    onLoad.Invoke(n, 0, null, null, null);
                    continue;
                }

                // Every part must start at or after 0, end at or before numPoints and not end
                // before it starts. Polygon parts also lose one point for the closing vertex, so
                // each ring needs at least one point. For example, offsets [0, 5] with 9 points
                // give sizes 4 and 3 for a polygon, which passes.
                bool partsValid = true;
                for (int partN = 0; partN < nParts; partN++)
                {
                    int partStart = partOffsets[partN];
                    int partEnd = partN == nParts - 1 ? numPoints : partOffsets[partN + 1];
                    int partSize = partEnd - partStart;
                    if (expectedType == ShapeType.Polygon)
                        partSize -= 1;
                    if (partStart < 0 || partEnd > numPoints || partSize < 0)
                    {
                        partsValid = false;
                        break;
                    }
                }
                if (!partsValid)
                {
                    _logger.LogWarning("Malformed Shapefile. Part offsets are outside the point data of the shape.");
                    onLoad.Invoke(n, 0, null, null, null);
                    continue;
                }

                // Z and M sections come after all XY data, each with a 16-byte min/max range
                // followed by 8 bytes per point. For 5 points, XY ends at 80, the Z values take
                // bytes 96 to 135 and the M values 152 to 191. TrySlice returns an empty span when
                // the record is too short, so a missing section gives null arrays instead of an
                // exception.
                int zmPadding = numPoints * 16;
                int subBytes = numPoints * 8;
                Span<byte> zBytes = TrySlice(ptBytes, zmPadding + 16, subBytes);
                Span<byte> mBytes = TrySlice(ptBytes, zmPadding + 16 + subBytes + 16, subBytes);
                for (int subN = 0; subN < nParts; subN++)
                {
                    int offset = partOffsets[subN];
                    int sz;
                    if (subN == nParts - 1)
                        sz = numPoints - offset;
                    else
                        sz = partOffsets[subN + 1] - offset;
                    if (expectedType == ShapeType.Polygon)
                        sz -= 1;  // Remove closing point.

                    // A part's points start at its point index times 16 bytes into the XY data;
                    // for polygons, sz excludes the closing vertex, so only the first sz pairs are
                    // copied.
                    Point[] pts = ReadPointsXY(ptBytes.Slice(offset * 16), sz);
                    double[]? z = null;
                    double[]? m = null;
                    // Z and M use the same per-point indexes as XY, so each part takes the
                    // matching range: offset × 8 bytes, for sz values.
                    if (oords == ShapeOordinates.XYZM)
                    {
                        if (!zBytes.IsEmpty)
                        {
                            z = new double[sz];
                            Span<byte> b1 = zBytes.Slice(offset * 8, sz * 8);
                            Span<double> bOut = z.AsSpan();
                            ArrayCopyUnsafe(b1, bOut);
                        }
                        if (!mBytes.IsEmpty)
                        {
                            m = new double[sz];
                            Span<byte> b1 = mBytes.Slice(offset * 8, sz * 8);
                            Span<double> bOut = m.AsSpan();
                            ArrayCopyUnsafe(b1, bOut);
                        }
                    }
                    else if (oords == ShapeOordinates.XYM)
                    {
                        // Without Z, the M values directly follow the XY data.
                        if (!zBytes.IsEmpty)
                        {
                            m = new double[sz];
                            Span<byte> b1 = zBytes.Slice(offset * 8, sz * 8);
                            Span<double> bOut = m.AsSpan();
                            ArrayCopyUnsafe(b1, bOut);
                        }
                    }

                    onLoad.Invoke(n, subN, pts, z, m);
                }
            }
        }

        /// <summary>
        /// Point records hold the type followed by X and Y as little-endian doubles; a null shape
        /// becomes Point.NullPoint. The caller must size points to the record count or an
        /// ArgumentException is thrown.
        /// </summary>
        private static void LoadPoints(Memory<byte> shpBytes, Memory<int> records, Point[] points)
        {
            int recordCount = records.Length;
            if (points.Length != recordCount)
                throw new ArgumentException("points must be presized to the expected length.");

            Span<int> spanRecords = records.Span;
            Span<byte> shpSpan = shpBytes.Span;
            for (int n = 0; n < recordCount; n++)
            {
                // Record offsets point at the 8-byte record header, so the shape type starts 8
                // bytes later and the coordinates 4 bytes after that.
                int pos = spanRecords[n] + 8;  // 8 = record header
                int shapeType = IntLE(shpSpan.Slice(pos));
                pos = pos + 4;
                if (shapeType == (int)ShapeType.Null)
                {
                    points[n] = Point.NullPoint;
                    continue;
                }

                points[n] = new Point(DoubleLE(shpSpan.Slice(pos)), DoubleLE(shpSpan.Slice(pos + 8)));
            }
        }

        /// <summary>
        /// Same as LoadPoints, with M read as the third double after X and Y; null records get NaN
        /// for M.
        /// </summary>
        private static void LoadPointsM(Memory<byte> shpBytes, Memory<int> records, Point[] points, double[] m)
        {
            int recordCount = records.Length;
            if (points.Length != recordCount)
                throw new ArgumentException("points must be presized to the expected length.");

            Span<int> spanRecords = records.Span;
            Span<byte> shpSpan = shpBytes.Span;
            for (int n = 0; n < recordCount; n++)
            {
                int pos = spanRecords[n] + 8;  // 8 = record header
                int shapeType = IntLE(shpSpan.Slice(pos));
                pos = pos + 4;
                if (shapeType == (int)ShapeType.Null)
                {
                    points[n] = Point.NullPoint;
                    m[n] = double.NaN;
                    continue;
                }

                points[n] = new Point(DoubleLE(shpSpan.Slice(pos)), DoubleLE(shpSpan.Slice(pos + 8)));
                m[n] = DoubleLE(shpSpan.Slice(pos + 16));
            }
        }

        /// <summary>
        /// Reads X and Y and then Z and M only when the record content, less the 4-byte type, has
        /// room for them. For example, 32 bytes of coordinates give all four values, while 24 bytes
        /// give X, Y and Z and leave M at its default 0. Null records get Point.NullPoint and NaN
        /// for both Z and M.
        /// </summary>
        private static void LoadPointsZM(Memory<byte> shpBytes, Memory<int> records, Point[] points, double[] z, double[] m)
        {
            int recordCount = records.Length;
            if (points.Length != recordCount)
                throw new ArgumentException("points must be presized to the expected length.");

            Span<int> spanRecords = records.Span;
            Span<byte> shpSpan = shpBytes.Span;
            for (int n = 0; n < recordCount; n++)
            {
                int pos = spanRecords[n];
                ParseRecordHeader(shpSpan.Slice(pos), out _, out int contentLen);
                pos = pos + 8;  // 8 = record header

                int shapeType = IntLE(shpSpan.Slice(pos));
                pos = pos + 4;
                contentLen = contentLen - 4;   // Content length includes the 4-byte shape type.
                if (shapeType == (int)ShapeType.Null)
                {
                    points[n] = Point.NullPoint;
                    m[n] = double.NaN;
                    z[n] = double.NaN;
                    continue;
                }

                points[n] = new Point(DoubleLE(shpSpan.Slice(pos)), DoubleLE(shpSpan.Slice(pos + 8)));

                if (contentLen > 16)
                    z[n] = DoubleLE(shpSpan.Slice(pos + 16));

                if (contentLen > 24)
                    m[n] = DoubleLE(shpSpan.Slice(pos + 24));
            }
        }
        /// <summary>
        /// Copies pointCount XY pairs straight into Point structs. It is allowed only on
        /// little-endian hosts, because the file's doubles are little-endian, and throws
        /// NotSupportedException otherwise. The 16-byte stride used by LoadRawData depends on
        /// sizeof(Point) matching two doubles.
        /// </summary>
        static unsafe Point[] ReadPointsXY(Memory<byte> bytes, int pointCount)
        {
            if (BitConverter.IsLittleEndian)
            {
                Point[] pts = new Point[pointCount];
                Memory<byte> data = bytes.Slice(0, pointCount * sizeof(Point));
                ArrayCopyUnsafe(data, pts.AsMemory());
                return pts;
            }
            throw new NotSupportedException("Big-endian systems are not supported.");
        }
        /// <summary>
        /// Span overload used by LoadRawData; it slices pointCount × sizeof(Point) bytes, so a
        /// short span throws instead of reading past the record.
        /// </summary>
        static unsafe Point[] ReadPointsXY(Span<byte> bytes, int pointCount)
        {
            if (BitConverter.IsLittleEndian)
            {
                Point[] pts = new Point[pointCount];
                Span<byte> data = bytes.Slice(0, pointCount * sizeof(Point));
                ArrayCopyUnsafe(data, pts.AsSpan());
                return pts;
            }
            throw new NotSupportedException("Big-endian systems are not supported.");
        }
        #endregion

        #region DBF Metadata
        /// <summary>
        /// Loads a .dbf into a table. It checks the minimum size, parses the field descriptors from
        /// the open stream, builds the columns and then fills every row from a second full read of
        /// the file. Any exception, including one raised while parsing rows, is reported as a DBF
        /// header parse error and leaves attrTable null.
        /// </summary>
        public static OperationResult TryReadDbf(string dbfFilename, out Geospatial.Table? attrTable)
        {
            try
            {
                using (FileStream fs = new FileStream(dbfFilename, FileMode.Open, FileAccess.Read))
                {
                    if (fs.Length < DbfHeaderLength)
                    {
                        attrTable = null;
                        return OperationResult.Fail(FileMessageCodes.GetFileTooSmall(dbfFilename, DbfHeaderLength));
                    }

                    bool result = TryLoadAttributeFieldDefinitions(fs, out DBFField[]? fields, out int recordCount);
                    if (!result)
                    {
                        attrTable = null;
                        return OperationResult.Fail(MessageCodes.GetErrorParsingDBFHeader(dbfFilename));
                    }

                    // Build the table. We have to do this first single threaded because datatablals can't be
                    // constructed in parallel.
                    BuildTable(fields!, out attrTable);

                    // Parse attributes and load them into the table.
                    ReadAttributes(dbfFilename, fields!, attrTable, recordCount);
                    return true;
                }
            }
            catch
            {
                attrTable = null;
                return OperationResult.Fail(MessageCodes.GetErrorParsingDBFHeader(dbfFilename));
            }
        }

        /// <summary>
        /// Reads the 32-byte main header and then the 32-byte field descriptors that follow it. The
        /// record count is an int at byte 4 and the header length a short at byte 8. The field
        /// count excludes the main header and the one terminator byte; for example, a header length
        /// of 97 gives (97 - 32 - 1) / 32 = 2 fields. Each descriptor holds an 11-byte name, a
        /// one-character type at byte 11, a length at byte 16 and a decimal count at byte 17.
        /// </summary>
        private static bool TryLoadAttributeFieldDefinitions(FileStream fs, out DBFField[]? fields, out int recordCount)
        {
            if (fs.Length < DbfHeaderLength)
            {
                fields = null;
                recordCount = 0;
                return false;
            }

            Span<byte> fileHeader = stackalloc byte[DbfHeaderLength];

            int bytesRead = fs.Read(fileHeader);
            if (bytesRead != DbfHeaderLength)
            {
                fields = null;
                recordCount = -1;
                return false;
            }
            recordCount = IntLE(fileHeader.Slice(4));
            int headerLen = LittleEndianShort(fileHeader.Slice(8));
            int recordLen = LittleEndianShort(fileHeader.Slice(10));
            int fieldCount = ((headerLen - DbfHeaderLength - 1) / DbfRecordLength);
            byte decimalSize = fileHeader[28];
            byte codePage = fileHeader[29];

            byte[] fieldHeader = new byte[fieldCount * DbfRecordLength];
            // Fails if the file is too short to hold every descriptor the header length implies,
            // which stops a read past the end.
            if (fs.Length < (fs.Position + fieldHeader.Length))
            {
                fields = null;
                return false;
            }
            bytesRead = fs.Read(fieldHeader, 0, fieldHeader.Length);
            if (bytesRead != fieldHeader.Length)
            {
                fields = null;
                return false;
            }

            fields = new DBFField[fieldCount];
            int curOffset = 0;
            for (int n = 0; n < fieldCount; n++)
            {
                DBFField fld;
                // Names are padded to 11 bytes, so surrounding whitespace and NUL padding are
                // removed before the name becomes a column name.
                fld.Name = Encoding.UTF8.GetString(fieldHeader, curOffset, 11).Trim().Trim('\0');
                fld.TypeID = Encoding.UTF8.GetString(fieldHeader, curOffset + 11, 1);
                fld.Length = fieldHeader[curOffset + 16];
                fld.NumDecimal = fieldHeader[curOffset + 17];
                switch (fld.TypeID)
                {
                    case "I":
                        fld.Type = typeof(int);
                        break;
                    // A numeric field with no decimals is stored as int and parsed by
                    // ParseInteger; with decimals it becomes double and is parsed by ParseNumeric.
                    case "N":
                        fld.Type = fld.NumDecimal > 0 ? typeof(double) : typeof(int);
                        break;
                    case "F":
                    case "B":
                        fld.Type = typeof(double);
                        break;
                    case "L":
                        fld.Type = typeof(bool);
                        break;
                    case "C":
                        fld.Type = typeof(string);
                        break;
                    // Date, memo and any other type letters are kept as trimmed text.
                    default:
                        fld.Type = typeof(string);
                        break;
                }
                fields[n] = fld;
                curOffset = curOffset + DbfHeaderLength;
            }

            return true;
        }

        /// <summary>
        /// Creates one column per field in descriptor order with the CLR type chosen from its type
        /// letter; this runs before any rows exist so that the parallel fill only writes values.
        /// </summary>
        private static void BuildTable(DBFField[] fields, out Geospatial.Table dt)
        {
            dt = new Geospatial.Table();
            for (int n = 0; n < fields.Length; n++)
            {
                DBFField fld = fields[n];
                dt.AddColumn(fld.Name, fld.Type);
            }
        }

        /// <summary>
        /// Data records start right after the descriptors and terminator byte; for example, two
        /// fields give 2 × 32 + 32 + 1 = 97. Each record is one deletion flag byte followed by the
        /// field values back to back, so its length is the sum of field lengths plus 1. colIndex
        /// maps each field to its table column, and -1 marks a field whose column is missing or
        /// read-only, which is skipped.
        /// </summary>
        private static void ReadAttributes(string dbfFilename, DBFField[] fields, Geospatial.Table dt, int rowCount)
        {
            byte[] dbfBytes = File.ReadAllBytes(dbfFilename);
            int numCols = fields.Length;
            // fields are stored after the header.
            int startPos = (numCols * DbfRecordLength) + DbfHeaderLength + 1;
            int sumFieldLen = fields.Sum(a => a.Length);
            int perRecordLength = sumFieldLen + 1;      // +1 for deleted flag.

            int[] colIndex = new int[numCols];

            for (int n = 0; n < numCols; n++)
            {
                colIndex[n] = dt.Columns.FirstIndexOf(col => col.Name == fields[n].Name);
                if (colIndex[n] > -1)
                {
                    // Is the column readonly?
                    if (dt.Columns[colIndex[n]].IsReadOnly)
                        colIndex[n] = -1;
                }
            }

            // Presize.
            dt.PresizeNull(rowCount);
            // Parallel for.
            Utility.Parallel.SmartFor(rowCount, (start, fin) =>
            {
                // Each parallel chunk works out its own starting byte from its first record index,
                // so chunks need no shared cursor. For example, start 4000 with 21-byte records
                // and startPos 97 begins at byte 84097. The chunk's end index fin is inclusive.
                int pos = startPos + (start * perRecordLength);
                Span<byte> s = dbfBytes.AsSpan();
                for (int rec = start; rec <= fin; rec++)
                {
                    // The deletion flag is skipped without being checked, so records marked
                    // deleted are loaded like any other.
                    pos++;  // Skip deleted record flag.

                    object[] row = new object[fields.Length];
                    for (int col = 0; col < fields.Length; col++)
                    {
                        DBFField fld = fields[col];
                        // Values are placed by table column index, not by field position, which
                        // lets skipped fields leave their slot in the row null.
                        int rowBufferCol = colIndex[col];      // The column may not match the position in the buffer. It's an optimization we can do as long as we write the column position.
                        if (rowBufferCol == -1)
                        {
                            pos += fld.Length;      // column not loaded - skip.
                            continue;
                        }

                        if (fld.Type == typeof(double))
                            row[rowBufferCol] = fld.ParseNumeric(dbfBytes, pos);
                        else if (fld.Type == typeof(float))
                            row[rowBufferCol] = (float)fld.ParseNumeric(dbfBytes, pos);
                        else if (fld.Type == typeof(int))
                            row[rowBufferCol] = (int)fld.ParseInteger(s.Slice(pos, fld.Length));
                        else if (fld.Type == typeof(bool))
                        {
                            // A logical field is true for T, t, Y or y and false for F, f, N or n;
                            // any other byte, such as '?' or a space, leaves the value null.
                            byte lb = s[pos];
                            if (lb == (byte)'T' || lb == (byte)'t' || lb == (byte)'Y' || lb == (byte)'y')
                                row[rowBufferCol] = true;
                            else if (lb == (byte)'F' || lb == (byte)'f' || lb == (byte)'N' || lb == (byte)'n')
                                row[rowBufferCol] = false;
                        }
                        else
                        {
                            // Text is trimmed on both sides; a field of only spaces becomes
                            // string.Empty, and text without leading spaces is decoded without
                            // slicing again.
                            Span<byte> sub = s.Slice(pos, fld.Length).TrimEnd((byte)' ');
                            int firstChar = FirstNonSpaceCharacter(sub);
                            if (firstChar == 0)
                                row[rowBufferCol] = Encoding.UTF8.GetString(sub);
                            else if (firstChar == sub.Length)
                                row[rowBufferCol] = string.Empty;
                            else
                                row[rowBufferCol] = Encoding.UTF8.GetString(sub.Slice(firstChar));
                        }

                        // The cursor moves past the field's full fixed width whether or not the
                        // value was parsed, which keeps it lined up with the next field.
                        pos += fld.Length;
                    }
                    // Writes into a row that already exists from the presizing, so the parallel
                    // chunks touch separate row indexes.
                    dt.SetRow(rec, row);
                }
            }, 4000);
        }

        /// <summary>
        /// Reads only the first 100 bytes of the .shp, so the Is*Shapefile checks stay cheap. A
        /// missing file or one under 100 bytes gives a failed result with a file message; an
        /// invalid header gives the SHP header error.
        /// </summary>
        public static OperationResult TryParseShapefileHeader(string shpFilename, out ShapefileHeader? header)
        {
            if (!File.Exists(shpFilename))
            {
                header = null;
                return OperationResult.Fail(FileMessageCodes.GetFileNotFound(shpFilename));
            }
            using (FileStream fs = new FileStream(shpFilename, FileMode.Open, FileAccess.Read))
            {
                if (fs.Length < 100)
                {
                    header = null;
                    return OperationResult.Fail(FileMessageCodes.GetFileTooSmall(shpFilename, 100));
                }

                Span<byte> shpBytes = stackalloc byte[100];

                int bytesRead = fs.Read(shpBytes);
                if (bytesRead != shpBytes.Length)
                {
                    header = null;
                    return OperationResult.Fail(MessageCodes.GetErrorParsingShpHeader(shpFilename));
                }

                if (TryParseShapefileHeaderInternal(shpBytes, out header))
                    return OperationResult.Success();
                else
                    return OperationResult.Fail(MessageCodes.GetErrorParsingShpHeader(shpFilename));
            }
        }

        /// <summary>
        /// Validates the fixed 100-byte header: magic number 9994 big-endian at byte 0, five
        /// reserved ints at bytes 4 to 20 that must be zero, and version 1000 little-endian at byte
        /// 28. It then records the file length (big-endian words, doubled), the shape type code at
        /// byte 32 and the XY bounding box at bytes 36 to 67. The Z and M ranges at bytes 68 to 99
        /// are not read.
        /// </summary>
        private static bool TryParseShapefileHeaderInternal(Span<byte> shpBytes, out ShapefileHeader? header)
        {
            if (shpBytes.Length < 100)
            {
                header = null;
                return false;
            }

            // Check magic number
            int magicNumber = IntBE(shpBytes);
            if (magicNumber != 9994)
            {
                header = null;
                return false;
            }

            // Check reserved ints
            int pos;
            // Checks the five ints at 4, 8, 12, 16 and 20; endianness does not matter because only
            // zero is accepted.
            for (pos = 4; pos <= 20; pos += 4)
            {
                int reservedVal = IntLE(shpBytes.Slice(pos));
                if (reservedVal != 0)
                {
                    header = null;
                    return false;
                }
            }

            header = new ShapefileHeader();
            int fileLengthInWords = IntBE(shpBytes.Slice(24));
            header.FileLength = fileLengthInWords * 2;     // as bytes.
            int version = IntLE(shpBytes.Slice(28));
            if (version != 1000)
            {
                header = null;
                return false;
            }
            header.ShpTypeCode = IntLE(shpBytes.Slice(32));
            double xmin = DoubleLE(shpBytes.Slice(36));
            double ymin = DoubleLE(shpBytes.Slice(44));
            double xmax = DoubleLE(shpBytes.Slice(52));
            double ymax = DoubleLE(shpBytes.Slice(60));
            // The file stores xmin, ymin, xmax, ymax, while the Extent constructor takes xmin,
            // xmax, ymin, ymax, so the arguments are reordered here.
            header.CachedExtent = new Extent(xmin, xmax, ymin, ymax);
            return true;
        }
        #endregion

        #region Low level
        /// <summary>
        /// Thin wrappers over BinaryPrimitives that read from the start of the span; a span shorter
        /// than the value throws ArgumentOutOfRangeException, which the read paths above rely on to
        /// stop on truncated data.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        private static int IntBE(ReadOnlySpan<byte> bytes) =>
            BinaryPrimitives.ReadInt32BigEndian(bytes);
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        private static int IntLE(ReadOnlySpan<byte> bytes) =>
            BinaryPrimitives.ReadInt32LittleEndian(bytes);
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        private static short LittleEndianShort(ReadOnlySpan<byte> bytes) =>
            BinaryPrimitives.ReadInt16LittleEndian(bytes);
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        private static double DoubleLE(ReadOnlySpan<byte> bytes) =>
            BinaryPrimitives.ReadDoubleLittleEndian(bytes);
        /// <summary>
        /// Bounds-checked slice that returns an empty span when the requested range would run past
        /// the end; LoadRawData uses it to treat missing Z or M sections as absent.
        /// </summary>
        private static Span<byte> TrySlice(Span<byte> b, int start, int ct)
        {
            if (start + ct <= b.Length)
                return b.Slice(start, ct);
            return Span<byte>.Empty;
        }

        /// <summary>
        /// Parses both big-endian fields of an SHP record header and converts the content length
        /// from words to bytes; for example, 10 words is 20 bytes, the size of a Point record's
        /// type plus X and Y.
        /// </summary>
        private static void ParseRecordHeader(ReadOnlySpan<byte> recordBytes, out int recordNumber, out int contentLen)
        {
            recordNumber = IntBE(recordBytes);
            contentLen = IntBE(recordBytes.Slice(4)) * 2;
        }
        #endregion
        #endregion
        /// <summary>
        /// Shared by every static method and by the nested DBFField parser to report warnings such
        /// as rejected features, skipped parts and malformed records.
        /// </summary>
        private static readonly ILogger _logger = LogHelper.GetLogger(nameof(ShapefileWriter));
    }
}
