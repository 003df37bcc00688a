/*
 * Writes progress and messages to the console and can redraw progress in place. A flag records
 * whether the last line written was a progress line. When overwriting is on, a new progress line
 * first moves the cursor up and blanks the previous line, so each percentage replaces the one
 * before it. Any message clears the flag, so a message is never overwritten.
 */
using System;
using Utility.Logging;

namespace Utility.Progress
{
    public class ConsoleProgressReporter : ProgressReporter
    {
        private bool _lastMsgWasProgress;
        private bool _progOverwritesLine;
        public ConsoleProgressReporter(bool progressOverwritesLine)
        {
            _progOverwritesLine = progressOverwritesLine;
        }
        protected override void OnProgressReported(int prog)
        {
            base.OnProgressReported(prog);
            var s= "Progress: " + prog.ToString() + "%";
            if (_progOverwritesLine)
            {
                // Only a preceding progress line is erased. For example, "Progress: 40%" followed
                // by a report of 50 is replaced in place, but after a message the new line is
                // simply appended.
                if (_lastMsgWasProgress)
                {
                    JumpUpOneLine();
                    ClearCurrentConsoleLine();
                    Console.WriteLine(s);
                }
                else
                {
                    Console.WriteLine(s);
                }
            }
            else
            {
                Console.WriteLine(s);
            }

            _lastMsgWasProgress = true;
        }
        protected override void OnMessageReported(Utility.Logging.Message msg)
        {
            base.OnMessageReported(msg);
            var s = msg.EvaluatedMessage;
            // Errors go to standard error, warnings get a prefix on standard output, and all other
            // severities print unchanged.
            if (msg.MessageType.DefaultSeverity == Utility.Logging.MessageSeverity.Error)
            {
                Console.Error.WriteLine(s);
            }
            else if (msg.MessageType.DefaultSeverity == Utility.Logging.MessageSeverity.Warning)
            {
                Console.WriteLine("WARNING: " + s);
            }
            else
            {
                Console.WriteLine(s);
            }
            _lastMsgWasProgress = false;
        }

        static void JumpUpOneLine()
        {
            // When output is redirected there is no cursor to move, so progress lines simply pile
            // up one after another.
            if (Console.IsOutputRedirected)
            {
                return;
            }
            var pos = Console.GetCursorPosition().Top;
            // On the top row there is no line above, and this check keeps SetCursorPosition from
            // being given -1.
            if (pos > 0) // Linux error if -1
            {
                Console.SetCursorPosition(0, pos - 1);
            }
        }
        static void ClearCurrentConsoleLine()
        {
            if (Console.IsOutputRedirected)
            {
                return;
            }
            int currentLine = Console.CursorTop;
            Console.SetCursorPosition(0, Console.CursorTop);
            // Writing a full buffer width of spaces blanks the row. The cursor then returns to
            // column 0 of the same row so the next WriteLine lands there.
            Console.Write(new string(' ', Console.BufferWidth));
            Console.SetCursorPosition(0, currentLine);
        }

    }
}
