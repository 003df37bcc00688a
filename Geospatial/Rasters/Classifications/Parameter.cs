using System;
using System.Collections.Generic;
using System.Diagnostics;
using Geospatial.Vectors;
using Utility.Extensions;

namespace Geospatial.Rasters.Classifications
{
    /// <summary>A dictionary, mapping classification name to an associated parameter.
    /// This can also be thought of as a Raster made up of real numbers and is a function of a Classifier.</summary>
    [DebuggerDisplay("{" + nameof(VariableName) + "}")]
    public class Parameter
    {
        public string VariableName { get; }
        public Dictionary<string, float> Values { get; }

        public Parameter(string varName)
        {
            VariableName = varName;
            Values = MakeDictionary();
        }

        public Parameter(string varName, Dictionary<string, float> values)
        {
            VariableName = varName;
            Values = MakeDictionary();

            foreach (var val in values)
            {
                Values[val.Key] = val.Value;
            }
        }

        public void AddOverride(string cls, float value)
        {
            Values[cls] = value;
        }

        public void RemoveOverride(string cls)
        {
            Values.Remove(cls);
        }

        /// <summary>This is equivalent to calling <see cref="AddOverride"/> with "NoData", but is generally a better idea
        /// so as to prevent errors. Always use NoData when supplying a default value to a parameter.</summary>
        public void OverrideNoData(float value)
        {
            AddOverride("NoData", value);
        }

        /// <summary>This removes any inputs in the parameter that are singular values of no-data.</summary>
        public void StripNoData()
        {
            // NaN needs IsNaN because NaN never equals itself. Float.MaxValue and -9999 are also
            // treated as no-data.
            foreach (var key in Values.Where(kvp => kvp.Value == float.MaxValue || kvp.Value == -9999f || float.IsNaN(kvp.Value)).Select(kvp => kvp.Key).ToList()) Values.Remove(key);
        }

        private static Dictionary<string, float> MakeDictionary()
        {
            // Keys are case-insensitive, so "NoData" and "nodata" are the same entry.
            return new Dictionary<string, float>(StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Union of both: shared keys take otherValues' value, and keys only in otherValues are
        /// added.
        /// </summary>
        public Parameter MergeWith(Dictionary<string, float> otherValues)
        {
            var newDict = MakeDictionary();
            foreach (var curr in Values)
            {
                newDict[curr.Key] = curr.Value;
            }

            foreach (var curr in otherValues)
            {
                newDict[curr.Key] = curr.Value;
            }

            return new Parameter(VariableName, newDict);
        }

        public Parameter MergeWith(Parameter other) => MergeWith(other.Values);

        /// <summary>
        /// Any overlapping definitions in otherValues will replace definitions set in this instance.
        /// </summary>
        public Parameter OverrideWith(Dictionary<string, float> otherValues)
        {
            var newDict = MakeDictionary();
            // Unlike MergeWith, keys only present in otherValues are dropped. The result keeps
            // exactly this instance's keys.
            foreach (var thisItem in Values)
            {
                if (otherValues.TryGetValue(thisItem.Key, out var newVal))
                {
                    newDict[thisItem.Key] = newVal;
                }
                else
                {
                    newDict[thisItem.Key] = thisItem.Value;
                }
            }

            return new Parameter(VariableName, newDict);
        }

        public Parameter OverrideWith(Parameter other) => OverrideWith(other.Values);
        
        public Dictionary<int, float> GetIntegerLookup(IClassification classifier)
        {
            var dict = new Dictionary<int, float>();
            foreach (var kvp in classifier.GetAllClassifications())
            {
                var id = kvp.Key;
                var name = kvp.Value;

                // Lookup is by class name, ignoring case. Classes with no value are left out, so
                // callers must handle missing IDs.
                if(Values.TryGetValue(name, out var val))
                {
                    dict[id] = val;
                }
            }

            return dict;
        }

        public Parameter Clone()
        {
            // Entries are copied into a new dictionary, so changes to the clone do not affect this
            // instance.
            return new Parameter(VariableName, Values);
        }

        private static bool IsNoData(float value)
        {
            return value == -9999f;
        }
    }

    public class ParameterizedPolygon
    {
        public Polygon Polygon { get; set; }
        public ParameterSet ParameterSet { get; set; }

        public ParameterizedPolygon(Polygon pgon, ParameterSet pset)
        {
            Polygon = pgon;
            ParameterSet = pset;
        }
    }
}
