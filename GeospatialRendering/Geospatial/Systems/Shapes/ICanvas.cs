/*
 * Describes a transformable canvas that holds child visual elements and can be invalidated as a
 * whole or over a rectangle. The default members run everything immediately: the NoQueue variants
 * forward to AddChild and RemoveChild, and TryQueueAction calls the action at once.
 */
using System;
using System.Numerics;
using Geospatial.Rasters.Convolution;
using Utility.VisualElements;

namespace Geospatial.Systems.Shapes
{
    public interface ICanvas : IVisualElement
    {
        public Matrix3x3D Transformation { get; set; }

        public Matrix3x3D BaseTransform { get; set; }

        public Matrix3x3D TransformationFromBase { get; set; }

        public void SetScale(Vector3 scale, bool withAnimations = true);

        public void AddChild(IVisualElement child);

        public void RemoveChild(IVisualElement child);

        public bool HasChild(IVisualElement child);

        public void SetZIndex(IVisualElement element, int value);

        public void ResetScale();

        public void Invalidate();

        public void Invalidate(double upperLeftX, double upperLeftY, double lowerRightX, double lowerRightY);

        public bool IsRenderingAsync() => false;

        public void AddChild_NoQueue(IVisualElement child)
        {
            AddChild(child);
        }

        public void RemoveChild_NoQueue(IVisualElement child)
        {
            RemoveChild(child);
        }

        public void TryQueueAction(Action<object>? action, object model)
        {
            // A null action is ignored. Otherwise the model is passed in synchronously.
            action?.Invoke(model);
        }
    }
}
