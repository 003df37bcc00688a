/*
 * Opens an OGR vector source without update access and exposes its layers, SQL queries and table
 * summaries. The constructor checks that the path exists as a file or folder, opens it through
 * Ogr.OpenShared and fetches its driver, throwing if either step fails. Layers are handed out as
 * VectorLayer wrappers. GetSummary reads chosen layers into a DataSet, and the nested stats
 * classes count nulls and distinct values per column of that DataSet. Disposing the dataset
 * releases the data source and then the driver.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Diagnostics;
using Utility.Progress;
using OSGeo.OGR;
using Geospatial.Vectors;
using System.Collections;
using System.Diagnostics.CodeAnalysis;
#nullable enable

namespace Geospatial.GDALAssist.Vectors;
public sealed class VectorDataset : IDisposable
{
    private readonly DataSource _srcDs;
    private readonly Driver _srcDrv;

    /// <summary>
    /// Runs GDALSetup.EnsureInitialized once, before the first use of this type.
    /// </summary>
    static VectorDataset()
    {
        GDALSetup.EnsureInitialized();
    }

    public string Filename { get; }

    public VectorDataset(string filename)
    {
        // Folders pass this check too, so directory-based sources can be opened.
        if (!File.Exists(filename) && !Directory.Exists(filename))
            throw new FileNotFoundException(filename);

        Filename = filename;

        // The second argument, 0, opens the source without update access.
        _srcDs = Ogr.OpenShared(filename, 0);
        if (_srcDs == null)
            throw new Exception("OGR could not open file " + filename);

        _srcDrv = _srcDs.GetDriver();
        if (_srcDrv == null)
            throw new Exception("Driver could not be opened, OGR may not support this vector format.");
    }

    public int LayerCount() => _srcDs.GetLayerCount();

    /// <summary>
    /// Each call creates a new wrapper; the callers in this class dispose it with using.
    /// </summary>
    public VectorLayer GetLayer(int lyrIdx) => new VectorLayer(_srcDs.GetLayerByIndex(lyrIdx));

    public VectorLayer GetLayer(string layerName) => new VectorLayer(_srcDs.GetLayerByName(layerName));

    public List<string?> GetLayerNames()
    {
        var count = LayerCount();
        var outList = new List<string?>(count);
        for (int i = 0; i < count; i++)
            using (var lyr = GetLayer(i))
                outList.Add(lyr?.GetName());
        return outList;
    }


    /// <summary>
    /// Opens the file and reports its layer count as Info messages. For each layer it reports the
    /// name, position, geometry type, feature count and every field, disposing the layer before
    /// moving to the next.
    /// </summary>
    public static void GetInfo(string filename, ProgressReporter? prog = null)
    {
        prog ??= ProgressReporter.None();

        using (var ds = new VectorDataset(filename))
        {
            prog.ReportMessage("File: " + filename, MessageType.Info);
            int lyrCount = ds.LayerCount();
            prog.ReportMessage("Layers: " + lyrCount.ToString(), MessageType.Info);
            for (int l = 0; l < lyrCount; l++)
            {
                prog.ReportMessage("", MessageType.Info);
                using (var lyr = ds.GetLayer(l))
                {
                    prog.ReportMessage("  Layer Name: " + lyr.GetName() + " (" + (l + 1).ToString() + "/" + lyrCount.ToString() + ")", MessageType.Info);
                    prog.ReportMessage("    Geometry Type: " + lyr.GetGeometryType().ToString(), MessageType.Info);
                    int numFeats = (int)lyr.GetFeatureCount();
                    prog.ReportMessage("    " + numFeats.ToString() + " Features", MessageType.Info);
                    prog.ReportMessage("    Fields:", MessageType.Info);
                    foreach (var fld in lyr.GetAllFields())
                    {
                        prog.ReportMessage("      " + fld.Key.ToString() + ": " + (fld.Value?.ToString()), MessageType.Info);
                    }
                }

            }
        }
    }

    /// <summary>
    /// With an extent, the query gets a closed ring through the extent's four corners as its
    /// spatial filter, and the ring is disposed once ExecuteSQL returns. Returns null when OGR
    /// gives back no layer.
    /// </summary>
    public VectorLayer? ExecuteSQL(string sql, Extent? extent = null)
    {
        OSGeo.OGR.Layer? layer = null;
        if (extent != null)
        {
            var ext = extent.Value;
            using (var geo = new Geometry(wkbGeometryType.wkbLinearRing))
            {
                geo.AddPoint_2D(ext.UpperLeft.X, ext.UpperLeft.Y);
                geo.AddPoint_2D(ext.LowerLeft.X, ext.LowerLeft.Y);
                geo.AddPoint_2D(ext.LowerRight.X, ext.LowerRight.Y);
                geo.AddPoint_2D(ext.UpperRight.X, ext.UpperRight.Y);
                // Repeating the first corner closes the ring.
                geo.AddPoint_2D(ext.UpperLeft.X, ext.UpperLeft.Y);
                layer = _srcDs.ExecuteSQL(sql, geo, null);
            }
        }
        else
            layer = _srcDs.ExecuteSQL(sql, null, null);

        if (layer == null) return null;
        // Unlike the layers from GetLayer, this wrapper also receives the data source and a true
        // flag.
        return new VectorLayer(layer, _srcDs, true);
    }

    /// <summary>
    /// Reads the chosen layers without instantiating geometry, then computes per-table and
    /// per-column statistics over the result.
    /// </summary>
    public DataSetStats ReadComputeStats(
    IList<string>? tableNames = null,
    ProgressReporter? prog = null)
    {
        var ds = GetSummary(false, tableNames, prog);
        return DataSetStats.ComputeFrom(ds);
    }
    /// <summary>
    /// Builds a DataSet named after the file without its extension, so roads.gpkg gives 'roads'. It
    /// adds one table per layer whose name appears in tableNames, compared without regard to case
    /// in the current culture; a null tableNames reads every layer.
    /// </summary>
    public DataSet GetSummary(bool instantiateGeometry,
        IList<string>? tableNames = null, ProgressReporter? prog = null)
    {
        prog ??= ProgressReporter.None();

        prog.ReportMessage("File: " + Filename, MessageType.Info);

        DataSet outDS = new DataSet(Path.GetFileNameWithoutExtension(Filename));
        int lyrCount = LayerCount();
        prog.ReportMessage("Total Layers: " + lyrCount.ToString(), MessageType.Info);
        for (int i = 0; i < lyrCount; i++)
        {
            using (var lyr = GetLayer(i))
            {
                string? name = lyr.GetName();
                if (tableNames == null || tableNames.Contains(name, StringComparer.CurrentCultureIgnoreCase))
                {
                    prog.ReportMessage("  Reading '" + name + "' (" + (i + 1).ToString() + "/" + lyrCount.ToString() + ")", MessageType.Info);
                    outDS.Tables.Add(lyr.GetTable(instantiateGeometry, prog));
                }
                else
                {
                    prog.ReportMessage("  Skipping '" + name + "' (" + (i + 1).ToString() + "/" + lyrCount.ToString() + ")", MessageType.Info);
                }
            }
        }

        return outDS;
    }

    public void Dispose()
    {
        _srcDs?.Dispose();
        _srcDrv?.Dispose();
    }

    /// <summary>
    /// Pairs a DataSet with one DataTableStats per table, in table order.
    /// </summary>
    [DebuggerDisplay("{ToString()}")]
    public class DataSetStats
    {
        public DataSet DataSet { get; }
        public string DataSetName => DataSet.DataSetName;
        public List<DataTableStats> TableStats { get; }
        public DataSetStats(DataSet ds, List<DataTableStats> stats)
        {
            DataSet = ds;
            TableStats = stats;
        }

        public static DataSetStats ComputeFrom(DataSet ds)
        {
            var tableStats = new List<DataTableStats>();
            for (int i = 0; i < ds.Tables.Count; i++)
                tableStats.Add(DataTableStats.ComputeFrom(ds.Tables[i]));
            return new DataSetStats(ds, tableStats);
        }

        /// <summary>
        /// Matches without regard to case under the invariant culture and returns the first match,
        /// or null if there is none.
        /// </summary>
        public DataTableStats? GetTable(string name)
        {
            return TableStats.FirstOrDefault((ts) => ts.Name.Equals(name, StringComparison.InvariantCultureIgnoreCase));
        }

        public override string ToString() => DataSetName + ": " + DataSet.Tables.Count.ToString() + " Tables";
    }

    [DebuggerDisplay("{ToString()}")]
    public class DataTableStats
    {
        public DataTable Table { get; }
        public string Name => Table.TableName;
        public int ColumnCount => Table.Columns.Count;
        public int RowCount => Table.Rows.Count;

        public List<DataColumnStats> ColumnStats { get; }

        public DataTableStats(DataTable table, List<DataColumnStats> colStats)
        {
            Table = table;
            ColumnStats = colStats;
        }

        /// <summary>
        /// Builds one DataColumnStats per column, in column order.
        /// </summary>
        public static DataTableStats ComputeFrom(DataTable table)
        {
            var colStats = new List<DataColumnStats>();
            for (int c = 0; c < table.Columns.Count; c++)
                colStats.Add(DataColumnStats.Compute(table, table.Columns[c].ColumnName));

            return new DataTableStats(table, colStats);
        }

        public DataColumnStats? GetColumn(string name)
        {
            return ColumnStats.FirstOrDefault((ts) => ts.Name.Equals(name, StringComparison.InvariantCultureIgnoreCase));
        }

        public override string ToString() => Name + ": " + RowCount.ToString() + " Rows & " + ColumnCount.ToString() + " Columns";
    }

    [DebuggerDisplay("{ToString()}")]
    public class DataColumnStats
    {
        public string Name { get; }
        public Type Type { get; }
        public int DBNullCount { get; }
        public Dictionary<object, int> ValueCounter { get; }
        public DataColumnStats(string name, Type type, int dbNullCount, Dictionary<object, int> valueCounter)
        {
            Name = name;
            Type = type;
            DBNullCount = dbNullCount;
            ValueCounter = valueCounter;
        }

        /// <summary>
        /// Counts DBNull cells separately and tallies every other value by object equality, so
        /// equal boxed values share one key. For example, the column values 3, DBNull, 3, 5 give
        /// DBNullCount 1 and ValueCounter {3: 2, 5: 1}.
        /// </summary>
        public static DataColumnStats Compute(DataTable table, string colName)
        {
            DataColumn col = table.Columns[colName];
            Dictionary<object, int> counter = new Dictionary<object, int>();
            int nullCntr = 0;
            for (int r = 0; r < table.Rows.Count; r++)
            {
                object value = table.Rows[r][col];
                if (Convert.IsDBNull(value))
                {
                    nullCntr++;
                    continue;
                }

                if (counter.TryGetValue(value, out int cnt))
                    counter[value] = cnt + 1;
                else counter[value] = 1;
            }
            return new DataColumnStats(colName, col.DataType, nullCntr, counter);
        }

        /// <summary>
        /// The unique count leaves out DBNull cells.
        /// </summary>
        public override string ToString() => Name + ": " + ValueCounter.Count.ToString() + " Unique Values";
    }
}
