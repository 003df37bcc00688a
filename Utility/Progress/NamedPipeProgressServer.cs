/*
 * Sends this reporter's progress and messages to a client process over a named pipe. Each report
 * first makes sure a client is attached, waiting briefly if none is, and writes only when one is
 * connected. Reports made while no client is connected are dropped. Progress goes out as the text
 * "Progress=N", which NamedPipeProgressClient parses back into a number.
 */
using System;
using System.IO;
using System.IO.Pipes;
using System.Text;
using Utility.Logging;
using Utility.Systems;

namespace Utility.Progress
{
    public class NamedPipeProgressServer : ProgressReporter, IDisposable
    {
        private NamedPipeServerStream _server;
        public NamedPipeProgressServer(string pipeName)
        {
            // The pipe is created with the default options, which allow a single server instance,
            // so only one client can be connected at a time.
            _server = new NamedPipeServerStream(pipeName);
        }
        protected override void OnMessageReported(Utility.Logging.Message msg)
        {
            base.OnMessageReported(msg);
            if (this.AttemptServerConnection())
            {
                // leaveOpen is true, so disposing the writer after each message does not close the
                // pipe.
                using (BinaryWriter writer = new BinaryWriter(_server, Encoding.Default, true))
                {
                    Pipe.WriteString(writer, msg.EvaluatedMessage);
                }
            }
        }
        protected override void OnProgressReported(int prog)
        {
            base.OnProgressReported(prog);
            if (this.AttemptServerConnection())
            {
                using (BinaryWriter writer = new BinaryWriter(_server, Encoding.Default, true))
                {
                    Pipe.WriteString(writer, "Progress=" + prog);
                }
            }
        }

        private bool AttemptServerConnection()
        {
            if (!_server.IsConnected)
            {
                // The wait is capped at 10 milliseconds, so a report never blocks long when no
                // client is listening.
                _server.WaitForConnectionAsync().Wait(10);
            }
            return _server.IsConnected;
        }
        /// <summary>
        /// Disconnect is called only while a client is connected; the pipe is disposed in every case.
        /// </summary>
        public void Dispose()
        {
            try
            {
                if (_server.IsConnected)
                {
                    _server.Disconnect();
                }
            }
            finally
            {
                _server.Dispose();
            }
        }
    }
}
