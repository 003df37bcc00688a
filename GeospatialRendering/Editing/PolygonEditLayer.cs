using Geospatial.Helpers;
using Geospatial.Rendering.Layers;
using Geospatial.Rendering.Systems;
using Geospatial.Rendering.Systems.Vector;
using Geospatial.Vectors;
using System;
using System.Linq;
using System.Numerics;

namespace Geospatial.Rendering.Editing
{
    public class PolygonEditLayer : GenericLineEditLayer<Polygon, IPolygonCollection>
    {
        private static VectorSymbology _symb = new VectorSymbology(
         System.Windows.Media.Color.FromArgb(196, 32, 0, 64), 2, System.Windows.Media.Color.FromArgb(0, 255, 255, 255)
        );
        private VectorID _allFeaturesVectorID;
        /// <summary>
        /// -1 never equals a real version, so the first PreviewPolygons call always draws.
        /// </summary>
        private long _lastPreviewedVersionXY = -1;

        public PolygonEditLayer(IPolygonCollection lyr, SelectedSet selected, bool renderAllFeaturesWithVectorManager = false) : base(lyr, selected, renderAllFeaturesWithVectorManager)
        {
        }

        public override GenericEditableLine<Polygon> InitializeEditableVector(Polygon vector)
        {
            return new EditablePolygon(vector, _vectorManager, _editStack, _pointSelectionCache);
        }


        protected override bool ExecuteInteractWithOpenFeature(EditCommand cmd)
        {
            return Editing.DefaultEditLayerImplementations.ExecuteInteractWithOpenFeaturePolyline(cmd, this, OpenFeature, false);
        }

        protected override bool PreviewRenderInternal(HitTestArgs interaction, EditModifiers modifiers)
        {
            return PreviewRenderLineInternal(interaction, modifiers, false);
        }


        /// <summary>
        /// The sum changes when either the edit version or the layer geometry version changes,
        /// which triggers a redraw.
        /// </summary>
        private long GetVersion()
        {
            return _version + Layer.VersionXY;
        }
        /// <summary>
        /// Redraws every layer polygon through the vector manager, only when that option is on and
        /// the version has moved since the last draw.
        /// </summary>
        private void PreviewPolygons()
        {
            if (_vectorManager == null)
            {
                return;
            }

            if (!_renderAllFeaturesWithVectorManager)
            {
                return;
            }
            if (_lastPreviewedVersionXY == GetVersion())
            {
                return;
            }
            _lastPreviewedVersionXY = GetVersion();
            _vectorManager.AddOrUpdateVector(ref _allFeaturesVectorID, Layer, _symb, VectorType.Polygon);
        }
        public override void Invalidate()
        {
            base.Invalidate();
            PreviewPolygons();
        }

        public override void FinishEditSession()
        {
            // The all-features vector is removed before base teardown, which may release the
            // vector manager.
            _vectorManager.TryDeleteVector(ref _allFeaturesVectorID);
            base.FinishEditSession();

        }

        /// <summary>
        /// For a point inside a polygon, this returns a negative value that grows with
        /// the area. Containing polygons therefore rank ahead of any distance hit, and the smallest
        /// enclosing polygon wins.
        /// </summary>
        protected override double DistanceToFeature(Point pt, int idx)
        {
            Polygon f = _lyr[idx];
            if (f.Contains(pt))
            {
                // Sort by area in hit test in this case. We return a negative value so we prioritize contained area hits over
                // positive distances
                return -1.0 / Math.Abs(f.Area);
            }
            return base.DistanceToFeature(pt, idx);
        }

        /// <summary>
        /// Only an area-based hit within pixelCount cells counts. When nothing matches it returns
        /// -1 and never falls back to the base hit test.
        /// </summary>
        protected override int HitTestClosestFeature(HitTestArgs args, int pixelCount = 8)
        {
            if (Geospatial.Helpers.HitTestHelpers.TryHitTestByBestArea(Layer, args.QueryPoint, Layer.GetSpatialIndex(), pixelCount * args.Window.CellSize, out (int, double) hit))
            {
                // If we match the Geometry, hit test to that, otherwise use the default hit test logic
                return hit.Item1;
            }
            return -1;
        }
    }
}
