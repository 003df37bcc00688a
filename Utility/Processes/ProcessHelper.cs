/*
 * Starts external processes, either blocking until they exit or returning a task that completes on
 * exit. When a ConsoleProgressParser is given and both output streams are redirected without shell
 * execute, two BackgroundWorkers read stdout and stderr one character at a time into the parser.
 * Completion then also waits for both readers to finish. The string-argument overloads all route
 * through CloneWith into the two core ProcessStartInfo overloads. The file also finds a parent
 * process, from /proc off Windows and through NtQueryInformationProcess on Windows.
 */
using System;
using System.Diagnostics;
using System.Threading.Tasks;
using Utility.Progress;
using Utility.Extensions;
using System.ComponentModel;
using System.Runtime.InteropServices;
using Utility.Processes;

namespace Utility.Processes
{
    public static class ProcessHelper
    {
        public static Process Run(string exeName, string args, bool showWindow = false, ConsoleProgressParser reporter = null)
        {
            ProcessStartInfo startInfo = new ProcessStartInfo(exeName, args);
            startInfo.RedirectStandardError = true;
            startInfo.RedirectStandardOutput = true;
            startInfo.UseShellExecute = false;
            // Both streams are redirected here, so supplying a reporter is enough to have output
            // parsed.
            startInfo.CreateNoWindow = !showWindow;

            return Run(startInfo, args, reporter);

        }
        /// <summary>
        /// Returns at once without waiting; on Windows, cmd /k keeps the console open after the
        /// file runs, and elsewhere /bin/sh runs the file as a script.
        /// </summary>
        public static Process RunAndLeaveOpen(string file)
        {
            ProcessStartInfo startInfo = OperatingSystem.IsWindows()
                ? new ProcessStartInfo("cmd.exe", "/k " + file.InDoubleQuotes())
                : new ProcessStartInfo("/bin/sh", file.InDoubleQuotes());
            startInfo.RedirectStandardError = false;
            startInfo.RedirectStandardOutput = false;
            startInfo.UseShellExecute = false;
            startInfo.CreateNoWindow = false;

            Process process = new Process();
            process.StartInfo = startInfo;

            process.Start();
            return process;
        }

        public static Task<Process> RunAsync(string exeName, string args, ConsoleProgressParser reporter = null)
        {
            ProcessStartInfo startInfo = new ProcessStartInfo(exeName, args);
            startInfo.RedirectStandardError = true;
            startInfo.RedirectStandardOutput = true;
            startInfo.UseShellExecute = false;
            startInfo.CreateNoWindow = true;
            return RunAsync(startInfo, args, reporter);
        }

        public static Process Run(ProcessStartInfo exe, string args, ConsoleProgressParser reporter = null)
        {
            // CloneWith replaces the arguments in exe with args and drops settings other than the
            // copied ones.
            return Run(exe.CloneWith(args), reporter);
        }
        public static Task<Process> RunAsync(ProcessStartInfo exe, string args, ConsoleProgressParser reporter = null)
        {
            return RunAsync(exe.CloneWith(args), reporter);
        }

        public static Process Run(ProcessStartInfo psi, ConsoleProgressParser reporter = null)
        {
            Process p = new Process();
            p.StartInfo = psi;
            p.Start();

            // If not redirecting standard output/error, then it is impossible to read it!
            // Just do a normal Process.WaitForExit()

            if(reporter == null || !psi.RedirectStandardOutput || !psi.RedirectStandardError || psi.UseShellExecute)
            {
                p.WaitForExit();
                return p;
            }

            // This BackgroundWorker needs to match the thread that we create the ConsoleProgressParser on!
            BackgroundWorker stdOutThrdPromise = new BackgroundWorker();
            // Both workers use the same listener; each is told which stream to read by the
            // EXERunContext passed to RunWorkerAsync.
            stdOutThrdPromise.DoWork += StreamListener;

            BackgroundWorker stdErrThrdPromise = new BackgroundWorker();
            stdErrThrdPromise.DoWork += StreamListener;

            // The parser is reset before any reader starts, so state from an earlier run does not
            // mix into this one.
            reporter.Reset();
            EXERunContext stdOutThread = new EXERunContext(p.StandardOutput, reporter.ReportStdOut);
            EXERunContext stdErrThread = new EXERunContext(p.StandardError, reporter.ReportStdErr);

            stdOutThrdPromise.RunWorkerAsync(stdOutThread);
            stdErrThrdPromise.RunWorkerAsync(stdErrThread);

            // After the process exits, both readers are still awaited so that all buffered output
            // reaches the reporter before the method returns.
            p.WaitForExit();
            stdOutThread.ProcessCompletedEvent.Wait();
            stdErrThread.ProcessCompletedEvent.Wait();


            return p;
        }

        public static Task<Process> RunAsync(ProcessStartInfo psi, ConsoleProgressParser reporter = null)
        {
            Process p = new Process();
            // Needed for the Exited event to be raised at all.
            p.EnableRaisingEvents = true;

            p.StartInfo = psi;
            p.Start();

            TaskCompletionSource<Process> tcs = new TaskCompletionSource<Process>();

            // If not redirecting standard output/error, then it is impossible to read it!
            // Just do a normal Process.WaitForExit()
            if (reporter == null || !psi.RedirectStandardOutput || !psi.RedirectStandardError || psi.UseShellExecute)
            {
                p.Exited += (s, a) =>
                {
                    tcs.TrySetResult(p);
                };
                // A process that ends before the handler is attached never raises Exited for it,
                // so exit is checked again; TrySetResult makes a second completion from the
                // handler harmless.
                if (p.HasExited)
                {
                    tcs.TrySetResult(p);
                }
                return tcs.Task;
            }

            // This BackgroundWorker needs to match the thread that we create the ConsoleProgressParser on!
            BackgroundWorker stdOutWorker = new BackgroundWorker();
            stdOutWorker.DoWork += StreamListener;

            BackgroundWorker stdErrWorker = new BackgroundWorker();
            stdErrWorker.DoWork += StreamListener;

            reporter.Reset();
            EXERunContext stdOutThread = new EXERunContext(p.StandardOutput, reporter.ReportStdOut);
            EXERunContext stdErrThread = new EXERunContext(p.StandardError, reporter.ReportStdErr);

            stdOutWorker.RunWorkerAsync(stdOutThread);
            stdErrWorker.RunWorkerAsync(stdErrThread);

            // Waits for both readers to drain before completing the task, so awaiting callers see
            // all output reported.
            EventHandler exited = (s, a) =>
            {
                stdOutThread.ProcessCompletedEvent.Wait();
                stdErrThread.ProcessCompletedEvent.Wait();
                tcs.TrySetResult(p);
            };
            p.Exited += exited;
            // As above, a process that exits quickly may be gone before the handler is attached.
            if (p.HasExited)
            {
                // Run on the thread pool because the handler blocks on the reader events.
                Task.Run(() => exited(p, EventArgs.Empty));
            }

            return tcs.Task;
        }

        /// <summary>
        /// Reads one character at a time and reports each, so the parser sees partial lines as they
        /// arrive; EndOfStream blocks until data arrives or the stream closes.
        /// </summary>
        private static void StreamListener(object? sender, DoWorkEventArgs e)
        {
            EXERunContext hackContext = e.Argument as EXERunContext;
            char[] buff = new char[1];
            while (!hackContext.Stream.EndOfStream)
            {
                int ret = hackContext.Stream.Read(buff, 0, 1);
                hackContext.ReportCharacter(buff[0]);
            }

            // Signals the event that Run and the Exited handler wait on; it is reached only when
            // the stream hits its end.
            hackContext.MarkCompleted();
        }

        public static void OpenWebsite(string website)
        {
            // With shell execute, the URL is passed to the system's default handler rather than
            // run as a program.
            Process.Start(new ProcessStartInfo { FileName = website, UseShellExecute = true });
        }

        public static Process GetParentProcess()
        {
            if (!OperatingSystem.IsWindows())
                return GetParentProcess(Environment.ProcessId);
            return GetParentProcess(Process.GetCurrentProcess().Handle);
        }

        public static Process GetParentProcess(int id)
        {
            // Off Windows the parent id is the fourth field of /proc/<id>/stat, after the
            // parenthesised name.
            if (!OperatingSystem.IsWindows())
            {
                string stat = System.IO.File.ReadAllText($"/proc/{id}/stat");
                // Cutting after the last ')' allows for names that contain spaces or parentheses;
                // for "42 (my app) S 7 ..." the tail is "S 7 ...", and field 1 gives 7.
                return Process.GetProcessById(int.Parse(stat[(stat.LastIndexOf(')') + 2)..].Split(' ')[1]));
            }
            Process process = Process.GetProcessById(id);
            return GetParentProcess(process.Handle);
        }

        public static Process GetParentProcess(IntPtr handle)
        {
            ParentProcessUtilities pbi = new ParentProcessUtilities();
            int returnLength;
            // Information class 0 is the basic-information query, which fills in the parent id
            // among other fields.
            int status = ParentProcessUtilities.NtQueryInformationProcess(handle, 0, ref pbi, Marshal.SizeOf(pbi), out returnLength);
            // A nonzero status means the query failed, and it is raised as an exception rather
            // than returning null.
            if (status != 0)
                throw new Win32Exception(status);

            try
            {
                // Throws ArgumentException if no process has that id, as when the parent has
                // already exited; that case returns null.
                return Process.GetProcessById(pbi.InheritedFromUniqueProcessId.ToInt32());
            }
            catch (ArgumentException)
            {
                // not found
                return null;
            }
        }
    }
}
