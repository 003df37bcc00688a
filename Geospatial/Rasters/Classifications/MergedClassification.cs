/*
 * Combines two classifications into one whose classes are every pairing of a class from A with a
 * class from B, named "nameA : nameB". Each input's IDs are first renumbered to consecutive
 * indices, with 0 kept as 0. The pair of indices is then turned into one output ID through
 * RasterDefinition's 1D/2D index conversion, with A as the row and B as the column. Output ID 0
 * reads as NoData. The set of classes is fixed by the inputs, so adding is rejected, and IDs and
 * Classes are views computed from Count on each enumeration.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.DataStructures;

namespace Geospatial.Rasters.Classifications
{
    public class MergedClassification : IClassification
    {
        public const string DefaultDelimeter = " : ";
        private static readonly string[] DelimitArr = { DefaultDelimeter };

        private readonly IClassification _clsA;
        private readonly IClassification _clsB;
        private readonly Map<int, int> _clsMapA;
        private readonly Map<int, int> _clsMapB;

        public IClassification ClassificationA => _clsA;
        public IClassification ClassificationB => _clsB;
        
        private int NumRows => _clsA.Count;
        private int NumCols => _clsB.Count;
        /// <summary>
        /// One output ID per (A, B) index pair; each input's Count is used as its number of rows or
        /// columns.
        /// </summary>
        public int Count => NumRows * NumCols;

        public IReadOnlyCollection<int> IDs { get; }
        public IReadOnlyCollection<string> Classes { get; }
        
        public MergedClassification(IClassification clsA, IClassification clsB)
        {
            _clsA = clsA;
            _clsB = clsB;

            _clsMapA = MakeConsecutiveClassMap(_clsA);
            _clsMapB = MakeConsecutiveClassMap(_clsB);

            IDs = new IDCollection(this);
            Classes = new NameCollection(this);
        }

        /// <summary>
        /// Maps each input ID to a consecutive index in the order of cls.IDs, reserving index 0 for
        /// ID 0; e.g. IDs {0, 5, 9} give 0→0, 5→1, 9→2.
        /// </summary>
        private static Map<int, int> MakeConsecutiveClassMap(IClassification cls)
        {
            var map = new Map<int, int>();
            map.Add(0, 0);
            var ids = cls.IDs.ToArray();
            int counter = 1;
            for (int i = 0; i < cls.Count; i++)
            {
                int curr = ids[i];
                if (curr == 0) continue;

                map.Add(curr, counter);
                counter++;
            }
            return map;
        }

        public Dictionary<int, string> GetAllClassifications()
        {
            var dict = new Dictionary<int, string>();
            for (int i = 0; i < this.Count; i++)
            {
                dict[i] = this.GetName(i);
            }

            return dict;
        }

        /// <summary>
        /// Both halves must resolve in their own classification; a name that doesn't split into
        /// exactly two parts gives -1.
        /// </summary>
        public int GetID(string className)
        {
            if (!TrySplitName(className, out var nameA, out var nameB))
            {
                return -1;
            }

            var idA = _clsA.GetID(nameA);
            var idB = _clsB.GetID(nameB);
            return GetOutputID(idA, idB);
        }

        public int GetOutputID(int idA, int idB)
        {
            // -1 from either input means an unknown class and comes back as -1 for the pair.
            if (idA == -1 || idB == -1) return -1;

            var newA = _clsMapA.Forward[idA];
            var newB = _clsMapB.Forward[idB];
            return RasterDefinition.Compute1DIndex(NumCols, newA, newB);
        }

        public void Add(int id, string name)
        {
            throw new NotSupportedException($"{nameof(MergedClassification)} doesn't allow for adding new entries.");
        }

        public Classification ToClassification(string newDelimiter = DefaultDelimeter)
        {
            var dict = new Dictionary<int, string>();
            for (int i = 0; i < Count; i++)
            {
                // Only the delimiter is replaced; "NoData" names contain none and are kept as they
                // are.
                dict[i] = GetName(i).Replace(DefaultDelimeter, newDelimiter);
            }
            return new Classification(dict);
        }

        public void GetInputIDs(int outputID, out int idA, out int idB)
        {
            // Output 0 maps straight back to input 0 in both classifications without using the
            // index conversion.
            if (outputID == 0)
            {
                idA = 0;
                idB = 0;
                return;
            }
            RasterDefinition.Compute2DIndex(NumCols, outputID, out var y, out var x);

            idA = _clsMapA.Backward[y];
            idB = _clsMapB.Backward[x];
        }

        public string GetName(int id)
        {
            if (id == 0) return "NoData";

            GetInputIDs(id, out var idA, out var idB);
            // If only one input ID is 0, that input's own name for 0 is used in the merged name.
            if (idA == 0 && idB == 0) return "NoData";

            var nameA = _clsA.GetName(idA);
            var nameB = _clsB.GetName(idB);
            return MergeName(nameA, nameB);
        }

        public static string MergeName(string name1, string name2)
        {
            return name1 + DefaultDelimeter + name2;
        }

        public static bool TrySplitName(string mergedName, out string name1, out string name2)
        {
            // RemoveEmptyEntries drops empty pieces, and exactly two tokens are required; e.g.
            // "Forest : Wet" splits into ("Forest", "Wet"), while "Forest" or "a : b : c" fails.
            var tokens = mergedName.Split(DelimitArr, StringSplitOptions.RemoveEmptyEntries);
            if (tokens.Length != 2)
            {
                name1 = string.Empty;
                name2 = string.Empty;
                return false;
            }
            name1 = tokens[0];
            name2 = tokens[1];
            return true;
        }

        /// <summary>
        /// Yields IDs 0 to Count - 1 without storing them, so the view always follows the merged
        /// classification's current Count.
        /// </summary>
        private class IDCollection : IReadOnlyCollection<int>
        {
            private readonly MergedClassification _cls;

            public IDCollection(MergedClassification cls)
            {
                _cls = cls;
            }

            public int Count => _cls.Count;
            public IEnumerator<int> GetEnumerator()
            {
                for (int i = 0; i < _cls.Count; i++)
                {
                    yield return i;
                }
            }

            System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
            {
                return GetEnumerator();
            }
        }

        /// <summary>
        /// Builds each name through GetName on enumeration instead of caching the strings.
        /// </summary>
        private class NameCollection : IReadOnlyCollection<string>
        {
            private readonly MergedClassification _cls;

            public NameCollection(MergedClassification cls)
            {
                _cls = cls;
            }

            public int Count => _cls.Count;

            public IEnumerator<string> GetEnumerator()
            {
                for (int i = 0; i < _cls.Count; i++)
                {
                    yield return _cls.GetName(i);
                }
            }

            System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
            {
                return GetEnumerator();
            }
        }
    }
}
