// Plain stand-in for the commercial chart renderer's MVVM bindings: markup extensions that keep a surface's series, axes
// and annotations in step with collections of view models on its DataContext, one element for each view model.
using System.Collections;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Reflection;
using System.Windows;
using System.Windows.Markup;
using SciChart.Charting.Visuals;
using SciChart.Charting.Visuals.Annotations;
using SciChart.Charting.Visuals.Axes;
using SciChart.Charting.Visuals.RenderableSeries;

namespace SciChart.Charting.Model.ChartSeries
{
    /// <summary>
    /// Binds a collection of the surface to the collection of view models at <see cref="Path"/> from the surface's
    /// DataContext. Each time the DataContext changes, the surface gets a new collection and then, one by one, an element
    /// for each view model, kept in step as view models are added, removed or replaced. An element has its view model as
    /// DataContext and takes the view model's properties that it has by name, now and on each change.
    /// </summary>
    public abstract class CollectionBinding : MarkupExtension
    {
        protected CollectionBinding(string path) { Path = path; }

        public string Path { get; set; }

        protected abstract FrameworkElement CreateElement(SciChartSurface surface, object viewModel);

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            var target = (IProvideValueTarget)serviceProvider.GetService(typeof(IProvideValueTarget));
            var surface = (SciChartSurface)target.TargetObject;
            PropertyInfo property = typeof(SciChartSurface).GetProperty(
                (target.TargetProperty as DependencyProperty)?.Name ?? ((MemberInfo)target.TargetProperty).Name);
            surface.DataContextChanged += (s, e) =>
            {
                var elements = (IList)Activator.CreateInstance(property.PropertyType);
                property.SetValue(surface, elements);
                if (Path.Split('.').Aggregate(e.NewValue, (o, name) => o?.GetType().GetProperty(name)?.GetValue(o)) is not IList viewModels)
                    return;
                void Insert(int index, IList items)
                {
                    foreach (object viewModel in items)
                        elements.Insert(index++, Follow(CreateElement(surface, viewModel), (INotifyPropertyChanged)viewModel));
                }
                Insert(0, viewModels);
                ((INotifyCollectionChanged)viewModels).CollectionChanged += (_, change) =>
                {
                    if (change.Action == NotifyCollectionChangedAction.Reset)
                    {
                        elements.Clear();
                        Insert(0, viewModels);
                        return;
                    }
                    for (int i = 0; i < (change.OldItems?.Count ?? 0); i++)
                        elements.RemoveAt(change.OldStartingIndex);
                    if (change.NewItems != null)
                        Insert(change.NewStartingIndex, change.NewItems);
                };
            };
            return Activator.CreateInstance(property.PropertyType);
        }

        private static FrameworkElement Follow(FrameworkElement element, INotifyPropertyChanged viewModel)
        {
            void Copy(string name)
            {
                foreach (PropertyInfo from in viewModel.GetType().GetProperties().Where(p => string.IsNullOrEmpty(name) || p.Name == name))
                {
                    PropertyInfo to = element.GetType().GetProperty(from.Name);
                    if (to?.SetMethod?.IsPublic == true && to.PropertyType.IsAssignableFrom(from.PropertyType))
                        to.SetValue(element, from.GetValue(viewModel));
                }
            }
            Copy(null);
            viewModel.PropertyChanged += (s, e) => Copy(e.PropertyName);
            element.DataContext = viewModel;
            return element;
        }
    }

    /// <summary>A renderable series for each series view model: a band, a heat map or a line.</summary>
    public class SeriesBinding : CollectionBinding
    {
        public SeriesBinding(string path) : base(path) { }

        protected override FrameworkElement CreateElement(SciChartSurface surface, object viewModel)
        {
            BaseRenderableSeries series = viewModel switch
            {
                BandRenderableSeriesViewModel => new FastBandRenderableSeries(),
                UniformHeatmapRenderableSeriesViewModel => new FastUniformHeatmapRenderableSeries(),
                NonUniformHeatmapRenderableSeriesViewModel => new FastNonUniformHeatmapRenderableSeries(),
                _ => new FastLineRenderableSeries(),
            };
            series.ParentSurface = surface;
            return series;
        }
    }

    /// <summary>An axis of the view model's view type for each axis view model.</summary>
    public class AxesBinding : CollectionBinding
    {
        public AxesBinding(string path) : base(path) { }

        protected override FrameworkElement CreateElement(SciChartSurface surface, object viewModel) =>
            (AxisBase)Activator.CreateInstance(((AxisBaseViewModel)viewModel).ViewType);
    }

    /// <summary>An annotation for each annotation view model.</summary>
    public class AnnotationsBinding : CollectionBinding
    {
        public AnnotationsBinding(string path) : base(path) { }

        protected override FrameworkElement CreateElement(SciChartSurface surface, object viewModel) => new AnnotationBase();
    }
}
