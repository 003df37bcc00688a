/*
 * Represents several polygons whose points sit back to back in one shared point buffer, with a
 * start offset per polygon. GetPolygon slices a polygon from its start up to the next polygon's
 * start, or up to the buffer end for the last one. The builder fills the buffer in order: AddPoint
 * writes at a running cursor, NextPolygon records the cursor as the next polygon's start, and
 * Finish checks that every point slot was used and that no two consecutive starts are equal.
 * Example with sizes 3, 2 and 2 in 7 points: the starts become 0, 3 and 5, so GetPolygon(2) covers
 * points 5 and 6.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Numerics;
using Utility.Extensions;

namespace Geospatial.Vectors;

public struct ImmutableMultiPartPolygon
{
    public readonly Memory<Point> Points;
    public readonly IList<int> PolygonStartIndex;
    public int PolygonCount => PolygonStartIndex.Count;

    internal ImmutableMultiPartPolygon(Memory<Point> buf, int totalPolygonCount)
    {
        Points = buf;
        // The int array starts zeroed, so polygon 0 always starts at offset 0 and the builder
        // never writes entry 0.
        PolygonStartIndex = totalPolygonCount > 1 ? (new int[totalPolygonCount]) : (new Utility.DataStructures.CompactList<int>(0));
    }

    public static ImmutableMultiPartPolygonBuilder Create(int totalPts, Memory<Point> buf, 
                                            int totalPolygonCount)
    {
        // The buffer must be sized exactly, because Finish rejects any unused slot.
        if (buf.Length != totalPts)
        {
            throw new ArgumentException();
        }
        var pl = new ImmutableMultiPartPolygon(buf, totalPolygonCount);
        return new(pl);
    }

    public Memory<Point> GetPolygon(int index)
    {
        if (index < 0 || index >= PolygonCount)
        {
            throw new ArgumentOutOfRangeException(nameof(index));
        }
        int st = PolygonStartIndex[index];
        // The end is exclusive.
        int edEx = (index+1) == PolygonCount ? Points.Length : PolygonStartIndex[index + 1];

        var cnt = edEx-st;
        if (cnt <= 0)
        {
            return Memory<Point>.Empty;
        }

        return Points.Slice(st, cnt);
    }
}

/// <summary>
/// This is a mutable struct, so calling methods on a copy advances only that copy's cursors,
/// although the copies share the point buffer and the start array.
/// </summary>
public struct ImmutableMultiPartPolygonBuilder(ImmutableMultiPartPolygon pl)
{
    private ImmutableMultiPartPolygon _pl = pl;
    private int _curPolygonIdx = 0;
    private int _curPtIdx = 0;
    private bool _isFinished = false;

    private void AssertNotFinished()
    {
        if (_isFinished)
        {
            throw new InvalidOperationException("Already finished building.");
        }
    }
    public void NextPolygon()
    {
        AssertNotFinished();

        // This throws once NextPolygon has run one more time than there are polygons.
        if (_curPolygonIdx > _pl.PolygonCount)
        {
            throw new InvalidOperationException("Should already be finished, please call .Finish()");
        }

        if (_curPolygonIdx != 0 && _pl.PolygonStartIndex[_curPolygonIdx-1] == _curPtIdx)
        {
            throw new InvalidOperationException("Added 0 point polygon.");
        }

        _curPolygonIdx++;
        // A trailing NextPolygon after the last polygon moves the index past the end but stores
        // nothing.
        if (_curPolygonIdx < _pl.PolygonCount)
        {
            _pl.PolygonStartIndex[_curPolygonIdx] = _curPtIdx;
        }
    }

    public void AddPoint(Point pt)
    {
        AssertNotFinished();
        _pl.Points.Span[_curPtIdx] = pt;
        _curPtIdx++;
    }

    public ImmutableMultiPartPolygon Finish()
    {
        if (_curPtIdx != _pl.Points.Length)
        {
            throw new InvalidOperationException("Did not use all available points.");
        }

        for (int i = 1; i < _pl.PolygonCount; i++)
        {
            if (_pl.PolygonStartIndex[i-1] == _pl.PolygonStartIndex[i])
            {
                throw new InvalidOperationException("Invalid. Contains 0 point polygon.");
            }
        }

        _isFinished = true;
        return _pl;
    }
}
