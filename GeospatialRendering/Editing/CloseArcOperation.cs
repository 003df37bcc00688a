/*
 * Closes the layer's open arc once no point-adding is in progress: it selects the arc, refreshes
 * and commits its points, closes it and clears the layer's open feature, while undo reopens that
 * feature by its saved index and restores the earlier selection.
 */
using System;
using Geospatial.Core;
using Geospatial.Core.Projections;
using Geospatial.GeometryModel;

namespace Geospatial.Rendering.Editing;

public class CloseArcOperation : TopologyEditOperation
{
    /// <summary>
    /// Index of the closed feature, saved by ApplyInternal so UndoInternal can reopen it.
    /// </summary>
    private int _openFeature;

    public override string Description => "Close arc";

    public CloseArcOperation(TopologyEditLayer editLayer, HitTestArgs? args = null) : base (editLayer, args)
    {

    }

    protected override bool ApplyInternal()
    {
        if (!_layer.HasOpenFeature)
        {
            throw new InvalidOperationException("No open feature.");
        }

        if (_layer.IsAdding)
        {
            throw new InvalidOperationException("Cannot close an incomplete arc. Please execute a CompleteArcOperation before closing the arc.");
        }

        var editableArc = _layer.OpenFeature;
        // Captured before SetOpenFeature(-1) clears the layer's index.
        _openFeature = _layer.OpenFeatureIndex;

        // Select the arc
        SetArcSelection(_layer.OpenFeatureIndex);

        editableArc.TryUpdateCachedPolyline();
        editableArc.CommitInternalPoints();

        _layer.OpenFeature.Close();

        _layer.SetOpenFeature(-1);
        _layer.IsAdding = false;

        _layer.Invalidate();
        return true;
    }

    protected override bool UndoInternal()
    {
        // Relies on ApplyInternal having run, since it restores the saved index.
        _layer.SetOpenFeature(_openFeature);
        _layer.OpenFeature.Open();

        UndoSelectionState();

        _layer.Invalidate();
        return true;
    }
}
