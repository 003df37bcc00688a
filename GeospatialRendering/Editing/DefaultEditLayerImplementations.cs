using Geospatial.Rendering.Layers;
using Geospatial.Vectors;
using Microsoft.Extensions.Logging;
using Utility.DataStructures;
using Utility.Logging;

namespace Geospatial.Rendering.Editing;

public static class DefaultEditLayerImplementations
{
	private static readonly ILogger _logger = LogHelper.GetLogger("DefaultEditLayerImplementations");

	public delegate bool TryHitTestPolylineFunction(HitTestArgs hitTest, out int index);

	/// <summary>
	/// Returns true only when a point drag begins. Adding appends and drags the new point; editing
	/// tries hit point, then insert, then end attach, else starts a point selection and returns
	/// false.
	/// </summary>
	public static bool ExecuteBeginInteractPolyline<T>(HitTestArgs hitTest, EditLayer editLayer, GenericEditableLine<T> openFeature)
		where T : Polyline
	{
		if (!editLayer.HasOpenFeature)
			return false;

		int pointIdx;

		if (editLayer.IsAdding) //User *is* adding; so we want to ADD the point,
		{
			if (!openFeature.TryAppendPoint(hitTest))
				return false;

			// An appended point is always the last vertex.
			pointIdx = openFeature.Vector.Count - 1;
		}
		else //Editing; so we want to SELECT the point
		{
			//If the user clicked on a point, select that point
			if (!openFeature.HitTestClosestPart(hitTest, out var featurePart, out pointIdx) || featurePart != PointOrSegment.Point)
			{
				//Then test insert a new point
				if (!openFeature.TryInsertPoint(hitTest, out pointIdx) && !openFeature.TryAttachEndPoint(hitTest, out pointIdx))
				{
					//Indicate we are transitioning to selecting the line.
					editLayer.IsInteracting = true;
					// No vertex was hit, so the selection starts at the raw query point.
					editLayer.InteractionStartPoint = hitTest.QueryPoint;

					openFeature.BeginSelectPoints(hitTest.QueryPoint);
					return false;
				}
			}
		}

		//At this point we are with 'Move' our point(s).  See if there is a bundle of selected point indices
		//  and if so `T`RY TO MOVE ALL THOSE POINTS since the user wants to translate those selected points.

		editLayer.IsInteracting = true;
		// The drag origin is the vertex itself, so the offset measured at finish is from the
		// vertex, not from the click.
		editLayer.InteractionStartPoint = openFeature.Vector[pointIdx];

		// Pressing an already-selected point keeps the whole selection so all of it moves;
		// otherwise the selection becomes just this point.
		if (openFeature.SelectedPoints.Contains(pointIdx))
			_logger.LogDebug("Begin point drag with selected set.");
		else
		{
			openFeature.ClearSelectedPoints();
			openFeature.SelectPoints(pointIdx);
		}

		return true;
	}

	public static bool ExecuteFinishInteractPolyline<T>(HitTestArgs hitTest, EditLayer editLayer, GenericEditableLine<T> openFeature)
		where T : Polyline
	{
		if (!editLayer.HasOpenFeature)
			return false;

		// Offset from the start point set at begin; a vertex at (10,10) released at (13,8) gives
		// (3,-2).
		var diff = hitTest.QueryPoint - editLayer.InteractionStartPoint;

		if (openFeature.IsSelectingPoints)
		{
			editLayer.IsInteracting = false;
			openFeature.EndSelectPoints(hitTest.QueryPoint);
			return false;
		}

		var isAppending = editLayer.IsAdding;

		var ret = openFeature.TryMoveSelectedPoints(hitTest, diff, isAppending);

		// Invalidated whether or not the move succeeded.
		editLayer.Invalidate();

		editLayer.IsInteracting = false;
		return ret;
	}

	/// <summary>
	/// Interacts with the `<see cref="EditLayer.OpenFeature"/>` _ONLY_ (i.e. it doesn't attempt to hit test any other features).
	/// </summary>
	public static bool ExecuteInteractWithOpenFeaturePolyline<T>(EditCommand cmd, EditLayer editLayer, GenericEditableLine<T> openFeature, bool isOpenEnded = true)
		where T : Polyline
	{
		//Handle the case where we're editing a linestring, then we can modify that linestring.
		if (editLayer.IsInteracting)
			return false;

		if (editLayer.IsAdding)
		{
			if (openFeature.TryAppendPoint(cmd.Location))
				editLayer.Invalidate();

			// In adding mode the command is consumed even when the append fails.
			return true;
		}

		//TOGGLE MODE -- Take into account whether ctrl is down and if we should be adding, or toggling the point if hit-tested
		var toggleMode = cmd.Modifiers.IsCtrlDown();
		// Without Ctrl a click replaces the selection instead of toggling within it.
		if (!toggleMode)
			openFeature.ClearSelectedPoints();

		//1) Toggle selecting point
		var selectToggled = openFeature.TryToggleSelectedPoints(cmd.Location);
		if (selectToggled)
			return true;

		//3)
		var insertToggled = openFeature.TryInsertPoint(cmd.Location, out _);
		if (insertToggled)
			return true;

		//2)
		if (isOpenEnded)
		{
			var attachToggled = openFeature.TryAttachEndPoint(cmd.Location, out _);

			if (attachToggled)
				return true;
		}

		return false;
	}

	/// <summary>
	/// Interacts with the `<see cref="EditLayer.OpenFeature"/>' _ONLY_ (i.e. it doesn't attempt to hit test any
	/// other features).
	/// </summary>
	/// <returns></returns> <see langword="true"/> if a Feature was selected, <see langword="false"/> otherwise.
	public static bool ExecuteInteractWithNoOpenFeaturePolyline(EditCommand cmd, EditLayer editLayer, TryHitTestPolylineFunction tryHitTestFeature)
	{
		//See if we can hit test a feature
		if (tryHitTestFeature(cmd.Location, out var idx))
		{
			//Select (Multiple) 
			_logger.LogDebug("Selected Feature {idx}", idx);

			//Either in or out
			var mode = SelectMode.Replace;
			// Right click overrides Ctrl: Ctrl+right click gives EnsureIncluded, Ctrl alone
			// Append, neither Replace.
			if (cmd.Modifiers.IsCtrlDown())
				mode = SelectMode.Append;
			if (cmd.Modifiers.IsRightClick())
				mode = SelectMode.EnsureIncluded;

			VectorRenderLayer.SelectHelperPoint(new CompactList<int>(idx), cmd.Location, mode, editLayer.SelectedFeatures);

			return true;
		}
		else
		{
			// Clicking empty space clears the feature selection.
			editLayer.SelectedFeatures.Clear();
		}

		return false;
	}

	public static bool PreviewRenderPolyline<T>(HitTestArgs interaction, EditModifiers modifiers, EditLayer editLayer, GenericEditableLine<T> openFeature, bool isOpenEnded = true)
		where T : Polyline
	{
		if (editLayer.IsInteracting)
		{
			if (openFeature == null)
			{
				// Interacting without an open feature is not expected; this breaks into an
				// attached debugger.
				System.Diagnostics.Debugger.Break();
				return false;
			}

			if (openFeature.IsSelectingPoints)
			{
				openFeature.PreviewSelectingPoints(interaction.QueryPoint);
				return false;
			}

			if (0 == openFeature.SelectedPoints.Count)
				return false;

			// Passes the start point, not an offset as finishing does.
			openFeature.PreviewMoveSelectedPoints(interaction, editLayer.InteractionStartPoint);

			return true;
		}

		if (editLayer.HasOpenFeature)
		{
			if (editLayer.IsAdding)
			{
				openFeature.PreviewAppendPoint(interaction.QueryPoint, isOpenEnded: isOpenEnded);

				return false;
			}

			// Same order as the click handling, so the hover preview matches what a click would
			// do.
			if (openFeature.TryPreviewToggleSelectedPoints(interaction))
			{
				return true;
			}

			if (openFeature.TryPreviewInsertPoint(interaction))
			{
				return true;
			}

			if (isOpenEnded && openFeature.TryPreviewAttachEndPoint(interaction))
				return true;

			// Nothing would be hit, so stale previews are removed.
			openFeature.ClearPreviewVectors();

			return false;
		}

		return false;
	}
}
