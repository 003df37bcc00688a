/*
 * Keeps a list of active text labels and mirrors it into the vector manager as one text vector.
 * Every add or remove that changes the list calls Redraw, which resends the whole list with the
 * fixed symbology.
 */
using Geospatial.Rendering.Systems;
using Geospatial.Rendering.Systems.Vector;
using Geospatial.Shapes;
using System.Collections.Generic;
using System.Windows.Media;

namespace Geospatial.Rendering.TiledRenderingSystem
{
    public class LabelHandler : ILabelHandler
    {
        private IVectorManager _manager;
        private List<ILabelDefinition> _activeLabels = new List<ILabelDefinition>();

        /// <summary>
        /// Handle of the single text vector holding all labels; it starts at 0 and is passed by ref
        /// to AddOrUpdateVector, which can overwrite it.
        /// </summary>
        private VectorID _labelsID = 0;
        VectorSymbology _labelSymb = new VectorSymbology(Color.FromArgb(255, 255, 255, 255), 12, Color.FromArgb(255, 255, 255, 255));

        public LabelHandler(IVectorManager manager)
        {
            _manager = manager;
        }

        public void Redraw()
        {
            _manager.AddOrUpdateVector(ref _labelsID, _activeLabels, _labelSymb, VectorType.Text);
            // The z index is reapplied after every update, not only the first one.
            _manager.SetVectorZIndex(_labelsID, 10000);
        }
        public void AddLabel(ILabelDefinition label)
        {
            if(label == null)
            {
                return;
            }

            // Duplicates are not checked, so a label added twice is drawn twice and needs two
            // removals.
            _activeLabels.Add(label);
            Redraw();
        }

        public void AddLabels(IList<ILabelDefinition> labels)
        {
            if(labels == null || labels.Count == 0)
            {
                return;
            }

            _activeLabels.AddRange(labels);
            Redraw();
        }

        public void RemoveLabel(ILabelDefinition label)
        {
            if (label == null)
            {
                return;
            }

            var removed = _activeLabels.Remove(label);
            if (!removed)
            {
                return;
            }

            Redraw();
        }

        public void RemoveLabels(IList<ILabelDefinition> labels)
        {
            if (labels == null || labels.Count == 0)
            {
                return;
            }

            var removed = false;
            foreach(var label in labels)
            {
                // The |= keeps any earlier success, so one removed label is enough to redraw;
                // List.Remove drops only the first match of each label.
                removed |= _activeLabels.Remove(label);
            }

            if(!removed)
            {
                return;
            }

            
            Redraw();
        }
    }
}
