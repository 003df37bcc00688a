/*
 * Holds contour-line settings, off by default with an interval of 1; Clone builds a new instance
 * carrying IsEnabled and ContourInterval.
 */
using System.Drawing;

namespace Geospatial.Rendering
{
    public class ContourProperties
    {
        public bool IsEnabled { get; set; } = false;
        public float ContourInterval { get; set; } = 1;
        private int _contourColor = Color.Black.ToArgb();


        public ContourProperties Clone()
        {
            return new ContourProperties()
            {
                IsEnabled = this.IsEnabled,
                ContourInterval = this.ContourInterval,
            };
        }
    }
}
