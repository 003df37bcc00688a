/*
 * Carries a chart request inside a context item, passing the name and enabled flag to the base.
 */
using Utility.ContextActions;

namespace Geospatial.Rendering.Charting
{
	public class ContextChartRequest : ContextBase
	{
		public IChartRequest ChartRequest { get; set; }

		public ContextChartRequest(string name, bool enabled, IChartRequest chartRequest) : base(name, enabled)
		{
			this.ChartRequest = chartRequest;
		}
	}
}
