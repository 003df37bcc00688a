/*
 * Mirrors the current selection into the vector manager as highlight vectors, keeping at most one
 * vector per geometry kind. Update returns early when the selection version equals the cached
 * version. When it has changed, the selector is read: typed ISelection results are mapped kind by
 * kind, and any other selector's untyped vector bag goes to AddOrUpdateVectors. The five VectorIDs
 * are passed by ref, so later calls update or clear the same vectors. After a refresh every
 * highlight gets z-index 6, and polygons get PolygonSymbology. Disabling, an empty untyped
 * selection and Dispose all go through Reset, which clears the vectors.
 */
using Geospatial.Rendering.Layers.Selection;
using Geospatial.Rendering.Systems.Vector;
using Geospatial.Vectors;

namespace Geospatial.Rendering.Systems.Annotations;

///<summary>Highlights polygons/points/etc. that are currently selected.</summary>
public class SelectionHighlightAnnotation : IMapAnnotation
{
    private const int SelectionZIndex = 6;
    private bool _isDisposed = false;
    private IVectorManager _vectorManager;
    private Func<IBasicSelection> _getSelector;
    private Func<long> _getSelectionVersion;
    private readonly Func<bool> _isEnabled;
    public bool IsDisposed => _isDisposed;

    public VectorSymbology PolygonSymbology {get;init;} = null;
    private VectorSymbology _defaultSymbology = null;
    /// <summary>
    /// -2 means nothing has been shown yet, so the first real version always differs. Reset sets
    /// -1, so a callback version of -1 right after a reset is treated as already shown.
    /// </summary>
    private long _cachedVersion = -2; // While selection manager is on a different thread, we don't need to do time consuming update calls until "new" selection is detected
    public SelectionHighlightAnnotation(IVectorManager vectorManager, VectorSymbology defaultSymbology, Func<IBasicSelection> getSelectedVectors, Func<long> getSelectionVersion, Func<bool> isEnabled = null)
    {
        _vectorManager = vectorManager;
        _defaultSymbology = defaultSymbology;
        _isEnabled = isEnabled;

        _getSelector = getSelectedVectors;
        _getSelectionVersion = getSelectionVersion;
    }

    private VectorID _selectedPointsVectorsVectorID = default;
    private VectorID _selectedSegmentsVectorsVectorID = default;
    private VectorID _selectedPolylinesVectorsVectorID = default;
    private VectorID _selectedPolygonsVectorsVectorID = default;
    private VectorID _selectedComplexPolygonsVectorsVectorID = default;
    /// <summary>
    /// The hit-test argument is ignored; the refresh depends only on the selection callbacks.
    /// </summary>
    public void Update(HitTestArgs mousePt) //unused parameter
    {
        ((IMapAnnotation)this).ValidateNotDisposed();
        Update();
    }
    private void Update()
    {
        // A missing isEnabled callback counts as enabled.
        if (!(_isEnabled?.Invoke() ?? true))
        {
            Reset();
            return;
        }

        long version = _getSelectionVersion();
        // A version of -2 from the callback skips the cache check, forcing a refresh on every
        // call.
        if (version != -2 && version == _cachedVersion)
            return;
        // The version is cached before the selector is read, so a null selector still marks this
        // version as handled until the version changes.
        _cachedVersion = version;

        var selObj = _getSelector();
        if (selObj == null)
            return;
        // The typed path never writes the segment vector; only the untyped path fills it.
        if (selObj is ISelection sel)
        {
            var polylines = sel.GetSelectedPolylines();
            var polygons = sel.GetSelectedPolygons();
            var complexPolygons = sel.GetSelectedComplexPolygons();
            var points = sel.GetSelectedPoints();
            // For each kind, a null or empty list clears that kind's vector, and a non-empty list
            // creates it or updates it in place through the ref ID.
            if (polylines == null || polylines.Count == 0)
                _vectorManager.TryClearVector(ref _selectedPolylinesVectorsVectorID);
            else
                _vectorManager.AddOrUpdateVector(ref _selectedPolylinesVectorsVectorID, polylines, _defaultSymbology, VectorType.Line);
            if (polygons == null || polygons.Count == 0)
                _vectorManager.TryClearVector(ref _selectedPolygonsVectorsVectorID);
            else
                _vectorManager.AddOrUpdateVector(ref _selectedPolygonsVectorsVectorID, polygons, _defaultSymbology, VectorType.Polygon);
            if (complexPolygons == null || complexPolygons.Count == 0)
                _vectorManager.TryClearVector(ref _selectedComplexPolygonsVectorsVectorID);
            else
                _vectorManager.AddOrUpdateVector(ref _selectedComplexPolygonsVectorsVectorID, complexPolygons, _defaultSymbology, VectorType.ComplexPolygon);
            if (points == null || points.Count == 0)
                _vectorManager.TryClearVector(ref _selectedPointsVectorsVectorID);
            else
                _vectorManager.AddOrUpdateVector(ref _selectedPointsVectorsVectorID, points, _defaultSymbology, VectorType.Point);
        }
        // else it's just an un-typed bag of vectors
        else
        {
            var selVecs = selObj.GetSelectedVectors();
            // Reset also sets the cached version to -1, so the next call reads the selector again
            // even if the version has not moved.
            if (selVecs == null || selVecs.Count == 0)
                Reset();
            else
                _vectorManager.AddOrUpdateVectors(selVecs, _defaultSymbology,
                    ref _selectedPointsVectorsVectorID, ref _selectedSegmentsVectorsVectorID, ref _selectedPolylinesVectorsVectorID,
                    ref _selectedPolygonsVectorsVectorID, ref _selectedComplexPolygonsVectorsVectorID);
        }
        

        // These calls run for all five IDs, including ones that were cleared or never created.
        _vectorManager.TrySetVectorZIndex(_selectedPointsVectorsVectorID, SelectionZIndex);
        _vectorManager.TrySetVectorZIndex(_selectedSegmentsVectorsVectorID, SelectionZIndex);
        _vectorManager.TrySetVectorZIndex(_selectedPolylinesVectorsVectorID, SelectionZIndex);
        _vectorManager.TrySetVectorZIndex(_selectedPolygonsVectorsVectorID, SelectionZIndex);
        _vectorManager.TrySetVectorZIndex(_selectedComplexPolygonsVectorsVectorID, SelectionZIndex);
        _vectorManager.TryUpdateSymbology(_selectedPolygonsVectorsVectorID, PolygonSymbology);
        _vectorManager.TryUpdateSymbology(_selectedComplexPolygonsVectorsVectorID, PolygonSymbology);
    }
    /// <summary>
    /// Clears all five highlight vectors through their ref IDs and sets the cached version to -1.
    /// </summary>
    private void Reset()
    {
        _cachedVersion = -1;
        _vectorManager.TryClearVector(ref _selectedPointsVectorsVectorID);
        _vectorManager.TryClearVector(ref _selectedSegmentsVectorsVectorID);
        _vectorManager.TryClearVector(ref _selectedPolylinesVectorsVectorID);
        _vectorManager.TryClearVector(ref _selectedPolygonsVectorsVectorID);
        _vectorManager.TryClearVector(ref _selectedComplexPolygonsVectorsVectorID);
    }
    /// <summary>
    /// The vectors are cleared before the flag is set, so the annotation leaves no highlights
    /// behind in the shared vector manager.
    /// </summary>
    public void Dispose()
    {
        ((IMapAnnotation)this).ValidateNotDisposed();
        Reset();
        _isDisposed = true;
    }
}
