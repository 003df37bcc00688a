// Stand-in for GARNEMEX.CS (not in the tree): the data grid the chart table editor uses.
using DataGrid = System.Windows.Controls.DataGrid;

namespace GARNEMEX.CS.Views
{
    public class GarnemexDataGrid : DataGrid
    {
    }
}
