/*
 * Highlights whatever the hit-test callback reports under the pointer. Update asks the callback
 * for a list of vectors and an index, then hands them to the vector manager through five vector
 * IDs: points, segments, polylines, polygons and complex polygons. It sets each of those IDs to a
 * high z-index, and skips the upload when the index matches the previous call. Reset clears the
 * vectors when hover is disabled or nothing is hit, and Dispose deletes them. After Dispose, both
 * Update and Dispose throw.
 */
using Geospatial.Rendering.Systems.Vector;
using Utility.Systems.Gestures;

namespace Geospatial.Rendering.Systems.Annotations;

public class HoverHighlightAnnotation : IMapAnnotation
{
    /// <summary>
    /// Returns the vectors to highlight and, through the out parameter, an index that Update
    /// compares with the previous one to decide whether to upload again.
    /// </summary>
    public delegate IList<object> GetHitTestVectorsFunc(HitTestArgs args, out int _hitTestedIdx);

    private const int HoverHighlightZIndex = 500;

    public bool IsDisposed => _isDisposed;
    private bool _isDisposed = false;

    /// <summary>
    /// Index from the last successful hit test; -1 means nothing is highlighted, and lets Reset
    /// return early without touching the vector manager.
    /// </summary>
    private int _previewFeatureVectorIndex = -1;

    private GetHitTestVectorsFunc _getHoverVectors;
    private Func<bool> _isEnabled;

    private IVectorManager _vectorManager;
    private VectorSymbology _symbology;
    private VectorID _hoverPointsVectorID;
    private VectorID _hoverSegmentsVectorID;
    private VectorID _hoverPolylinesVectorID;
    private VectorID _hoverPolygonsVectorID;
    private VectorID _hoverComplexPolygonsVectorID;

    public HoverHighlightAnnotation(IVectorManager vectorManager, VectorSymbology symbology, GetHitTestVectorsFunc getHoverVectors, Func<bool>? isEnabled = null)
    {
        _getHoverVectors = getHoverVectors;
        _isEnabled = isEnabled;
        _vectorManager = vectorManager;
        _symbology = symbology;
    }

    public void Update(HitTestArgs hta)
    {
        ((IMapAnnotation)this).ValidateNotDisposed();

        // A null isEnabled counts as enabled; a disabled state, null args or a null query point
        // all clear the highlight.
        if (!(_isEnabled?.Invoke() ?? true) || hta == null || hta.QueryPoint.IsNull())
        {
            Reset();
            return;
        }

        IList<object>? hoverCategories = _getHoverVectors(hta, out int idx);
        if (hoverCategories == null || hoverCategories.Count == 0)
        {
            Reset();
            return;
        }

        // A repeated index keeps the vectors already on the map, so hovering over the same result
        // does no upload.
        if (_previewFeatureVectorIndex != idx)
        {
            _vectorManager.AddOrUpdateVectors(hoverCategories,
                _symbology, ref _hoverPointsVectorID, ref _hoverSegmentsVectorID, ref _hoverPolylinesVectorID, ref _hoverPolygonsVectorID, ref _hoverComplexPolygonsVectorID);

            // Set after every upload, since AddOrUpdateVectors receives the IDs by ref and may
            // replace them.
            _vectorManager.SetVectorZIndex(_hoverPointsVectorID, HoverHighlightZIndex);
            _vectorManager.SetVectorZIndex(_hoverSegmentsVectorID, HoverHighlightZIndex);
            _vectorManager.SetVectorZIndex(_hoverPolylinesVectorID, HoverHighlightZIndex);
            _vectorManager.SetVectorZIndex(_hoverPolygonsVectorID, HoverHighlightZIndex);
            _vectorManager.SetVectorZIndex(_hoverComplexPolygonsVectorID, HoverHighlightZIndex);
        }
        _previewFeatureVectorIndex = idx;
    }

    private void Reset()
    {
        if (_previewFeatureVectorIndex == -1)
        {
            return;
        }

        // The cached index is cleared first, so the next non-empty hit with a different index
        // uploads again.
        _previewFeatureVectorIndex = -1;
        _vectorManager.TryClearVector(ref _hoverPointsVectorID);
        _vectorManager.TryClearVector(ref _hoverSegmentsVectorID);
        _vectorManager.TryClearVector(ref _hoverPolylinesVectorID);
        _vectorManager.TryClearVector(ref _hoverPolygonsVectorID);
        _vectorManager.TryClearVector(ref _hoverComplexPolygonsVectorID);
    }

    /// <exception cref="InvalidOperationException">This instance is disposed.</exception>
    public void Dispose()
    {
        ((IMapAnnotation)this).ValidateNotDisposed();
        // Deletes rather than clears the vectors, and _isDisposed is set only after all five calls
        // have run.
        _vectorManager.TryDeleteVector(ref _hoverPointsVectorID);
        _vectorManager.TryDeleteVector(ref _hoverSegmentsVectorID);
        _vectorManager.TryDeleteVector(ref _hoverPolylinesVectorID);
        _vectorManager.TryDeleteVector(ref _hoverPolygonsVectorID);
        _vectorManager.TryDeleteVector(ref _hoverComplexPolygonsVectorID);
        _isDisposed = true;
    }
}
