/*
 * Describes a subset of one feature's segment indices as inclusive runs of contiguous indices, and
 * enumerates every index in those runs in stored order. Merge combines two subsets with the same
 * Fid into a copy. FeatureSegmentSubsetIterator walks the ranges with two cursors: the current
 * range and the current index within it.
 */
using Geospatial.Rasters;
using System;
using System.Collections;
using System.Collections.Generic;
using Utility.DataStructures;

namespace Geospatial.Vectors;

public struct FeatureSegmentSubset : IEnumerable<int>
{
    public int Fid;
    public CompactList<Range1D> Ranges; // a list of start, end points that are contiguous points in the subset,

    /// <summary>
    /// default(FeatureSegmentSubset) bypasses this constructor; MoveNext checks Ranges for null
    /// before using it.
    /// </summary>
    public FeatureSegmentSubset()
    {
        Fid = 0;
        Ranges = new CompactList<Range1D>();
    }

    public FeatureSegmentSubset(int initialRangeStart, int initialRangeEnd)
    {
        Fid = 0;
        Ranges = new CompactList<Range1D>();
        Ranges.Add(new Range1D(initialRangeStart, initialRangeEnd));
    }

    public FeatureSegmentSubset Merge(FeatureSegmentSubset other)
    {
        // Subsets of different features cannot be merged. The result is a copy of this with the
        // merged ranges and the same Fid.
        if (other.Fid != Fid)
            throw new ArgumentException();
        var cpy = this;
        cpy.Ranges = Range1D.Merge(Ranges, other.Ranges);
        return cpy;
    }

    IEnumerator IEnumerable.GetEnumerator()
    {
        return new FeatureSegmentSubsetIterator(this);
    }

    public IEnumerator<int> GetEnumerator()
    {
        return new FeatureSegmentSubsetIterator(this);
    }
}

public class FeatureSegmentSubsetIterator : IEnumerator<int>
{
    private FeatureSegmentSubset _featureSegmentSubset;
    /// <summary>
    /// Both cursors at -1 mark an iterator before its first MoveNext, and Current then returns -1.
    /// </summary>
    int _currentRange = -1;
    int _currentFeature = -1;
    public FeatureSegmentSubsetIterator(FeatureSegmentSubset featureSegmentSubset)
    {
        _featureSegmentSubset = featureSegmentSubset;
    }
    object IEnumerator.Current
    {
        get
        {
            return Current;
        }
    }

    public int Current
    {
        get
        {
            try
            {
                return _currentFeature;
            }
            catch (Exception)
            {
                throw new IndexOutOfRangeException();
            }
        }
    }
    public bool MoveNext()
    {
        if (_currentRange < 0)
        {
            if (_featureSegmentSubset.Ranges == null || _featureSegmentSubset.Ranges.Count == 0) return false;
            _currentRange = 0;
            _currentFeature = _featureSegmentSubset.Ranges[0].Start;
            return true;
        }
        var range = _featureSegmentSubset.Ranges[_currentRange];
        // Steps one index at a time and moves to the next range only after yielding End, so both
        // ends are included: ranges [3,5] and [8,8] yield 3, 4, 5, 8.
        if(_currentFeature == range.End)
        {
            if (_currentRange == _featureSegmentSubset.Ranges.Count - 1)
                return false;
            _currentRange += 1;
            _currentFeature = _featureSegmentSubset.Ranges[_currentRange].Start;
        }
        else
        {
            _currentFeature += 1;
        }
        return true;                       
    }

    public void Reset()
    {
        _currentRange = -1;
        _currentFeature = -1;
    }

    public void Dispose()
    {
    }
}
