/*
 * Implements an interactive measuring tool on top of the polyline editor. As vertices are clicked
 * it previews a live running length or, in area mode, a preview polygon with its area. On close it
 * leaves the measured line or polygon on screen, and in area mode an area label too. Previews,
 * per-vertex labels and persisted shapes are all drawn through the vector manager, keyed by
 * VectorID fields that each method updates or deletes by reference. Opening a new measurement,
 * escaping or ending the session clears earlier shapes and labels, and the edited geometry lives
 * in a static collection shared by every instance.
 */
using Geospatial.Helpers;
using Geospatial.Rendering.Helpers;
using Geospatial.Rendering.Layers;
using Geospatial.Rendering.Systems;
using Geospatial.Rendering.Systems;
using Geospatial.Rendering.Systems.Vector;
using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Windows.Media;
using Utility;
using Point = Geospatial.Vectors.Point;

namespace Geospatial.Rendering.Editing
{
    /// <summary>
    /// Mode flags are fixed at construction: length mode adds a static label at each clicked
    /// vertex, while area mode labels only the preview and the closed polygon.
    /// </summary>
    public class MeasureEditLayer : PolylineEditLayer
    {
        /// <summary>
        /// Static, so every MeasureEditLayer edits the same collection; FlushToilet empties it
        /// whenever a measurement opens, is escaped or the session ends.
        /// </summary>
        private static PolylineCollection _pc = new PolylineCollection();
        private MeasureMode _modeFlags;
        /// <summary>
        /// Handles into the vector manager, passed by ref so AddOrUpdateVector and TryDeleteVector
        /// can fill or clear them and a repeated call reuses the same drawn vector.
        /// </summary>
        private VectorID _addLineLineVectorID, _textVectorID, _staticTextVectorID, _previewPolygonVectorID, _persistLineID, _persistPolygonID;
        /// <summary>
        /// Both symbologies are static and shared by every instance; the constructor sets halo,
        /// shadow and bold on them each time it runs.
        /// </summary>
        private static TextVectorSymbology _textSymbology = new TextVectorSymbology(Color.FromArgb(255, 255, 255, 255), 12, true, false, "Segoe UI");
        private static TextVectorSymbology _staticTextSymbology = new TextVectorSymbology(Color.FromArgb(255, 255, 255, 255), 12, true, false, "Segoe UI");

        /// <summary>
        /// One label per vertex clicked in length mode; the whole list is drawn as a single text
        /// vector and emptied by FlushToilet.
        /// </summary>
        private List<LabelDefinition> _lengths = new List<LabelDefinition>();
        private Point _lastPreviewedPoint;
        /// <summary>
        /// Rounding for LivePointMath, e.g. 12.345678 becomes 12.3457.
        /// </summary>
        private static int DefaultDisplayDigits = 4;
        public delegate double GetSlopeDelegate(Polyline pl);
        /// <summary>
        /// Optional; when null the slope is NaN and the per-vertex label shows only length.
        /// </summary>
        private GetSlopeDelegate _getSlope;

        public MeasureEditLayer(SelectedSet selected, MeasureMode modeFlags, GetSlopeDelegate _slopeFunc = null) : base(_pc, selected)
        {
            _modeFlags = modeFlags;
            _getSlope = _slopeFunc;
            _staticTextSymbology.HasShadow = true;
            _staticTextSymbology.HaloColor = Color.FromArgb(128, 0, 0, 0);
            _staticTextSymbology.HaloThickness = 1;
            _staticTextSymbology.IsBold = true;
            _staticTextSymbology.TextEmphasis = TextVectorSymbology.TextEmphasisType.Shadow;

            _textSymbology.HasShadow = true;
            _textSymbology.HaloColor = Color.FromArgb(128, 0, 0, 0); ;
            _textSymbology.HaloThickness = 1;
            _textSymbology.IsBold = true;
            _textSymbology.TextEmphasis = TextVectorSymbology.TextEmphasisType.Shadow;
        }

        /// <summary>
        /// Adds the polyline's length to the straight distance from its last vertex to the live
        /// point: a line of length 10 ending at (0,0) with the cursor at (3,4) gives 15. The
        /// polyline needs at least one point, since its last point is read by index.
        /// </summary>
        public static double LivePointMath(Polyline last, Point live)
        {
            // We want the exited segment's length + the distance to the live point

            var pl = last.Points;
            var lp = pl[pl.Count - 1];
            var distanceFromLastPass = last.Length + Point.Distance(lp.X, lp.Y, live.X, live.Y);

            // A total below double.Epsilon is returned as exactly 0.
            if (distanceFromLastPass < double.Epsilon)
            {
                return 0;
            }

            // Return interesting length metric with default digit display
            return Math.Round(distanceFromLastPass, DefaultDisplayDigits);
        }

        #region Mode setting / getting

        public bool IsAreaMeasureModeEnabled()
        {
            // Each check tests one bit, so a combined flag value reports both modes; area mode
            // then takes priority in every branch below.
            return ((_modeFlags & MeasureMode.Area) == MeasureMode.Area);
        }
        public bool IsLengthMeasureModeEnabled()
        {
            return ((_modeFlags & MeasureMode.Length) == MeasureMode.Length);
        }

        #endregion

        protected override bool PreviewRenderInternal(HitTestArgs interaction, EditModifiers modifiers)
        {
            // Area mode previews a closed ring, so the shared polyline preview is told the line is
            // not open-ended.
            return PreviewRenderLineInternal(interaction, modifiers, !IsAreaMeasureModeEnabled());
        }

        /// <summary>
        /// Draws the pending vertex, then, once a feature is open, updates the preview shape and
        /// label before deferring to the shared polyline preview; true means the shared preview
        /// handled the move.
        /// </summary>
        protected bool PreviewRenderLineInternal(HitTestArgs interaction, EditModifiers modifiers, bool isOpenEnded)
        {
            // Render the vertex we're about to add

            _vectorManager.AddOrUpdateVector(ref _addLineLineVectorID, interaction.QueryPoint, DefaultEditSymbology.AppendPointSymbology, VectorType.Point);

            // Refresh to show the vertex we're about to add

            OpenFeature?.Redraw(false);

            // With no open feature only the pending vertex marker is shown and false is returned.
            if (OpenFeature is null)
            {
                _vectorManager.TrySetVectorZIndex(_textVectorID, int.MaxValue);
                // We have to redraw the feature until the new vertex is present in the transaction
                return false;
            }

            // Update the vector to include the mouse move point

            if (IsAreaMeasureModeEnabled())
            {
                var pl = new Polygon(OpenFeature.Vector.Clone());
                pl.Add(interaction.QueryPoint);

                _lastPreviewedPoint = interaction.QueryPoint;

                _vectorManager.AddOrUpdateVector(ref _previewPolygonVectorID, pl, DefaultEditSymbology.SelectLineSymbology, VectorType.Polygon);

                // Math.Abs keeps the area label positive whatever sign Area returns; it is shown
                // to three significant figures.
                _vectorManager.AddOrUpdateVector(ref _textVectorID,
                    new LabelDefinition("Area " + MathHelpers.DoubleToSigFigString(Math.Abs(pl.Area), 3), pl.BestLabelPoint()),
                    _textSymbology,
                    VectorType.Text);

                _vectorManager.SetVectorZIndex(_textVectorID, 999);
            }
            else
            {
                _lastPreviewedPoint = interaction.QueryPoint;

                // Length mode labels the cursor with the running total from LivePointMath, shown
                // to three significant figures.
                _vectorManager.AddOrUpdateVector(ref _textVectorID, new LabelDefinition(MathHelpers.DoubleToSigFigString(LivePointMath(OpenFeature.Vector, interaction.QueryPoint), 3), interaction.QueryPoint), _textSymbology, VectorType.Text);
            }

            // If the base class returns true, continue interacting, otherwise close the feature or don't handle at all.

            if (Editing.DefaultEditLayerImplementations.PreviewRenderPolyline(interaction, modifiers, this, OpenFeature, isOpenEnded))
            {
                // When the shared preview handles the move, the pending-vertex marker is removed.
                _vectorManager.TryDeleteVector(ref _addLineLineVectorID);
                return true;
            }

            _vectorManager.TrySetVectorZIndex(_textVectorID, int.MaxValue);
            return false;
        }



        protected override bool ExecuteInteractWithNoOpenFeature(EditCommand cmd)
        {
            bool h = base.ExecuteInteractWithNoOpenFeature(cmd);

            return h;
        }

        protected override bool ExecuteInteractWithOpenFeature(EditCommand cmd)
        {
            bool h = base.ExecuteInteractWithOpenFeature(cmd);

            // Area mode adds no per-vertex label; its area is labelled on close instead.
            if (IsAreaMeasureModeEnabled())
            {
                return h;
            }

            // Slope is taken for the open feature's last segment after the base call, while the
            // label's length is the whole polyline's.
            var slope = _getSlope != null
                ? _getSlope((OpenFeature.Vector).Segments[(OpenFeature.Vector.Segments.Count - 1)].AsPolyline())
                : double.NaN;

            string bonusLabel = "";

            if (!double.IsNaN(slope))
            {
                var slopeValue = MathHelpers.DoubleToSigFigString(slope, 3);
                bonusLabel = "Slope " + slopeValue;
            }

            var lengthValue = MathHelpers.DoubleToSigFigString(OpenFeature.Vector.Length, 3);

            // Stacks length and slope on two lines, e.g. "Length 12.3" then "Slope 0.05"; the
            // newline is added only when a slope exists.
            var ld = new LabelDefinition("Length " + lengthValue + (bonusLabel.Length > 0 ? "\n" : "") + bonusLabel, cmd.Location.QueryPoint);
            _lengths.Add(ld);
            // The whole list is redrawn as one vector, so each click redraws every earlier label
            // too.
            _vectorManager.AddOrUpdateVector(ref _staticTextVectorID, _lengths, _staticTextSymbology, VectorType.Text);
            _vectorManager.SetVectorZIndex(_staticTextVectorID, 999);

            return h;
        }

        /// <summary>
        /// Empties the shared collection, then stops if a feature is still open and forceClear is
        /// false; otherwise it also deletes the preview, the live and static labels and the length
        /// list. Persisted line and polygon handles are deleted by the callers.
        /// </summary>
        private void FlushToilet(bool forceClear = false)
        {
            // Without a manager nothing is cleared, not even the shared collection.
            if (_vectorManager == null)
            {
                return;
            }

            if (_pc != null)
            {
                if (_pc.Count > 0)
                {
                    _pc.Clear();
                }
            }

            if (HasOpenFeature && !forceClear)
            {
                return;
            }

            _vectorManager.TryDeleteVector(ref _addLineLineVectorID);
            _vectorManager.TryDeleteVector(ref _textVectorID);
            _vectorManager.TryDeleteVector(ref _staticTextVectorID);
            _vectorManager.TryDeleteVector(ref _previewPolygonVectorID);

            _lengths.Clear();
        }

        public override void BeginEditSession(IVectorManager manager, ISynchronizationContext mapSynchronizationContext, ISynchronizationContext uiSynchronizationContext)
        {
            base.BeginEditSession(manager, mapSynchronizationContext, uiSynchronizationContext);
        }

        /// <summary>
        /// An open feature is closed first so the base close runs while OpenFeature is still set;
        /// the shapes it persists are then deleted with everything else before the base finishes
        /// the session.
        /// </summary>
        public override void FinishEditSession()
        {
            if (HasOpenFeature)
            {
                ExecuteCloseFeature(default(EditCommand));
            }
            ExecuteEscapeWithNoOpenFeature(default(EditCommand));

            _vectorManager.TryDeleteVector(ref _persistLineID);
            _vectorManager.TryDeleteVector(ref _persistPolygonID);
            FlushToilet(true);
            base.FinishEditSession();
        }

        /// <summary>
        /// Starting a measurement wipes the previous one; a click on an existing feature reuses it
        /// instead of creating a new one.
        /// </summary>
        protected override bool ExecuteOpenFeature(EditCommand cmd)
        {
            _vectorManager.TryDeleteVector(ref _persistLineID);
            _vectorManager.TryDeleteVector(ref _persistPolygonID);
            FlushToilet();
            if (TryHitTestFeature(cmd.Location, out _))
            {
                // Hit test feature so we'll work with this instead of creating a new feature
                return true;
            }
            return base.ExecuteOpenFeature(cmd);
        }

        protected override bool ExecuteCloseFeature(EditCommand cmd)
        {
            _vectorManager.TryDeleteVector(ref _addLineLineVectorID);
            _vectorManager.TryDeleteVector(ref _textVectorID);
            _vectorManager.TryDeleteVector(ref _previewPolygonVectorID);

            var lastSnap = OpenFeature.Vector; // Feature is about to be flushed in base call
            base.ExecuteCloseFeature(cmd);

            if (IsAreaMeasureModeEnabled())
            {
                // A single segment encloses no area, so nothing is persisted; the previews were
                // already deleted above.
                if (lastSnap.SegmentCount == 1)
                {
                    return true;
                }
                // The closed shape and its area label replace the previews; the label uses the
                // static text handle so the next FlushToilet removes it.
                _vectorManager.AddOrUpdateVector(ref _persistPolygonID, lastSnap, DefaultEditSymbology.SelectLineSymbology, VectorType.Polygon);
                var pl = new Polygon(lastSnap.Clone());

                var a = Math.Abs(pl.Area);
                _vectorManager.AddOrUpdateVector(ref _staticTextVectorID,
                    new LabelDefinition("Area " + MathHelpers.DoubleToSigFigString(a, 3), pl.BestLabelPoint()),
                    _staticTextSymbology,
                    VectorType.Text);

                return true;
            }

            // Length mode persists only the line; its per-vertex labels remain from
            // ExecuteInteractWithOpenFeature.
            _vectorManager.AddOrUpdateVector(ref _persistLineID, lastSnap, DefaultEditSymbology.TopologyArcSymbology, VectorType.Line);

            return true;
        }

        protected override bool ExecuteEscapeWithNoOpenFeature(EditCommand cmd)
        {
            _vectorManager.TryDeleteVector(ref _persistLineID);
            _vectorManager.TryDeleteVector(ref _persistPolygonID);

            FlushToilet(true);
            return true;
        }

        protected override bool ExecuteFinishInteract(EditCommand cmd)
        {
            return true;
        }

        protected override bool ExecuteBeginInteract(EditCommand cmd)
        {
            return true;
        }

        /// <summary>
        /// Every feature passes validation.
        /// </summary>
        protected override bool ValidateFeatureInternal()
        {
            return true;
        }

        protected override void RegisterAnnotations()
        {

        }
    }
}
