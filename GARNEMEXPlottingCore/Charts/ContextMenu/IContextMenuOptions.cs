namespace GARNEMEX.Plotting.Core.Charts.ContextMenu
{
    /// <summary>
    /// Switches and header visibility for the chart context menu, shared by all charts.
    /// </summary>
    public interface IContextMenuOptions
    {
        /// <summary>
        /// Enable / Disable use of Bobber controls for All charts
        /// </summary>
        public bool IsBobberEnabled { get; set; }

        /// <summary>
        /// Enable / Disable use of Panning controls for All charts
        /// </summary>
        public bool IsPanningEnabled { get; set; }

        /// <summary>
        /// Enable / Disable use of Rectangle Zoom controls for All charts
        /// </summary>
        public bool IsRectangleZoomEnabled { get; set; }

        /// <summary>
        /// Enable / Disable use of Selection button for All charts
        /// </summary>
        public bool IsSelectionEnabled { get; set; }

        /// <summary>
        /// Enable / Disable Context Menu for All charts
        /// </summary>
        public bool ContextMenuEnabled { get; set; }

        /// <summary>
        /// Show / Hide Zoom Actions Header for All charts
        /// </summary>
        public bool ShowZoomActions { get; set; }

        /// <summary>
        /// Show / Hide Pan / Select Actions Header for All charts
        /// </summary>
        public bool ShowPanSelectActions { get; set; }

        /// <summary>
        /// Show / Hide Bobber Action Header for All charts
        /// </summary>
        public bool ShowBobberAction { get; set; }

    }
}
