/*
 * Wires the fill and line colour buttons to the colour getter and setter delegates of a
 * SingleLineEditorViewModel when it becomes the data context, then refreshes both buttons whenever
 * the view model raises PropertyChanged.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.XyyEditor;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.Lines
{
    public partial class SingleLineEditor : UserControl
    {
        private SingleLineEditorViewModel ViewModel => DataContext as SingleLineEditorViewModel;
        
        public SingleLineEditor()
        {
            InitializeComponent();
        }

        private void SingleLineEditor_OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (ViewModel != null)
            {
                btnFillColor.ColorGetter = ViewModel.FillColorGetter;
                btnFillColor.ColorSetter = ViewModel.FillColorSetter;
                btnLineColor.ColorGetter = ViewModel.LineColorGetter;
                btnLineColor.ColorSetter = ViewModel.LineColorSetter;

                // The delegates are assigned first so the refresh reads from this view model; a
                // null or other-type context leaves the buttons as they were.
                btnFillColor.UpdateColor();
                btnLineColor.UpdateColor();

                // An empty property name subscribes weakly to every property change, so any change
                // refreshes both colour buttons.
                PropertyChangedEventManager.AddHandler(ViewModel, ViewModelChanged, string.Empty);
            }
        }

        private void ViewModelChanged(object sender, PropertyChangedEventArgs e)
        {
            btnFillColor.UpdateColor();
            btnLineColor.UpdateColor();
        }
    }
}
