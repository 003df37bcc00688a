/*
 * An editable list of Parameter objects in which every IList member delegates to the wrapped
 * List<Parameter>. It adds ways to combine two sets by variable name using
 * Classification.NameMatches. Merge keeps the union of names, while Override keeps only the names
 * of the lower-priority set. Both build a new set from Clone or OverrideWith results. GetSanitized
 * returns clones with StripNoData applied, the form the resampler stores.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.Rasters.Classifications
{
    public class ParameterSet : IList<Parameter>
    {
        public List<Parameter> Parameters { get; private set; }

        public Int32 Count => Parameters.Count;

        public Boolean IsReadOnly => false;

        public Parameter this[Int32 index]
        {
            get => Parameters[index];
            set => Parameters[index] = value;
        }

        public ParameterSet()
        {
            this.Parameters = new List<Parameter>();
        }

        public ParameterSet(IList<Parameter> parameters)
        {
            // ToList gives this set its own list, but the Parameter objects themselves are shared
            // with the source.
            this.Parameters = parameters.ToList();
        }

        /// <summary>
        /// Merges two ParameterSets together. Parameters present in both sets are combined with the higher priority
        /// values taking precedence; parameters present in only one of the sets are copied as they are.
        /// </summary>
        public static ParameterSet Merge(ParameterSet higherPriority, ParameterSet lowerPriority)
        {
            var retVal = new ParameterSet();

            // Result order is every higher-priority name in its own order, followed by lower-only
            // names in theirs; with higher [A, B] and lower [B, C] that gives A, B (combined), C.
            for (var h = 0; h < higherPriority.Count; h++)
            {
                var higher = higherPriority[h];
                // FirstOrDefault takes the first name match, so any later duplicate in the lower
                // set is never combined in this pass.
                var lower = lowerPriority.FirstOrDefault(cvL => Classification.NameMatches(higher.VariableName, cvL.VariableName));
                if (lower == null)
                {
                    retVal.Add(higher.Clone());
                }
                else
                {
                    // Combined from the lower entry with the higher entry applied on top.
                    retVal.Add(lower.OverrideWith(higher));
                }
            }

            for (var l = 0; l < lowerPriority.Count; l++)
            {
                var lower = lowerPriority[l];
                var higher = higherPriority.FirstOrDefault(cvH => Classification.NameMatches(lower.VariableName, cvH.VariableName));
                if (higher == null)
                {
                    retVal.Add(lower.Clone());
                }
            }

            return retVal;
        }

        public ParameterSet MergeWith(ParameterSet higherPriority)
        {
            // The instance is the lower-priority side.
            return ParameterSet.Merge(higherPriority, this);
        }

        /// <summary>
        /// Overrides two ParameterSets together. Note that the higherPriority set replaces all values that have been specified
        /// in the lowerPriority set; variables not listed in lowerPriority are not added.
        /// </summary>
        public static ParameterSet Override(ParameterSet higherPriority, ParameterSet lowerPriority)
        {
            var retVal = new ParameterSet();

            // Result follows the lower set's order and names; a higher-only name is dropped, so
            // higher [A] with lower [B] yields just B.
            for (var l = 0; l < lowerPriority.Count; l++)
            {
                var lower = lowerPriority[l];
                var higher = higherPriority.FirstOrDefault(cvH => Classification.NameMatches(lower.VariableName, cvH.VariableName));
                if (higher == null)
                {
                    retVal.Add(lower.Clone());
                }
                else
                {
                    retVal.Add(lower.OverrideWith(higher));
                }
            }

            return retVal;
        }

        public ParameterSet OverrideWith(ParameterSet higherPriority)
        {
            // The instance is the lower-priority side.
            return ParameterSet.Override(higherPriority, this);
        }

        public ParameterSet GetSanitized()
        {
            var retVal = new ParameterSet();
            // Each parameter is cloned before StripNoData, so the StripNoData calls act on the
            // clones rather than on this set's parameters.
            retVal.Parameters.AddRange(this.Parameters.Select(bv =>
            {
                var newParam = bv.Clone();
                newParam.StripNoData();
                return newParam;
            }));

            return retVal;
        }

        public Int32 IndexOf(Parameter item)
        {
            return Parameters.IndexOf(item);
        }

        public void Insert(Int32 index, Parameter item)
        {
            Parameters.Insert(index, item);
        }

        public void RemoveAt(Int32 index)
        {
            Parameters.RemoveAt(index);
        }

        public void Add(Parameter p)
        {
            Parameters.Add(p);
        }

        public void Clear()
        {
            Parameters.Clear();
        }

        public Boolean Contains(Parameter item)
        {
            return Parameters.Contains(item);
        }

        public void CopyTo(Parameter[] array, Int32 arrayIndex)
        {
            Parameters.CopyTo(array, arrayIndex);
        }

        public Boolean Remove(Parameter item)
        {
            return Parameters.Remove(item);
        }

        public IEnumerator<Parameter> GetEnumerator()
        {
            return Parameters.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return Parameters.GetEnumerator();
        }
    }
}
