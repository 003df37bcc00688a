/*
 * Creates a CustomWindow with a unique name and turns the text messages its callback receives into
 * progress reports. HWND exposes the window handle so that a sender can target this window.
 */
using System;
using Utility.Logging;
using Utility.Windows;

namespace Utility.Progress
{
    public class RasHWNDProgressReporter : ProgressReporter, IDisposable
    {
        private CustomWindow _cw;
        public IntPtr HWND
        {
            get {
                return _cw.HWND;
            }
        }
        public RasHWNDProgressReporter()
        {
            // A new GUID used as the name keeps each reporter's window distinct.
            _cw = new CustomWindow(System.Guid.NewGuid().ToString(), new Action<string>((string msg) =>
            {
                if (string.IsNullOrEmpty(msg)) { return; }
                // The text must have exactly three fields separated by "|". Only the third field
                // is used, read in the current culture as a fraction of 1. For example, "a|b|0.5"
                // reports 50, and text in any other shape is ignored.
                var arrSplit = msg.Split('|');
                if (arrSplit == null || arrSplit.Length != 3) { return; }
                var geometry = arrSplit[0];
                var time = arrSplit[1];
                float ratio;
                if (float.TryParse(arrSplit[2],out ratio))
                {
                    this.ReportProgress((int)(100 * ratio));
                }
                return;
                
            }));

        }
        public void Dispose()
        {
            _cw?.Dispose();
        }
    }
}
