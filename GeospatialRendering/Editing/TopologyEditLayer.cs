/*
 * Drives interactive editing of a topology of nodes, arcs, regions and region control points. It
 * turns pointer and keyboard commands into edit operations on an edit stack and previews them
 * through a vector manager. Commands run through wrappers that take the topology's write lock;
 * when the lock is busy, a command is queued and retried later through the sync context. Each
 * operation executed through AttachListenersAndExecute rebuilds the topology after apply, undo or
 * redo, and a build on a fresh execute may run silent control point repairs and rebuild again,
 * with depth counters bounding the recursion. The latest build result, stamped with its edit stack
 * version, feeds the error overlay drawn by Invalidate.
 */
using Geospatial.Rendering.Layers;
using Geospatial.Rendering.Systems;
using Geospatial.Rendering.Systems.Annotations;
using Geospatial.Rendering.Systems.Vector;
using Geospatial.Vectors;
using Geospatial.Vectors.Topology;
using Microsoft.Extensions.Logging;
using System.Collections.Generic;
using System.Diagnostics;
using Utility.Logging;
using static Geospatial.Rendering.Editing.TopologyEditLayer;

namespace Geospatial.Rendering.Editing;
/// <summary>
/// Each instance edits one topology paired with one render layer, whose node, arc and control point
/// selected sets hold the selection that operations and previews act on.
/// </summary>
public class TopologyEditLayer : EditLayer
{
    /// <summary>
    /// Raised with each published build result, including a failed result that replaced an
    /// exception during the build.
    /// </summary>
    public delegate void TopologyCompletedEvent(TopologyEditLayer sender, Geospatial.Vectors.Topology.Topology topology, OperationResult result);
    public delegate void CompleteAndHealTopoology(EditExecutionMode mode);

    #region FIELDS
    /// <summary>
    /// Also passed as the write-lock timeout in CompleteTopology.
    /// </summary>
    public const int EndFeatureMaximumDriftPixels = 10;
    /// <summary>
    /// Last published build result; PreviewErrors reads its messages to draw the error overlay.
    /// </summary>
    private OperationResult? _latestBuildResult;
    /// <summary>
    /// Edit stack version at which _latestBuildResult was published; PreviewErrors draws only while
    /// it equals the current EditStack.Version, so results from before a later edit are ignored.
    /// </summary>
    private int _latestBuildResultEditStackVersion = -1;
    /// <summary>
    /// Timeout passed to TryEnterWriteLock by the wrappers; when it elapses, edit commands go to
    /// _commandQueue and edit stack actions return false.
    /// </summary>
    private const int _writerLockTimeout = 5;
    private bool _isMovingNode;
    private bool _isMovingControlPoint;
    /// <summary>
    /// True when the last Invalidate drew only the leading part of the open arc during an add-drag;
    /// it is passed to the next draw call so that call can account for the partial drawing.
    /// </summary>
    private bool _drawSubsetLastTime = false;
    /// <summary>
    /// Set while repair operations run inside a build, so the completion callbacks those operations
    /// fire return at once instead of rebuilding mid-repair.
    /// </summary>
    private bool _suspendTopologyComplete = false;
    /// <summary>
    /// Nesting depth of build passes that ran repairs; going past 3 aborts the build with a failed
    /// result.
    /// </summary>
    private int _updateIterationDepth = 0;
    /// <summary>
    /// These three counters bracket each repair helper's operation; a helper throws once its
    /// counter exceeds 2.
    /// </summary>
    private int _healControlPointsIterationDepth = 0;
    private int _fillEmptyRegionIterationDepth = 0;
    private int _removeDuplicateAndDefaultControlPointsIterationDepth = 0;
    /// <summary>
    /// Regions as of the last build that had no fatal message outside adding mode; passed to
    /// IdentifyControlPointsToHeal so the topology can compare current regions with them.
    /// </summary>
    private List<Region> _oldRegionsList = new();
    #endregion
    #region PROPERTIES
    #region Events   
    public event TopologyCompletedEvent? TopologyCompleted;
    public event ElementAddedEvent? ArcAdded;
    public event ElementInsertedEvent? ArcInserted;
    public event ElementRemovedEvent? ArcRemoved;
    public event ElementAddedEvent? NodeAdded;
    public event ElementInsertedEvent? NodeInserted;
    public event ElementRemovedEvent? NodeRemoved;
    public event ElementsAddedEvent? ControlPointsAdded;
    public event ElementInsertedEvent? ControlPointInserted;
    public event ElementsRemovedEvent? ControlPointsRemoved;
    #endregion Events

    #region Readonly
    public Geospatial.Vectors.Topology.Topology Topology { get; }
    public TopologyRenderLayer RenderLayer { get; }
    public EditableTopology? EditableTopology { get; private set; }
    public OperationResult? LatestBuildResult => _latestBuildResult;
    #endregion Readonly
    public override EditableArc? OpenFeature => base.OpenFeature as EditableArc;
    public bool IsMovingNode => _isMovingNode;
    public bool IsMovingControlPoint => _isMovingControlPoint;
    #endregion
    #region VECTORS
    /// <summary>
    /// Vector handles for the error overlay; UNASSIGNED means not created. AddOrUpdateVector and
    /// TryDeleteVector take them by ref so they can update the stored id.
    /// </summary>
    private VectorID _previewArcErrors = VectorID.UNASSIGNED;
    private VectorID _previewArcErrorsDotted = VectorID.UNASSIGNED;
    private VectorID _previewNodeErrors = VectorID.UNASSIGNED;
    private VectorID _previewControlPointErrors = VectorID.UNASSIGNED;
    private VectorID _previewRegionError = VectorID.UNASSIGNED;

    private List<Polyline> _previewArcLinesScratchSpace = new();
    private List<Point> _previewNodePointsScratchSpace = new();
    private List<Point> _previewControlPointsScratchSpace = new();
    private List<LabelDefinition> _previewLabels = new();

    /// <summary>
    /// Reused by PreviewErrors to collect the geometry of the current error set; cleared at the
    /// start of each pass.
    /// </summary>
    private List<Polyline> _arcErrorsScratchSpace = new();
    private List<Point> _nodeErrorsScratchSpace = new();
    private List<ComplexPolygon> _regionErrorsScratchSpace = new();

    /// <summary>
    /// Edit stack version whose arcs and nodes were last previewed; reset to -1 at each new
    /// session.
    /// </summary>
    private long _lastPreviewedArcsAndNodesVersion = -1L;

    #endregion
    #region REFS
    public static readonly ILogger _logger = LogHelper.GetLogger(nameof(TopologyEditLayer));
    /// <summary>
    /// Shared with every EditableArc made by SetOpenFeature and cleared each time a new one opens,
    /// so point selections do not carry over between arcs.
    /// </summary>
    private SelectedSet _pointSelectionCache = new();
    #endregion

    public static bool DebugShowAllControlPoints = false;

    /// <summary>
    /// Commands that could not get the write lock, each with its executor, held in arrival order
    /// until a later holder of the lock drains them.
    /// </summary>
    private Queue<(Func<EditCommand, bool>, EditCommand)> _commandQueue = new();
    public TopologyEditLayer(Geospatial.Vectors.Topology.Topology topology, TopologyRenderLayer renderLayer)
        : base(new SelectedSet())
    {
        Topology = topology;
        RenderLayer = renderLayer;
    }
    public override void BeginEditSession(IVectorManager manager, Utility.ISynchronizationContext mapSynchronizationContext, Utility.ISynchronizationContext uiSynchronizationContext)
    {
        // Forces the next arc and node preview to refresh for the new session.
        _lastPreviewedArcsAndNodesVersion = -1L;
        // The render layer is off while editing, and the topology is drawn through
        // EditableTopology's vectors instead; FinishEditSession turns the layer back on.
        RenderLayer.IsEnabled = false;
        // Vectors of the previous session's editable topology are cleared before it is replaced,
        // so they do not stay on the map.
        EditableTopology?.ClearAllVectors();
        EditableTopology = new(Topology, manager, this.EditStack);
        base.BeginEditSession(manager, mapSynchronizationContext, uiSynchronizationContext);
    }
    public override void FinishEditSession()
    {
        RenderLayer.IsEnabled = true;
        RenderLayer.DebugIncrementRenderState();
        base.FinishEditSession();
    }
    protected override void RegisterAnnotations()
    {
        // The highlight's version is the sum of the three selection versions and the layer's own
        // _version, so a change to any of them redraws it. It shows only with a vector manager, no
        // open arc and no interaction in progress.
        _annotations.AddAnnotation(new SelectionHighlightAnnotation(
                    _vectorManager,
                    DefaultEditSymbology.TopologySelectedSymbology,
                    () => RenderLayer,
                    () => RenderLayer.ArcSelectedSet.VersionXY + RenderLayer.NodeSelectedSet.VersionXY + RenderLayer.ControlPointSelectedSet.VersionXY + _version,
                    () => _vectorManager is not null && !HasOpenFeature && !IsInteracting
                    )
        {
            PolygonSymbology = DefaultEditSymbology.TopologySelectedRegionSymbology
        });
    }
    #region EDIT OPERATION INDIRECTION
    /// <summary>
    /// The On* methods re-raise the element change events, so code holding this layer can raise
    /// them.
    /// </summary>
    public void OnNodeAdded(int idx)
    {
        NodeAdded?.Invoke(idx);
    }
    public void OnNodeInserted(int idx)
    {
        NodeInserted?.Invoke(idx);
    }
    public void OnNodeRemoved(int idx)
    {
        NodeRemoved?.Invoke(idx);
    }
    public void OnControlPointsAdded(IEnumerable<int> idx)
    {
        ControlPointsAdded?.Invoke(idx);
    }
    public void OnControlPointInserted(int idx)
    {
        ControlPointInserted?.Invoke(idx);
    }
    public void OnControlPointsRemoved(IEnumerable<int> idx)
    {
        ControlPointsRemoved?.Invoke(idx);
    }
    public void OnArcAdded(int idx)
    {
        ArcAdded?.Invoke(idx);
    }
    public void OnArcInserted(int idx)
    {
        ArcInserted?.Invoke(idx);
    }
    public void OnArcRemoved(int idx)
    {
        ArcRemoved?.Invoke(idx);
    }
    /// <summary>
    /// Hooks the three callbacks so the topology is rebuilt after the operation is applied, undone
    /// or redone, each callback returning true, then executes it. The rebuild does not take the
    /// write lock itself.
    /// </summary>
    public void AttachListenersAndExecute(EditOperation op, bool isSilent = false)
    {
        op.OnAppliedCallback += () =>
        {
            CompleteTopologyWithoutWriteLock(EditExecutionMode.Execute);
            return true;
        };
        op.OnUndoneCallback += () =>
        {
            CompleteTopologyWithoutWriteLock(EditExecutionMode.Undo);
            return true;
        };
        op.OnRedoneCallback += () =>
        {
            CompleteTopologyWithoutWriteLock(EditExecutionMode.Redo);
            return true;
        };
        EditStack.Execute(op, isSilent);
    }
    #endregion

    #region OVERRIDE INDIRECTION

    private void TryProcessQueuedUpdates()
    {
        // Runs from the sync context. If the lock is still busy, the failure is logged and the
        // queued commands stay for the next drain.
        bool aquiredLock = Topology.Lock.TryEnterWriteLock(_writerLockTimeout);
        if (!aquiredLock)
        {
            _logger.LogError("Please add a timer to TiledMap that can call this");
            return;
        }
        try
        {
            // An exception stops the drain and is logged here rather than rethrown, so the
            // commands after the failing one stay queued; finally always releases the lock.
            ProcessQueuedUpdates();
        }
        catch (Exception e)
        {
            _logger.LogError(e, "An error occured executing the edit operation.");
        }
        finally
        {
            Topology.Lock.ExitWriteLock();
        }
    }

    private void ProcessQueuedUpdates()
    {
        // Drains in FIFO order and discards the return value of each queued executor.
        while (_commandQueue.TryDequeue(out (Func<EditCommand, bool> Func, EditCommand Cmd) kv))
        {
            kv.Func(kv.Cmd);
        }
    }
    protected override bool EditLayerExecutionWrapper(Func<EditCommand, bool> toExecute, EditCommand cmd)
    {
        // When the lock is busy, the command is queued, a retry is scheduled and false is
        // returned, meaning the command did not run now.
        bool aquiredLock = Topology.Lock.TryEnterWriteLock(_writerLockTimeout);
        if (!aquiredLock)
        {
            _logger.LogDebug("Failed to acquired write lock, adding to queue.");
            _commandQueue.Enqueue((toExecute, cmd));
            SyncContext.Sync(TryProcessQueuedUpdates);
            return false;
        }
        try
        {
            // Queued commands run before the new one so commands keep their arrival order. An
            // exception from either is logged and rethrown after finally releases the lock.
            ProcessQueuedUpdates();
            return toExecute(cmd);
        }
        catch (Exception e)
        {
            _logger.LogError(e, "An error occured executing the edit operation");
            throw;
        }
        finally
        {
            Topology.Lock.ExitWriteLock();
        }
    }

    protected override bool EditStackExecutionWrapper(Func<bool> toExecute)
    {
        // Unlike edit commands, edit stack actions are not queued: without the lock they do not
        // run, and false is returned.
        bool aquiredLock = Topology.Lock.TryEnterWriteLock(_writerLockTimeout);
        if (!aquiredLock)
        {
            return false;
        }
        try
        {
            return toExecute();
        }
        catch (Exception e)
        {
            _logger.LogError(e, "An error occured executing the edit operation");
            throw;
        }
        finally
        {
            Topology.Lock.ExitWriteLock();
        }
    }

    public override void Invalidate()
    {
        base.Invalidate();
        PreviewArcsAndNodes();
        if (IsAdding && IsInteracting)
        {
            // While an arc is being added and dragged, the open arc is drawn with the range 0 to
            // Count - 2; the third argument is true only on the first such frame after a full
            // redraw.
            OpenFeature?.DrawSegmentsAndPoints(0, OpenFeature.Count - 2, !_drawSubsetLastTime);
            _drawSubsetLastTime = true;
        }
        else
        {
            // Redraw is told whether the previous frame drew only a subset.
            OpenFeature?.Redraw(_drawSubsetLastTime);
            _drawSubsetLastTime = false;
        }
        PreviewErrors();
    }

    /// <summary>
    /// A fid of -1 closes the open arc and removes its preview vectors. Any other value opens that
    /// arc as a new EditableArc, which is handed CompleteTopologyWithoutWriteLock for rebuilding
    /// the topology.
    /// </summary>
    public override void SetOpenFeature(int fid)
    {
        if (fid == -1)
        {
            OpenFeature?.ClearPreviewVectors();
            base.OpenFeature = null;
        }
        else
        {
            _pointSelectionCache.Clear();
            base.OpenFeature = new EditableArc(fid, Topology, () => IsAdding, _vectorManager, _editStack, CompleteTopologyWithoutWriteLock, _pointSelectionCache);
        }
        OpenFeatureIndex = fid;
        Invalidate();
    }
    #endregion

    #region TOPOLOGY BUILT ANCILLARY METHODS AKA BOILER PLATE
    /// <summary>
    /// Locked entry point for a rebuild. If the lock is busy the build is skipped without notice,
    /// and failures are only logged.
    /// </summary>
    public void CompleteTopology(EditExecutionMode mode)
    {
        bool aquiredLock = Topology.Lock.TryEnterWriteLock(EndFeatureMaximumDriftPixels);
        if (!aquiredLock)
        {
            return;
        }
        try
        {
            CompleteTopologyWithoutWriteLock(mode);
        }
        catch (Exception e)
        {
            _logger.LogError(e, "A catatrophic error has occured in completing the topology");
        }
        finally
        {
            Topology.Lock.ExitWriteLock();
        }
    }
    private void CompleteTopologyWithoutWriteLock(EditExecutionMode mode)
    {
        // Suspended while repairs run inside an outer build; that outer build publishes the final
        // result.
        if (_suspendTopologyComplete)
        {
            return;
        }

        var sw = Stopwatch.StartNew();
        // Saved so the catch can restore the depth however deep the failure happened.
        int depthOnEntry = _updateIterationDepth;
        OperationResult result;
        try
        {
            TopologyBuildDiagnostics diagnostics = new TopologyBuildDiagnostics();
            result = Topology.CompleteAsConceptualMesh(diagnostics: diagnostics);

            // the alternative is to emit errors with the severity inside the topology code, but
            // this hurts the API performance since the caller (this) could instead determin if
            // they're errors or warnings.
            bool errorFound = false;
            if (result.Messages != null && result.Messages.Count > 0)
            {
                foreach (var msg in result.Messages)
                {
                    // this is dumb but it gives us some strictness around the casting.
                    if (msg.MessageType is not Geospatial.Vectors.Topology.Topology.TopologyMessageClass cls)
                    {
                        // Every message must carry TopologyMessageClass so its
                        // RegionCompletionSeverity can be read; any other type aborts the build
                        // into the catch below.
                        throw new InvalidOperationException("Topology must use TopologyMessageClass for emitted errors.");
                    }
                    if (cls.RegionCompletionSeverity == Geospatial.Vectors.Topology.Topology.RegionCompletionSeverity.Fatal)
                    {
                        errorFound = true;
                        break;
                    }
                }
            }
            // A single Fatal message skips the repairs and the region snapshot, so _oldRegionsList
            // keeps the regions from the last build without a fatal message.
            if (!errorFound)
            {
                // Only a fresh execute outside adding mode runs repairs, since each repair
                // executes a further operation on the edit stack; undo and redo only refresh the
                // region snapshot.
                if (!IsAdding && mode == EditExecutionMode.Execute)
                {
                    _updateIterationDepth++;
                    // While suspended, the repair operations' own completion callbacks return at
                    // once, so the three repairs run in sequence without rebuilds between them.
                    _suspendTopologyComplete = true;
                    bool healedControlPoints = HealControlPoints();
                    bool removedDuplicates = RemoveDuplicateAndDefaultControlPoints();
                    bool atminOneControlPointPerRegion = FillEmptyRegionsWithControlPoints();
                    // The snapshot is taken after the repairs, so the next heal compares against
                    // the regions as they stood here.
                    _oldRegionsList.Clear();
                    _oldRegionsList.AddRange(Topology.CompletedRegions);
                    _suspendTopologyComplete = false;
                    // Trace: a first build enters at depth 0 and runs at 1. Each pass that
                    // repaired something recurses one level deeper. The pass at depth 4 throws
                    // after its repairs; its catch restores depth 3 and publishes a failed result,
                    // and each outer level then decrements back.
                    if (_updateIterationDepth > 3)
                    {
                        throw new InvalidOperationException("This will infinitely loop. Fix or bounce with error... not sure");
                    }
                    // When any repair changed the topology, the build runs again so the published
                    // result reflects the repaired state. That inner pass publishes first, and
                    // this pass returns without publishing its own older result.
                    if (healedControlPoints || removedDuplicates || atminOneControlPointPerRegion)
                    {
                        CompleteTopologyWithoutWriteLock(mode);
                        _updateIterationDepth--;
                        return;
                    }
                    _updateIterationDepth--;
                }
                else if (!IsAdding)
                {
                    _oldRegionsList.Clear();
                    _oldRegionsList.AddRange(Topology.CompletedRegions);
                }
            }
        }
        catch
        {
            // Any failure, the depth guard included, yields a failed result with an
            // UnknownElementFailure message, and the flags are restored so later builds run
            // normally.
            _suspendTopologyComplete = false;
            _updateIterationDepth = depthOnEntry;
            result = new(false);
            result.AddMessage(Geospatial.Vectors.Topology.Topology.MessageCodes.UnknownElementFailure.Create());
        }
        finally
        {
            sw.Stop();
            _logger.LogTrace("Took {Elapsed} to complete the topology.", sw.Elapsed);
        }
        // Stamped with the current edit stack version, so PreviewErrors can tell whether the
        // result still matches the stack.
        _latestBuildResult = result;
        _latestBuildResultEditStackVersion = EditStack.Version;
        TopologyCompleted?.Invoke(this, Topology, result);
    }
    /// <summary>
    /// Executes one silent heal operation for the control points the topology reports against
    /// _oldRegionsList and returns true. An empty report does nothing and returns false.
    /// </summary>
    private bool HealControlPoints()
    {
        if (_healControlPointsIterationDepth > 2)
        {
            throw new InvalidOperationException("This will infinitely loop. Fix or bounce with error... not sure");
        }
        var dict = Topology.IdentifyControlPointsToHeal(_oldRegionsList);
        if (dict.Count == 0)
        {
            return false;
        }
        // The counter brackets the execution, so reentry from inside the operation is detected by
        // the guard above.
        _healControlPointsIterationDepth++;
        AttachListenersAndExecute(new HealControlPointsOperation(this, dict), true);
        _healControlPointsIterationDepth--;
        return true;
    }
    /// <summary>
    /// Adds one control point, at the topology's best point, to each region that has none, in one
    /// silent operation, and returns true when that operation ran.
    /// </summary>
    private bool FillEmptyRegionsWithControlPoints()
    {
        if (_fillEmptyRegionIterationDepth > 2)
        {
            throw new InvalidOperationException("This will infinitely loop. Fix or bounce with error... not sure");
        }

        List<int> regions = Topology.GetRegionsWithNoControlPoints();
        if (regions.Count == 0)
        {
            return false;
        }
        // Fewer than 128 regions are handled inline. Larger lists are split by SmartForEach with
        // 128 as the minimum per worker, each worker appending to its own thread-local list.
        NewControlPointDef[] controlPoints = new NewControlPointDef[regions.Count];
        const int minPerThread = 128;
        if (regions.Count < minPerThread)
        {
            // Slot i holds the point found for regions[i].
            for (int i = 0; i < regions.Count; i++)
            {
                int regionIdx = regions[i];
                Point bestRegionPoint = Topology.GetBestRegionControlPoint(regionIdx);
                if (!bestRegionPoint.IsNull())
                {
                    controlPoints[i] = new NewControlPointDef(bestRegionPoint, regionIdx);
                }
            }
        }
        else
        {
            // trackAllValues lets Values enumerate every thread's list after the loop. The lists
            // are packed into controlPoints one after another, in thread-list order rather than
            // region order. The total never exceeds regions.Count, since each region adds at most
            // one point.
            ThreadLocal<List<NewControlPointDef>> tls = new(() => new(minPerThread), trackAllValues: true);
            Utility.Parallel.SmartForEach(regions, (items, _) =>
            {
                List<NewControlPointDef> points = tls.Value!;
                for (int i = 0; i < items.Length; i++)
                {
                    int regionIdx = items[i];
                    Point bestRegionPoint = Topology.GetBestRegionControlPoint(regionIdx);
                    if (!bestRegionPoint.IsNull())
                    {
                        points.Add(new NewControlPointDef(bestRegionPoint, regionIdx));
                    }
                }
            }, new ParallelOptions(), minPerThread);
            int j = 0;
            foreach (var list in tls.Values)
            {
                list.CopyTo(controlPoints, j);
                j += list.Count;
            }
        }
        _fillEmptyRegionIterationDepth++;
        AttachListenersAndExecute(new NewControlPointOperation(this, controlPoints), true);
        _fillEmptyRegionIterationDepth--;
        return true;
    }
    /// <summary>
    /// Follows the same pattern as the other repairs, deleting whatever the topology reports as
    /// default or duplicate control points in one silent operation.
    /// </summary>
    public bool RemoveDuplicateAndDefaultControlPoints()
    {
        if (_removeDuplicateAndDefaultControlPointsIterationDepth > 2)
        {
            throw new InvalidOperationException("This will infinitely loop. Fix or bounce with error... not sure");
        }
        var dict = Topology.GetDefaultOrDuplicateControlPoints();
        if (dict.Count == 0)
        {
            return false;
        }
        _removeDuplicateAndDefaultControlPointsIterationDepth++;
        AttachListenersAndExecute(new DeleteControlPointsOperation(this, dict), true);
        _removeDuplicateAndDefaultControlPointsIterationDepth--;
        return true;
    }

    #endregion

    #region INTERACTION EVENTS
    /// <summary>
    /// Sets preview vectors for the pointer position inside FreezeSafely, trying candidates in
    /// priority order and stopping at the first that applies. Returns true only while the open
    /// arc's selected points are dragged, or while interacting with no open arc and no move or
    /// extent selection.
    /// </summary>
    protected override bool PreviewRenderInternal(HitTestArgs interaction, EditModifiers modifiers)
    {
        using (Topology.FreezeSafely())
        {
            Invalidate();
            // The extent rectangle is kept only while an extent selection is active.
            if (!ExtentSelector.IsActive)
            {
                ClearPreviewVectors();
            }
            if (IsInteracting)
            {
                if (_isMovingControlPoint)
                {
                    // Moves preview as the offset from InteractionStartPoint to the current query
                    // point.
                    EditableTopology!.PreviewMoveControlPoints(interaction.QueryPoint - InteractionStartPoint!, RenderLayer.ControlPointSelectedSet, true);
                    return false;
                }
                if (_isMovingNode)
                {
                    // A dragged node first tries to merge into another node, then into an arc, and
                    // only then previews a plain move.
                    if (EditableTopology!.TryPreviewMergeNodeIntoNode(interaction, RenderLayer.NodeSelectedSet, true))
                    {
                        return false;
                    }
                    if (EditableTopology!.TryPreviewMergeNodeIntoArc(interaction, RenderLayer.NodeSelectedSet, true))
                    {
                        return false;
                    }
                    EditableTopology!.PreviewMoveNodes(interaction.QueryPoint - InteractionStartPoint!, RenderLayer.NodeSelectedSet, true);
                    return false;
                }
                if (ExtentSelector.IsActive)
                {
                    EditableTopology!.ClearPreviewVectors();
                    return false;
                }
                if (HasOpenFeature)
                {
                    if (OpenFeature.IsSelectingPoints)
                    {
                        OpenFeature.PreviewSelectingPoints(interaction.QueryPoint);
                        return false;
                    }
                    if (OpenFeature.SelectedPoints.Count == 0)
                    {
                        EditableTopology!.ClearPreviewVectors();
                        return false;
                    }
                    // While adding, a dragged point snaps to a node before an arc.
                    if (IsAdding)
                    {
                        if (OpenFeature.TryPreviewSnapToNode(interaction, EditableArc.SnapMode.MoveSnap, true))
                        {
                            return false;
                        }
                        if (OpenFeature.TryPreviewSnapToArc(interaction, EditableArc.SnapMode.MoveSnap, true))
                        {
                            return false;
                        }
                    }
                    OpenFeature.PreviewMoveSelectedPoints(interaction, InteractionStartPoint!, true);
                    return true;
                }
                else
                {
                    return true;
                }
            }
            if (HasOpenFeature)
            {
                // Hover while adding: snap to a node, then to an arc, otherwise preview appending
                // a free point at the cursor.
                if (IsAdding)
                {
                    if (OpenFeature.TryPreviewSnapToNode(interaction, EditableArc.SnapMode.AppendSnap, true))
                    {
                        EditableTopology!.ClearPreviewVectors();
                        return false;
                    }
                    if (OpenFeature.TryPreviewSnapToArc(interaction, EditableArc.SnapMode.AppendSnap, true))
                    {
                        EditableTopology!.ClearPreviewVectors();
                        return false;
                    }
                    EditableTopology!.ClearPreviewVectors();
                    OpenFeature.PreviewAppendPoint(interaction.QueryPoint, true, true);
                    return false;
                }
                else
                {
                    // Hover over an open arc that is not being added: preview toggling a point's
                    // selection, then inserting a point, else clear all previews.
                    EditableTopology!.ClearPreviewVectors();
                    if (OpenFeature.TryPreviewToggleSelectedPoints(interaction))
                    {
                        return false;
                    }
                    if (OpenFeature.TryPreviewInsertPoint(interaction))
                    {
                        return false;
                    }
                    OpenFeature.ClearPreviewVectors();
                    EditableTopology!.ClearPreviewVectors();
                    return false;
                }
            }
            else
            {
                // Hover with no open arc, by priority: select a node, split an arc with Ctrl,
                // select an arc, select a region, highlight a region's control points, and
                // otherwise preview starting a new arc.
                if (EditableTopology!.TryPreviewSelectNode(interaction, true))
                {
                    return false;
                }
                if (modifiers.IsCtrlDown() && EditableTopology!.TryPreviewSplitArc(interaction, true))
                {
                    return false;
                }
                if (EditableTopology!.TryPreviewSelectArc(interaction, true))
                {
                    return false;
                }
                if (EditableTopology!.TryPreviewSelectRegion(interaction, true))
                {
                    return false;
                }
                if (EditableTopology!.TryPreviewHighlightMultipleRegionControlPoints(interaction, true))
                {
                    return false;
                }
                EditableTopology!.PreviewAddArc(interaction, true);
                return false;
            }
        }
    }
    private void PreviewArcsAndNodes()
    {
        // All topology previews use desaturated symbology while an arc is open and the normal
        // symbology otherwise.
        if (HasOpenFeature)
        {
            EditableTopology!.SetPreviewAllSymbology(DefaultEditSymbology.TopologyArcSymbologyDesatured, DefaultEditSymbology.TopologyNodeSymbologyDesaturated, DefaultEditSymbology.DesaturedControlPointSymbology);
        }
        else
        {
            EditableTopology!.SetPreviewAllSymbology(DefaultEditSymbology.TopologyArcSymbology, DefaultEditSymbology.TopologyNodeSymbology, DefaultEditSymbology.TopologyControlPointSymbology);
        }
        if (_lastPreviewedArcsAndNodesVersion == _latestBuildResultEditStackVersion)
        {
            return;
        }
        _lastPreviewedArcsAndNodesVersion = _latestBuildResultEditStackVersion;
    }


    /// <summary>
    /// Rebuilds the error overlay from the latest build's messages. When that result belongs to an
    /// older stack version, nothing is changed, and existing overlay vectors are left as they are.
    /// </summary>
    private void PreviewErrors()
    {
        if (_latestBuildResultEditStackVersion != EditStack.Version)
        {
            // We just discard this here.
            return;
        }
        // Errors are hidden while an arc is open or something is being moved, and also when the
        // last build succeeded or has no messages.
        if (HasOpenFeature || _isMovingControlPoint || _isMovingNode)
        {
            ClearErrorPreviewVectors();
            return;
        }
        if (_latestBuildResult is null || _latestBuildResult.Result || _latestBuildResult.Messages is null)
        {
            ClearErrorPreviewVectors();
            return;
        }
        _arcErrorsScratchSpace.Clear();
        _nodeErrorsScratchSpace.Clear();
        _regionErrorsScratchSpace.Clear();
        foreach (var msg in _latestBuildResult.Messages)
        {
            // Each message's LogData pairs are scanned for int values under the keys ArcIndex,
            // NodeIndex and RegionIndex. Other keys and non-int values are skipped, a negative
            // index is logged and skipped, and an element whose geometry fails to build is logged
            // without stopping the scan.
            for (int i = 0; i < msg.LogData.Count; i++)
            {
                var kv = msg.LogData[i];
                if (kv.Value is not int ti)
                {
                    continue;
                }
                if (ti < 0)
                {
                    _logger.LogWarning("Topology build message with neg. element index for {logVal}, elementIndex: {idx}", kv.Value, ti);
                    continue;
                }

                try
                {
                    if (kv.Key.Equals("ArcIndex"))
                    {
                        _arcErrorsScratchSpace.Add(Topology.GetArcPolyline(ti));
                        continue;
                    }
                    if (kv.Key.Equals("NodeIndex"))
                    {
                        _nodeErrorsScratchSpace.Add(Topology.Nodes[ti].Point);
                        continue;
                    }
                    if (kv.Key.Equals("RegionIndex"))
                    {
                        _regionErrorsScratchSpace.Add(Topology.GetRegionComplexPolygon(ti));
                        continue;
                    }
                }
                catch (Exception e)
                {
                    _logger.LogError(e, "Failed to build line/polygon to preview error for region {i}, element index {eleIdx}", i, ti);
                    continue;
                }
            }
        }
        // The same arc list feeds a solid vector and a dotted vector. The z-order puts regions at
        // 1, beneath arcs and nodes at 5, with the dotted arc layer at 6 above the solid one.
        _vectorManager.AddOrUpdateVector(ref _previewArcErrors, _arcErrorsScratchSpace, DefaultEditSymbology.TopologyErrorSymbology, VectorType.Line);
        _vectorManager.AddOrUpdateVector(ref _previewArcErrorsDotted, _arcErrorsScratchSpace, DefaultEditSymbology.TopologyErrorDottedSymbology, VectorType.Line);
        _vectorManager.AddOrUpdateVector(ref _previewNodeErrors, _nodeErrorsScratchSpace, DefaultEditSymbology.TopologyErrorNodeSymbology, VectorType.Point);
        _vectorManager.AddOrUpdateVector(ref _previewRegionError, _regionErrorsScratchSpace, DefaultEditSymbology.TopologyErrorDottedSymbology, VectorType.ComplexPolygon);
        _vectorManager.SetVectorZIndex(_previewArcErrors, 5);
        _vectorManager.SetVectorZIndex(_previewArcErrorsDotted, 6);
        _vectorManager.SetVectorZIndex(_previewNodeErrors, 5);
        _vectorManager.SetVectorZIndex(_previewRegionError, 1);
    }
    private void ClearErrorPreviewVectors()
    {
        // Deletes every overlay handle, the control point one included.
        _vectorManager.TryDeleteVector(ref _previewArcErrors);
        _vectorManager.TryDeleteVector(ref _previewArcErrorsDotted);
        _vectorManager.TryDeleteVector(ref _previewNodeErrors);
        _vectorManager.TryDeleteVector(ref _previewControlPointErrors);
        _vectorManager.TryDeleteVector(ref _previewRegionError);
    }
    protected override bool ExecuteBeginInteract(EditCommand cmd)
    {
        // These interactions need to be stateful due to their need to prevent things like selecting an open feature then moving it.
        if (HasOpenFeature)
        {
            // While adding, a press on a node or arc completes and closes the arc, then starts a
            // new arc from there, passing the created node when there is one. Otherwise the press
            // goes to the shared polyline handling and false is returned.
            if (IsAdding)
            {
                // try close arc
                CompleteArcResultPackage res = TryCompleteArc(cmd.Location, CompleteArcMode.SplitArcOrExistingNode, true);
                if (res.Result == CompleteArcResult.Success)
                {
                    AttachListenersAndExecute(new NewArcOperation(this, cmd.Location, res.CreatedNode ? res.CreatedNodeFID : -1));
                    return true;
                }
            }
            // did not close arc
            DefaultEditLayerImplementations.ExecuteBeginInteractPolyline(cmd.Location, this, OpenFeature);
            return false;
        }
        // no current feature
        if (!cmd.Modifiers.IsShiftDown())
        {
            // Without Shift, a press starts a fresh selection.
            RenderLayer.NodeSelectedSet.Clear();
            RenderLayer.ArcSelectedSet.Clear();
            RenderLayer.ControlPointSelectedSet.Clear();
        }

        if (RenderLayer.HitTest(cmd.Location, out TopologyElementType e, out int fid, out _))
        {
            if (e is TopologyElementType.Node or TopologyElementType.ControlPoint)
            {
                if (e == TopologyElementType.Node)
                {
                    // Pressing a node selects only that node and starts a node move.
                    _isMovingNode = true;
                    RenderLayer.NodeSelectedSet.Clear();
                    RenderLayer.NodeSelectedSet.Add(fid);
                    InteractionStartPoint = cmd.Location.QueryPoint;
                    IsInteracting = true;
                    return true;
                }
                else if (e == TopologyElementType.ControlPoint)
                {
                    // need to identify if moving the control point will wipe out the region
                    bool didHit = Topology.TryGetControlPointContainingRegion(fid, out int regionIndex);
                    // A control point may be moved unless it is the only control point of its
                    // containing region; one outside any region can always be moved. A point that
                    // may not be moved falls through to extent selection.
                    if (!didHit || Topology.CompletedRegions[regionIndex].ControlPointIndices.Count > 1)
                    {
                        _isMovingControlPoint = true;
                        RenderLayer.ControlPointSelectedSet.Add(fid);
                        InteractionStartPoint = cmd.Location.QueryPoint;
                        IsInteracting = true;
                        return true;
                    }
                }
            }
        }
        // extent select

        ExtentSelector.Begin(cmd.Location.QueryPoint);
        // Anything else starts an extent selection, with the press point kept as the start of the
        // drag; false is returned in that case.
        InteractionStartPoint = cmd.Location.QueryPoint;
        IsInteracting = true;
        return false;
    }
    /// <summary>
    /// Ends node and control point moves with no further action. With an arc open that is being
    /// added, the arc must first complete; when that is rejected or undone, true is returned
    /// without closing the arc.
    /// </summary>
    protected override bool ExecuteCloseFeature(EditCommand cmd)
    {
        if (_isMovingNode)
        {
            _isMovingNode = false;
            return true;
        }
        if (_isMovingControlPoint)
        {
            _isMovingControlPoint = false;
            return true;
        }
        if (!HasOpenFeature)
        {
            return false;
        }
        if (IsAdding)
        {
            bool success = ExecuteCompleteArcSafely(cmd.Location);
            if (!success)
            {
                return true;
            }
        }
        AttachListenersAndExecute(new CloseArcOperation(this, cmd.Location));
        Invalidate();
        return true;
    }

    /// <summary>
    /// Tries to end the arc being added at location. With no internal points, the last step is
    /// undone, or the last two when the step before was a control point deletion, and false is
    /// returned.
    /// </summary>
    private bool ExecuteCompleteArcSafely(HitTestArgs? location)
    {
        if(OpenFeature.Arc.InternalPointCount == 0)
        {
            if(EditStack.TryPeekUndoStack(out EditOperation? previousOp))
            {
                if(previousOp is DeleteControlPointsOperation)
                {
                    // we will assume that we just dropped a point. This is a hack to get around behavior like
                    // pressing delete to delete the point, creating an arc from a snap point, then deleting
                    // the arc instead of undoing.
                    EditStack.TryUndo();
                }
            }
            // Basically this is a call to undo.
            EditStack.TryUndo();
            return false;
        }
        if (location is null)
        {
            // Without a location, the previous operation's location is used; with an empty undo
            // stack, success is reported without completing.
            if (!EditStack.TryPeekUndoStack(out EditOperation? previousOp))
            {
                return true;
            }
            location = previousOp!.Location;   
        }
        // try close arc and invoke if applicable
        CompleteArcResultPackage res = TryCompleteArc(location, CompleteArcMode.All, false);
        // Failure comes only from SplitArcOrExistingNode mode when nothing is hit, so in All mode
        // it means the completion contract was broken.
        if (res.Result == CompleteArcResult.Failure)
        {
            throw new InvalidOperationException("TryCompleteArc failed, expected only success or rejection.");
        }
        else if (res.Result == CompleteArcResult.Rejection)
        {
            return false;
        }
        else // success
        {
            // A completed arc with no internal points that starts and ends at the same node is
            // removed by undoing two steps.
            if (OpenFeature.Arc.InternalPointCount == 0 && OpenFeature.Arc.EndNode == OpenFeature.Arc.StartNode)
            {
                // if start and end are the same, and internal point count == 0, then we didn't snap
                // anywhere so we should erase everything.
                EditStack.TryUndo();
                EditStack.TryUndo();
                Invalidate();
            }
            return true;
        }
    }
    /// <summary>
    /// With an open arc, deletes its selected points, returning false when none are selected.
    /// Otherwise deletes the current topology selection as one operation.
    /// </summary>
    protected override bool ExecuteDelete(EditCommand cmd)
    {
        if (HasOpenFeature)
        {
            if (OpenFeature.SelectedPoints.Count == 0)
            {
                return false;
            }
            OpenFeature.DeleteSelectedPoints();
            return true;
        }
        AttachListenersAndExecute(new DeleteTopologySelectionOperation(this, cmd.Location));
        return true;
    }
    protected override bool ExecuteFinishInteract(EditCommand cmd)
    {
        if (!IsInteracting)
        {
            return false;
        }
        Vector move = cmd.Location.QueryPoint - InteractionStartPoint!;
        // Movement is measured in cells. With cell size 2, a 6-unit drag is 3 cells, under 5, so
        // it is treated as a click and every interaction flag is reset.
        if (move.Length / cmd.Location.Window.CellSize < 5)
        {
            // failed to move more than 5 cells, so we assume no interaction.
            IsInteracting = false;
            _isMovingNode = false;
            _isMovingControlPoint = false;
            ExtentSelector.Quit(cmd.Location.QueryPoint);
            return false;
        }

        if (HasOpenFeature)
        {
            // With an open arc, polyline handling finishes the drag. While adding, a drag ending
            // on a node or arc then completes the arc and starts a new one from there.
            bool res = DefaultEditLayerImplementations.ExecuteFinishInteractPolyline(cmd.Location, this, OpenFeature);
            if (!res)
            {
                return false;
            }
            if (IsAdding)
            {
                CompleteArcResultPackage res2 = TryCompleteArc(cmd.Location, CompleteArcMode.SplitArcOrExistingNode, true);
                if (res2.Result == CompleteArcResult.Success)
                {
                    IsInteracting = false;
                    AttachListenersAndExecute(new NewArcOperation(this, cmd.Location, res2.CreatedNode ? res2.CreatedNodeFID : -1));
                    return true;
                }
                return false;
            }
            else
            {
                return res;
            }
        }
        IsInteracting = false;
        if (_isMovingNode)
        {
            _isMovingNode = false;

            // The node move is checked against the topology first; a move that fails the check is
            // dropped without an operation.
            if (!EditableTopology.CanMoveNodes(Topology, move, RenderLayer.NodeSelectedSet, cmd.Location.Window.CellSize))
            {
                return false;
            }
            AttachListenersAndExecute(new TranslateSelectedNodesOperation(this, cmd.Location, move));
        }
        else if (_isMovingControlPoint)
        {
            _isMovingControlPoint = false;
            AttachListenersAndExecute(new TranslateSelectedControlPointsOperation(this, cmd.Location, move));
        }
        else if (ExtentSelector.IsActive)
        {
            // Extent selection replaces the current render-layer selection.
            ExtentSelector.End(cmd.Location.QueryPoint, SelectMode.Replace);
        }
        return true;
    }
    /// <summary>
    /// Finishes any pending drag, then applies a click. Shift keeps the selection and the hit
    /// element is added. Ctrl on an arc splits it instead of selecting it, and a region click
    /// selects all of its control points; element types not listed throw.
    /// </summary>
    protected override bool ExecuteInteractWithNoOpenFeature(EditCommand cmd)
    {
        if (IsInteracting)
        {
            ExecuteFinishInteract(cmd);
        }
        if (!cmd.Modifiers.IsShiftDown())
        {
            RenderLayer.NodeSelectedSet.Clear();
            RenderLayer.ArcSelectedSet.Clear();
            RenderLayer.ControlPointSelectedSet.Clear();
        }
        if (!RenderLayer.HitTest(cmd.Location, out TopologyElementType e, out int fid, out _))
        {
            return false;
        }
        switch (e)
        {
            case TopologyElementType.Node:
                RenderLayer.NodeSelectedSet.Add(fid);
                break;
            case TopologyElementType.ArcSegment:
            case TopologyElementType.ArcInternalPoint:
                if (cmd.Modifiers.IsCtrlDown())
                {
                    AttachListenersAndExecute(new SplitArcOperation(this, cmd.Location));
                }
                else
                {
                    RenderLayer.ArcSelectedSet.Add(fid);
                }
                break;
            case TopologyElementType.ControlPoint:
                RenderLayer.ControlPointSelectedSet.Add(fid);
                break;
            case TopologyElementType.Region:
                foreach (var idx in Topology.CompletedRegions[fid].ControlPointIndices)
                {
                    RenderLayer.ControlPointSelectedSet.Add(idx);
                }
                break;
            default:
                throw new NotImplementedException();
        }
        Invalidate();
        return true;
    }
    protected override bool ExecuteInteractWithOpenFeature(EditCommand cmd)
    {
        if (IsInteracting)
        {
            ExecuteFinishInteract(cmd);
            return false;
        }
        // While adding, a click that misses nodes and arcs appends a point and returns false. A
        // click on a node or arc either completes the arc and starts a new one, or is rejected;
        // both return true.
        if (IsAdding)
        {
            // try close arc
            CompleteArcResultPackage res = TryCompleteArc(cmd.Location, CompleteArcMode.SplitArcOrExistingNode, true);
            if (res.Result == CompleteArcResult.Failure)
            {
                if (!OpenFeature!.TryAppendPoint(cmd.Location, false))
                {
                    return false;
                }
                Invalidate();
                return false;
            }
            else if (res.Result != CompleteArcResult.Rejection)
            {
                if (res.Result == CompleteArcResult.Success) // success
                {
                    AttachListenersAndExecute(new NewArcOperation(this, cmd.Location, res.CreatedNode ? res.CreatedNodeFID : -1));
                }
            }
            Invalidate();
            return true;
        }
        else
        {
            // Outside adding mode, a click without Ctrl clears the point selection. Then, in
            // order, it tries toggling a point's selection, inserting a point and attaching an end
            // point.
            if (!cmd.Modifiers.IsCtrlDown())
            {
                OpenFeature.ClearSelectedPoints();
            }
            if (OpenFeature!.TryToggleSelectedPoints(cmd.Location))
            {
                return true;
            }
            if (OpenFeature.TryInsertPoint(cmd.Location, out int idx, false))
            {
                return true;
            }
            if (OpenFeature.TryAttachEndPoint(cmd.Location, out idx))
            {
                return true;
            }
            return false;
        }
    }
    /// <summary>
    /// Outcome of TryCompleteArc plus the node the completion created, if any. The implicit
    /// conversion lets a bare CompleteArcResult be returned, leaving CreatedNode false.
    /// </summary>
    private struct CompleteArcResultPackage
    {
        public CompleteArcResult Result;
        public bool CreatedNode;
        public int CreatedNodeFID;
        public static implicit operator CompleteArcResultPackage(CompleteArcResult res)
        {
            return new()
            {
                Result = res
            };
        }
    }
    private enum CompleteArcMode
    {
        All,
        SplitArcOrExistingNode
    }
    /// <summary>
    /// Failure means nothing was hit in SplitArcOrExistingNode mode; Rejection means the hit node
    /// or arc cannot end the arc.
    /// </summary>
    private enum CompleteArcResult
    {
        Success,
        Rejection,
        Failure,
    }
    /// <summary>
    /// A hit node takes precedence over a hit arc, and in All mode the arc is completed even when
    /// nothing is hit. With closeArcAfterComplete, the completion and the close are executed as a
    /// single combined operation.
    /// </summary>
    private CompleteArcResultPackage TryCompleteArc(HitTestArgs loc, CompleteArcMode mode, bool closeArcAfterComplete)
    {
        Point queryPoint = loc.QueryPoint;
        bool didHitNode = RenderLayer.HitTestNode(loc, out int ni);
        TopologyElementType type;
        bool didHitArc = RenderLayer.HitTestArc(loc, HitTestSortOrder.Distance, out type, out int ai, out _);

        if (mode == CompleteArcMode.SplitArcOrExistingNode && !didHitNode && !didHitArc)
        {
            return CompleteArcResult.Failure;
        }

        if (didHitNode)
        {
            if (!OpenFeature!.CanFinishAddingAtNode(ni))
            {
                return CompleteArcResult.Rejection;
            }
        }
        else if (didHitArc)
        {
            if (!OpenFeature!.CanSplitArcAtPoint(queryPoint, ai, Topology.Arcs[ai]))
            {
                return CompleteArcResult.Rejection;
            }
        }
        CompleteArcOperation op = new CompleteArcOperation(this, loc);
        if (closeArcAfterComplete)
        {
            AttachListenersAndExecute(new MultiOperationEditOperation(op, new CloseArcOperation(this, loc)));
        }
        else
        {
            AttachListenersAndExecute(op);
        }
        // CreatedNode and its FID are read from the operation after it has executed.
        return new()
        {
            Result = CompleteArcResult.Success,
            CreatedNode = op.CreatedNode,
            CreatedNodeFID = op.CreatedNodeFID,
        };
    }
    /// <summary>
    /// Finishes any pending drag first. Empty space, a node or a region starts a new arc, and a hit
    /// arc is opened for editing; a control point does nothing, though true is still returned.
    /// </summary>
    protected override bool ExecuteOpenFeature(EditCommand cmd)
    {
        if (IsInteracting)
        {
            ExecuteFinishInteract(cmd);
        }
        HitTestArgs args = cmd.Location;
        // right here we want to identify if TOPOLOGY was hit or not.
        bool didHit = RenderLayer.HitTest(cmd.Location, out TopologyElementType type, out int ai, out _);
        if (!didHit)
        {
            AttachListenersAndExecute(new NewArcOperation(this, args, -1));
            return true;
        }
        switch (type)
        {
            case TopologyElementType.Node:
            case TopologyElementType.Region: // We need to first merge with a new edit type that lets us edit a region - then we just start adding from there.
                AttachListenersAndExecute(new NewArcOperation(this, args, -1));
                break;
            case TopologyElementType.ArcSegment:
            case TopologyElementType.ArcInternalPoint:
                AttachListenersAndExecute(new OpenFeatureOperation(this, ai));
                break;
            case TopologyElementType.ControlPoint:
                break;
            default:
                throw new NotImplementedException();
        }
        return true;
    }
    protected override bool ValidateFeatureInternal()
    {
        // Every feature passes validation in this layer.
        return true;
    }
    #endregion

    private void ClearPreviewVectors()
    {
        // Clears only the extent selector's vectors.
        ExtentSelector?.Clear();
    }

    public override void ClearRenderedVectors()
    {
        // There is nothing to clear until a session has set up a vector manager.
        if (_vectorManager is null)
        {
            return;
        }
        base.ClearRenderedVectors();
        ClearErrorPreviewVectors();
        ClearPreviewVectors();
        EditableTopology!.ClearAllVectors();
    }
    protected override void SelectExtent(Extent ext, SelectMode mode)
    {
        RenderLayer?.Select(ext, mode);
    }
}
