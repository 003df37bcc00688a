/*
 * Default implementation of the 2D palette callbacks in which every method returns null, so a
 * subclass overrides only the callbacks it needs. A null result means no colour or brush override
 * for that point or cell.
 */
using System;
using System.Windows.Media;
using GARNEMEX.Plotting.SciChart2D.DataModel;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Palette
{
    public abstract class PaletteProvider2D : IPaletteProvider2D
    {
        /// <summary>
        /// A null return is passed back by the SciChart wrapper as a null PointPaletteInfo.
        /// </summary>
        public virtual PointMarkerPaletteInfo? OverridePointMarker(SciLineData sciLineData, int index,
            bool isMetaDataSelected)
        {
            return null;
        }

        public virtual Color? OverrideHeatMapCellColor(SciLineData sciLineData, int xIndex, int yIndex,
            IComparable zValue, Color cellColor, bool isMetaDataSelected)
        {
            return null;
        }

        public virtual Color? OverrideStrokeColor(SciLineData sciLineData, int index, bool isMetaDataSelected)
        {
            return null;
        }

        public virtual Brush OverrideFillBrush(SciLineData sciLineData, int index, bool isMetaDataSelected)
        {
            return null;
        }
    }
}
