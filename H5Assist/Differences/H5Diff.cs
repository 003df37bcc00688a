/*
 * Compares two HDF5 files by walking the object tree of both at once from a start path. Diff reads
 * the tolerance and path arguments, opens both files and hands them to a Comparer, which recurses
 * through groups and compares attributes at every path of the same kind in both files, and
 * datasets by dimensions, then element type, then values. Each difference goes through Report,
 * which both sends a message and bumps Count, so the returned number equals the number of messages
 * before the summary.
 */
using System.Globalization;
using H5Assist.Identifiers;
using Utility.Progress;

namespace H5Assist.Differences;

/// <summary>
/// Compares two HDF5 files object by object: which groups and datasets exist, dataset shapes and element
/// types, dataset values and attributes. Each difference is reported as a message.
/// </summary>
public static class H5Diff
{
    /// <summary>
    /// Reports the differences between two files and returns how many were found. Extra arguments:
    /// "-d value" accepts numeric differences up to an absolute value, "-p value" up to a relative value, and
    /// a path restricts the comparison to that group or dataset.
    /// </summary>
    public static int Diff(string baseFilename, string newFilename, ProgressReporter prog = null, IList<string> extraArgs = null)
    {
        prog ??= ProgressReporter.None();
        double delta = 0, relative = 0;
        string path = "/";
        var args = extraArgs ?? new List<string>();
        // A flag that is the last argument has no value and is skipped; when several paths are
        // given, the last one wins. A value that is not a number makes double.Parse throw.
        for (int i = 0; i < args.Count; i++)
        {
            string a = args[i];
            if ((a == "-d" || a == "--delta") && i + 1 < args.Count) delta = double.Parse(args[++i], CultureInfo.InvariantCulture);
            else if ((a == "-p" || a == "--relative") && i + 1 < args.Count) relative = double.Parse(args[++i], CultureInfo.InvariantCulture);
            else if (!a.StartsWith('-')) path = a;
        }

        using var b = new H5Reader(baseFilename);
        using var n = new H5Reader(newFilename);
        // Both readers stay open until Diff returns, since Compare reads from them throughout.
        var diff = new Comparer(b, n, prog, delta, relative);
        diff.Compare(path);
        prog.ReportMessage(diff.Count == 0 ? "No differences found." : diff.Count + " differences found.");
        return diff.Count;
    }

    sealed class Comparer(H5Reader b, H5Reader n, ProgressReporter prog, double delta, double relative)
    {
        public int Count;

        void Report(string text)
        {
            Count++;
            prog.ReportMessage(text);
        }

        public void Compare(string path)
        {
            bool bg = b.ExistsAsGroup(path), ng = n.ExistsAsGroup(path);
            // A path is only tested as a dataset when it is not a group, so at most one of each
            // pair is true.
            bool bd = !bg && b.ExistsAsDataset(path), nd = !ng && n.ExistsAsDataset(path);
            // Each failed check stops the descent, so nothing below a path that is missing or of a
            // different kind is compared.
            if (!bg && !bd && !ng && !nd) { Report($"{path}: not found in either file"); return; }
            if (!(bg || bd)) { Report($"{path}: only in the new file"); return; }
            if (!(ng || nd)) { Report($"{path}: only in the base file"); return; }
            if (bg != ng) { Report($"{path}: a {(bg ? "group" : "dataset")} in the base file, a {(ng ? "group" : "dataset")} in the new file"); return; }

            CompareAttributes(path);
            if (bd) { CompareDataset(path); return; }

            // Children are the union of both files' names in ordinal order, so a child in only one
            // file still recurses and is reported at the "only in" checks.
            var bc = b.GetGroupNames(path).Concat(b.GetDatasetNames(path)).ToList();
            var nc = n.GetGroupNames(path).Concat(n.GetDatasetNames(path)).ToList();
            foreach (var c in bc.Union(nc).OrderBy(x => x, StringComparer.Ordinal))
                Compare(H5Reader.PathCombine(path, c));
        }

        void CompareAttributes(string path)
        {
            var ba = b.ReadAllAttributes(path);
            var na = n.ReadAllAttributes(path);
            foreach (var name in ba.Keys.Union(na.Keys).OrderBy(x => x, StringComparer.Ordinal))
            {
                if (!na.ContainsKey(name)) Report($"{path}: attribute '{name}' only in the base file");
                else if (!ba.ContainsKey(name)) Report($"{path}: attribute '{name}' only in the new file");
                else
                {
                    // A scalar attribute is wrapped in a one-element array so scalars and arrays
                    // go through the same comparison.
                    var bv = ba[name] as Array ?? new[] { ba[name] };
                    var nv = na[name] as Array ?? new[] { na[name] };
                    // When the lengths differ, the first difference is the shorter length, so Show
                    // prints "missing" for the shorter side.
                    int first = FirstDifference(bv, nv);
                    if (first >= 0) Report($"{path}: attribute '{name}' differs ({Show(bv, first)} vs {Show(nv, first)})");
                }
            }
        }

        void CompareDataset(string path)
        {
            var bdims = b.GetDatasetDimensions(path);
            var ndims = n.GetDatasetDimensions(path);
            if (!bdims.SequenceEqual(ndims))
            {
                Report($"{path}: dimensions differ ({string.Join("x", bdims)} vs {string.Join("x", ndims)})");
                return;
            }
            Type bt = b.GetDatasetType(path), nt = n.GetDatasetType(path);
            // Compound datasets are compared field by field, matched by field name; a field in
            // only one file is reported and skipped.
            if (bt == typeof(CompoundFieldDefinition) || nt == typeof(CompoundFieldDefinition))
            {
                if (bt != nt) { Report($"{path}: element types differ ({bt.Name} vs {nt.Name})"); return; }
                var bcols = b.ReadCompoundElements(path).ToDictionary(k => k.Key.Name, k => k.Value);
                var ncols = n.ReadCompoundElements(path).ToDictionary(k => k.Key.Name, k => k.Value);
                foreach (var f in bcols.Keys.Union(ncols.Keys))
                {
                    if (!bcols.ContainsKey(f) || !ncols.ContainsKey(f)) { Report($"{path}: field '{f}' is only in one file"); continue; }
                    CompareValues($"{path} field '{f}'", bcols[f], ncols[f]);
                }
                return;
            }
            // Every type but string counts as numeric, so int against double passes here and is
            // compared as doubles in Same.
            if (IsNumeric(bt) != IsNumeric(nt)) { Report($"{path}: element types differ ({bt.Name} vs {nt.Name})"); return; }
            CompareValues(path, (Array)b.GetDataset(path), (Array)n.GetDataset(path));
        }

        void CompareValues(string what, Array bv, Array nv)
        {
            var bf = Flat(bv);
            var nf = Flat(nv);
            int count = 0, first = -1;
            // Only indices up to the shorter array are compared; the index reported is the flat
            // position.
            for (int i = 0; i < Math.Min(bf.Length, nf.Length); i++)
                if (!Same(bf[i], nf[i])) { count++; if (first < 0) first = i; }
            if (count > 0) Report($"{what}: {count} of {bf.Length} values differ, the first at element {first} ({Show(bf, first)} vs {Show(nf, first)})");
        }

        int FirstDifference(Array bv, Array nv)
        {
            var bf = Flat(bv);
            var nf = Flat(nv);
            if (bf.Length != nf.Length) return Math.Min(bf.Length, nf.Length);
            for (int i = 0; i < bf.Length; i++) if (!Same(bf[i], nf[i])) return i;
            return -1;
        }

        bool Same(object x, object y)
        {
            // Strings are compared as text, so a string against null differs.
            if (x is string || y is string) return Equals(x?.ToString(), y?.ToString());
            if (x == null || y == null) return x == y;
            double a = Convert.ToDouble(x, CultureInfo.InvariantCulture), c = Convert.ToDouble(y, CultureInfo.InvariantCulture);
            // Equals rather than == so that NaN matches NaN.
            if (a.Equals(c)) return true;
            double d = Math.Abs(a - c);
            if (delta > 0 && d <= delta) return true;
            // The relative test divides by the base value: with relative 0.1, base 10 and new 10.5
            // give 0.5 / 10 = 0.05, which passes; a base of 0 skips this test. With delta 0.01,
            // 1.000 and 1.005 pass the absolute test above.
            if (relative > 0 && a != 0 && d / Math.Abs(a) <= relative) return true;
            return false;
        }

        /// <summary>
        /// foreach over a multidimensional array visits elements in row-major order, so element
        /// indices in messages follow that order.
        /// </summary>
        static object[] Flat(Array a)
        {
            var r = new object[a.Length];
            int i = 0;
            foreach (var v in a) r[i++] = v;
            return r;
        }

        static string Show(Array a, int i) => i < a.Length ? Convert.ToString(Flat(a)[i], CultureInfo.InvariantCulture) : "missing";
        static string Show(object[] a, int i) => i < a.Length ? Convert.ToString(a[i], CultureInfo.InvariantCulture) : "missing";

        static bool IsNumeric(Type t) => t != typeof(string);
    }
}
