/*
 * Exposes the symbol style of the selected line as bindable properties that read and write through
 * to it. When the selection is not an XyLineDataViewModel, getters return defaults and setters do
 * nothing. The constructor fills the option lists once. Each selection change re-raises all five
 * properties, since their values come from the new line.
 */
using System.Collections.Generic;
using System.Windows.Media;
using GARNEMEX.CS.ViewModels;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.DataModel;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.Lines;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels
{
    internal class SymbolEditorViewModel : EditorViewModel
    {
        /// <summary>
        /// Null for selections that don't derive from XyLineDataViewModel, such as
        /// HeatmapDataViewModel, which derives straight from LineDataViewModel.
        /// </summary>
        private XyLineDataViewModel MySelectedLine => SelectedLine as XyLineDataViewModel;
        public List<SymbolType> SymbolSource { get; } = new List<SymbolType>();
        public List<double> LineWidthSource { get; } = new List<double>();
        public List<double> SymbolSizeSource { get; } = new List<double>();

        public SymbolType Symbol
        {
            get => MySelectedLine?.SymbolType ?? SymbolType.None;
            set
            {
                // A change is raised only when a line was written; with no fitting line the set is
                // dropped and the getter keeps returning its default.
                if (MySelectedLine != null)
                {
                    MySelectedLine.SymbolType = value;
                    NotifyPropertyChanged(nameof(Symbol));
                }
            }
        }

        public double LineWidth
        {
            // Bound as LineWidth but backed by the symbol's stroke thickness, not the line's;
            // defaults to 1.
            get => MySelectedLine?.SymbolStrokeThickness ?? 1;
            set
            {
                if (MySelectedLine != null)
                {
                    MySelectedLine.SymbolStrokeThickness = value;
                    NotifyPropertyChanged(nameof(LineWidth));
                }
            }
        }

        public double SymbolSize
        {
            get => MySelectedLine?.SymbolSize ?? 1;
            set
            {
                if (MySelectedLine != null)
                {
                    MySelectedLine.SymbolSize = value;
                    NotifyPropertyChanged(nameof(SymbolSize));
                }
            }
        }

        public Color SymbolFillColor
        {
            get => MySelectedLine?.SymbolFillColor ?? Colors.Black;
            set
            {
                if (MySelectedLine != null)
                {
                    MySelectedLine.SymbolFillColor = value;
                    NotifyPropertyChanged(nameof(SymbolFillColor));
                }
            }
        }

        public Color SymbolStrokeColor
        {
            get => MySelectedLine?.SymbolStrokeColor ?? Colors.Black;
            set
            {
                if (MySelectedLine != null)
                {
                    MySelectedLine.SymbolStrokeColor = value;
                    NotifyPropertyChanged(nameof(SymbolStrokeColor));
                }
            }
        }

        public SymbolEditorViewModel(LinesAndSymbolsEditorModel dataModel) : base(dataModel)
        {
            // These lists are filled once and are not tied to the selected line.
            LinesAndSymbolsUtilities.CollectEnum(SymbolSource);
            LinesAndSymbolsUtilities.IncrementNumber(LineWidthSource, 0, 10, .5);
            LinesAndSymbolsUtilities.IncrementNumber(SymbolSizeSource, 0, 20, 1);
        }

        /// <summary>
        /// Each getter reads through the selected line, so all of them must be raised for bound
        /// controls to show the new line's values.
        /// </summary>
        protected override void SelectedLineChanged()
        {
            NotifyPropertyChanged(nameof(Symbol));
            NotifyPropertyChanged(nameof(LineWidth));
            NotifyPropertyChanged(nameof(SymbolSize));
            NotifyPropertyChanged(nameof(SymbolFillColor));
            NotifyPropertyChanged(nameof(SymbolStrokeColor));
        }

        /// <summary>
        /// Accepts any non-null line, including ones this editor can only show defaults for.
        /// </summary>
        internal override bool CanEdit(ILineData value)
        {
            return value != null;
        }
    }
}
