using System;
using System.Collections.Generic;
using System.Linq;
using Utility;
using Utility.DataStructures;

namespace Geospatial.PairedData
{
    /// <summary>
    /// An array of T Verses distance along an arbitrarily-defined backbone
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class Profile<T> : IProfile<T> where T : struct
    {
        private readonly List<double> _stations;
        private readonly List<T> _values;

        /// <summary>
        /// Number of stations in this profile, between the minimum and the maximum
        /// </summary>
        public int Count
        {
            get { return this.Stations.Count; }
        }

        /// <summary>
        /// Ordered collection of stations
        /// </summary>
        public IArray<double> Stations { get; }
        /// <summary>
        /// Ordered collection of values
        /// </summary>
        public IArray<T> Values { get; }

        /// <summary>
        /// The minimum value of station.
        /// </summary>
        public double MinStation
        {
            // These first and last values are the minimum and maximum only while the stations are
            // sorted. An empty profile reports 0 for both.
            get { return this.Stations.FirstOrDefault(); }
        }

        /// <summary>
        /// The maximum value of station.
        /// </summary>
        public double MaxStation
        {
            get { return this.Stations.LastOrDefault(); }
        }

        /// <summary>
        /// The length of this profile from MinStation to MaxStation.
        /// </summary>
        public double StationLength
        {
            get { return MaxStation - MinStation; }
        }

        /// <summary>
        /// Any special instructions for how to behave if sampling information not actually in the profile.
        /// </summary>
        public ExtrapolationBehavior ExtrapolationBehavior { get; set; } = ExtrapolationBehavior.ReturnZero;

        #region Constructors

        /// <summary>
        /// New profile
        /// </summary>
        public Profile()
        {
            this._stations = new List<double>();
            this._values = new List<T>();

            this.Stations = this._stations.Wrapped();
            this.Values = this._values.Wrapped();
        }

        /// <summary>
        /// New profile
        /// </summary>
        /// <param name="capacity">Number of stations/values to preallocate.</param>
        public Profile(int capacity)
        {
            // pre-allocate
            this._stations = new List<double>(capacity);
            this._values = new List<T>(capacity);
            
            this.Stations = this._stations.Wrapped();
            this.Values = this._values.Wrapped();
        }

        /// <summary>
        /// Copies the given stations and values. Both collections must have the same length.
        /// </summary>
        /// <param name="stations"></param>
        /// <param name="values"></param>
        public Profile(IEnumerable<double> stations, IEnumerable<T> values)
        {
            if (stations == null || values == null)
            {
                throw new ArgumentNullException("stations/values");
            }

            // Both inputs are materialised into lists before their lengths are compared, so lazy
            // sequences are enumerated only once.
            this._stations = stations.ToList();
            this._values = values.ToList();

            if (this._stations.Count != this._values.Count)
            {
                throw new ArgumentException("Station/Value arrays are of different lengths.");
            }

            this.Stations = this._stations.Wrapped();
            this.Values = this._values.Wrapped();
        }

        // the extra argument keeps this overload apart from the copying constructor
        private Profile(List<double> stations, List<T> values, bool fakeArgForInternalConstruction)
        {
            // Unlike the public constructor, this takes ownership of the lists rather than copying
            // them.
            this._stations = stations ?? throw new ArgumentNullException("stations");
            this._values = values ?? throw new ArgumentNullException("values");

            if (this._stations.Count != this._values.Count)
            {
                throw new ArgumentException("Station/Value arrays are of different lengths.");
            }

            this.Stations = this._stations.Wrapped();
            this.Values = this._values.Wrapped();
        }

        /// <summary>
        /// Creates a profile that uses the given lists directly, without copying them.
        /// </summary>
        /// <returns></returns>
        public static Profile<K> FromBuffers<K>(List<double> stations, List<K> values) where K : struct
        {
            // The profile keeps the caller's lists. Any later change the caller makes to those
            // lists shows up in this profile, and the reverse.
            return new Profile<K>(stations, values, true);
        }

        #endregion //Constructors

        #region Abstract Functions

        /// <summary>
        /// Performs a quicksort of the station and value vectors based on station vector.
        /// </summary>
        public void SortByStation()
        {
            // Skipping the sort when the stations are already in order avoids allocating two
            // temporary arrays.
            if (IsStationSorted())
            {
                return;
            }

            // The map gives the original index of each element in sorted order. Stations and
            // values are reordered by the same map so that each pair stays together.
            var sortedIndexes = Utility.MathHelpers.GetQuickSortMap(this._stations);

            double[] sortedStations = new double[sortedIndexes.Length];
            T[] sortedValues = new T[sortedIndexes.Length];

            // get the ordered profiles
            for (int i = 0; i < sortedIndexes.Length; i++)
            {
                sortedStations[i] = this._stations[sortedIndexes[i]];
                sortedValues[i] = this._values[sortedIndexes[i]];
            }

            // write the sorted order back in place
            for (int i = 0; i < sortedIndexes.Length; i++)
            {
                this._stations[i] = sortedStations[i];
                this._values[i] = sortedValues[i];
            }
        }

        /// <summary>
        /// Equal neighbouring stations count as sorted, which means non-decreasing order. An empty
        /// profile, or one with a single point, is always sorted.
        /// </summary>
        public bool IsStationSorted()
        {
            if (this.Stations.Count == 0) { return true; }
            double last = this.Stations[0];
            for (int i = 1; i < this.Stations.Count; i++)
            {
                double now = this.Stations[i];
                if (now < last)
                {
                    return false;
                }
                last = now;
            }
            return true;
        }

        /// <summary>
        /// Increments all profile stations by dx.
        /// </summary>
        public void AdjustStationing(double dx)
        {
            // The shift keeps the station order unchanged and leaves the values untouched.
            for (int i = 0; i < Count; i++)
            {
                this._stations[i] += dx;
            }
        }

        /// <summary>
        /// If minimum station is not 0, it will increment all stationing to obtain a 0-based stationing (ie; Min(S) = 0.0)
        /// </summary>
        public void AdjustToZeroStationing()
        {
            if (Count == 0) { return; }

            // This relies on sorted stations, so that Stations[0] is the minimum.
            double minStation = this.Stations[0];
            if (minStation == 0) { return; }

            // Example: stations [5, 8, 12] become [0, 3, 7].
            AdjustStationing(-1 * minStation);
        }

        #endregion

        #region Pair Adding/Removing Funcs

        /// <summary>
        /// Appends a station-value pair to the end of the profile.
        /// Fit/interpolation type stuff will assume monotonically increasing stations.
        /// </summary>
        public void Add(double station, T value)
        {
            // No ordering is enforced here. Appending a station lower than the last one breaks
            // Sample and Insert until SortByStation is called.
            this._stations.Add(station);
            this._values.Add(value);
        }

        /// <summary>
        /// Inserts a station-value pair at its sorted position.
        /// </summary>
        /// <param name="station"></param>
        /// <param name="value"></param>
        public void Insert(double station, T value)
        {
            if (Count == 0)
            {
                this._stations.Add(station);
                this._values.Add(value);
                return;
            }

            // Stations must already be sorted, or the binary search gives a meaningless position.
            int index = Utility.MathHelpers.BinarySearch(Stations, station);

            if (index >= 0) // station found
            {
                // On an exact hit the new pair goes in front of the matching station, so repeated
                // inserts at one station stack up as duplicates.
                this._stations.Insert(index, station);
                this._values.Insert(index, value);
            }
            else
            {
                // a miss returns a negative number that is the bitwise complement (~) of the next larger element
                index = ~index;

                // If the complement equals Count the station is past every existing one, and it is
                // appended.
                if (index == Count)
                {
                    // append the point at the end of the arrays:
                    this._stations.Add(station);
                    this._values.Add(value);
                }
                else
                {
                    // insert the point where the search said we should insert it:
                    this._stations.Insert(index, station);
                    this._values.Insert(index, value);
                }
            }
        }

        /// <summary>
        /// Combines collections into Stations and Values arrays.
        /// This will throw an exception if arrays are of unequal length.
        /// </summary>
        public void AddRange(IEnumerable<double> stations, IEnumerable<T> values)
        {
            // Both lists are extended before the lengths are compared. When the exception is
            // thrown, the appended data stays in place and the profile is left with unequal
            // lengths.
            this._stations.AddRange(stations);
            this._values.AddRange(values);

            if (this._stations.Count != this._values.Count)
            {
                throw(new Exception("Station/Value length mismatch."));
            }
        }

        /// <summary>
        /// This function adds two data sets together, creating one larger data set.
        /// </summary>
        /// <param name="other">The other profile to add to this profile</param>
        public void AddRange(Profile<T> other)
        {
            // No length or order check is done here. The combined stations are sorted only if
            // every station in other is at or after this profile's last station.
            this._stations.AddRange(other.Stations);
            this._values.AddRange(other.Values);
        }

        /// <summary>
        /// Adds a range of stations and values from another list of paired data pairs.
        /// </summary>
        /// <param name="other">The other PairedData profile.</param>
        /// <param name="start">Starting index of station/value arrays being added.</param>
        /// <param name="count">Number of pair-entries to sample from other profile's stations/values.</param>
        public void AddRange(Profile<T> other, int start, int count)
        {
            // Indexes run from start to start + count - 1 in other. A range beyond other's count
            // throws partway through, leaving the pairs that were already added.
            for (int i = start; i < start + count; i++)
            {
                this._stations.Add(other.Stations[i]);
                this._values.Add(other.Values[i]);
            }
        }

        /// <summary>
        /// Returns a chunk of arr as a new array.
        /// i.e., [0 1 2 3]--.GetRange(1, 2)-->  [1 2]
        /// </summary>
        /// <param name="start">Position of first element in the chunk</param>
        /// <param name="count">Number of elements to chunk together</param>
        public void GetRange(int start, int count, out double[] stations, out T[] values)
        {
            // count = 0 is allowed and returns empty arrays, including when start equals Count.
            if (start < 0 || count < 0) { throw (new ArgumentOutOfRangeException()); }
            if ((start + count) > this.Count) { throw (new ArgumentOutOfRangeException()); }

            stations = this._stations.GetRange(start, count).ToArray();
            values = this._values.GetRange(start, count).ToArray();
        }

        /// <summary>
        /// Removes a specific station/value pair from the profile.
        /// </summary>
        /// <param name="index">Index to remove from the profile.</param>
        public void Remove(int index)
        {
            // A station and its value are removed together, so the two lists stay the same length.
            this._stations.RemoveAt(index);
            this._values.RemoveAt(index);
        }

        #endregion

        #region Data Sampling

        /// <summary>
        /// Samples a profile of its stations and values in log n time. Between stations the value of the
        /// preceding station is returned; outside the profile the ExtrapolationBehavior decides.
        /// </summary>
        public virtual T Sample(double station)
        {
            // Exact hit returns that station's value; with duplicate stations it may be any of the
            // equal entries, since the search only guarantees a match. Stations must be sorted
            // ascending for the search to mean anything.
            int i = Utility.MathHelpers.BinarySearch(Stations, station);

            if (i < 0)
            {
                // ~i is the first station greater than the query. Example: stations [0, 10, 20],
                // query 15 gives i = 2, so the value at station 10 is returned (step, not linear
                // interpolation).
                i = ~i;
                // make sure the found index is not before the station (OR at-or-after the very last station)
                if (i == 0 || i == Count)
                {
                    // if we're trying to go out of bounds, then really only one answer works,
                    // the very first or the very last station.  Depending on preference.
                    if (i == Count) { i = Count - 1; }

                    // if the flag is set in the profile to do so, then return default(T) - this results in returning zero for a double
                    if (ExtrapolationBehavior == default(ExtrapolationBehavior))
                    {
                        return default(T);
                    }
                    else if (ExtrapolationBehavior == ExtrapolationBehavior.ReturnZero)
                    {
                        return default(T);
                    }
                    else if (ExtrapolationBehavior == ExtrapolationBehavior.NearestValue)
                    {
                        return Values[i];
                    }
                    else if (ExtrapolationBehavior == ExtrapolationBehavior.ExtrapolateNearestSegment)
                    {
                        return Values[i];
                    }
                    else if (ExtrapolationBehavior == ExtrapolationBehavior.ThrowException)
                    {
                        throw new ArgumentException("Station was out of range.");
                    }
                    throw new NotImplementedException();
                }
                else
                {
                    // Between two stations, the preceding station's value holds until the next
                    // station.
                    return Values[i - 1];
                }
            }
            else
            {
                return Values[i];
            }
        }
        #endregion

        public virtual Profile<T> Clone()
        {
            // This goes through the copying constructor, so the clone gets its own lists and later
            // edits do not affect the original.
            return new Profile<T>(this._stations, this._values);
        }

    }
}
