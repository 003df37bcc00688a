/*
 * Edits a point collection: points are appended, inserted, moved and deleted through edit
 * operations run on the edit stack. A set of selected point indices is kept and drawn as its own
 * point vector in the vector manager. Every mutation goes through AttachCallbacksAndExecute, which
 * bumps a counter whenever an operation is applied, undone or redone. RedrawSelection compares
 * that counter and the selected set's version with the values it last drew, and skips the work
 * when neither has moved. Subclasses narrow behaviour by overriding the validation hooks, the
 * operation callbacks and IsPointInteractionDisabled.
 */
using Geospatial.DataStructures;
using Geospatial.Rendering.Layers;
using Geospatial.Rendering.Systems.Tools;
using Geospatial.Rendering.Systems.Vector;
using Geospatial.Vectors;
using Microsoft.Extensions.Logging;
using Utility.DataStructures;
using Utility.Logging;

namespace Geospatial.Rendering.Editing;

public abstract class GenericEditablePointCollection<T> : EditableVector<T>, IEditablePointCollection
	where T : IPointCollection, IReadOnlyList<Point>, ISpatiallyIndexedPointCollection
{
	private static readonly ILogger _logger = LogHelper.GetLogger("GenericEditablePointCollection");

	/// <summary>
	/// Handle of the drawn selected-points vector. It is passed by ref so the manager can create or
	/// update it, and ClearAllVectors deletes it.
	/// </summary>
	protected VectorID _selectedPointsVectorId;
	private ExtentSelector _selector;
	protected Polygon _selectionPreviewPolygon;

	protected long _lastInvalidatedVersion;

	protected long _lastSelectionSelectedSetVersion;
	protected long _lastSelectionVectorVersion;

	public SelectedSet SelectedPoints { get; }
	public int Count => Vector.Count;

	public GenericEditablePointCollection
	(
		T vector,
		IVectorManager vectorManager,
		VectorType vectorType,
		EditStack? editStack = null,
		SelectedSet? selectionCache = null
	) : base(vector, vectorManager, vectorType, editStack)
	{
		_selectionPreviewPolygon = new Polygon()
		{
			Point.NullPoint,
			Point.NullPoint,
			Point.NullPoint,
			Point.NullPoint,
		}; // 4 corners

		_lastInvalidatedVersion = -1;

		// Set to -1 so the first RedrawSelection cannot take its early return: VersionXY starts at
		// 0, which never equals -1.
		_lastSelectionSelectedSetVersion = -1;
		_lastSelectionVectorVersion = -1;

		// A passed-in set is used as is, so the caller and this editable share one selection.
		SelectedPoints = selectionCache ?? new SelectedSet();
		// The selector gets a SelectPoints overload as its callback, so drag selection through
		// Begin, Preview and EndSelectPoints ends in the same selection code.
		_selector = new ExtentSelector(vectorManager, SelectPoints);
	}

	protected void AttachCallbacksAndExecute(EditOperation op, bool silent = false)
	{
		// Each completion callback bumps the counter atomically before running the subclass hook,
		// whatever that hook returns. This is how RedrawSelection notices edits, undos and redos;
		// the callbacks ending in "ing" only forward to their hooks.
		op.OnApplyingCallback = () => OnOperationApplying();
		op.OnAppliedCallback = () => { Interlocked.Increment(ref _versionXY); return OnOperationApplied(); };
		op.OnUndoingCallback = () => OnOperationUndoing();
		op.OnUndoneCallback = () => { Interlocked.Increment(ref _versionXY); return OnOperationUndone(); };
		op.OnRedoingCallback = () => OnOperationRedoing();
		op.OnRedoneCallback = () => { Interlocked.Increment(ref _versionXY); return OnOperationRedone(); };

		EditStack.Execute(op, silent);
	}

	private long _versionXY;

	/// <summary>
	/// Rises with every edit applied, undone or redone through this editable, so redraws and the
	/// selection preview know when the points changed.
	/// </summary>
	protected virtual long VersionXY => Interlocked.Read(ref _versionXY);

	/// <summary>
	/// Whether a point may be appended or prepended now; the base always allows it.
	/// </summary>
	public virtual bool TryPreviewAppendPoint() => true;

	public virtual bool TryPreviewPrependPoint() => true;

	public virtual bool TryPrependPoint() => true;

	/// <summary>
	/// Hooks around each operation. The base versions do nothing and return true.
	/// </summary>
	protected virtual bool OnOperationApplying() => true;
	protected virtual bool OnOperationApplied() => true;
	protected virtual bool OnOperationUndoing() => true;
	protected virtual bool OnOperationUndone() => true;
	protected virtual bool OnOperationRedoing() => true;
	protected virtual bool OnOperationRedone() => true;

	public override void ClearAllVectors()
	{
		base.ClearAllVectors();
		// Also removes the selected-points vector that this class draws.
		VectorManager.TryDeleteVector(ref _selectedPointsVectorId);
	}

	/// <summary>
	/// Here index is an insertion position from 0 to Count inclusive. The new point would sit
	/// between index-1 and index, so both neighbours are checked. At 0 or at Count one side is out
	/// of range and counts as no duplicate; for example, with 5 points and index 5, only point 4 is
	/// checked.
	/// </summary>
	protected bool IsHitTestDuplicateOfNeighborsInsertAppend(HitTestArgs args, int index)
	{
		if (index < 0 || index > Count)
		{
			return false;
		}

		if (IsWithinDuplicatePointTolerance(args, index - 1))
		{ // before
			return true;
		}
		if (IsWithinDuplicatePointTolerance(args, index))
		{ // after
			return true;
		}
		
		return false;
	}

	protected bool IsWithinDuplicatePointTolerance(
		HitTestArgs args,
		int checkIndex
	)
	{
		if (checkIndex < 0 || checkIndex >= ((IReadOnlyList<Point>)Vector).Count)
		{
			return false;
		}

		// The tolerance test is given the window's cell size along with the two points.
		return EditableVectorHelpers.IsHitTestWithinDuplicatePointTolerance(args.QueryPoint, ((IReadOnlyList<Point>)Vector)[checkIndex], args.Window.CellSize);
	}

	protected bool ValidateAppendPoint(
		HitTestArgs args,
		bool allowDuplicatePoints
	)
	{
		int insertBeforeIdx = ((IReadOnlyList<Point>)Vector).Count;

		if (!allowDuplicatePoints && IsHitTestDuplicateOfNeighborsInsertAppend(args, insertBeforeIdx))
		{
			return false;
		}

		return true;
	}

	public virtual bool TryAppendPoint(HitTestArgs args, bool allowDuplicatePoints = false)
	{
		if (!ValidateAppendPoint(args, allowDuplicatePoints))
		{
			return false;
		}

		AppendPoint(args, allowDuplicatePoints);
		return true;
	}

	public virtual void AppendPoint(HitTestArgs args, bool allowDuplicatePoints = false)
	{
		ValidateVectorOpen();

		if (!ValidateAppendPoint(args, allowDuplicatePoints))
		{
			throw new InvalidOperationException("Tried to append a point in an invalid position.");
		}

		var op = new AppendPointOperation(() => Vector, args, SelectedPoints);
		AttachCallbacksAndExecute(op);
	}

	public virtual void PrependPoint(HitTestArgs hitTest)
	{
		// Prepending is an insert at 0 with duplicates rejected, so only the current first point
		// is checked.
		InsertPoint(hitTest, 0);
	}

	protected virtual bool ValidateInsertPoint(HitTestArgs args, int index, bool allowDuplicatePoints)
	{
		if (!allowDuplicatePoints && IsHitTestDuplicateOfNeighborsInsertAppend(args, index))
		{
			return false;
		}

		return true;
	}

	public virtual void InsertPoint(HitTestArgs hitTest, int index, bool allowDuplicatePoints = false)
	{
		ValidateVectorOpen();

		if (!ValidateInsertPoint(hitTest, index, allowDuplicatePoints))
		{
			throw new InvalidOperationException("Tried to insert a point in an invalid position.");
		}

		var op = new InsertPointOperation(() => Vector, index, hitTest, SelectedPoints);
		AttachCallbacksAndExecute(op);
	}

	public virtual void SelectPoints(int pointIndex)
	{
		SelectPoints(new CompactList<int>(pointIndex));
	}

	/// <summary>
	/// Adds points to the existing selection, skipping points whose interaction is disabled.
	/// </summary>
	/// <param name="pointIndices">Manipulate these point indices</param>
	public virtual void SelectPoints(IReadOnlyList<int> pointIndices)
	{
		ValidateVectorOpen();

		for (int i = 0; i < pointIndices.Count; ++i)
		{
			int ptIdx = pointIndices[i];
			if (IsPointInteractionDisabled(ptIdx))
			{
				continue;
			}

			SelectedPoints.Add(ptIdx);
		}

		DrawSelectedPoints();
	}

	public void BeginSelectPoints(Point pt)
	{
		_selector.Begin(pt);
	}

	public bool IsSelectingPoints => _selector.IsActive;

	public void EndSelectPoints(Point pt)
	{
		_selector.End(pt, SelectMode.Replace);
	}

	public void PreviewSelectingPoints(Point pt)
	{
		_selector.Render(pt);
	}

	/// <summary>
	/// Delegates to VectorRenderLayer.SelectHelper, which receives PointRenderLayer.HitTest and the
	/// point spatial index as delegates. With the default Append mode, matches are added to the
	/// current selection.
	/// </summary>
	public virtual void SelectPoints(Extent ext, SelectMode mode = SelectMode.Append)
	{
		ValidateVectorOpen();

		VectorRenderLayer.SelectHelper
		(
			ext,
			SelectedPoints,
			Vector.Count,
			mode,
			Vector,
			ext,
			(fid, model, extent) => PointRenderLayer.HitTest(model, fid, extent),
			vector => vector.PointSpatialIndex
		);
		DrawSelectedPoints();
	}

	public virtual void DeselectPoints(int pointIndex)
	{
		DeselectPoints(new CompactList<int>(pointIndex));
	}

	/// <summary>
	/// Disabled points are skipped rather than rejected, so any that were already selected stay
	/// selected.
	/// </summary>
	public virtual void DeselectPoints(IReadOnlyList<int> pointIndices)
	{
		ValidateVectorOpen();

		for (int i = 0; i < pointIndices.Count; ++i)
		{
			int ptIdx = pointIndices[i];
			if (IsPointInteractionDisabled(ptIdx))
			{
				continue;
			}

			SelectedPoints.Remove(ptIdx);
		}

		DrawSelectedPoints();
	}

	public virtual void ToggleSelectedPoints(int pointIndex)
	{
		ToggleSelectedPoints(new CompactList<int>(pointIndex));
	}

	public virtual void ToggleSelectedPoints(IReadOnlyList<int> pointIndices)
	{
		ValidateVectorOpen();

		for (int i = 0; i < pointIndices.Count; ++i)
		{
			int ptIdx = pointIndices[i];
			if (IsPointInteractionDisabled(ptIdx))
			{
				continue;
			}

			if (SelectedPoints.Contains(ptIdx))
			{
				SelectedPoints.Remove(ptIdx);
			}
			else
			{
				SelectedPoints.Add(ptIdx);
			}
		}

		DrawSelectedPoints();
	}

	protected virtual bool ValidateMoveSelectedPoints(HitTestArgs location) => true;

	/// <summary>
	/// A disabled point in the selection throws here; only a failed ValidateMoveSelectedPoints
	/// returns false.
	/// </summary>
	public virtual bool TryMoveSelectedPoints(HitTestArgs location, Vector deltaOffset, bool silently = false)
	{
		ValidateVectorOpen();
		AssertSelectedPointsArentDisabled();

		if (!ValidateMoveSelectedPoints(location))
		{
			return false;
		}

		MoveSelectedPoints(location, deltaOffset, silently);
		return true;
	}

	/// <summary>
	/// After the translate, the open segments and points vectors are refreshed from the moved
	/// points. The silently flag is passed on to the edit stack.
	/// </summary>
	public virtual void MoveSelectedPoints(HitTestArgs location, Vector deltaOffset, bool silently = false)
	{
		ValidateVectorOpen();
		AssertSelectedPointsArentDisabled();

		if (!ValidateMoveSelectedPoints(location))
		{
			throw new InvalidOperationException("Moving points to once removed neighbors, causing overlapping segments");
		}

		var op = new TranslatePointOperation(() => (IPointCollection)Vector, SelectedPoints, location, deltaOffset);
		AttachCallbacksAndExecute(op, silently);

		VectorManager.AddOrUpdateVector(ref _openFeatureSegmentsVectorId, (IReadOnlyList<Point>)Vector, DefaultEditSymbology.OpenSymbology, VectorType);
		VectorManager.AddOrUpdateVector(ref _openFeaturePointsVectorId, (IReadOnlyList<Point>)Vector, DefaultEditSymbology.InternalPointSymbology, VectorType.Point);
	}

	public virtual void DeleteSelectedPoints()
	{
		ValidateVectorOpen();
		AssertSelectedPointsArentDisabled();

		var op = new DeletePointOperation(() => (IPointCollection)Vector, SelectedPoints);
		AttachCallbacksAndExecute(op);
		// Once the applied callback has run, the counter has moved, so RedrawSelection rebuilds
		// instead of returning early.
		Redraw();
	}

	public virtual void ClearSelectedPoints()
	{
		ValidateVectorOpen();
		// A selection holding a disabled point throws before anything is cleared.
		AssertSelectedPointsArentDisabled();

		SelectedPoints.Clear();
		DrawSelectedPoints();
	}

	protected virtual bool IsPointInteractionDisabled(int ptIndex) => false;

	protected void AssertSelectedPointsArentDisabled()
	{
		AssertPointsArentDisabled(SelectedPoints.Elements);
	}

	protected void AssertPointsArentDisabled(IEnumerable<int> pointIndices)
	{
		foreach (var ptIndex in pointIndices)
		{
			AssertPointIsntDisabled(ptIndex);
		}
	}

	protected void AssertPointIsntDisabled(int idx)
	{
		if (IsPointInteractionDisabled(idx))
		{
			throw new InvalidOperationException("Can't interact with a disabled point.");
		}
	}

	/// <summary>
	/// Always rebuilds with no version check and keeps disabled indices, unlike RedrawSelection.
	/// </summary>
	private void DrawSelectedPoints()
	{
		var selectedPoints = SelectedPoints.Elements.Select(a => ((IVectorCollection<Point>)Vector)[a]).ToList();

		VectorManager.AddOrUpdateVector(ref _selectedPointsVectorId, selectedPoints, DefaultEditSymbology.SelectedPointSymbology, VectorType.Point);
		VectorManager.TrySetVectorZIndex(_selectedPointsVectorId, 10);
	}

	public virtual void Redraw()
	{
		// Any failure while rebuilding is logged and swallowed, so it does not escape Redraw.
		try
		{
			RedrawSelection();
		}
		catch (Exception ex)
		{
			_logger.LogError(ex, "Failed to redraw the point collection / line selection.");
		}
	}

	private void RedrawSelection()
	{
		// Skips only when both the selected set and the points are unchanged since the last draw.
		// The stored versions are updated before the rebuild, so a rebuild that throws is not
		// retried until something changes.
		if (_lastSelectionSelectedSetVersion == SelectedPoints.VersionXY
			&& _lastSelectionVectorVersion == VersionXY)
		{
			return; // This is very naive to what is updated, its all or nothing
		}
		_lastSelectionSelectedSetVersion = SelectedPoints.VersionXY;
		_lastSelectionVectorVersion = VersionXY;

		// Disabled points are left out of the drawn selection.
		var selectedPtsEx = SelectedPoints.Elements
			.Where(a => !IsPointInteractionDisabled(a))
			.Select(a => ((IVectorCollection<Point>)Vector)[a])
			.ToList();

		VectorManager.AddOrUpdateVector(
			ref _selectedPointsVectorId,
			selectedPtsEx,
			DefaultEditSymbology.SelectedPointSymbology,
			VectorType.Point);
		VectorManager.TrySetVectorZIndex(_selectedPointsVectorId, 10);
	}

	/// <summary>
	/// Compares with EqualXY against only the given indices and skips out-of-range ones. For
	/// example, IsDuplicatePoint(p, i - 1, i + 1) at i = 0 checks point 1 alone.
	/// </summary>
	protected bool IsDuplicatePoint(Point pt, params int[] indicesToCheck)
	{
		if (Count == 0)
		{
			return false;
		}

		var ptCollection = Vector as IReadOnlyList<Point>;
		foreach (int ptIdx in indicesToCheck)
		{
			if (ptIdx < 0 || ptIdx >= Count)
			{
				continue;
			}

			Point potentialDuplicate = ptCollection[ptIdx];
			if (pt.EqualXY(potentialDuplicate))
			{
				return true;
			}
		}

		return false;
	}
}
