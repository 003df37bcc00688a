/*
 * Reads an OGR layer's features in one of two ways. One gives a list of ComplexPolygonCollection
 * objects, optionally copying attributes into a caller's table; the other gives a new DataTable
 * with an optional geometry column. OGR field types are mapped to .NET types through a name table,
 * and field definitions are fetched once and cached per index. Polygon geometry is converted ring
 * by ring into Polygon objects and assembled by ComplexPolygon. Both readers walk the layer with
 * GetNextFeature and call ResetReading when done.
 */
using Geospatial.Vectors;
using OSGeo.OGR;
using System;
using System.Collections.Generic;
using System.Data;
using Utility.Progress;

namespace Geospatial.GDALAssist.Vectors
{
    /// <summary>
    /// Wraps an Ogr <see cref="OSGeo.OGR.Layer"/> with a streaming <see cref="IEnumerable{T}"/> API.
    /// Instantiated by calling to <see cref="VectorDataset.OpenLayer(string)"/> or <see cref="VectorDataset.GetLayers"/>.
    /// Must be <see cref="Dispose()"/>'d when finished.
    /// </summary>
    public sealed class VectorLayer : IDisposable
    {
        #region Fields & Properties

        /// <summary>
        /// The wrapped OGR layer. It is disposed in Dispose and, for SQL results, also released
        /// through _srcDs.
        /// </summary>
        private readonly Layer _lyr;
        /// <summary>
        /// Set only by the SQL constructor, because OGR result-set layers are released through the
        /// DataSource that produced them.
        /// </summary>
        private readonly DataSource _srcDs;
        /// <summary>
        /// Fetched once at construction and reused for field and geometry-type queries; it is
        /// disposed with the layer.
        /// </summary>
        private readonly FeatureDefn _lyrDefinition;
        private readonly bool _isSqlQuery;
        #endregion

        #region Constructors

        internal VectorLayer(Layer lyr)
        {
            _lyr = lyr;
            _lyrDefinition = _lyr.GetLayerDefn();
            _isSqlQuery = false;
        }

        /// <summary>
        /// Chains to the single-argument constructor for the layer and definition, then records
        /// whether Dispose must release a result set.
        /// </summary>
        internal VectorLayer(Layer lyr, DataSource ds, bool isSqlQuery) : this(lyr)
        {
            _isSqlQuery = isSqlQuery;
            _srcDs = ds;
        }

        #endregion

        #region Layer Descriptions
        
        public string GetName() => _lyr.GetName();

        /// <summary>
        /// Passes force=1, so OGR counts features even when that needs a full scan, and the count
        /// honours any active spatial filter.
        /// </summary>
        public long GetFeatureCount() => _lyr.GetFeatureCount(1);

        public int GetFieldCount() => _lyrDefinition.GetFieldCount();
        public string GetFieldName(int idx) => EnsureField(idx).GetName();

        public string GetFieldTypeName(int idx) => EnsureField(idx)?.GetTypeName();

        /// <summary>
        /// Maps OGR field type names to .NET types. Unlisted names, such as the list types, make
        /// GetFieldType return null, which GetTable turns into object columns.
        /// </summary>
        private static readonly Dictionary<string, Type> TypeMap = new Dictionary<string, Type>()
        {
            { "String", typeof(string) },
            { "Int", typeof(int) },
            { "Integer", typeof(int) },
            { "Long", typeof(long) },
            { "Real", typeof(double) },
            { "DateTime", typeof(DateTime) }
        };

        public Type GetFieldType(int idx)
        {
            string typeName = GetFieldTypeName(idx);

            TypeMap.TryGetValue(typeName, out Type t);

            return t;
        }

        /// <summary>
        /// Pairs each field name with its mapped type in field-index order; GetTable relies on this
        /// order matching the field indexes.
        /// </summary>
        public List<KeyValuePair<string, Type>> GetAllFields()
        {
            int fCount = GetFieldCount();
            var fields = new List<KeyValuePair<string, Type>>(fCount);

            for (int i = 0; i < fCount; i++)
            {
                fields.Add(new KeyValuePair<string, Type>(GetFieldName(i), GetFieldType(i)));
            }

            return fields;
        }

        /// <summary>
        /// Returns the mapped type of every field, by field index.
        /// </summary>
        public Type[] GetFieldIntKeys()
        {
            int fCount = GetFieldCount();
            var types = new Type[fCount];

            for (int i = 0; i < fCount; i++)
            {
                types[i] = GetFieldType(i);
            }

            return types;
        }

        /// <summary>
        /// Cache of field definitions by index, filled by EnsureField and disposed in Dispose.
        /// </summary>
        private readonly Dictionary<int, FieldDefn> _fields = new Dictionary<int, FieldDefn>();

        /// <summary>
        /// For future potential optimizations (and random access) this class caches field references.
        /// This method checks the field cache for the value, otherwise it takes the performance hit to find it and store it for later reference.
        /// </summary>
        private FieldDefn EnsureField(int idx)
        {
            // The lock makes check-then-add atomic, so two threads cannot both fetch the same
            // index and then throw on the duplicate key.
            lock (_fields)
            {
                if (_fields.TryGetValue(idx, out FieldDefn fDef))
                    return fDef;

                fDef = _lyrDefinition.GetFieldDefn(idx);
                _fields.Add(idx, fDef);

                return fDef;
            }
        }

        public VectorType GetGeometryType()
        {
            var typeCode = _lyrDefinition.GetGeomType();

            return VectorTypeHelpers.Parse(typeCode);
        }

        #endregion

        #region Read

        /// <summary>
        /// Returns null, not an empty list, unless the layer's geometry type is a polygon
        /// collection. Features without geometry are skipped for both the list and dtStructure. An
        /// exception on one feature is reported and reading moves on.
        /// </summary>
        public List<ComplexPolygonCollection> ReadFeaturesAsPolygonCollections(Extent filterExtent, DataTable dtStructure = null, ProgressReporter prog = null)
        {
            if (prog == null) prog = ProgressReporter.None();

            VectorType gType = GetGeometryType();
            if (gType != VectorType.PolygonCollection)
            {
                return null;
            }

            // Restricts reading to features intersecting the rectangle; the filter is cleared
            // again after the loop.
            _lyr.SetSpatialFilterRect(filterExtent.MinX, filterExtent.MinY, filterExtent.MaxX, filterExtent.MaxY);

            int total = (int)GetFeatureCount();
            // Counting may move some drivers' read cursor (OpenFileGDB does), so reading restarts.
            _lyr.ResetReading();
            var intersectedPolys = new List<ComplexPolygonCollection>();
            int blankPolys = 0;
            int fNumber = 0;
            Feature ft;
            while (true)
            {
                // Progress divides the last feature ID by the count, so it is approximate: FID 50
                // of 200 reports 25, and the figure can pass 100 when IDs exceed the count.
                if (total > 0) prog.ReportProgress(fNumber * 100 / total); 
                try
                {
                    using (ft = _lyr.GetNextFeature())
                    {
                        if (ft == null) break;

                        fNumber = (int)ft.GetFID();

                        using (var geom = ft.GetGeometryRef())
                        {
                            if (geom == null)
                            {
                                continue;
                            }

                            var pg = BuildPolygonCollection(geom, prog);
                            // Empty results count as rejected but are still added, keeping list
                            // positions matched with table rows.
                            if (pg == null || pg.Count == 0)
                            {
                                blankPolys++;
                            }
                            if (dtStructure != null)
                            {
                                
                                var dr = dtStructure.NewRow();
                                for (int i = 0; i < dtStructure.Columns.Count; i++)
                                {
                                    // Each column is filled from the feature field of the same
                                    // name, converted by SwitchType according to the column's
                                    // DataType.
                                    dr[i] = SwitchType(ft, ft.GetFieldIndex(dtStructure.Columns[i].ColumnName), dtStructure.Columns[i].DataType);
                                }
                                dtStructure.Rows.Add(dr);
                            }
                            intersectedPolys.Add(pg);
                        }
                    }
                }
                catch (Exception e)
                {
                    prog.ReportError("Feature could not be read. " + e.Message);
                    continue;
                }
            }
            // Resetting and clearing the filter leaves the layer unrestricted and back at the
            // start for the next read.
            _lyr.ResetReading();
            _lyr.SetSpatialFilter(null);

            if (blankPolys > 0)
            {
                prog.ReportMessage(blankPolys.ToString() + "/" + total.ToString() + " rejected due to geometry issues.", MessageType.ErrorMsg);
            }

            return intersectedPolys;
        }

        /// <summary>
        /// Never returns null. A multi-polygon yields one entry per part that builds, a single
        /// polygon yields at most one, and any other geometry yields an empty collection.
        /// </summary>
        private ComplexPolygonCollection BuildPolygonCollection(Geometry geom, ProgressReporter reporter = null)
        {
            if (reporter == null) reporter = ProgressReporter.None();

            // Build Complex Polygon
            ComplexPolygonCollection cpgs = new ComplexPolygonCollection();
            var geoType = geom.GetGeometryType();
            var tVal = VectorTypeHelpers.Parse(geoType);
            if (tVal == VectorType.PolygonCollection)
            {
                int polyCount = geom.GetGeometryCount();
                for (int i = 0; i < polyCount; i++)
                {
                    using (Geometry pg = geom.GetGeometryRef(i))
                    {
                        ComplexPolygon buildPoly = BuildPolygon(pg, reporter);
                        if (buildPoly != null)
                        {
                            cpgs.Add(buildPoly);
                        }
                    }
                }
                return cpgs;
            }
            else if (tVal == VectorType.Polygon)
            {
                ComplexPolygon buildPoly = BuildPolygon(geom, reporter);
                if (buildPoly != null)
                {
                    cpgs.Add(buildPoly);
                }
                return cpgs;
            }
            else
            {
                return cpgs;
            }
        }

        /// <summary>
        /// Converts each ring or line-string of a polygon into a Polygon, skipping parts of other
        /// types or with no points, then passes all rings to
        /// ComplexPolygon.TryCreateComplexPolygon. Null comes back for a non-polygon, a polygon
        /// without parts, or a failed build.
        /// </summary>
        private ComplexPolygon BuildPolygon(Geometry geom, ProgressReporter reporter = null)
        {
            if (reporter == null) reporter = ProgressReporter.None();

            if (VectorTypeHelpers.Parse(geom.GetGeometryType()) == VectorType.Polygon)
            {
                int pgParts = geom.GetGeometryCount();
                if (pgParts == 0)
                {
                    reporter.ReportError("Polygon contains no sub-geometries. Expected 1+ linear ring(s).");
                    return null;
                }
                // One two-element buffer is reused for every GetPoint_2D call.
                double[] pt = new double[2];
                var polys = new List<Polygon>();

                Geometry lr;
                for (int i = 0; i < pgParts; i++)
                {
                    using (lr = geom.GetGeometryRef(i))
                    {
                        var geomType = lr.GetGeometryType();
                        if (geomType != wkbGeometryType.wkbLinearRing && geomType != wkbGeometryType.wkbLineString)
                        {
                            reporter.ReportError("Polygon subfeature didn't contain a linear ring or line-string: " + geomType.ToString());
                            continue;
                        }
                        int pcount = lr.GetPointCount();
                        if (pcount == 0)
                        {
                            reporter.ReportError("Warning: Linear Ring has 0 points.");
                            continue;
                        }
                        // The last point is dropped because OGR rings repeat the first point to
                        // close; a square stored as 5 points gives 4 vertices.
                        var lrp = new Polygon(pcount - 1);
                        for (int j = 0; j < pcount - 1; j++)
                        {
                            lr.GetPoint_2D(j, pt);
                            lrp.Add(pt[0], pt[1]);
                        }
                        polys.Add(lrp);
                    }
                }
                return ComplexPolygon.TryCreateComplexPolygon(polys, out var cpg, reporter) ? cpg : null;
            }
            else
            {
                reporter.ReportError("Geometry was not a polygon type");
                return null;
            }
        }

        /// <summary>
        /// Builds a DataTable named after the layer with one column per field, typed by TypeMap or
        /// as object when unmapped. A leading Feature column is added when geometry is requested, a
        /// geometry column exists and the type is supported. Reads from the current cursor to the
        /// end, then resets.
        /// </summary>
        public DataTable GetTable(bool instantiateGeometry, ProgressReporter prog = null)
        {
            if(prog == null) prog = ProgressReporter.None();
            var dt = new DataTable(GetName());

            var types = GetFieldIntKeys();
            string geomCol = _lyr.GetGeometryColumn();

            var vType = GetGeometryType();
            var isVecTypeSupported = VectorReadIsSupported(vType);
            bool readGeomCol = instantiateGeometry && isVecTypeSupported && !string.IsNullOrEmpty(geomCol);
            int columnOffset = 0;

            if (readGeomCol)
            {
                // The Feature column sits at index 0, so every field column is shifted by
                // columnOffset.
                columnOffset++;
                dt.Columns.Add("Feature", typeof(object));
            }

            var fields = GetAllFields();

            foreach (var f in fields)
            {
                dt.Columns.Add(f.Key, f.Value ?? typeof(object));
            }


            // Force flag 0 lets the driver return -1 instead of scanning, which the progress check
            // below treats as unknown.
            long total = _lyr.GetFeatureCount(0);
            long count = 0;

            Feature ft = _lyr.GetNextFeature();
            while (ft != null)
            {
                var dr = dt.NewRow();
                for (int i = 0; i < types.Length; i++)
                {

                    // A field whose name equals the geometry column's is left unset in the row.
                    if (fields[i].Key == geomCol) continue;
                    dr[i + columnOffset] = SwitchType(ft, i, fields[i].Value);
                }

                if (readGeomCol)
                {
                    dr["Feature"] = TryReadGeometry(ft, vType, prog);
                }
                dt.Rows.Add(dr);
                // Disposing each feature before fetching the next keeps only one feature alive at
                // a time.
                ft.Dispose();
                ft = _lyr.GetNextFeature();

                // Reports every 100 features when the total is known: 300 read of 1200 gives 25.
                if (++count % 100L != 0L || total <= 0L) continue;
                prog.ReportProgress((int)(100L * count / total));
            }

            _lyr.ResetReading();
            prog.ReportProgress(100);
            return dt;
        }

        /// <summary>
        /// Builds geometry matching the layer type. A missing geometry gives null, and an
        /// unsupported type reports an error and gives null.
        /// </summary>
        private object TryReadGeometry(Feature ft, VectorType vecType, ProgressReporter prog)
        {
            switch (vecType)
            {
                case VectorType.PolygonCollection:
                    using (var geom = ft.GetGeometryRef())
                    {
                        if (geom == null) return null;
                        return BuildPolygonCollection(geom, prog);
                    }
                case VectorType.Polygon:
                    using (var geom = ft.GetGeometryRef())
                    {
                        if (geom == null) return null;
                        return BuildPolygon(geom, prog);
                    }

                default:
                    prog.ReportError("Vector Read not supported for " + vecType.ToString());
                    return null;
            }
        }

        private bool VectorReadIsSupported(VectorType vecType)
        {
            switch (vecType)
            {
                case VectorType.PolygonCollection:
                case VectorType.Polygon:
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Reads field colID with the OGR getter that matches the requested .NET type, and returns
        /// null for any other type. The float and array branches serve dtStructure column types
        /// passed in by callers, since TypeMap yields only string, int, long, double and DateTime.
        /// </summary>
        private object SwitchType(Feature ft, int colID, Type t)
        {
            if (t == typeof(int)) return ft.GetFieldAsInteger(colID);
            if (t == typeof(long)) return ft.GetFieldAsInteger64(colID);
            if (t == typeof(DateTime))
            {
                ft.GetFieldAsDateTime(colID, out var y, out var m, out var d, out var h, out var mi, out var s, out var f);
                // Splits fractional seconds into whole seconds and milliseconds: 12.5 becomes 12
                // and 500.
                var sec = (int)Math.Floor(s);
                var ms = (int)Math.Round((s - sec) * 1000);

                // An all-zero date and time is returned as DBNull, since DateTime cannot hold year
                // 0.
                if (y == 0 && m == 0 && d == 0 && h == 0 && mi == 0 && s == 0)
                    return DBNull.Value;

                return new DateTime(y, m, d, h, mi, sec, ms);
            }
            // A float request still returns a boxed double.
            if (t == typeof(float)) return ft.GetFieldAsDouble(colID);
            if (t == typeof(double)) return ft.GetFieldAsDouble(colID);
            if (t == typeof(double[])) return ft.GetFieldAsDoubleList(colID, out var _);
            if (t == typeof(int[])) return ft.GetFieldAsIntegerList(colID, out var _);
            if (t == typeof(string)) return ft.GetFieldAsString(colID);
            if (t == typeof(string[])) return ft.GetFieldAsStringList(colID);

            return null; 
        }

        #endregion

        /// <summary>
        /// Cached projection, set by GetProjection on the first call that finds a spatial
        /// reference.
        /// </summary>
        private Projection _nativeProjection;

        /// <summary>
        /// Parses and returns the projection from the datasource.
        /// </summary>
        /// <returns>If the source contains no projection or it is invalid, this function returns null.</returns>
        public Projection GetProjection()
        {
            // The spatial reference is disposed once the Projection is built. A layer without one
            // is not cached, so it is queried again on every call.
            if (_nativeProjection != null) return _nativeProjection;
            var spRef = _lyr.GetSpatialRef();

            if (spRef == null) return null;
            _nativeProjection = new Projection(spRef);

            spRef.Dispose();

            return _nativeProjection;
        }
        
        /// <summary>
        /// Disposes the cached field definitions, then releases a SQL result set back to its
        /// DataSource, then disposes the definition and the layer.
        /// </summary>
        public void Dispose()
        {
            foreach (var kv in _fields)
            {
                kv.Value.Dispose();
            }

            if (_isSqlQuery) _srcDs?.ReleaseResultSet(_lyr);

            _lyrDefinition.Dispose();
            _lyr.Dispose();
        }
    }
}
