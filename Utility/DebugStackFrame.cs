/*
 * Records one event with its stack trace, time and label, storing each value as passed.
 */
using System.Diagnostics;


namespace Utility
{
    /// <summary>
    /// The debugger displays each instance by its Event label alone.
    /// </summary>
    [DebuggerDisplay("{Event}")]
    public class DebugStackFrame
    {
        public StackTrace Trace;
        public DateTime Time;
        public string Event;

        public DebugStackFrame(StackTrace trace, DateTime dt, string ev)
        {
            Trace = trace;
            Time = dt;
            Event = ev;
        }
    }
}
