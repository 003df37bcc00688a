/*
 * Turns a ShareableAxis choice into the list of axes to share, with Contextual depending on chart
 * direction.
 */
using GARNEMEX.Plotting.Core.Charts;
using System.Collections.Generic;
using System.ComponentModel;

namespace GARNEMEX.Plotting.Core
{
	public static class ShareableAxisUtils
	{
		public static List<Axis> GetAxes(ShareableAxis axis, ChartDirectionality dir)
		{
			var list = new List<Axis>();
			switch (axis)
			{
				case ShareableAxis.Both:
				case ShareableAxis.XY:
					list.Add(Axis.X);
					list.Add(Axis.Y);
					break;
				case ShareableAxis.Contextual:
					// Contextual gives Y for horizontal and X for vertical; any other direction
					// yields an empty list.
					switch (dir)
					{
						case ChartDirectionality.Horizontal:
							list.Add(Axis.Y);
							break;
						case ChartDirectionality.Vertical:
							list.Add(Axis.X);
							break;
					}
					break;
				case ShareableAxis.X:
					list.Add(Axis.X);
					break;
				case ShareableAxis.Y:
					list.Add(Axis.Y);
					break;
				case ShareableAxis.Z:
					list.Add(Axis.Z);
					break;
				case ShareableAxis.XZ:
					list.Add(Axis.X);
					list.Add(Axis.Z);
					break;
				case ShareableAxis.YZ:
					list.Add(Axis.Y);
					list.Add(Axis.Z);
					break;
				case ShareableAxis.None:
					break;
				default:
					// Values outside the listed cases throw InvalidEnumArgumentException instead
					// of returning an empty list.
					throw new InvalidEnumArgumentException(nameof(axis), (int)axis, axis.GetType());
			}
			return list;
		}
	}
}
