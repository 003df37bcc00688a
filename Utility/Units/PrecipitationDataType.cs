/*
 * Forms precipitation data can take: rates, cumulative totals, or Unknown.
 */
namespace Utility.Units;
public enum PrecipitationDataType
{
	Unknown,
	PeriodAverageRate,
	InstantaneousRate,
	PeriodCumulative,
	Cumulative
}
