/*
 * Collects station-elevation profiles in the order added; Evaluate returns null when none were
 * added and returns the one stored profile when exactly one was.
 */
using System;
using System.Collections.Generic;

namespace Geospatial.PairedData
{
    public partial class ProfileBuilder
    {
        private readonly List<StationElevationProfile> _inputs = new List<StationElevationProfile>();

        public ProfileBuilder()
        {
        }

        public void Add(StationElevationProfile pf)
        {
            _inputs.Add(pf);
        }

        public StationElevationProfile Evaluate()
        {
            if(_inputs.Count == 0)
            {
                return null;
            } else if(_inputs.Count == 1)
            {
                return _inputs[0];
            }

            throw new NotImplementedException();
        }
    }
}
