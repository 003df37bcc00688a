/*
 * Keeps the stepped and linear radio buttons in step with the view model's IsStepped flag in both
 * directions: a new data context sets the buttons and subscribes to flag changes, and the toggle
 * handlers write the flag back.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.XyyEditor;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.Lines
{
    public partial class DoubleLineEditor : UserControl
    {
        private XyyLineEditorViewModel ViewModel => DataContext as XyyLineEditorViewModel;
        
        public DoubleLineEditor()
        {
            InitializeComponent();
        }

        private void DoubleLineEditor_OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Runs before the null check, so a cleared or non-matching data context selects the
            // linear button.
            UpdateSteppedBooleanState();
            if (ViewModel != null)
            {
                // Weak subscription filtered to IsStepped, so the view model does not keep this
                // control alive.
                PropertyChangedEventManager.AddHandler(ViewModel, (o, args) => UpdateSteppedBooleanState(), nameof(ViewModel.IsStepped));
            }
        }

        private void UpdateSteppedBooleanState()
        {
            if (ViewModel?.IsStepped == true)
            {
                SteppedRadButton.IsChecked = true;
            }
            else
            {
                LinearRadButton.IsChecked = true;
            }
        }

        private void SteppedToggled(object sender, RoutedEventArgs e)
        {
            if (ViewModel != null)
            {
                ViewModel.IsStepped = SteppedRadButton.IsChecked == true;
            }
        }

        private void LinearToggled(object sender, RoutedEventArgs e)
        {
            if (ViewModel != null)
            {
                // Reads the stepped button just as SteppedToggled does, so both handlers write the
                // same value whichever button raised the event.
                ViewModel.IsStepped = SteppedRadButton.IsChecked == true;
            }
        }
    }
}
