// Plain stand-in for the commercial chart renderer (no rendering).
[assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.abtsoftware.co.uk/scichart", "SciChart.Charting.Visuals")]
namespace SciChart.Charting.ViewportManagers { public class TmpA {} }
namespace SciChart.Charting.Visuals { public class SciChartSurface : System.Windows.Controls.Control {} }
namespace SciChart.Data.Model { public class TmpC {} }
namespace SciChart.Core.Extensions { public class TmpD {} }
