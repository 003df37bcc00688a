using System.Collections.Generic;
using System.Linq;
using GARNEMEX.CS.Collections;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.DataModel
{
    class LinesAndSymbolsEditorModel
    {
        /// <summary>
        /// Our collection of lines to be edited.
        /// </summary>
        public CustomObservableCollection<SciLineData> Data { get; } = new CustomObservableCollection<SciLineData>();

        // We need to send the original settings
        private readonly List<SciLineData> _sourceData = new List<SciLineData>();

        /// <summary>
        /// Sets model based on the provided data.
        /// </summary>
        /// <param name="lineData"></param>
        public void SetData(IEnumerable<LineData> lineData)
        {
            // Both lists are cleared together so that each edited copy in Data keeps the same
            // position as its source in _sourceData.
            Data.Clear();
            _sourceData.Clear();

            foreach (SciLineData series in lineData.OfType<SciLineData>())
            {
                // Create copy in view model and jus tell it the source to send that to.
                _sourceData.Add(series);
                // Edits go to a clone, so the chart's series stay untouched until Save copies the
                // style back; anything that is not a SciLineData is skipped.
                Data.Add(series.Clone());
            }
        }

        /// <summary>
        /// Tell components to save and return if anything changed.
        /// </summary>
        /// <returns></returns>
        public bool Save()
        {
            var index = 0;

            // Copies style by position, so Data must still match _sourceData in count and order
            // when this runs.
            foreach (var source in _sourceData)
            {
                source.CopyStyleData(Data[index]);
                index++;
            }

            return true;
        }
    }
}
