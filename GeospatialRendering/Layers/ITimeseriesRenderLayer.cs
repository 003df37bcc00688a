/*
 * Describes a layer drawn at one chosen time within a start and end range.
 */
using System;

namespace Geospatial.Rendering.Layers
{
	public interface ITimeSeriesRenderLayer : IRenderLayer
	{
		DateTime StartTime { get; }
		DateTime EndTime { get; }
		DateTime CurrentTime { get; }

		bool TrySetTime(DateTime dt);
        bool CurrentTimeIsValid { get; }
	}

}
