/*
 * Receives progress from another process over a named pipe and passes it on through this reporter.
 * The constructor starts a background worker that connects to the pipe and reads strings with
 * Pipe.ReadString for as long as the pipe stays connected. A string of the form "Progress=N", as
 * written by NamedPipeProgressServer, becomes a progress report, and any other string becomes a
 * message.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.IO.Pipes;
using System.Text;
using Utility.Logging;
using Utility.Systems;

namespace Utility.Progress
{
    public class NamedPipeProgressClient : ProgressReporter
    {
        public NamedPipeProgressClient(string pipeName)
        {
            // The worker is not kept in a field. Reports are raised on the worker's thread, so
            // handlers may be called from a thread other than the constructor's.
            var test = new BackgroundWorker();
            test.DoWork += ListenStream;
            test.RunWorkerAsync(pipeName);
        }
        private void ListenStream(object? sender, DoWorkEventArgs e)
        {
            // Any exception from connecting or reading ends the listener without notice, and no
            // further reports follow.
            try
            {
                using (NamedPipeClientStream client = new NamedPipeClientStream(e.Argument as string))
                {
                    // Connect is called with no timeout, so the worker waits until a server with
                    // this pipe name exists.
                    client.Connect();
                    using (BinaryReader reader = new BinaryReader(client, Encoding.Default, true))
                    {
                        while (client.IsConnected)
                        {
                            string pipeMessage = Pipe.ReadString(reader);

                            if (pipeMessage.StartsWith("Progress="))
                            {
                                string progString = pipeMessage.Substring("Progress=".Length);
                                int intProposal = 0;
                                // A "Progress=" string whose suffix is not an integer, such as
                                // "Progress=abc", is passed on whole as a message.
                                if (int.TryParse(progString, out intProposal))
                                {
                                    this.ReportProgress(intProposal);
                                }
                                else
                                {
                                    this.ReportMessage(pipeMessage);
                                }
                            }
                            else
                            {
                                this.ReportMessage(pipeMessage);
                            }
                        }
                    }
                }
            }catch(Exception)
            {
            }
        }
    }
}
