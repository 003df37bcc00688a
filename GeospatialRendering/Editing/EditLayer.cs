/*
 * Provides the editing front end for a vector layer. A non-generic base tracks the edit session,
 * the open feature, interaction state and a log of commands, and routes each EditCommand to
 * abstract hooks chosen by whether a feature is open or an interaction is running. A generic layer
 * binds that base to a typed vector collection. A polyline layer fills the hooks by recording
 * open, close, add and delete steps on the shared EditStack and by hit testing the collection's
 * spatial index. BeginEditSession must run before commands or preview rendering do anything, and
 * FinishEditSession closes any open feature and releases the session's annotation system, vector
 * manager and sync context.
 */
using Geospatial.Rendering.Layers;
using Geospatial.Rendering.Systems.Annotations;
using Geospatial.Rendering.Systems.Vector;
using Geospatial.Vectors;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Logging;

namespace Geospatial.Rendering.Editing
{
	/// <summary>
	/// Ties the editing base to one typed collection. The open feature is narrowed to the
	/// collection's vector type with an as-cast, so it reads as null when the stored feature is of
	/// another type.
	/// </summary>
	public abstract class EditLayer<Vector,VectorCollection> : EditLayer
		where Vector : class
		where VectorCollection : IVectorCollection<Vector>
	{
		protected readonly VectorCollection _lyr;
		public VectorCollection Layer => _lyr;
		public override EditableVector<Vector>? OpenFeature => base.OpenFeature as EditableVector<Vector>;



		public EditLayer(VectorCollection lyr, SelectedSet selected) :base(selected)
		{
			_lyr = lyr;
		}
		/// <summary>
		/// Uses a fresh, empty selection set when none is passed in.
		/// </summary>
		public EditLayer(VectorCollection lyr) : this(lyr, new SelectedSet())
		{ }
	}

	/// <summary>
	/// Holds the session state and command dispatch that every typed edit layer shares.
	/// </summary>
	public abstract class EditLayer
	{
		private static readonly ILogger _logger = LogHelper.GetLogger("EditLayer");
		public delegate void EditingBeganEvent();
		public delegate void EditingEndedEvent();
		public delegate void ElementAddedEvent(int idx);
		public delegate void ElementInsertedEvent(int idx);
		public delegate void ElementRemovedEvent(int idx);
		public delegate void ElementsAddedEvent(IEnumerable<int> idx);
		public delegate void ElementsInsertedEvent(IEnumerable<int> idx);
		public delegate void ElementsRemovedEvent(IEnumerable<int> idx);

		public event EditingBeganEvent? EditingBegan;
		public event EditingEndedEvent? EditingEnded;

		/// <summary>
		/// Undo and redo history, created once in the constructor and kept across edit sessions.
		/// </summary>
		protected readonly EditStack _editStack;
		/// <summary>
		/// Set by BeginEditSession and cleared by FinishEditSession, so it is null outside a
		/// session; the same holds for the sync context below.
		/// </summary>
		protected Systems.Vector.IVectorManager? _vectorManager;
		protected Utility.ISynchronizationContext? _syncContext;
		private bool _isAdding;
		protected Systems.Annotations.AnnotationSystem? _annotations;
		/// <summary>
		/// Bumped on every invalidation and open-feature change; the selection annotation adds it
		/// to the selection version to produce its own version value.
		/// </summary>
		protected long _version;
		/// <summary>
		/// Execute appends every command here, whether or not it took effect, and this class never
		/// removes entries.
		/// </summary>
		private List<EditCommand> _executionList = new();
		protected bool _isEditing;
		/// <summary>
		/// Built on the first session and reused by later ones; its selection callback is
		/// SelectExtent.
		/// </summary>
		private Systems.Tools.ExtentSelector? _extentSelector;

		protected abstract bool PreviewRenderInternal(HitTestArgs interaction, EditModifiers modifiers);

		protected abstract bool ExecuteBeginInteract(EditCommand cmd);
		protected abstract bool ExecuteFinishInteract(EditCommand cmd);
		protected abstract bool ExecuteInteractWithOpenFeature(EditCommand cmd);
		protected abstract bool ExecuteInteractWithNoOpenFeature(EditCommand cmd);
		protected abstract bool ExecuteCloseFeature(EditCommand cmd);
		protected abstract bool ExecuteOpenFeature(EditCommand cmd);
		protected abstract bool ExecuteDelete(EditCommand cmd);
		protected abstract bool ValidateFeatureInternal();
		protected abstract void SelectExtent(Extent ext, SelectMode mode);

		public EditStack EditStack => _editStack;
		public Utility.ISynchronizationContext? SyncContext => _syncContext;
		public virtual EditableVector? OpenFeature { get; protected set; }
		public int OpenFeatureIndex { get; protected set; } = -1;
		public bool HasOpenFeature => OpenFeature != null;
		public bool IsAdding { get => _isAdding; set => _isAdding = value; }
		public bool IsInteracting { get; set; }
		public virtual Layers.SelectedSet SelectedFeatures { get; }
		/// <summary>
		/// Starts true and is reset to true whenever validation runs with no feature open;
		/// ValidateFeature writes it only when the result changes.
		/// </summary>
		private bool _isOpenFeatureCurrentlyValidFlag = true;
		public bool IsOpenFeatureCurrentlyValidFlag => _isOpenFeatureCurrentlyValidFlag;
		public Vectors.Point InteractionStartPoint { get; internal set; }
		public bool IsEditing => _isEditing;
		public IReadOnlyList<EditCommand> ExecutionList => _executionList;
		public Systems.Tools.ExtentSelector? ExtentSelector => _extentSelector;

		public EditLayer(Layers.SelectedSet selected)
		{
			// The stack receives EditStackExecutionWrapper, so every function it runs is followed
			// by Invalidate, and ValidateFeature as its second callback.
			_editStack = new EditStack(EditStackExecutionWrapper, ValidateFeature);
			SelectedFeatures = selected;
		}

		protected virtual bool EditStackExecutionWrapper(Func<bool> toExecute)
		{
			// Runs the step first and then invalidates, even when the step returned false.
			bool toReturn = toExecute();
			Invalidate();
			return toReturn;
		}

		public virtual void ClearRenderedVectors()
		{
			// Outside a session there is no vector manager, so nothing is cleared.
			if (_vectorManager == null)
			{
				return;
			}
			if (HasOpenFeature)
			{
				OpenFeature!.ClearAllVectors();
			}
		}
		public virtual void Invalidate()
		{
			// Interlocked keeps increments from being lost when invalidation is called from more
			// than one thread.
			Interlocked.Increment(ref _version);
			// Null means no hit location is given to the annotations; the call does nothing
			// outside a session.
			InvalidateAnnotations(null);
		}
		/// <summary>
		/// Default for a Close command with nothing open: reports that nothing was done.
		/// </summary>
		protected virtual bool ExecuteEscapeWithNoOpenFeature(EditCommand cmd)
		{
			return false;
		}
		protected virtual void RegisterAnnotations()
		{
			//no default annotations
		}
		public void PreviewRender(HitTestArgs interaction, EditModifiers modifiers)
		{

			// Ignored outside a session; inside one the vector manager has been assigned, which
			// the canvas call below relies on.
			if (!_isEditing)
			{
				return;
			}
			PreviewRenderInternal(interaction, modifiers);
			_extentSelector?.Render(interaction.QueryPoint);
			_vectorManager!.Canvas.Invalidate();
		}
		public virtual void BeginEditSession(Systems.Vector.IVectorManager manager, 
			Utility.ISynchronizationContext mapSynchronizationContext, 
			Utility.ISynchronizationContext uiSynchronizationContext)
		{
			// Both contexts are required; the map context becomes SyncContext and the UI context
			// goes to the annotation system.
			if (mapSynchronizationContext is null)
			{
				throw new ArgumentException($"{nameof(mapSynchronizationContext)} can not be null");
			}
			if (uiSynchronizationContext is null)
			{
				throw new ArgumentException($"{nameof(uiSynchronizationContext)} can not be null");
			}
			_isEditing = true;
			_vectorManager = manager;
			_syncContext = mapSynchronizationContext;
			// Only built when none exists yet; later sessions reuse it.
			_extentSelector ??= new Systems.Tools.ExtentSelector(manager, SelectExtent);
			// Any annotation system from an earlier session is disposed before a new one is bound
			// to the UI context, and subclasses then register their annotations on it.
			_annotations?.Dispose();
			_annotations = new AnnotationSystem(uiSynchronizationContext);
			RegisterAnnotations();
			// _isEditing is already true here, so Invalidate reaches the new annotation system.
			Invalidate();
			_vectorManager.Canvas.Invalidate();
			EditingBegan?.Invoke();
		}

		public virtual void FinishEditSession()
		{
			//abandon any open feature
			if (HasOpenFeature)
			{
				// Calls the close hook directly rather than through ExecuteCommand, with a Close
				// command whose other arguments are null.
				ExecuteCloseFeature(new EditCommand(CommandType.Close, null, null));
			}
			ClearRenderedVectors();
			// Must follow BeginEditSession, since the annotation system is used without a null
			// check.
			_annotations!.Dispose();
			_annotations = null;
			_vectorManager = null;
			_syncContext = null;
			// Cleared only after the session's objects are released and before EditingEnded fires.
			_isEditing = false;
			EditingEnded?.Invoke();
		}

		protected void ValidateFeature()
		{
			// With nothing open, the flag resets to valid so the next opened feature starts from
			// valid.
			if (!HasOpenFeature)
			{
				_isOpenFeatureCurrentlyValidFlag = true;
				return;
			}
			bool isValid = ValidateFeatureInternal();
			// Only a change of validity reaches OpenFeature.Validate. Example: the flag is true
			// and the feature becomes invalid, so the flag turns false and Validate runs; a second
			// check that is still invalid returns here.
			if (isValid == IsOpenFeatureCurrentlyValidFlag)
			{
				return;
			}
			_isOpenFeatureCurrentlyValidFlag = isValid;
			OpenFeature!.Validate();
		}

		protected void ValidateVectorManager()
		{
			if (_vectorManager == null)
			{
				throw new InvalidOperationException("The vector manager has not been initialized.");
			}
		}

		public bool TryUndo()
		{
			return _editStack.TryUndo();
		}
		public bool TryRedo()
		{
			return _editStack.TryRedo();
		}
		public bool Execute(EditCommand cmd)
		{
			// Recorded before running, so rejected commands are logged too; annotations are then
			// invalidated at the command's location.
			_executionList.Add(cmd);
			var isExecuted = ExecuteCommand(cmd);
			InvalidateAnnotations(cmd.Location);
			return isExecuted;
		}

		private void InvalidateAnnotations(HitTestArgs? args)
		{
			// Outside a session the annotation system is null, so this guard lets Invalidate be
			// called then.
			if (!_isEditing)
			{
				return;
			}
			_annotations!.Invalidate(args);
		}
		/// <summary>
		/// Hook around each dispatched handler; the default just calls it and subclasses can
		/// override it.
		/// </summary>
		protected virtual bool EditLayerExecutionWrapper(Func<EditCommand, bool> action, EditCommand cmd)
		{
			return action(cmd);
		}
		protected virtual bool ExecuteCommand(EditCommand cmd)
		{
			// Outside a session every command is rejected before logging; inside one, a missing
			// vector manager throws.
			if (!_isEditing)
			{
				return false;
			}
			_logger.LogDebug("Executing command {cmd}", cmd.Command);
			ValidateVectorManager();
			// Open is refused while a feature is open, Close falls back to the escape hook when
			// nothing is open, OpenOrClose toggles, Interact splits on an open feature, and Begin,
			// Finish and Delete are gated on IsInteracting; ContinueInteraction and unmatched
			// types return false.
			switch (cmd.Command)
			{
				case CommandType.Open:
					return EditLayerExecutionWrapper(a => HasOpenFeature? false: ExecuteOpenFeature(a), cmd);
				case CommandType.Close:
					return EditLayerExecutionWrapper(b => HasOpenFeature? ExecuteCloseFeature(b): ExecuteEscapeWithNoOpenFeature(b), cmd);
				case CommandType.OpenOrClose:
					return EditLayerExecutionWrapper(e => HasOpenFeature? ExecuteCloseFeature(e): ExecuteOpenFeature(e), cmd);
				case CommandType.Interact:
					return EditLayerExecutionWrapper(g => HasOpenFeature ? ExecuteInteractWithOpenFeature(g) : ExecuteInteractWithNoOpenFeature(g), cmd);
				case CommandType.BeginInteraction:
					return EditLayerExecutionWrapper(h => IsInteracting? false: ExecuteBeginInteract(h), cmd);
				case CommandType.ContinueInteraction:
					return false;
				case CommandType.FinishInteraction:
					return EditLayerExecutionWrapper(i => IsInteracting? ExecuteFinishInteract(i): false, cmd);
				case CommandType.CancelInteraction:
					// Cancel only clears the interaction flag and calls no subclass hook.
					return EditLayerExecutionWrapper(l =>
					{
						if (!IsInteracting)
						{
							return false;
						}
						IsInteracting = false;
						return true;
					}, cmd);
				case CommandType.Delete:
					return EditLayerExecutionWrapper(m => IsInteracting? false: ExecuteDelete(m), cmd);
            }
			return false;
		}
		public abstract void SetOpenFeature(int fid);
    }

	/// <summary>
	/// Edits polylines held in a spatially indexed collection. With nothing open, clicks open or
	/// create lines; with a line open, interaction is passed to shared polyline helpers.
	/// </summary>
	public abstract class GenericLineEditLayer<Line, VectorCollection> : EditLayer<Line, VectorCollection>, Layers.Selection.IBasicSelection where Line : Polyline, new() where VectorCollection : IVectorCollection<Line>, Vectors.ISpatiallyIndexedSegmentCollection
	{
		protected static readonly ILogger _logger = LogHelper.GetLogger("GenericLineEditLayer");
		/// <summary>
		/// Handle of the point marker that previews where a new line would start; passed by ref so
		/// the manager can add, update or delete it.
		/// </summary>
		private Systems.Vector.VectorID _addLineLineVectorID;
		protected bool _renderAllFeaturesWithVectorManager;
		/// <summary>
		/// Cleared whenever SetOpenFeature switches features.
		/// </summary>
		protected SelectedSet _pointSelectionCache = new SelectedSet();

        public override GenericEditableLine<Line>? OpenFeature => base.OpenFeature as GenericEditableLine<Line>;
		public abstract GenericEditableLine<Line> InitializeEditableVector(Line vector);
		public GenericLineEditLayer(VectorCollection lyr, SelectedSet selected, bool renderAllFeaturesWithVectorManager = false) : base(lyr, selected)
        {
			_renderAllFeaturesWithVectorManager = renderAllFeaturesWithVectorManager;
		}

        public GenericLineEditLayer(VectorCollection lyr):base(lyr)
		{ }

		protected override void RegisterAnnotations()
		{
			// Shown only while a session has a vector manager, nothing is open and no interaction
			// runs; its version is the selection version plus the layer version, so a change in
			// either yields a new value.
			_annotations!.AddAnnotation(new SelectionHighlightAnnotation(_vectorManager!, DefaultEditSymbology.TopologySelectedSymbology, () => this, 
				() => SelectedFeatures.VersionXY + _version,
				() => _vectorManager != null && !HasOpenFeature && !IsInteracting){
				PolygonSymbology = DefaultEditSymbology.SelectedPolygonSymbology
			});
			// Uses the same visibility rule and finds the hovered line through GetHitTestVectors.
			_annotations.AddAnnotation(new HoverHighlightAnnotation(_vectorManager!, new VectorSymbology(System.Windows.Media.Color.FromArgb(255, 0xFF, 0xF0, 0x47), 2, System.Windows.Media.Color.FromArgb(64, 0xFF, 0xF0, 0x47))
            { PointSize = 10 },
				GetHitTestVectors,
				() => _vectorManager != null && !HasOpenFeature && !IsInteracting));
		}

		public IList<object> GetSelectedVectors()
		{
			// An empty selection returns an empty list without reading the layer.
			if (SelectedFeatures.Count == 0)
			{
				return new Utility.DataStructures.CompactList<object>();
			}
			// Each selected index is looked up in the layer, in the selection's element order.
			return new List<object>(SelectedFeatures.Elements.Select(idx => Layer[idx]));
		}

		public override void Invalidate()
		{
			base.Invalidate();
			if (!HasOpenFeature)
			{
				ClearRenderedVectors();
				return;
			}
			OpenFeature!.Redraw(false);
        }
		public override void SetOpenFeature(int fid)
		{
            // Point selection belongs to the previous feature, so it is dropped before switching.
            _pointSelectionCache.Clear();
            // -1 closes the feature, matching OpenFeatureIndex's default.
            if (fid == -1)
			{
				OpenFeature = null;
            }
			else
			{
				OpenFeature = InitializeEditableVector(_lyr[fid]);
			}
            // The version is bumped here and again by Invalidate below.
            Interlocked.Increment(ref _version);
            OpenFeatureIndex = fid;
            Invalidate();
        }

		protected override bool ValidateFeatureInternal()
		{
			return OpenFeature!.IsValid();
		}

		protected override bool ExecuteBeginInteract(EditCommand cmd)
		{
			return DefaultEditLayerImplementations.ExecuteBeginInteractPolyline(cmd.Location, this, OpenFeature!);
		}
		protected override bool ExecuteFinishInteract(EditCommand cmd)
		{

			return DefaultEditLayerImplementations.ExecuteFinishInteractPolyline(cmd.Location, this, OpenFeature!);
		}

		protected override bool ExecuteInteractWithOpenFeature(EditCommand cmd)
		{
			return DefaultEditLayerImplementations.ExecuteInteractWithOpenFeaturePolyline(cmd, this, OpenFeature!, true);
		}
		protected override bool ExecuteInteractWithNoOpenFeature(EditCommand cmd)
		{
			return DefaultEditLayerImplementations.ExecuteInteractWithNoOpenFeaturePolyline(cmd, this, TryHitTestFeature);
		}

		protected override bool ExecuteCloseFeature(EditCommand cmd)
		{
			// Captured before the operation runs, so the callbacks select the feature that was
			// open.
			int openFeatureFid = OpenFeatureIndex;
			// Apply and redo clear the selection first and leave the closed line selected
			// afterwards; undo clears the selection. The method returns true whatever the stack
			// reports.
			_editStack.Execute(new CloseFeatureOperation(this)
            {
                    OnUndoingCallback = () =>
                    {
                        SelectedFeatures.Clear();
                        return true;
                    },
                    OnApplyingCallback = () =>
                {
                    SelectedFeatures.Clear();
                    return true;
                },
                OnAppliedCallback = () =>
                {
                    SelectedFeatures.Add(openFeatureFid);
                    return true;
                },
                 OnRedoingCallback = () =>
                {
                    SelectedFeatures.Clear();
                    return true;
                },
                 OnRedoneCallback = () =>
                {
                    SelectedFeatures.Add(openFeatureFid);
                    return true;
                }
            }, false);
			return true;
		}
		/// <summary>
		/// Opens the clicked feature for editing. A click on empty space adds a new feature that
		/// starts at the clicked point and opens it, as one undoable step.
		/// </summary>
		protected override bool ExecuteOpenFeature(EditCommand cmd)
		{
			if (TryHitTestFeature(cmd.Location, out int fid))
				return _editStack.Execute(new OpenFeatureOperation(this, fid), false);

			var addFeature = new NewFeatureOperation<Line>(_lyr, SelectedFeatures, cmd.Location, pt =>
			{
				var line = new Line();
				line.Add(pt);
				return line;
			});
			// _lyr.Count is read now, before the add runs, so the open step targets the index just
			// past the existing lines; with five lines, the new line is opened at index 5.
			return _editStack.Execute(new MultiOperationEditOperation(addFeature, new OpenFeatureOperation(this, _lyr.Count)), false);
		}

		/// <summary>
		/// Selects, by the mode, the features that lie in or cross the extent.
		/// </summary>
		protected override void SelectExtent(Extent ext, SelectMode mode)
		{
			// An infinite extent gets no polygon, so the helper receives null for it.
			var box = ext.IsInfinite() ? null : Polygon.FromExtent(ext);
			VectorRenderLayer.SelectHelper(ext, SelectedFeatures, _lyr.Count, mode, _lyr, box,
				(fid, lyr, rect) => rect.ContainsOrIntersects(lyr[fid]), lyr => lyr.GetSpatialIndex());
			Invalidate();
		}

		protected override bool ExecuteDelete(EditCommand cmd)
		{
			//delete control points
			if (HasOpenFeature)
			{
				// While a line is open, Delete removes only its selected points and fails when
				// none are selected; whole features are not deleted then.
				if(OpenFeature!.SelectedPoints.Count == 0)
				{
					return false;
				}
				OpenFeature.DeleteSelectedPoints();
                return true;
            }
			//delete features
			List<int> selectedFeatures = new List<int>(SelectedFeatures.Elements);
			// Highest index first, so lower indices stay valid if a removal shifts later ones;
			// with 2 and 7 selected, 7 is deleted before 2.
			foreach (var indexToDelete in selectedFeatures.OrderByDescending(idx => idx))
			{
				_editStack.Execute(new DeleteFeatureOperation<Line>(_lyr, SelectedFeatures, indexToDelete), false);
			}
			Invalidate();
			// True when any feature was selected, regardless of what each operation returned.
			return selectedFeatures.Count > 0;
		}

		

		protected override bool PreviewRenderInternal(HitTestArgs interaction, EditModifiers modifiers)
		{
			return PreviewRenderLineInternal(interaction, modifiers, true);
		}
		protected bool PreviewRenderLineInternal(HitTestArgs interaction, EditModifiers modifiers, bool isOpenEnded)
		{
			OpenFeature?.Redraw(false);
			// The polyline helper takes precedence; when it handles the preview, the new-line
			// marker is removed.
			if (DefaultEditLayerImplementations.PreviewRenderPolyline(interaction, modifiers, this, OpenFeature, isOpenEnded))
			{
				_vectorManager!.TryDeleteVector(ref _addLineLineVectorID);
				return true;
			}
			// Over empty space a marker shows where a new line would start; over an existing line
			// the marker is removed and false is returned.
			if (!TryHitTestFeature(interaction, out int hitIdx))
			{
				_vectorManager!.AddOrUpdateVector(ref _addLineLineVectorID, interaction.QueryPoint, DefaultEditSymbology.AppendPointSymbology, VectorType.Point);
				return true;
			}
			_vectorManager!.TryDeleteVector(ref _addLineLineVectorID);
			return false;
		}

		public IList<object> GetHitTestVectors(HitTestArgs args, out int hitTestedIdx)
		{
			// -1 means nothing lies within tolerance, and an empty list is returned.
			hitTestedIdx = HitTestClosestFeature(args);
			if (hitTestedIdx == -1)
			{
				return new Utility.DataStructures.CompactList<object>();
			}
			return new Utility.DataStructures.CompactList<object>(_lyr[hitTestedIdx]!);
		}

		public bool TryHitTestFeature(HitTestArgs args, out int idx)
		{
			int hitLineIdx = HitTestClosestFeature(args);
			if (hitLineIdx != -1)
			{
				idx = hitLineIdx;
				return true;
			}
			idx = -1;
			return false;
		}

		protected virtual int HitTestClosestFeature(HitTestArgs args, int pixelCount = 8)
		{
			Point pt = args.QueryPoint;
			// The tolerance is in map units, computed as pixels times cell size; 8 pixels at a
			// cell size of 0.5 gives 4.
			double ctrlTol = pixelCount * args.Window.CellSize;
			if (Geospatial.Helpers.HitTestHelpers.TryHitTestClosestFeature(pt, ctrlTol, _lyr.GetSpatialIndex(), 
				DistanceToFeature, out int currentLineFID))
			{
				return currentLineFID;
			}
			else
			{
				return -1;
			}
		}

		/// <summary>
		/// The distance used to pick the closest line; subclasses can override either overload to
		/// change what counts as closest.
		/// </summary>
		protected virtual double DistanceToFeature(HitTestArgs args, int idx)
		{
			return DistanceToFeature(args.QueryPoint, idx);
		}
		protected virtual double DistanceToFeature(Point pt, int idx)
		{
			return _lyr[idx].DistanceToPoint(pt);
		}
    }
}
