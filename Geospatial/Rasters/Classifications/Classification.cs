/*
 * Maintains a table from integer class IDs to class names for classified rasters, with ID 0
 * reserved for the NoData class. Both constructors write the NoData entry after filling the table,
 * so a supplied dictionary that maps 0 to another name has it replaced. Name lookups ignore case
 * and resolve the NoData name to 0 before searching, while GetName returns an empty string for any
 * ID not in the table. The static helpers treat that empty answer as a free ID when adding names
 * to any IClassification. SanitizeClassesNoDuplicates rewrites every name through a caller's
 * function and then renames exact repeats.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Extensions;

namespace Geospatial.Rasters.Classifications
{
    public class Classification : IClassification
    {
        public const int NoDataValue = 0;
        public const string NoDataString = "NoData";
        /// <summary>
        /// Keyed by class ID. IDs and Classes are live views of its keys and values, so they
        /// reflect later Add, Set and sanitize calls.
        /// </summary>
        private readonly Dictionary<int, string> _classes;

        public IReadOnlyCollection<int> IDs => _classes.Keys;
        public IReadOnlyCollection<string> Classes => _classes.Values;

        public int Count => _classes.Count;

        public Classification()
        {
            _classes = new Dictionary<int, string>();
            EnsureHasNoData();
        }

        public Classification(Dictionary<int, string> classes)
        {
            // Copies the entries, so later changes to the caller's dictionary do not reach this
            // table. Clone depends on this.
            _classes = new Dictionary<int, string>(classes);
            EnsureHasNoData();
        }

        private void EnsureHasNoData()
        {
            // Uses indexer assignment rather than Add, so an existing entry at 0 is overwritten
            // instead of throwing.
            _classes[NoDataValue] = NoDataString;
        }

        public void Add(int id, string name)
        {
            // Behaves like Set: an ID already present has its name replaced, and there is no check
            // that the name is unused under another ID.
            _classes[id] = name;
        }

        /// <summary>Adds the class at id, or replaces the name already there.</summary>
        public void Set(int id, string name) => _classes[id] = name;

        public static void AddRangeAsAvailableIDs(IClassification cls, IList<string> classNames)
        {
            // Upper limit for the free-ID search. Example: table {0, 1:A, 3:B} with names [C, D].
            // C skips the taken ID 1 and lands on 2. D resumes at 3, skips it and lands on 4.
            int maxIDSize = classNames.Count + cls.Count + 1;
            // idTest only moves forward across names, so each search resumes after the last ID
            // handed out.
            int idTest = 1;
            for (int i = 0; i < classNames.Count; i++)
            {
                var name = classNames[i];
                // Names already present, in any case, are skipped. For a Classification, a name
                // repeated in classNames is added once, because GetID finds the first copy on the
                // second turn.
                if (cls.GetID(name) == -1)
                {
                    // An unused ID reads as an empty name, which marks a free slot.
                    while (!string.IsNullOrEmpty(cls.GetName(idTest)))
                    {
                        idTest++;
                        if (idTest > maxIDSize)
                        {
                            throw new Exception("Logic error or bad classification table formation");
                        }
                    }
                    cls.Add(idTest, name);
                    idTest++;
                }
            }
        }

        public static void AddAsNextAvailableID(IClassification cls, string name)
        {

            if (string.IsNullOrEmpty(name))
            {
                throw new Exception("Illegal classification name " + name.InDoubleQuotes());
            }
            int id = cls.GetID(name);
            if (id != -1) return;
            // Scans IDs 1 through Count for the first slot whose name is empty. For a
            // Classification that still holds ID 0, at most Count - 1 keys fall in that range, so
            // a gap exists. For example, IDs {0, 1, 2} give Count 3 and pick 3.
            for (int i = 1; i <= cls.Count; i++)
            {
                var nameAtID = cls.GetName(i);
                if (string.IsNullOrEmpty(nameAtID))
                {
                    id = i;
                    break;
                }
            }
            if (id == -1) throw new Exception("Invalid ID Table");
            cls.Add(id, name);
        }

        public Dictionary<int, string> GetAllClassifications()
        {
            // Returns the internal dictionary itself, not a copy, so edits through it change this
            // classification, including removal of the NoData entry.
            return _classes;
        }

        public int GetID(string className)
        {
            // NoData matches in any case before the scan, so it resolves to 0 even if ID 0 has
            // been renamed.
            if (NameMatches(className, NoDataString))
            {
                return NoDataValue;
            }
            // When two names differ only by case, the first case-insensitive match in enumeration
            // order wins.
            foreach (var c in _classes)
            {
                if (NameMatches(className, c.Value))
                {
                    return c.Key;
                }
            }
            return -1;
        }

        public static bool IsValidClassificationName(string clsName)
        {
            if (string.IsNullOrEmpty(clsName))
            {
                return false;
            }
            if (clsName.Contains("/") || clsName.Contains("\\"))
            {
                return false;
            }
            if (NameMatches(clsName, NoDataString))
            {
                return false;
            }
            return true;
        }

        public static bool NameMatches(string a, string b)
        {
            return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
        }

        public string GetName(int value)
        {
            // ID 0 always reads as NoData here, whatever name is stored under it.
            if (value == NoDataValue)
            {
                return NoDataString;
            }
            else if (_classes.TryGetValue(value, out string name))
            {
                return name;
            }
            // Returns an empty string, not null, for unknown IDs; the static helpers treat that as
            // a free slot.
            return string.Empty;
        }

        public Classification Clone()
        {
            return new Classification(_classes);
        }

        public void SanitizeClassesNoDuplicates(Func<string, string> sanitizingFunc)
        {
            Dictionary<string, int> nameCounter = new Dictionary<string, int>();

            // Enumerates a snapshot while the sanitized names are written back into _classes.
            var copyOriginalClasses = new Dictionary<int, string>(_classes);

            foreach (var entry in copyOriginalClasses)
            {
                var sName = entry.Value;
                // The NoData entry is passed through the function as well.
                sName = sanitizingFunc.Invoke(sName);
                _classes[entry.Key] = sName;
                if (!nameCounter.ContainsKey(sName))
                {
                    nameCounter[sName] = 0;
                }
                nameCounter[sName]++;
            }
            // Takes a fresh snapshot holding the sanitized names, so the duplicate pass compares
            // against them.
            copyOriginalClasses = new Dictionary<int, string>(_classes);
            foreach (var entry in nameCounter)
            {
                if (entry.Value > 1)
                {
                    string name = "";
                    foreach (var element in copyOriginalClasses)
                    {
                        // Uses exact, case-sensitive comparison, like the nameCounter keys, so
                        // names that differ only in case are not renumbered.
                        if (element.Value == entry.Key)
                        {
                            if (string.IsNullOrEmpty(name))
                            {
                                // The first matching entry keeps the name. Each later one gets
                                // AssignNameADuplicateNumber applied to the name given to the
                                // entry before it, so the suffixes build on each other.
                                name = entry.Key;
                            }
                            else
                            {
                                name = name.AssignNameADuplicateNumber();
                                _classes[element.Key] = name;
                            }
                        }
                    }
                }
            }
        }
    }

}
