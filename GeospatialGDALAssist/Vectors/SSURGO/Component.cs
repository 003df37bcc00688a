/*
 * Represents one soil component with its composition percentage and its horizons, and checks that
 * those horizons stack without gaps. Every constructor starts Horizons empty. It is filled from
 * outside, for example by ComponentCollection.Link, so TopHorizon and ValidateHorizons see
 * whatever has been added by then.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Linq;

namespace Geospatial.GDALAssist.Vectors.SSURGO
{
    [DebuggerDisplay("{" + nameof(DebugDisplay) + "()}")]
    public class Component
    {
        public readonly string Key;
        public readonly string Name;
        public readonly int RelativeCompositionPercentage;
        public readonly string MapUnitKey;
        public readonly List<Horizon> Horizons;

        public Component(string cokey, string coname, int relPct)
        {
            Key = cokey;
            Name = coname;

            RelativeCompositionPercentage = relPct;
            Horizons = new List<Horizon>();
        }

        public Component(string cokey, string coname, int relPct, string mukey)
        {
            Key = cokey;
            Name = coname;
            RelativeCompositionPercentage = relPct;
            MapUnitKey = mukey;
            Horizons = new List<Horizon>();
        }

        /// <summary>
        /// Reads cokey, compname and comppct_r by direct cast, so a DBNull or differently typed
        /// cell throws InvalidCastException. MapUnitKey stays null with this constructor.
        /// </summary>
        public Component(DataRow coRow)
        {
            Key = (string)coRow["cokey"];
            Name = (string)coRow["compname"];
            RelativeCompositionPercentage = (int)coRow["comppct_r"];
            Horizons = new List<Horizon>();
        }

        /// <summary>
        /// Returns null when there are no horizons. Otherwise it returns the first horizon with
        /// DepthTop 0 at once, or else the one with the smallest DepthTop, keeping the earliest on
        /// ties. Example: tops 10, 5, 5 yield the second horizon.
        /// </summary>
        public Horizon TopHorizon()
        {
            if (Horizons.Count == 0) return null;

            int minH = int.MaxValue;
            Horizon minHz = null;
            for (int i = 0; i < Horizons.Count; i++)
            {
                var hz = Horizons[i];
                int hVal = hz.DepthTop;

                if (hVal == 0)
                    return hz;

                if (hVal >= minH) continue;

                minHz = hz;
                minH = hVal;
            }
            return minHz;
        }

        private string DebugDisplay()
        {
            return Name + ": " + RelativeCompositionPercentage.ToString() + "% with " + Horizons.Count.ToString() + " Horizons";
        }

        /// <summary>
        /// True when the horizons, sorted by DepthTop, start at 0 and each top equals the previous
        /// bottom; an empty list passes. Example: 0-20 then 20-50 passes, 0-20 then 25-50 fails,
        /// and a set starting at 5 fails on its first horizon.
        /// </summary>
        public bool ValidateHorizons()
        {
            int lastBottom = 0;

            var orderedHorizons = Horizons.OrderBy(h => h.DepthTop);
            foreach (var horizon in orderedHorizons)
            {
                if (horizon.DepthTop != lastBottom) return false;
                lastBottom = horizon.DepthBottom;
            }

            return true;
        }

        /// <summary>
        /// Runs ValidateHorizons on each component and reports each failure by its list index
        /// through prog. Every component is checked even after a failure, and the result is true
        /// only when none failed.
        /// </summary>
        public static bool VerifyHorizonDepths(IList<Component> components, Utility.Progress.ProgressReporter prog)
        {
            int errorCount = 0;
            for (int i = 0; i < components.Count; i++)
            {
                if (components[i].ValidateHorizons() == false)
                {
                    errorCount++;
                    prog.ReportMessage("Bad Horizon data on component " + i.ToString(), Utility.Progress.MessageType.ErrorMsg);
                }
            }

            return errorCount == 0;
        }
    }
}
