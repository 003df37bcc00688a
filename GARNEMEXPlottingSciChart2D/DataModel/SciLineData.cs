/*
 * Serves as the abstract base for SciChart 2D series data. It adds plot type, symbol, column
 * width, selection, palette and line style properties to the core LineData2D. Most setters raise
 * NotifyPropertyChanged so bound views update. The constructors set a full default style or copy
 * one from another instance, and CopyStyleData transfers style without data. Subclasses supply the
 * typed arrays and Clone.
 */
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.Charts.Palette;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;

namespace GARNEMEX.Plotting.SciChart2D.DataModel
{
    /// <summary>
    /// XmlSerializer can only handle these derived types, when they are serialized through a
    /// SciLineData reference, if they are declared here.
    /// </summary>
    [XmlInclude(typeof(NumericLineData))]
    [XmlInclude(typeof(TimeSeriesLineData))]
    [XmlInclude(typeof(HistogramData2D))]
    public abstract class SciLineData : LineData2D
    {
        private double _columnWidthFraction = 1;
        private IPaletteProvider2D _paletteProvider;
        private bool _selected;
        private int[] _selectedIndices;
        private bool _uniformColumnWidth = true;
        private SymbolType _symbolType;
        private PlotType _plotType;
        public abstract SciLineData Clone();

        public double ColumnWidthFraction
        {
            get { return _columnWidthFraction; }
            set
            {
                // Clamps to the range 0 to 1: 1.5 is stored as 1 and -0.2 as 0.
                _columnWidthFraction = Math.Min(Math.Max(0, value), 1);
                NotifyPropertyChanged(nameof(ColumnWidthFraction));
            }
        }

        public bool UseUniformColumnWidth
        {
            get { return _uniformColumnWidth; }
            set
            {
                _uniformColumnWidth = value;
                NotifyPropertyChanged(nameof(UseUniformColumnWidth));
            }
        }

        public virtual PlotType PlotType
        {
            get { return _plotType; }
            set
            {
                _plotType = value;
                NotifyPropertyChanged(nameof(PlotType));
            }
        }

        public bool Sorted { get; set; }

        public SymbolType SymbolType
        {
            get { return _symbolType; }
            set
            {
                _symbolType = value;
                NotifyPropertyChanged(nameof(SymbolType));
            }
        }

        public bool IsLineSelected
        {
            get { return _selected; }
            set
            {
                _selected = value;
                NotifyPropertyChanged(nameof(IsLineSelected));
            }
        }

        public int[] SelectedIndices
        {
            get
            { return _selectedIndices; }
            // The notification is skipped when both the old and new values are null, or when both
            // hold the same indices in the same order. A new array equal to the old one is not
            // stored.
            set
            {
                if (_selectedIndices == null && value == null)
                {
                    return;
                }
                else if (_selectedIndices != null && value != null && _selectedIndices.SequenceEqual(value))
                {
                    return;
                }

                _selectedIndices = value;
                NotifyPropertyChanged(nameof(SelectedIndices));
            }
        }

        /// <summary>
        /// LineStyle is not stored separately: it is derived from StrokeDashArray on each read. Any
        /// dash array that matches no known style reads as Normal.
        /// </summary>
        public LineStyle LineStyle
        {
            get { return LineStyleDashArrays.ConvertDashArraysToLineStyle(StrokeDashArray); }
            set { StrokeDashArray = LineStyleDashArrays.ConvertLineStyleToDashArrays(value); }
        }

        public IPaletteProvider2D PaletteProvider
        {
            get { return _paletteProvider; }

            set
            {
                _paletteProvider = value;
                NotifyPropertyChanged(nameof(PaletteProvider));
            }
        }

        /// <summary>
        /// A parameterless constructor lets XmlSerializer create instances. It leaves the style
        /// defaults unset.
        /// </summary>
        [Obsolete("Used for XML Serialization")]
        public SciLineData() : base()
        {

        }

        /// <summary>
        /// The names are assigned again here after the base constructor receives them. PlotType
        /// goes through the virtual setter, so a subclass override, such as HistogramData2D's,
        /// decides whether the value is kept.
        /// </summary>
        public SciLineData(string chartName, string seriesName,
                           string xAxisName, string yAxisName,
                           PlotType plotType) : base(chartName, seriesName, xAxisName, yAxisName)
        {
            ChartName = chartName;
            SeriesName = seriesName;
            XAxisName = xAxisName;
            YAxisName = yAxisName;
            PlotType = plotType;

            XAxisAlignment = AxisAlignment.Bottom;
            YAxisAlignment = AxisAlignment.Left;
            // A null dash array reads back as LineStyle Normal through the LineStyle getter.
            StrokeDashArray = null;

            SymbolType = DataModel.SymbolType.None;
            StrokeThickness = 1.0;
            SymbolStrokeThickness = 1.0;
            FillPattern = FillPattern.Solid;
            Sorted = false;
            FlipXAxisValues = false;
            FlipYAxisValues = false;
            // Both branches make the symbol fill fully transparent (alpha 0). Only the stroke,
            // fill and symbol stroke colours differ between random and white.
            if (UseRandomColors)
            {
                StrokeColor = RandomLineColor.NextRandom();
                FillColor = RandomLineColor.NextRandom();
                SymbolStrokeColor = RandomLineColor.NextRandom();
                SymbolFillColor = System.Windows.Media.Color.FromArgb(0, 0, 0, 0);
            }
            else
            {
                var white = System.Windows.Media.Color.FromRgb(255, 255, 255);
                StrokeColor = white;
                FillColor = white;
                SymbolStrokeColor = white;
                SymbolFillColor = System.Windows.Media.Color.FromArgb(0, 0, 0, 0);
            }
        }

        /// <summary>
        /// The assignments go through the property setters, so each one raises its change
        /// notification during construction. StrokeDashArray and SelectedIndices are array
        /// references shared with the source.
        /// </summary>
        public SciLineData(SciLineData lineData) : base(lineData)
        {
            FillColor = lineData.FillColor;
            FlipXAxisValues = lineData.FlipXAxisValues;
            FlipYAxisValues = lineData.FlipYAxisValues;
            IsLineSelected = lineData.IsLineSelected;
            PlotType = lineData.PlotType;
            SelectedIndices = lineData.SelectedIndices;
            Sorted = lineData.Sorted;
            StrokeColor = lineData.StrokeColor;
            StrokeDashArray = lineData.StrokeDashArray;
            StrokeThickness = lineData.StrokeThickness;
            FillPattern = lineData.FillPattern;
            SymbolFillColor = lineData.SymbolFillColor;
            SymbolSize = lineData.SymbolSize;
            SymbolStrokeColor = lineData.SymbolStrokeColor;
            SymbolStrokeThickness = lineData.SymbolStrokeThickness;
            SymbolType = lineData.SymbolType;
            UseDigitalLine = lineData.UseDigitalLine;
            XAxisAlignment = lineData.XAxisAlignment;
            XAxisName = lineData.XAxisName;
            XValueTableFormat = lineData.XValueTableFormat;
            YAxisAlignment = lineData.YAxisAlignment;
            YAxisName = lineData.YAxisName;
            YValueTableFormat = lineData.YValueTableFormat;
            MetaDataColumnHeaders.AddRange(lineData.MetaDataColumnHeaders);
            // Each metadata row gets its own new list, so adding to or removing from a row in the
            // copy leaves the source's row lists unchanged.
            foreach (List<string> strings in lineData.RowMetaData)
            {
                List<string> cloneList = new List<string>();
                cloneList.AddRange(strings);
                RowMetaData.Add(cloneList);
            }
        }

        /// <summary>
        /// Writes the backing fields directly, which skips the PropertyChanged events for PlotType
        /// and SymbolType and bypasses any PlotType override such as the fixed Column type in
        /// HistogramData2D.
        /// </summary>
        public virtual void CopyStyleData(SciLineData lineData)
        {
            _plotType = lineData._plotType;
            _symbolType = lineData._symbolType;
            LegendName = lineData.LegendName;
            base.CopyStyleData(lineData);
        }

    }
}
