/*
 * Flood-fills an integer-indexed graph outward from seed nodes. It uses a caller-supplied
 * neighbour function and one of two tests: a per-node include test or a per-edge from/to test. The
 * constructor used fixes the mode: the one-argument test sets _includeTest and sends Start to
 * StartInternal_Independent, while the two-argument test leaves it null, sends Start to
 * StartInternal_FromTo and enables TryFind. Accepted nodes are written through an ICanIndex
 * tracker into either a new HashSet or a caller's BitArray, and seeds are written only when
 * emitSeeds is true. TryFind walks like the from/to fill but stops at the first node the finder
 * accepts.
 */
using Geospatial.Vectors;
using System.Collections;
using System.Runtime.CompilerServices;

namespace Geospatial;

public class FloodFillHelper(
    Func<int, Memory<int>> getNeighbors,
    Func<int, bool> includeTest)
{
    private readonly Func<int, Memory<int>> _getNeighbors = getNeighbors;
    /// <summary>
    /// Null exactly when the from/to constructor was used; every public entry point branches on
    /// this to pick its mode.
    /// </summary>
    private readonly Func<int, bool>? _includeTest = includeTest;
    /// <summary>
    /// Set only by the from/to constructor; the primary constructor leaves it null.
    /// </summary>
    private readonly Func<int, int, bool>? _fromToTest;

    public FloodFillHelper(
        Func<int, Memory<int>> getNeighbors,
        Func<int, int, bool> fromToIncludeTest)
            : this(getNeighbors, default(Func<int, bool>)!)
        {
        _getNeighbors = getNeighbors;
        _fromToTest = fromToIncludeTest;
    }

    public HashSet<int> Start(IEnumerable<int> seeds, bool emitSeeds = false)
    {
        Start(seeds, out HashSet<int> hs, emitSeeds);
        return hs;
    }

    public void Start(IEnumerable<int> seeds, out HashSet<int> hs, bool emitSeeds = false)
    {
        // The set starts empty, so without emitSeeds it holds only nodes reached from the seeds,
        // not the seeds themselves.
        hs = [];
        if (emitSeeds)
        {
            // seeds is enumerated here and again inside the fill, so it must yield the same items
            // each time.
            foreach (int s in seeds)
            {
                hs.Add(s);
            }
        }

        var tracker = new HashSetCanIndex(hs);
        if (_includeTest != null)
        {
            StartInternal_Independent(seeds, tracker);
        }
        else
        {
            StartInternal_FromTo(seeds, tracker);
        }
    }

    /// <summary>
    /// Wraps the single seed in a collection; a false return pairs with foundValue of -1.
    /// </summary>
    public bool TryFind(int seed, Func<int, bool> finder, out int foundValue) => TryFind([seed], finder, out foundValue);

    public bool TryFind(IEnumerable<int> seeds, Func<int, bool> finder, out int foundValue )
    {
        if (_includeTest != null)
        {
            // Searching is supported only in from/to mode.
            throw new NotSupportedException();
        }
        else
        {
            return FindInternal_FromTo(seeds, finder, out foundValue);
        }
    }

    /// <summary>
    /// Marks the same nodes as the HashSet overload but into ba, which is never cleared first;
    /// every seed and reached node must be a valid index of ba or the BitArray indexer throws.
    /// </summary>
    public void Start(IEnumerable<int> seeds, BitArray ba, bool emitSeeds = false)
    {
        if (emitSeeds)
        {
            foreach (int s in seeds)
            {
                ba[s] = true;
            }
        }

        var tracker = new BACanIndex(ba);
        if (_includeTest != null)
        {
            StartInternal_Independent(seeds, tracker);
        }
        else
        {
            StartInternal_FromTo(seeds, tracker);
        }
    }

    private class ArrayCanIndex(bool[] data) : ICanIndex
    {
        private readonly bool[] _data = data;
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public bool GetValue(int idx) => _data[idx];

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void SetValue(int idx) => _data[idx] = true;
    }

    private class HashSetCanIndex(HashSet<int> data) : ICanIndex
    {
        private readonly HashSet<int> _data = data;
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public bool GetValue(int idx) => _data.Contains(idx);

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void SetValue(int idx) => _data.Add(idx);
    }

    private class BACanIndex(BitArray data) : ICanIndex
    {
        private readonly BitArray _data = data;
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public bool GetValue(int idx) => _data[idx];

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void SetValue(int idx) => _data[idx] = true;
    }

    /// <summary>
    /// Abstracts the output store so the fill loops can mark reached nodes without knowing whether
    /// they write to a bool array, HashSet or BitArray; SetValue only ever sets, never clears.
    /// </summary>
    private interface ICanIndex
    {
        bool GetValue(int idx);
        void SetValue(int idx);
    }

    /// <summary>
    /// Seeds must be already considered included. This function does not alter them.
    /// </summary>
    private void StartInternal_Independent<T>(IEnumerable<int> seeds, T tracker) where T : ICanIndex
    {
        // seen is separate from the tracker: it holds seeds, first-ring neighbours and every
        // popped node whether or not it passed the include test, and later pushes skip anything
        // already in it.
        var seen = new HashSet<int>();
        var work = new Stack<int>();

        foreach (int s in seeds)
        {
            seen.Add(s);
        }
        foreach (int s in seeds)
        {
            Span<int> sNN = _getNeighbors(s).Span;
            foreach (int t in sNN)
            {
                // Neighbours of seeds go into seen as they are queued, so a node next to two seeds
                // is queued only once from this loop.
                if (seen.Add(t))
                {
                    work.Push(t);
                }
            }
        }
        // Depth-first, since the stack pops the most recently queued node; a rejected node is
        // recorded in seen but not expanded, so the fill stops at it.
        while (work.TryPop(out int c))
        {
            seen.Add(c);
            if (_includeTest!(c))
            {
                tracker.SetValue(c);
                Span<int> cNN = _getNeighbors(c).Span;
                foreach (int t in cNN)
                {
                    if (!seen.Contains(t))
                    {
                        work.Push(t);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Seeds must be already considered included. This function does not alter them.
    /// </summary>
    private void StartInternal_FromTo<T>(IEnumerable<int> seeds, T tracker) where T : ICanIndex
    {
        // Here seen grows only when a node is accepted, because the test depends on the edge used:
        // a node rejected when entered from one neighbour can still be reached and accepted
        // through another.
        var seen = new HashSet<int>();
        var work = new Stack<(int from, int to)>();

        foreach (int s in seeds)
        {
            seen.Add(s);
        }
        foreach (int s in seeds)
        {
            Span<int> sNN = _getNeighbors(s).Span;
            foreach (int t in sNN)
            {
                if (!seen.Contains(t))
                {
                    // The edge is queued, not just the node, so _fromToTest knows which node the
                    // step comes from.
                    work.Push((s, t));
                }
            }
        }
        while (work.TryPop(out (int from, int to) stst))
        {
            (int from, int to) = stst;
            if (_fromToTest!(from, to))
            {
                seen.Add(to);
                tracker.SetValue(to);
                Span<int> cNN = _getNeighbors(to).Span;
                foreach (int t in cNN)
                {
                    if (!seen.Contains(t))
                    {
                        work.Push((to, t));
                    }
                }
            }
        }
    }

    /// <summary>
    /// Same walk as StartInternal_FromTo but with no tracker. Seeds are checked in enumeration
    /// order before any neighbour, and an accepted node is checked before it is added to seen or
    /// expanded, so the first match in this depth-first order is returned.
    /// </summary>
    private bool FindInternal_FromTo(IEnumerable<int> seeds, Func<int, bool> checkValue, out int foundValue)
    {
        var seen = new HashSet<int>();
        var work = new Stack<(int from, int to)>();

        foreach (int s in seeds)
        {
            seen.Add(s);
        }
        foreach (int s in seeds)
        {
            if (checkValue(s))
            {
                foundValue = s;
                return true;
            }

            Span<int> sNN = _getNeighbors(s).Span;
            foreach (int t in sNN)
            {
                if (!seen.Contains(t))
                {
                    work.Push((s, t));
                }
            }
        }
        while (work.TryPop(out (int from, int to) stst))
        {
            (int from, int to) = stst;
            if (_fromToTest!(from, to))
            {
                if (checkValue(to))
                {
                    foundValue = to;
                    return true;
                }
                seen.Add(to);
                Span<int> cNN = _getNeighbors(to).Span;
                foreach (int t in cNN)
                {
                    if (!seen.Contains(t))
                    {
                        work.Push((to, t));
                    }
                }
            }
        }
        foundValue = -1;
        return false;
    }
}
