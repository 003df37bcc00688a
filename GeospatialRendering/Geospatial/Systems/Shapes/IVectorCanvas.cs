/*
 * Describes a disposable canvas of vector shapes, with shared stroke, fill, halo, dash,
 * translation, font and clip settings applied to the shapes it holds.
 */
using System;
using System.Windows.Media;
using Utility.VisualElements;

namespace Geospatial.Systems.Shapes
{
    public interface IVectorCanvas : IVisualElement, IDisposable
    {
        void DisposeInternalResources();

        void Clear();

        double StrokeThickness { get; set; }

        Color Fill { get; set; }

        Color Stroke { get; set; }

        Color HaloColor { get; set; }

        bool IsStrokeDotted { get; set; }

        float[]? DottedStrokeStyle { get; set; }

        bool IsTranslated { get; set; }

        float[]? Translation { get; set; }

        float HaloThickness { get; set; }

        void AddShape(IShape child);

        void RemoveShape(IShape child);

        public void TrimShapesFromEnd(int count);

        bool ContainsShape(IShape child);

        int Count { get; }

        string? Font { get; set; }

        int TextEmphasis { get; set; }

        int TextMaxWidth { get; set; }

        Memory<Vectors.Point> ClipExtent { get; set; }

        #region Capacity mgmt

        public void SetCapacity(int capacity) { }

        #endregion

        #region Render actions

        /// <summary>
        /// Unlike ICanvas.TryQueueAction, this default drops the action without calling it.
        /// Implementers must override it for queued updates to run.
        /// </summary>
        public void QueueRenderUpdate(Action<object>? action, object model) { }

        public void QueueRenderUpdate<Model>(Action<Model>? action, Model model) { }

        #endregion
    }
}
