/*
 * Code-behind for a WPF symbol editor, together with a converter that turns SymbolType values into
 * display items with a rendered preview image. The editor wires its two color buttons to the
 * SymbolEditorViewModel's symbol fill and stroke colors. On a DataContext change it gives the
 * fill-pattern converter one preview item per FillPattern value, and it refreshes the buttons
 * whenever SelectedLine changes. Selecting the None symbol disables the size, width and color
 * controls with a tooltip, and any other symbol enables them. SymbolTypeToDisplayConverter builds
 * its SymbolDisplayData list once and maps between SymbolType and those shared items in both
 * directions, so a bound list and a bound single value resolve to the same instances.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Markup;
using System.Windows.Media;
using GARNEMEX.CS.UI;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.Charts.Sci;
using GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.Symbols
{
    /// <summary>
    /// Interaction logic for SymbolEditor.xaml
    /// </summary>
    public partial class SymbolEditor : UserControl
    {
        /// <summary>
        /// Null unless the DataContext is a SymbolEditorViewModel; it is read anew on every access,
        /// so the lambdas below follow the current DataContext.
        /// </summary>
        private SymbolEditorViewModel ViewModel => DataContext as SymbolEditorViewModel;

        public SymbolEditor()
        {
            InitializeComponent();
            // The color buttons use these delegates to write and read the current view model's
            // symbol colors; a view model must be present when they run.
            this.btnFillColor.ColorSetter += color =>
            {
                this.ViewModel.SymbolFillColor = color;
            };
            this.btnFillColor.ColorGetter += () => this.ViewModel.SymbolFillColor;

            this.btnLineColor.ColorSetter += color =>
            {
                this.ViewModel.SymbolStrokeColor = color;
            };
            this.btnLineColor.ColorGetter += () => this.ViewModel.SymbolStrokeColor;
        }

        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
           

            // A DataContext of any other type is ignored, leaving the converter and buttons as
            // they were.
            if (this.ViewModel != null)
            {
                var converter = Resources["FillPatternConverter"] as FillPatternTypeConverter;
                if (converter != null)
                {
                    converter.ViewModel = BuildConverterViewModel();
                }
                btnFillColor.UpdateColor();
                btnLineColor.UpdateColor();

                // Subscribing here makes a later SelectedLine change refresh both color buttons.
                this.ViewModel.PropertyChanged += ViewModelOnPropertyChanged;
            }
        }

        private void ViewModelOnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only a SelectedLine change refreshes the buttons, because their colors then come
            // from a different line.
            if (e.PropertyName == nameof(ViewModel.SelectedLine))
            {
                btnFillColor.UpdateColor();
                btnLineColor.UpdateColor();
            }
        }

        /// <summary>
        /// Builds one preview per FillPattern value; each item reads the symbol colors live, so the
        /// list needs rebuilding only when the view model itself changes.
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
        /// Same preview shape as in the line editor, but it reads the symbol fill and stroke colors
        /// instead.
        /// </summary>
        private class LineFillPatternViewModel : FillPatternViewModel
        {
            public override Color FillColor => ViewModel.SymbolFillColor;

            public override FillPattern FillPattern { get; set; }

            public override Color StrokeColor => ViewModel.SymbolStrokeColor;

            public SymbolEditorViewModel ViewModel { get; set; }
        }

        private void cmbSymbol_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Only a selection that added a SymbolDisplayData item changes control states; other
            // selection changes are ignored.
            if (e.AddedItems.Count > 0)
            {
                var addedItem = e.AddedItems[0];
                if (addedItem is SymbolTypeToDisplayConverter.SymbolDisplayData displayData)
                {
                    // Selecting None disables the symbol's size, outline width and colors, each
                    // with a tooltip such as "Symbol type of (None) does not support a Line
                    // Width".
                    if (displayData._symbolType is SymbolType.None)
                    {
                        ChangeEnableStateOfComponent(cmbLineWidth, false, "Symbol type of (None)",
                            "Line Width");
                        ChangeEnableStateOfComponent(cmbSymbolSize, false, "Symbol type of (None)",
                            "Symbol Size");
                        ChangeEnableStateOfComponent(btnFillColor, false, "Symbol type of (None)",
                            "Fill Color");
                        ChangeEnableStateOfComponent(btnLineColor, false, "Symbol type of (None)",
                            "Line Color");
                    }
                    else
                    {
                        // Any other symbol re-enables all four controls; the reason text passed
                        // here goes unused, because enabling clears the tooltip.
                        ChangeEnableStateOfComponent(cmbLineWidth, true, "Symbol type of (None)",
                            "Line Width");
                        ChangeEnableStateOfComponent(cmbSymbolSize, true, "Symbol type of (None)",
                            "Symbol Size");
                        ChangeEnableStateOfComponent(btnFillColor, true, "Symbol type of (None)",
                            "Fill Color");
                        ChangeEnableStateOfComponent(btnLineColor, true, "Symbol type of (None)",
                            "Line Color");
                    }
                }
            }
        }


        private void ChangeEnableStateOfComponent(FrameworkElement obj, bool enabled, string type, string dataType)
        {
            obj.IsEnabled = enabled;
            obj.ToolTip = enabled ? null : type + " does not support a " + dataType;
        }
    }

    class SymbolTypeToDisplayConverter : IValueConverter
    {
        /// <summary>
        /// Built once by the static constructor and shared by every converter instance, so repeated
        /// conversions return the same objects.
        /// </summary>
        private static readonly List<SymbolDisplayData> DisplayData;
        static SymbolTypeToDisplayConverter()
        {
            DisplayData = new List<SymbolDisplayData>();
            foreach (var value in Enum.GetValues(typeof(SymbolType)))
            {
                DisplayData.Add(new SymbolDisplayData((SymbolType)value));
            }
        }

        /// <summary>
        /// A sequence of SymbolType becomes the whole display list, and a single SymbolType becomes
        /// its display item; any other value passes through unchanged.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is IEnumerable<SymbolType> enumerable)
            {
                return ConvertList(enumerable);
            }
            if (value is SymbolType symbolType)
            {
                return ConvertSymbolType(symbolType);
            }
            return value;
        }

        private SymbolDisplayData ConvertSymbolType(SymbolType value)
        {
            // Indexes by the enum's numeric value, which matches the item's position only while
            // SymbolType values run 0, 1, 2 … without gaps, since the list was filled in
            // Enum.GetValues order, ascending by value.
            return DisplayData[(int)value];
        }

        private IEnumerable<SymbolDisplayData> ConvertList(IEnumerable<SymbolType> enumerable)
        {
            // Returns the complete cached list whichever symbols the input holds.
            return DisplayData;
        }



        /// <summary>
        /// Maps a selected display item back to its SymbolType so a two-way binding stores the
        /// enum; any other value passes through unchanged.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is SymbolDisplayData dispayData)
            {
                return ConvertFrom(dispayData);
            }
            return value;
        }

        private SymbolType ConvertFrom(SymbolDisplayData value)
        {
            return value._symbolType;
        }

        public class SymbolDisplayData
        {
            public ImageSource SymbolImage { get; private set; }

            /// <summary>
            /// Public field that the editor's selection handler and ConvertBack read to recover the
            /// symbol.
            /// </summary>
            public SymbolType _symbolType;

            public string SymbolDisplayName
            {
                get
                {
                    // Only None gets a text label; every other symbol shows an empty name and is
                    // identified by its image alone.
                    switch (_symbolType)
                    {
                        case SymbolType.None:
                            return "(None)";
                        default:
                            return "";
                    }
                }
            }

            public SymbolDisplayData(SymbolType symbolType)
            {
                _symbolType = symbolType;
                // The image is rendered once here, so each SymbolType is drawn a single time, when
                // the static list is built.
                SymbolImage = BuildSymbolImage();

            }

            private ImageSource BuildSymbolImage()
            {
                ImageSource returnVal = null;

                // A one-point series that carries the preview's colors, size 14 and stroke
                // thickness 1, used only as input to SymbolTypeConverter.
                var numericLineData = new NumericLineData(new[] { 1.0 }, new[] { -1.0 }, "Test", "Test", "test", "test", PlotType.Area)
                {
                    SymbolStrokeColor = Color.FromArgb(255, 0, 0, 0),
                    SymbolFillColor = Color.FromArgb(113, 0, 0, 0),
                    SymbolSize = 14,
                    SymbolStrokeThickness = 1
                };

                // If the conversion yields no SymbolMarker, the item keeps a null image.
                if (SymbolTypeConverter.Convert(_symbolType, numericLineData) is SymbolMarker scMarker)
                {
                    // The marker takes the series' fill, stroke and thickness and is then rendered
                    // at 16 by 16, just larger than the symbol size of 14.
                    scMarker.Fill = numericLineData.SymbolFillColor;
                    scMarker.Stroke = numericLineData.SymbolStrokeColor;
                    scMarker.StrokeThickness = numericLineData.SymbolStrokeThickness;

                    returnVal = scMarker.RenderToImage(16,16);
                }



                return returnVal;
            }

        }


    }


}
