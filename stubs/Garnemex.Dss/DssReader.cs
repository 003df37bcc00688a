// Stand-in for the DSS library (not to be had): reads the records of a plain text file of its own.
//
// File format: a line holding a pathname "/A/B/C/D/E/F/" starts a record; the lines after it, up to
// the next pathname, are "Key: value" (blank lines and lines starting with '#' are skipped).
// Every record has "Type:" (Grid, TimeSeries, RegularTimeSeries or PairedData). The other keys are
// the property names of Grid, TimeSeries and PairedData; numbers use the invariant culture,
// arrays are separated by spaces, times are ISO 8601 ("2000-01-01T01:00:00"), and each curve
// of paired data has its own "Values:" line.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace Garnemex.Dss
{
    public class DssReader : IDisposable
    {
        public enum MethodID
        {
            MTHD_AVAILABLE
        }

        public enum LevelID
        {
            LEVEL_AVAILABLE
        }

        private readonly List<(DssPath Path, Dictionary<string, List<string>> Keys)> _records;

        public string Filename { get; }

        /// <summary>This stand-in's text format has one version.</summary>
        public const int FileFormatVersion = 1;

        public int GetDSSFileVersion() => FileFormatVersion;

        public DssReader(string filename, MethodID method, LevelID level) : this(filename, 0)
        {
        }

        public DssReader(string filename, int messageLevel)
        {
            if (!File.Exists(filename)) throw new FileNotFoundException("DSS file not found.", filename);
            Filename = filename;
            _records = Parse(File.ReadAllLines(filename));
        }

        private static List<(DssPath, Dictionary<string, List<string>>)> Parse(string[] lines)
        {
            var records = new List<(DssPath, Dictionary<string, List<string>>)>();
            Dictionary<string, List<string>> keys = null;
            foreach (var raw in lines)
            {
                var line = raw.Trim();
                if (line.Length == 0 || line.StartsWith("#")) continue;
                if (line.StartsWith("/"))
                {
                    keys = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);
                    records.Add((new DssPath(line), keys));
                    continue;
                }
                int colon = line.IndexOf(':');
                if (keys == null || colon < 0) throw new FormatException("Not a DSS record line: " + line);
                string key = line.Substring(0, colon).Trim();
                if (!keys.TryGetValue(key, out var values)) keys[key] = values = new List<string>();
                values.Add(line.Substring(colon + 1).Trim());
            }
            foreach (var (path, k) in records)
            {
                path.RecordType = Enum.TryParse(Get(k, "Type"), true, out RecordType rt) ? rt : RecordType.Unknown;
            }
            return records;
        }

        private static string Get(Dictionary<string, List<string>> keys, string key, string dflt = "")
        {
            return keys.TryGetValue(key, out var v) ? v[v.Count - 1] : dflt;
        }

        private static double[] Numbers(string text)
        {
            return text.Split((char[])null, StringSplitOptions.RemoveEmptyEntries)
                .Select(s => double.Parse(s, CultureInfo.InvariantCulture)).ToArray();
        }

        private static float Float(Dictionary<string, List<string>> keys, string key, float dflt)
        {
            var s = Get(keys, key, null);
            return s == null ? dflt : float.Parse(s, CultureInfo.InvariantCulture);
        }

        private static int Int(Dictionary<string, List<string>> keys, string key)
        {
            return int.Parse(Get(keys, key, "0"), CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// With condensed, the time-series blocks that differ only in their D part make one entry.
        /// </summary>
        public DssPathCollection GetCatalog(bool condensed = true)
        {
            var paths = _records.Select(r => r.Path).ToList();
            if (condensed)
            {
                var result = new List<DssPath>();
                foreach (var group in paths.GroupBy(p => p.PathWithoutDate.ToUpperInvariant() + "|" + p.RecordType))
                {
                    var blocks = group.ToList();
                    bool isSeries = blocks[0].RecordType == RecordType.TimeSeries || blocks[0].RecordType == RecordType.RegularTimeSeries;
                    if (isSeries && blocks.Count > 1)
                        result.Add(new DssPathCondensed(blocks.OrderBy(b => b.TryParseDPartAsDateTime(out var d) ? d : DateTime.MaxValue).ToList()));
                    else
                        result.AddRange(blocks);
                }
                paths = result;
            }
            return new DssPathCollection(paths);
        }

        public bool PathExists(DssPath path)
        {
            return _records.Any(r => r.Path.Matches(path, true));
        }

        private Dictionary<string, List<string>> Find(string path, RecordType type)
        {
            var p = new DssPath(path);
            var rec = _records.FirstOrDefault(r => r.Path.Matches(p, false) && r.Path.RecordType == type);
            return rec.Keys;
        }

        public Grid GetGrid(string path, bool readData)
        {
            var k = Find(path, RecordType.Grid) ?? throw new KeyNotFoundException("No grid record " + path);
            var grid = new Grid
            {
                CellSize = Float(k, "CellSize", 0f),
                NumberOfCellsX = Int(k, "NumberOfCellsX"),
                NumberOfCellsY = Int(k, "NumberOfCellsY"),
                LowerLeftCellX = Int(k, "LowerLeftCellX"),
                LowerLeftCellY = Int(k, "LowerLeftCellY"),
                DataType = Enum.Parse<DssDataType>(Get(k, "DataType", nameof(DssDataType.PER_AVER)), true),
                DataUnits = Get(k, "DataUnits"),
                Units = Get(k, "Units"),
                NullValue = Float(k, "NullValue", -9999f),
                UndefinedValue = Float(k, "UndefinedValue", float.MinValue),
                SRSDefinition = Get(k, "SRSDefinition")
            };
            if (readData)
            {
                grid.Data = Numbers(Get(k, "Data")).Select(v => (float)v).ToArray();
                if (grid.Data.Length != grid.NumberOfCellsX * grid.NumberOfCellsY)
                    throw new InvalidDataException("Grid " + path + " holds " + grid.Data.Length + " values, not NumberOfCellsX * NumberOfCellsY.");
            }
            return grid;
        }

        /// <summary>
        /// Joins the time-series blocks that match the path (a blank D part matches every block), in time order.
        /// </summary>
        public TimeSeries GetTimeSeries(DssPath path)
        {
            var blocks = _records.Where(r => (r.Path.RecordType == RecordType.TimeSeries || r.Path.RecordType == RecordType.RegularTimeSeries)
                                             && r.Path.Matches(path, true)).ToList();
            if (blocks.Count == 0) throw new KeyNotFoundException("No time series record " + path.FullPath);
            var pairs = new List<(DateTime, double)>();
            foreach (var (_, k) in blocks)
            {
                var times = Get(k, "Times").Split((char[])null, StringSplitOptions.RemoveEmptyEntries)
                    .Select(s => DateTime.Parse(s, CultureInfo.InvariantCulture)).ToArray();
                var values = Numbers(Get(k, "Values"));
                if (times.Length != values.Length)
                    throw new InvalidDataException("Time series " + path.FullPath + " has " + times.Length + " times and " + values.Length + " values.");
                pairs.AddRange(times.Zip(values));
            }
            pairs.Sort((a, b) => a.Item1.CompareTo(b.Item1));
            return new TimeSeries
            {
                Times = pairs.Select(p => p.Item1).ToArray(),
                Values = pairs.Select(p => p.Item2).ToArray(),
                Units = Get(blocks[0].Keys, "Units"),
                DataType = Get(blocks[0].Keys, "DataType")
            };
        }

        public TimeSeries GetTimeSeries(DssPath path, DateTime start, DateTime end, TimeWindow.TimeWindowBehavior behavior,
            TimeWindow.ConsecutiveValueCompression compression)
        {
            var ts = GetTimeSeries(path);
            var keep = ts.Times.Select((t, i) => (t, i))
                .Where(x => (start == DateTime.MinValue || x.t > start) && (end == DateTime.MinValue || x.t < end))
                .Select(x => x.i).ToArray();
            ts.Times = keep.Select(i => ts.Times[i]).ToArray();
            ts.Values = keep.Select(i => ts.Values[i]).ToArray();
            return ts;
        }

        /// <summary>
        /// Null when the file holds no paired data under the path.
        /// </summary>
        public PairedData GetPairedData(string path, bool readLabels)
        {
            var k = Find(path, RecordType.PairedData);
            if (k == null) return null;
            return new PairedData
            {
                Ordinates = Numbers(Get(k, "Ordinates")),
                Values = k.TryGetValue("Values", out var curves) ? curves.Select(Numbers).ToArray() : Array.Empty<double[]>(),
                TypeIndependent = Get(k, "TypeIndependent"),
                TypeDependent = Get(k, "TypeDependent"),
                UnitsIndependent = Get(k, "UnitsIndependent"),
                UnitsDependent = Get(k, "UnitsDependent")
            };
        }

        public void Dispose()
        {
        }
    }

    /// <summary>
    /// Opens (and if missing, creates) a DSS file for writing.
    /// </summary>
    public class DssWriter : IDisposable
    {
        private readonly FileStream _file;

        public DssWriter(string filename, DssReader.MethodID method, DssReader.LevelID level)
        {
            _file = new FileStream(filename, FileMode.OpenOrCreate, FileAccess.ReadWrite);
        }

        public void Dispose()
        {
            _file.Dispose();
        }
    }
}
