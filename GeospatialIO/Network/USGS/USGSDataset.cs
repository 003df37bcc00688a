/*
 * Lists the USGS dataset choices as a plain enum whose members take default values in declaration
 * order, starting at zero.
 */
using System.Text.Json;


namespace Geospatial.IO.Network.USGS
{
	public enum USGSDataset
	{
		NED1ArcSecond,
		NED1ThirdArcSecond,
		DEM1Meter,
		NED1NinthArcSecond,
		NEDAlaska2ArcSecond,
		IfsarDEMAlaska5Meter,
		DEMOriginalProductResolution,
		IfsarDSM,
		NEDThirdArcSecondContours,
		HistoricalTopoMaps,
		USTopoCurrent,
		USTopoHistorical
	}
}
