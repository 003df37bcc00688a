/*
 * Builds the annotation of type T lazily, the first time Annotation is read, and fills it straight
 * away through UpdateAnnotationData. Refresh repeats that fill only once an annotation exists, so
 * calling it before the first read does nothing.
 */
using GARNEMEX.CS.ViewModels;

namespace GARNEMEX.Plotting.Core.DataModel
{
    public abstract class AbstractAnnotationData<T> : BaseViewModel, IAnnotationData
    {
        private T _annotation;

        protected abstract void UpdateAnnotationData(T viewModel);

        protected abstract T BuildAnnotation();
        public string ChartName { get; }

        public T Annotation
        {
            get
            {
                if (_annotation is null)
                {
                    _annotation = BuildAnnotation();
                    // Without this call, the first reader would get an annotation with no data
                    // copied in.
                    Refresh();
                }
                return _annotation;
            }

        }
        protected AbstractAnnotationData(string chartName)
        {
            ChartName = chartName;
        }

        public void Refresh()
        {
            if (_annotation is not null)
                UpdateAnnotationData(_annotation);
        }
    }
}
