/*
 * Per-vector bookkeeping for the vector manager: ID, symbology, group, type, z-order, shape caches
 * and the drawn data. The data comes either from a stored object or from a callback. A
 * render-state counter is bumped on changes so renderers can spot stale output. When the static
 * debug flag is on, each logged change also goes into a 16-slot ring buffer with its counter value
 * and a stack trace, and that buffer can be read back oldest first.
 */
using Geospatial.Systems.Shapes;
using System.Diagnostics;

namespace Geospatial.Rendering.Systems.Vector;

public class VectorIDData<Shape, VectorGroup>
    where Shape : class, IShape
    where VectorGroup : class, IVectorCanvas
{
    private Func<object> _getDynamicData;
    private object _dataCache;
    private long _renderState;

    public bool IsDisposed;

    /// <summary>
    /// Ring-buffer capacity; once full, the oldest entries are overwritten.
    /// </summary>
    private const int _logSize = 16;
    private int _curLogIdx;
    private VectorAction[] _mostRecentActions;

    internal VectorID ID { get; set; }

    internal VectorSymbology Symbology { get; set; }
    internal VectorSymbology QueueSymbology { get; set; }

    internal Shape[] OriginalShapeCache { get; set; }

    internal VectorGroup Group { get; set; }
    internal VectorType Type { get; set; }
    internal int ZIndex { get; set; }

    internal object DataCache
    {
        get
        {
            // When a callback is set, each read invokes it, so the result is not cached.
            return UsingDynamicDataSource ? _getDynamicData.Invoke() : _dataCache;
        }
        set
        {
            // Writes are dropped while a callback is active, so the callback stays the only data
            // source.
            if (UsingDynamicDataSource)
            {
                return;
            }

            _dataCache = value;
        }
    }

    internal bool UsingDynamicDataSource => _getDynamicData != null;

    internal Memory<Shape> CurrentlyUsedShapeCache { get; set; } = Memory<Shape>.Empty;

    /// <summary>
    /// This value represents the current state of the Vector. It is incremented whenever
    /// the vector itself is changed. This is used by renderers to check whether they
    /// need to re-render themselves on a given pass or not.
    /// </summary>
    public long RenderState => _renderState;

    public bool QueuedForDelete { get; private set; }

    internal VectorIDData(VectorID id, VectorSymbology symbology, VectorGroup group, VectorType type, int zIndex = 1)
    {
        ID = id;
        Symbology = symbology;
        Group = group;
        Type = type;
        ZIndex = zIndex;
    }

    internal void QueueForDelete()
    {
        QueuedForDelete = true;
        // Deletion bumps the render state so renderers see the change, and logs it as a Delete
        // action.
        IncrementRenderState(VectorActionType.Delete);
    }

    internal void SetDynamicDataSource(Func<object> getDynamicDataFunc)
    {
        // The stored object is cleared first, so switching to a callback does not keep a reference
        // to the old data.
        _dataCache = null;
        _getDynamicData = getDynamicDataFunc;
    }

    /// <summary>
    /// This overload changes the counter without writing to the action log.
    /// </summary>
    internal void IncrementRenderState()
    {
        _renderState++;
    }

    internal void IncrementRenderState(VectorActionType action)
    {
        _renderState++;
        LogAction(action);
    }

    internal void LogAction(VectorActionType action)
    {
        if (!VectorManagerOptions.DebugEnableGroupLogging)
        {
            return;
        }

        if (_mostRecentActions == null)
        {
            _mostRecentActions = new VectorAction[_logSize];
        }

        // The counter is already incremented here, so each entry records the state after the
        // change; for example, the 18th action writes slot 17 % 16 = 1.
        _mostRecentActions[_curLogIdx % _logSize] = new VectorAction(action, _renderState);
        _curLogIdx++;
    }

    internal VectorAction[] GetLoggedActionsOrdered()
    {
        if (!VectorManagerOptions.DebugEnableGroupLogging)
        {
            return null;
        }

        var ret = new VectorAction[_logSize];
        if (_mostRecentActions == null)
        {
            return ret;
        }

        for (var i = 0; i < _logSize; i++)
        {
            // Reading starts at the next slot to be written, which is the oldest entry. For
            // example, after 3 actions, ret[0..12] are null and ret[13..15] hold the actions in
            // order.
            ret[i] = _mostRecentActions[(_curLogIdx + i) % _logSize];
        }

        return ret;
    }

    internal IEnumerable<string> GetLoggedActionsOrderedAsStr()
    {
        if (!VectorManagerOptions.DebugEnableGroupLogging)
        {
            return null;
        }

        // Unused slots show as "-", and the others show as Type(version).
        return GetLoggedActionsOrdered().Select(item => item == null ? "-" : $"{item.Type}({item.CurrentVersion})");
    }
}

/// <summary>
/// Each instance captures a StackTrace when it is built, which ties a log entry to its caller.
/// </summary>
public class VectorAction
{
    public VectorActionType Type { get; }
    public StackTrace StackTrace { get; }
    public long CurrentVersion { get; }

    public VectorAction(VectorActionType type, long curVersion)
    {
        Type = type;
        StackTrace = new StackTrace();
        CurrentVersion = curVersion;
    }
}
