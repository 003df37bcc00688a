/*
 * Two save targets for a chart: a file or the clipboard.
 */
namespace GARNEMEX.Plotting.SciChart2D.Charts.Saving
{
    public enum SaveMethod
    {
        File,
        Clipboard
    }
}
