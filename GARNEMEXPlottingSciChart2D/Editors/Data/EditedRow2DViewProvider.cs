/*
 * Internal contract for anything that exposes the Row2DViewModel currently being edited.
 */
namespace GARNEMEX.Plotting.SciChart2D.Editors.Data
{
    internal interface EditedRow2DViewProvider
    {
        Row2DViewModel EditedRow2DViewModel { get; }
    }
}
