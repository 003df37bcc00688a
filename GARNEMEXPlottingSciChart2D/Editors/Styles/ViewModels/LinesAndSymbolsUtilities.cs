using System;
using System.Collections.Generic;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels
{
    /// <summary>Fills the choice lists of the line and symbol editors.</summary>
    internal static class LinesAndSymbolsUtilities
    {
        /// <summary>Adds every value of the enum, in declaration order.</summary>
        public static void CollectEnum<T>(List<T> list) where T : struct, Enum
        {
            list.AddRange(Enum.GetValues<T>());
        }

        /// <summary>Adds min, min + step, ... up to and including max.</summary>
        public static void IncrementNumber(List<double> list, double min, double max, double step)
        {
            for (int i = 0; min + i * step <= max; i++)
            {
                list.Add(min + i * step);
            }
        }
    }
}
