/*
 * Keeps a set of integer ids in a hash set and reports changes through events and a version
 * counter. Add and Remove raise a per-id event and bump the version only when membership actually
 * changes, while Clear raises one consolidated event. Callers can compare VersionXY between reads
 * to see whether the set changed.
 */
using Geospatial.Rendering.Layers.Selections;

namespace Geospatial.Rendering.Layers;

public class SelectedSet : IMutableSpatialVersion, IEnumerable<int>
{
    // ------------- Events -------------
    public delegate void ElementAddedEvent(SelectedSet owner, int id);
    public delegate void ElementRemovedEvent(SelectedSet owner, int id);
    public delegate void ClearedEvent(SelectedSet owner);

    public event ElementAddedEvent ElementAdded;
    public event ElementRemovedEvent ElementRemoved;
    public event ClearedEvent Cleared;

    // ------------- Versioning -------------

    private long _version;       // single global counter for this set
    public long VersionXY => _version;
    /// <summary>
    /// Both bodies are empty, so calling them has no effect on the version or events.
    /// </summary>
    public void FreezeOne() { }
    public void ThawOne() { }

    // ------------- Data -------------

    private readonly HashSet<int> _hs = new();

    public int Count => _hs.Count;
    public bool IsEmpty => Count == 0;
    public IEnumerable<int> Elements => _hs;

    // ------------- Construction -------------

    public SelectedSet()
    {
    }

    public SelectedSet(SelectedSet cloneFrom)
    {
        // Going through Add bumps the version once per id, so copying a three-id set starts at
        // version 3; no handlers are attached yet, so no events fire.
        foreach (var item in cloneFrom.Elements)
            this.Add(item);
    }

    /// <summary>
    /// Cheap shallow clone helper (no member deep clone).
    /// </summary>
    private SelectedSet(HashSet<int> hs)
    {
        _hs = hs.ToHashSet();
    }

    #region Iterations

    private void IncrementVersion()
    {
        _version++;
    }

    #endregion //Iterations

    // ------------- Membership API -------------

    public bool Contains(int idx) => _hs.Contains(idx);

    public void Add(int idx)
    {
        if (!_hs.Add(idx))
            return; // no change

        this.IncrementVersion();
        ElementAdded?.Invoke(this, idx);
    }

    public void AddRange(int start, int count)
    {
        // Adds start through start+count-1, so start 5 and count 3 adds 5, 6 and 7. Events fire
        // only for new ids, but the version bumps once per call even if nothing was new.
        for (var idx = start; idx < start + count; idx++)
            if (_hs.Add(idx))
                ElementAdded?.Invoke(this, idx);
        this.IncrementVersion();
    }

    public void Remove(int idx)
    {
        if (!_hs.Remove(idx))
            return; // no change

        this.IncrementVersion();
        ElementRemoved?.Invoke(this, idx);
    }

    public void Clear()
    {
        // An empty set keeps its version and raises no Cleared event.
        if (this.Count == 0)
            return;        // nothing changed

        _hs.Clear();
        this.IncrementVersion();
        Cleared?.Invoke(this); // cheap consolidated event
    }

    /// <summary>
    /// Unlike the public copy constructor, this copy starts at version 0 and carries no event
    /// subscribers.
    /// </summary>
    public SelectedSet Clone() => new SelectedSet(this._hs);

    public void ForceSetVersion(long value)
    {
        this._version = value;
    }

    // ------------- Enumeration -------------

    public IEnumerator<int> GetEnumerator() => this.Elements.GetEnumerator();
    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => this.Elements.GetEnumerator();


}
