using System;

namespace Utility.Progress
{
    /// <summary>
    /// Kinds of log entries, from task bounds to debug output.
    /// </summary>
    public enum MessageType
    {
        TaskStart,
        TaskEnd,
        TimeTaken,
        Status,
        Success,
        Warning,
        FatalError,
        ProgressUpdate,
        Debug
    }

    public enum LogVerbosity
    {
        ErrorOnly,
        Default,
        Debug
    }

    public enum ProgressReportingType
    {
        ConsoleWriteline,
        SharedDataReportMessage,
        PopupWindow,
        None
    }

 
}
