/*
 * Describes what a legend entry exposes to its view: selection state, series name, sizes,
 * visibility, brushes, stroke dash pattern and an image. IsSelected is its only settable member.
 * It raises change notifications and, as an IWeakEventListener, can take events through WPF weak
 * event managers without the event source keeping it alive.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Media;

namespace GARNEMEX.Plotting.SciChart2D.ViewModel
{
    public interface ILegend2DViewModel: INotifyPropertyChanged, IWeakEventListener
    {
        Boolean IsSelected { get;  set; }
        String SeriesName { get;  }
        Double SelectedRectThickness { get;  }
        Double RectHeight { get; }
        Double SymbolRowHeight { get; }
        Visibility XyStackVisibility { get;  }
        Brush Fill { get; }
        Brush Stroke { get;  }
        Double StrokeThickness { get;  }
        DoubleCollection StrokeDashArray { get; }
        ImageSource ImageSource { get; }


    }
}
