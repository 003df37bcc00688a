// Plain stand-in for the commercial chart renderer's core helpers (logging, suspension, mouse arguments).
using System.Windows;
using System.Windows.Input;

namespace SciChart.Core.Utility
{
    public interface ISciChartLoggerFacade
    {
        void Log(string formatString, params object[] args);
    }

    /// <summary>Hands the renderer's debug messages to the logger that was set.</summary>
    public class SciChartDebugLogger
    {
        public static SciChartDebugLogger Instance { get; } = new SciChartDebugLogger();

        public ISciChartLoggerFacade Logger { get; private set; }

        public void SetLogger(ISciChartLoggerFacade logger) => Logger = logger;
    }
}

namespace SciChart.Core.Framework
{
    public interface IUpdateSuspender : IDisposable
    {
    }

    /// <summary>Runs the resume action when disposed, once.</summary>
    public sealed class UpdateSuspender : IUpdateSuspender
    {
        private readonly Action _onResume;
        private bool _disposed;

        public UpdateSuspender(Action onResume) { _onResume = onResume; }

        public void Dispose()
        {
            if (_disposed) return;
            _disposed = true;
            _onResume();
        }
    }
}

namespace SciChart.Core.Utility.Mouse
{
    [Flags]
    public enum MouseButtons
    {
        None = 0,
        Left = 1,
        Middle = 2,
        Right = 4,
    }

    public class ModifierMouseArgs : EventArgs
    {
        public Point MousePoint { get; set; }
        public MouseButtons MouseButtons { get; set; }
        public bool IsMaster { get; set; }
        public bool Handled { get; set; }
    }

    /// <summary>Names the group of modifiers that share mouse events across charts (kept only).</summary>
    public static class MouseManager
    {
        /// <summary>
        /// No change callback is registered, so a shared group links no charts in this stub, unlike
        /// SciChart, where surfaces with the same group share their modifiers' mouse events.
        /// </summary>
        public static readonly DependencyProperty MouseEventGroupProperty = DependencyProperty.RegisterAttached(
            "MouseEventGroup", typeof(string), typeof(MouseManager), new PropertyMetadata(null));

        public static void SetMouseEventGroup(DependencyObject element, string group) => element.SetValue(MouseEventGroupProperty, group);

    }

    public class ModifierKeyArgs : EventArgs
    {
        public ModifierKeyArgs(Key key) { Key = key; }
        public Key Key { get; }
    }
}

namespace SciChart.Core
{
    public enum ExportType
    {
        Png,
        Jpeg,
        Bitmap,
        Xps,
    }
}

namespace SciChart.Core.Extensions
{
    public static class EnumerableExtensions
    {
        public static bool IsEmpty<T>(this IEnumerable<T> items) => !items.Any();
    }
}
