/*
 * Abstract base for editing one line of an Xyy pair. It offers a shared list of every LineStyle
 * value and abstract style and color properties. It also provides getter and setter delegates that
 * route through those properties, so a color picker bound to the delegates reaches the derived
 * overrides.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using GARNEMEX.CS.ViewModels;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using System.Windows.Media;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.XyyEditor
{
    public abstract class SingleLineEditorViewModel : BaseViewModel
    {
        /// <summary>
        /// Enumerated once per type and shared by every instance.
        /// </summary>
        private static readonly IEnumerable<LineStyle> _styles =
            Enum.GetValues(typeof(LineStyle)).OfType<LineStyle>().ToList();

        public IEnumerable<LineStyle> LineStyles => _styles;
        public abstract LineStyle SelectedLineStyle { get; set; }

        public Action<Color> FillColorSetter { get; }
        public Func<Color> FillColorGetter { get; }
        public abstract Color FillColor { get; set; }

        public Action<Color> LineColorSetter { get; }
        public Func<Color> LineColorGetter { get; }
        public abstract Color LineColor { get; set; }

        protected SingleLineEditorViewModel()
        {
            // The lambdas capture this and call the overrides when invoked, so each set also
            // raises the override's change notification.
            FillColorGetter = () => FillColor;
            FillColorSetter = c => FillColor = c;
            LineColorGetter = () => LineColor;
            LineColorSetter = c => LineColor = c;
        }
    }
}
