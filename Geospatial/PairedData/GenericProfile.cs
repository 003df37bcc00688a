using System;
using System.Collections.Generic;
using System.Linq;
using Utility;
using Utility.DataStructures;
using Utility.Hashing;

namespace Geospatial.PairedData;

/// <summary>
/// Represents a Profile object that consists of one or more data series of various underlying types.
/// </summary>
public class GenericProfile<T> : IProfile<T>, IDataHash
    where T : unmanaged, IEquatable<T>
{
    /// <summary>
    /// Parallel lists; every mutator must keep their lengths and order matched.
    /// </summary>
    private readonly List<double> _stations;
    private readonly List<T> _values;

    public int Count => Stations.Count;
    public IArray<double> Stations { get; }
    public IArray<T> Values { get; }
    /// <summary>
    /// MinStation and MaxStation assume sorted stations; both are 0 when empty.
    /// </summary>
    public double MinStation => Stations.FirstOrDefault();
    public double MaxStation => Stations.LastOrDefault();
    public double StationLength => MaxStation - MinStation;
    public ExtrapolationBehavior ExtrapolationBehavior { get; set; } = ExtrapolationBehavior.ReturnZero;
    
    //JSON Constructor
    public GenericProfile()
    {
        _stations = new List<double>();
        _values = new List<T>();
        Stations = _stations.Wrapped();
        Values = _values.Wrapped();
    }
    
    public GenericProfile(int capacity)
    {
        _stations = new List<double>(capacity);
        _values = new List<T>(capacity);
        Stations = _stations.Wrapped();
        Values = _values.Wrapped();
    }
    
    /// <summary>
    /// Creates a GenericProfile given station and value sample arrays (sorted or not).
    /// </summary>
    /// <param name="stations"></param>
    /// <param name="values"></param>
    public GenericProfile(IEnumerable<double> stations, IEnumerable<T> values)
    {
        // Horrendous boundschecking business
        if (stations == null || values == null)
            throw new ArgumentNullException("stations/values");

        // ToList copies both sequences, so the profile does not share the caller's collections.
        _stations = stations.ToList();
        _values = values.ToList();
        
        if (_stations.Count != _values.Count)
            throw new ArgumentException("Station/Value arrays are of different lengths.");
        
        Stations = _stations.Wrapped();
        Values = _values.Wrapped();
    }

    /// <summary>
    /// In the likely event this is needed for reconstituted objects
    /// </summary>
    private GenericProfile(List<double> stations, List<T> values, bool fakeArgForInternalConstruction)
    {
        _stations = stations ?? throw new ArgumentNullException("stations");
        _values = values ?? throw new ArgumentNullException("values");

        if (_stations.Count != _values.Count)
            throw new ArgumentException("Station/Value arrays are of different lengths.");

        Stations = _stations.Wrapped();
        Values = _values.Wrapped();
    }
    
    
    /// <summary>
    /// Creates a GenericProfile from the specified station and value buffers. 
    /// </summary>
    /// <param name="stations"></param>
    /// <param name="values"></param>
    /// <returns></returns>
    public static GenericProfile<K> FromBuffers<K>(List<double> stations, List<K> values) 
        where K : unmanaged, IEquatable<K>
    {
        // The caller's lists become the profile's storage without copying, so later changes to
        // them show up here.
        return new GenericProfile<K>(stations, values,true);
    }
    
    public void SortByStation()
    {
        //Check to see if already sorted
        if (IsStationSorted())
            return;

        //Compute Sorted Indices
        var ss = _stations;
        // Sorting goes through an index map so each value moves with its station; the temp arrays
        // keep entries from being overwritten before they are read.
        var sortMap = MathHelpers.GetQuickSortMap(ss);

        //Allocate a Temp Array
        var tS = new double[sortMap.Length];
        var tV = new T[sortMap.Length];

        //Copy
        for (int i = 0; i < sortMap.Length; i++)
        {
            tS[i] = _stations[sortMap[i]];
            tV[i] = _values[sortMap[i]];
        }

        //Swap
        for (int i = 0; i < sortMap.Length; i++)
        {
            _stations[i] = tS[i];
            _values[i] = tV[i];
        }
    }
    
    public bool IsStationSorted()
    {
        if (Stations.Count == 0)
            return true;

        var last = Stations[0];
        for (int i = 1; i < Stations.Count; i++)
        {
            var current = Stations[i];
            if (current < last)
                return false;
            last = current;
        }

        return true;
    }

    /// <summary>
    /// Offset's the profile's stationing by a constant
    /// </summary>
    /// <param name="dx"></param>
    public void AdjustStationing(double dx)
    {
        // Shifts every station by the same amount, so sort order is unchanged.
        for (int i = 0; i < Count; i++)
        {
            _stations[i] += dx;
        }
    }

    /// <summary>
    /// Offsets the profile's stationing so that the min station is 0
    /// </summary>
    public void AdjustToZeroStationing()
    {
        if (Count == 0)
            return;

        // Stations[0] is the minimum only when the profile is sorted.
        var dx = Stations[0];
        if (dx == 0.0)
            return;

        AdjustStationing(-1.0 * dx);
    }

    /// <summary>
    /// Adds a new data point to the profile
    /// </summary>
    /// <param name="station"></param>
    /// <param name="value"></param>
    public void Add(double station, T value)
    {
        // Appends without ordering; call SortByStation before Sample or Insert if stations may be
        // out of order.
        _stations.Add(station);
        _values.Add(value);
    }

    /// <summary>
    /// Inserts a new station/value and keeps the arrays sorted.
    /// </summary>
    /// <param name="station"></param>
    /// <param name="value"></param>
    public void Insert(double station, T value)
    {
        if (Count == 0)
        {
            _stations.Add(station);
            _values.Add(value);
            return;
        }

        // Assumes sorted stations; an exact match inserts before the existing equal station.
        var index = Stations.BinarySearch(station);
        if (index >= 0)
        {
            _stations.Insert(index, station);
            _values.Insert(index, value);
            return;
        }

        index = ~index;
        // Inserting at Count is the same as appending, so Add is used.
        if (index == Count)
        {
            _stations.Add(station);
            _values.Add(value);
            return;
        }

        _stations.Insert(index, station);
        _values.Insert(index, value);
        return;
    }

    /// <summary>
    /// Adds a range of station/values to the profile.
    /// </summary>
    /// <param name="stations"></param>
    /// <param name="values"></param>
    public void AddRange(IEnumerable<double> stations, IEnumerable<T> values)
    {
        // Both lists are extended before the length check, so after a mismatch the exception
        // leaves them with different lengths.
        _stations.AddRange(stations);
        _values.AddRange(values);

        if (_stations.Count != _values.Count)
            throw new Exception("Station/Value length mismatch.");
    }
    
    /// <summary>
    /// Adds range on unchecked
    /// </summary>
    /// <param name="other"></param>
    public void AddRange(GenericProfile<T> other)
    {
        // No length or order check; other is assumed consistent.
        _stations.AddRange(other.Stations);
        _values.AddRange(other.Values);
    }

    /// <summary>
    /// Adds a range on unchecked
    /// </summary>
    /// <param name="other"></param>
    /// <param name="start"></param>
    /// <param name="count"></param>
    public void AddRange(GenericProfile<T> other, int start, int count)
    {
       // Bounds come from other's indexers; nothing is validated here.
       for (int i = start; i < start + count; i++)
       {
           _stations.Add(other.Stations[i]);
           _values.Add(other.Values[i]);
       }
    }

    /// <summary>
    /// Returns a range of the profile's values
    /// </summary>
    /// <param name="start"></param>
    /// <param name="count"></param>
    /// <param name="stations"></param>
    /// <param name="values"></param>
    /// <exception cref="System.ArgumentOutOfRangeException"></exception>
    public void GetRange(int start, int count, out double[] stations, out T[] values)
    {
        // count 0 is allowed and yields empty arrays.
        if (start < 0 || count < 0)
            throw new ArgumentOutOfRangeException();

        if (start + count > Count)
            throw new ArgumentOutOfRangeException();

        stations = _stations.GetRange(start, count).ToArray();
        values = _values.GetRange(start, count).ToArray();
    }

    /// <summary>
    /// Removes an element from the profile
    /// </summary>
    /// <param name="index"></param>
    public void Remove(int index)
    {
        _stations.RemoveAt(index);
        _values.RemoveAt(index);
    }

    /// <summary>
    /// Samples the profile for the given station
    /// </summary>
    /// <param name="station"></param>
    /// <returns></returns>
    public virtual T Sample(double station)
    {
        // Step lookup on sorted stations, with no interpolation: an exact match returns its value,
        // otherwise the value at the nearest lower station. E.g. stations 0 and 10 with values a
        // and b: station 4 gives a.
        var result = Stations.BinarySearch(station);

        //Did binary search find a match?
        if (result >= 0)
            return Values[result];

        result = ~result;

        //What if it hit an edge?
        if (result == 0 || result == Count)
        {
            if (result == Count)
                result = Count - 1;

            //Default
            if (this.ExtrapolationBehavior == default(ExtrapolationBehavior))
                return default;

            //Zero
            if (ExtrapolationBehavior == ExtrapolationBehavior.ReturnZero)
                return default;

            //Nearest
            if (ExtrapolationBehavior == ExtrapolationBehavior.NearestValue)
                return Values[result];

            //Extrapolate Nearest
            if (ExtrapolationBehavior == ExtrapolationBehavior.ExtrapolateNearestSegment)
                return Values[result];

            //Error
            if (ExtrapolationBehavior == ExtrapolationBehavior.ThrowException)
                throw new ArgumentException("Station was out of range.");

            throw new NotSupportedException();
        }

        return Values[result - 1];
    }

    // Clone copies are always perty 
    public virtual GenericProfile<T> Clone()
    {
        return new GenericProfile<T>(_stations, _values);
    }

    /// <summary>
    /// Order-sensitive, stations first and then values; empty gives 0. HashCode.Combine is seeded
    /// per process, so hashes differ between runs.
    /// </summary>
    public int GetDataHash()
    {
        int value = 0;
        for (int i = 0; i < _stations.Count; i++)
        {
            value = HashCode.Combine(value, _stations[i]);
        }

        for (int i = 0; i < _values.Count; i++)
        {
            value = HashCode.Combine(value, _values[i]);
        }

        return value;
    }
}
