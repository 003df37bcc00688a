/*
 * Code-behind for a WPF editor that edits one line series' style through an XyLineEditorViewModel
 * taken from DataContext. The constructor wires the two color buttons so they read and write the
 * view model's fill and stroke colors. When the DataContext changes, the editor gives the
 * fill-pattern converter one preview item per FillPattern value, refreshes both buttons, sets the
 * stepped or linear radio button from IsStepped, and subscribes so a later SelectedLine change
 * repeats that refresh. Choosing a plot type enables only the controls that type can use and gives
 * each disabled one a tooltip saying why. Checking a radio button writes IsStepped back.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;
using NLog;
using GARNEMEX.CS.UI;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.Lines;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.Lines
{
    /// <summary>
    /// Interaction logic for LineEditor.xaml
    /// </summary>
    public partial class LineEditor : UserControl
    {        

        /// <summary>
        /// Null whenever the DataContext is not an XyLineEditorViewModel; the lambdas and handlers
        /// below read it afresh at call time, so they follow whatever DataContext is current.
        /// </summary>
        private XyLineEditorViewModel ViewModel => DataContext as XyLineEditorViewModel;

        public LineEditor()
        {
            InitializeComponent();
            // The color button calls these delegates to push a picked color into the view model
            // and to read the current one; they need a view model to be present when invoked.
            this.btnFillColor.ColorSetter += color =>
            {
                this.ViewModel.LineFillColor = color;
            };
            this.btnFillColor.ColorGetter += () => this.ViewModel.LineFillColor;

            this.btnLineColor.ColorSetter += color =>
            {
                this.ViewModel.LineStrokeColor = color;
            };
            this.btnLineColor.ColorGetter += () => this.ViewModel.LineStrokeColor;

            
        }

        private void LineEditor_OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // A DataContext of any other type is ignored, so the converter, buttons and radio
            // buttons keep their previous state.
            if (this.ViewModel != null)
            {
                // The converter is a resource of this control, so giving it fresh items ties its
                // pattern previews to the new view model's colors.
                var converter = Resources["FillPatternConverter"] as FillPatternTypeConverter;
                if (converter != null)
                {
                    converter.ViewModel = BuildConverterViewModel();
                }
                btnFillColor.UpdateColor();
                btnLineColor.UpdateColor();

                // Checking a radio button here can raise its Checked handler, which writes the
                // same IsStepped value back to the view model.
                if (ViewModel.IsStepped)
                {
                    this.radStepped.IsChecked = true;
                }
                else
                {
                    this.radLinear.IsChecked = true;
                }
                this.ViewModel.PropertyChanged += ViewModelOnPropertyChanged;
            }
        }

        private void ViewModelOnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only a SelectedLine change triggers this refresh, because the colors and
            // interpolation mode shown then belong to a different line.
            if (e.PropertyName == nameof(ViewModel.SelectedLine))
            {
                btnFillColor.UpdateColor();
                btnLineColor.UpdateColor();
                if (ViewModel.IsStepped)
                {
                    this.radStepped.IsChecked = true;
                }
                else
                {
                    this.radLinear.IsChecked = true;
                }

            }
        }

        /// <summary>
        /// Returns one item per FillPattern value, in Enum.GetValues order; for example, an enum
        /// with three values yields three items that all share this editor's view model.
        /// </summary>
        private List<FillPatternViewModel> BuildConverterViewModel()
        {
            List<FillPatternViewModel> returnVal = new List<FillPatternViewModel>();

            foreach (var value in Enum.GetValues(typeof(FillPattern)))
            {
                returnVal.Add(new LineFillPatternViewModel()
                {
                    ViewModel = this.ViewModel,
                    FillPattern = (FillPattern)value
                });
            }

            return returnVal;
         

        }

        /// <summary>
        /// Preview item whose colors are read from the editor's view model on every access, so the
        /// pattern previews reflect later color changes without rebuilding the list.
        /// </summary>
        private class LineFillPatternViewModel : FillPatternViewModel
        {
            public override Color FillColor => ViewModel.LineFillColor;

            public override FillPattern FillPattern { get; set; }

            public override Color StrokeColor => ViewModel.LineStrokeColor;

            public XyLineEditorViewModel ViewModel { get; set; }
        }

        private void cmbType_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Acts only on a selection that added a PlotType item; a cleared selection leaves the
            // controls as they were.
            if (e.AddedItems.Count > 0 && e.AddedItems[0] is PlotType type)
            {
                switch (type)
                {
                    // Area uses fill, stroke, width and interpolation but not line style.
                    case PlotType.Area:
                        ChangeEnableStateOfComponent(btnFillColor, true, type.ToString(), "Fill Color");
                        ChangeEnableStateOfComponent(btnLineColor, true, type.ToString(), "Line Color");
                        ChangeEnableStateOfComponent(cmbStyle, false, type.ToString(), "Line Style");
                        ChangeEnableStateOfComponent(cmbFillPattern, true, type.ToString(), "Fill Pattern");
                        ChangeEnableStateOfComponent(cmbWidth, true, type.ToString(), "Line Thickness");
                        ChangeEnableStateOfComponent(radStepped, true, type.ToString(), "Stepped Interpolation");
                        ChangeEnableStateOfComponent(radLinear, true, type.ToString(), "Linear Interpolation");

                        break;
                    // Line keeps stroke, style, width and interpolation but drops fill color and
                    // fill pattern.
                    case PlotType.Line:
                        ChangeEnableStateOfComponent(btnFillColor, false, type.ToString(), "Fill Color");
                        ChangeEnableStateOfComponent(btnLineColor, true, type.ToString(), "Line Color");
                        ChangeEnableStateOfComponent(cmbStyle, true, type.ToString(), "Line Style");
                        ChangeEnableStateOfComponent(cmbFillPattern, false, type.ToString(), "Fill Pattern");
                        ChangeEnableStateOfComponent(cmbWidth, true, type.ToString(), "Line Thickness");
                        ChangeEnableStateOfComponent(radStepped, true, type.ToString(), "Stepped Interpolation");
                        ChangeEnableStateOfComponent(radLinear, true, type.ToString(), "Linear Interpolation");

                        break;
                    // Scatter disables all seven controls.
                    case PlotType.Scatter:
                        ChangeEnableStateOfComponent(btnFillColor, false, type.ToString(), "Fill Color");
                        ChangeEnableStateOfComponent(btnLineColor, false, type.ToString(), "Line Color");
                        ChangeEnableStateOfComponent(cmbStyle, false, type.ToString(), "Line Style");
                        ChangeEnableStateOfComponent(cmbFillPattern, false, type.ToString(), "Fill Pattern");
                        ChangeEnableStateOfComponent(cmbWidth, false, type.ToString(), "Line Thickness");
                        ChangeEnableStateOfComponent(radStepped, false, type.ToString(), "Stepped Interpolation");
                        ChangeEnableStateOfComponent(radLinear, false, type.ToString(), "Linear Interpolation");

                        break;
                    // Any other plot type only disables the fill color button and logs to the
                    // console; the other controls keep their previous state.
                    default:
                        Console.WriteLine("Unsupported LineType: " + type.ToString());
                        btnFillColor.IsEnabled = false;
                        break;
                }
            }
        }

        /// <summary>
        /// Enabling clears the tooltip. Disabling sets a tooltip built from both names; for
        /// example, ("Line", "Fill Color") gives "Line does not support a Fill Color".
        /// </summary>
        private void ChangeEnableStateOfComponent(FrameworkElement obj, bool enabled, string type, string dataType)
        {
            obj.IsEnabled = enabled;
            obj.ToolTip = enabled ? null : type + " does not support a " + dataType;
        }

        /// <summary>
        /// Checking either radio button writes the interpolation mode to the current view model.
        /// </summary>
        private void radStepped_Checked(object sender, RoutedEventArgs e)
        {
            ViewModel.IsStepped = true;
        }

        private void radLinear_Checked(object sender, RoutedEventArgs e)
        {
            ViewModel.IsStepped = false;
        }
    }
}
