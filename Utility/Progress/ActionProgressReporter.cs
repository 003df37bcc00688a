/*
 * Adapts ProgressReporter to delegates supplied by the caller. Progress goes to one of two
 * callbacks and messages go to a third.
 */
using System;
using Utility.Logging;

namespace Utility.Progress
{
    public class ActionProgressReporter : ProgressReporter
    {
        private readonly Action<int> _reportProgAction;
        private readonly Action<ProgressReporter,int> _otherAction;
        private readonly Action<Utility.Logging.Message> _reportMsgAction;
        public ActionProgressReporter(Action<int> reportProgress, Action<Utility.Logging.Message> reportMessage)
        {
            _reportProgAction = reportProgress; 
            _reportMsgAction = reportMessage;
        }
        /// <summary>
        /// With this constructor the progress callback also receives the reporter itself, so one
        /// handler can tell several reporters apart.
        /// </summary>
        public ActionProgressReporter(Action<ProgressReporter,int> reportProgress, Action<Utility.Logging.Message> reportMessage)
        {
            _otherAction = reportProgress;
            _reportMsgAction = reportMessage;
        }
        protected override void OnProgressReported(int prog)
        {
            // Each constructor assigns only one progress delegate. If the one it assigned is null,
            // progress is dropped.
            if (_reportProgAction != null)
            {
                _reportProgAction?.Invoke(prog);
            }else if (_otherAction != null) {
                _otherAction?.Invoke(this, prog);
            }
        }
        protected override void OnMessageReported(Utility.Logging.Message msg)
        {
            // If the message callback is null, messages are dropped without notice.
            _reportMsgAction?.Invoke(msg);
        }
    }
}
