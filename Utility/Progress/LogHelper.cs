/*
 * Declares the enums for message kinds, log verbosity and the way progress is reported.
 */
using System;

namespace Utility.Progress
{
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
        Debug,
        // Names the callers of ReportMessage use for the same kinds.
        Info = Status,
        Error = FatalError,
        ErrorMsg = FatalError,
        Diagnostic = Debug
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
