/*
 * Base for editable vector geometry: tracks whether a feature is open for editing and holds the
 * IDs of its open-feature and preview vectors in the shared vector manager. Open and Close toggle
 * that state, and Close also deletes every vector these IDs refer to. The clear methods remove
 * previews, and Validate recolours the open feature according to the subclass's IsValid result.
 * The generic subclass adds the edited geometry itself, set once at construction.
 */
using Geospatial.Rendering.Systems.Vector;
using System.Linq;

namespace Geospatial.Rendering.Editing
{
   public abstract class EditableVector<T> : EditableVector
   {
      public virtual T Vector { get; protected init; }

      public EditableVector(T vector, IVectorManager vectorManager, VectorType vectorType, EditStack editStack = null) :
         base(vectorManager, vectorType, editStack)
      {
         Vector = vector;
      }
   }

   public abstract class EditableVector
   {
      /// <summary>
      /// ValidateVectorOpen and ValidateVectorNotOpen check this flag; only Open and Close change
      /// it.
      /// </summary>
      protected bool _isOpen = false;

      /// <summary>
      /// These IDs are passed by ref to the manager, which can reassign them as vectors are added,
      /// cleared or deleted.
      /// </summary>
      protected VectorID _openFeatureSegmentsVectorId;
      protected VectorID _openFeaturePointsVectorId;

      protected VectorID _previewSegmentVectorId;
      protected VectorID _previewSegmentBackgroundVectorId;

      protected VectorID _previewPointVectorId;

      protected IVectorManager VectorManager { get; private init; }
      protected EditStack EditStack { get; private init; }
      protected VectorType VectorType { get; private init; }

      public EditableVector(IVectorManager vectorManager, VectorType vectorType, EditStack editStack = null)
      {
         EditStack = editStack;
         VectorManager = vectorManager;
         VectorType = vectorType;
      }

      public abstract bool IsValid();

      protected void ValidateVectorNotOpen()
      {
         if (_isOpen)
            throw new System.InvalidOperationException("This line is open for editing.");
      }

      protected void ValidateVectorOpen()
      {
         if (!_isOpen)
            throw new System.InvalidOperationException("This line is not open for editing.");
      }

      public virtual void Open()
      {
         _isOpen = true;
      }

      public virtual void Close()
      {
         _isOpen = false;
         ClearAllVectors();
      }

      /// <summary>
      /// Any preview ID listed in ids is left untouched. The others are cleared with
      /// TryClearVector, whereas ClearPreviewVectors deletes all three.
      /// </summary>
      public virtual void ClearPreviewVectorsExceptFor(params VectorID[] ids)
      {
         if (!ids.Contains(_previewSegmentVectorId))
            VectorManager.TryClearVector(ref _previewSegmentVectorId);

         if (!ids.Contains(_previewPointVectorId))
            VectorManager.TryClearVector(ref _previewPointVectorId);

         if (!ids.Contains(_previewSegmentBackgroundVectorId))
            VectorManager.TryClearVector(ref _previewSegmentBackgroundVectorId);
      }

      public virtual void ClearPreviewVectors()
      {
         VectorManager.TryDeleteVector(ref _previewPointVectorId);
         VectorManager.TryDeleteVector(ref _previewSegmentVectorId);
         VectorManager.TryDeleteVector(ref _previewSegmentBackgroundVectorId);
      }

      /// <summary>
      /// Deletes the open feature's points and segments, then all three previews.
      /// </summary>
      public virtual void ClearAllVectors()
      {
         VectorManager.TryDeleteVector(ref _openFeaturePointsVectorId);
         VectorManager.TryDeleteVector(ref _openFeatureSegmentsVectorId);
         ClearPreviewVectors();
      }

      public void Validate()
      {
         bool isValid = IsValid();

         // Only the two open-feature vectors change symbology; the preview vectors keep theirs.
         if (isValid)
         {
            VectorManager.TryUpdateSymbology(_openFeatureSegmentsVectorId, DefaultEditSymbology.OpenSymbology);
            VectorManager.TryUpdateSymbology(_openFeaturePointsVectorId, DefaultEditSymbology.InternalPointSymbology);
         }
         else
         {
            VectorManager.TryUpdateSymbology(_openFeatureSegmentsVectorId, DefaultEditSymbology.LineErrorSymbology);
            VectorManager.TryUpdateSymbology(_openFeaturePointsVectorId, DefaultEditSymbology.InternalPointErrorSymbology);
         }
      }
   }
}
