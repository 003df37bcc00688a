// Stand-in for the DSS library (not to be had): pathnames "/A/B/C/D/E/F/", the catalog and part filters.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Garnemex.Dss
{
    public class DssPath
    {
        // Parts A to F; D and E hold the dates.
        private readonly string[] _parts;

        public DssPath(string path)
        {
            if (path == null || !path.StartsWith("/") || !path.EndsWith("/"))
                throw new ArgumentException("Not a DSS pathname: " + path);
            var split = path.Split('/');
            if (split.Length != 8)
                throw new ArgumentException("A DSS pathname has six parts: " + path);
            _parts = split.Skip(1).Take(6).ToArray();
        }

        public string Dpart { get => _parts[3]; set => _parts[3] = value ?? ""; }
        public string Epart { get => _parts[4]; set => _parts[4] = value ?? ""; }

        public RecordType RecordType { get; internal set; } = RecordType.Unknown;

        public string FullPath => "/" + string.Join("/", _parts) + "/";

        public string PathWithoutDate => "/" + string.Join("/", _parts.Select((p, i) => i == 3 ? "" : p)) + "/";

        public bool TryParseDPartAsDateTime(out DateTime dt) => Time.TryConvertFromGarnemexDateTime(Dpart, out dt);

        public bool TryParseEPartAsDateTime(out DateTime dt) => Time.TryConvertFromGarnemexDateTime(Epart, out dt);

        /// <summary>
        /// True when every part equals the pattern's part, ignoring case; with blankMatchesAll, a
        /// blank part of the pattern matches any part.
        /// </summary>
        internal bool Matches(DssPath pattern, bool blankMatchesAll)
        {
            for (int i = 0; i < 6; i++)
            {
                if (blankMatchesAll && pattern._parts[i].Length == 0) continue;
                if (!string.Equals(_parts[i], pattern._parts[i], StringComparison.OrdinalIgnoreCase)) return false;
            }
            return true;
        }

        public override string ToString() => FullPath;
    }

    /// <summary>
    /// One catalog entry for the blocks of a time series that differ only in their D part.
    /// </summary>
    public class DssPathCondensed : DssPath
    {
        private readonly List<DssPath> _paths;

        internal DssPathCondensed(List<DssPath> paths) : base(paths[0].FullPath)
        {
            _paths = paths;
            RecordType = paths[0].RecordType;
            Dpart = paths[0].Dpart + " - " + paths[paths.Count - 1].Dpart;
        }

        public IReadOnlyList<DssPath> GetComprisingDSSPaths() => _paths;
    }

    public class DssPathCollection : IEnumerable<DssPath>
    {
        public List<DssPath> Paths { get; }

        internal DssPathCollection(List<DssPath> paths)
        {
            Paths = paths;
        }

        /// <summary>
        /// The record paths that match the given one (condensed entries count by their blocks).
        /// </summary>
        public List<DssPath> ExpandPath(DssPath path, bool blankMatchesAll)
        {
            var result = new List<DssPath>();
            foreach (var p in Paths)
            {
                var records = p is DssPathCondensed c ? c.GetComprisingDSSPaths() : new[] { p };
                result.AddRange(records.Where(r => r.Matches(path, blankMatchesAll)));
            }
            return result;
        }

        public IEnumerator<DssPath> GetEnumerator() => Paths.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public static class PathAssist
    {
        /// <summary>
        /// The pathnames that match the filter on every part the filter does not leave blank.
        /// </summary>
        public static List<string> FilterByPart(IEnumerable<string> paths, DssPath filter)
        {
            return paths.Where(p => new DssPath(p).Matches(filter, true)).ToList();
        }
    }
}
