using System;
using System.IO;
using System.IO.Pipes;
using System.Diagnostics;

using Utility.Systems;

namespace PipeClient
{
    /// <summary>
    /// Main class for calling processes out in .NET Windows Server
    /// </summary>
    public static class Client
    {
        /// <summary>
        /// Read only when a server process is built; when false, the server starts with no console
        /// window and without shell execute.
        /// </summary>
        public static bool ShowServerConsoleWindow;
                
        public const string ServerExeName = "PipeServer.exe";

        /// <summary>
        /// When set, this overrides the default behavior of using the location of the client to infer the location of the server
        /// in the event that the two halves of this code are separate.
        /// </summary>
        public static string OverrideServerDirectory;

        /// <summary>
        /// Starts the server, connects to it, runs InitiateClient, then closes the pipe. Waits for
        /// the server to exit only when blockUntilExit is true.
        /// </summary>
        public static void RunRemote(string pipeName, string cmd, bool blockUntilExit, Action<NamedPipeClientStream> InitiateClient)
        {
            // Get our process ready to run:
            var server = GetServerProcess(pipeName, cmd);

            // Run it here:
            server.Start();

            // And initiate our client process.
            using (var client = Pipe.StartClientWaitConnection(pipeName))
            {
                // The pipe is disposed as soon as this returns, so InitiateClient must finish all
                // its reads and writes before returning.
                InitiateClient(client);
            }

            if (blockUntilExit)
            {
                server.WaitForExit();
            }
        }

        /// <summary>
        /// Like RunRemote, but never waits for the server; its process id is returned so the caller
        /// can track or stop it.
        /// </summary>
        public static void StartRemoteServer(string pipeName, string cmd, Action<NamedPipeClientStream> InitiateClient, out int procID)
        {
            // Get our process ready to run:
            var server = GetServerProcess(pipeName, cmd);

            // Run it here:
            server.Start();

            // And initiate our client process.
            using (var client = Pipe.StartClientWaitConnection(pipeName))
            {
                InitiateClient(client);
            }

            // Read after the pipe has closed; the process is still running here because nothing
            // has waited on it.
            procID = server.Id;
        }

        /// <summary>
        /// Blocks until the server exits, so whatever InitiateClient returns comes back only after
        /// the server process has ended.
        /// </summary>
        public static T StartRemoteServer<T>(string pipeName, string cmd, Func<NamedPipeClientStream, T> InitiateClient)
        {
            // Get our process ready to run:
            var server = GetServerProcess(pipeName, cmd);

            // Run it here:
            server.Start();

            // And initiate our client process.
            T stream;
            using (var client = Pipe.StartClientWaitConnection(pipeName))
            {
                stream = InitiateClient(client);
            }

            // The pipe is already closed here, so the server must end on its own once the exchange
            // is over or this call hangs.
            server.WaitForExit();

            return stream;
        }

        /// <summary>
        /// The caller owns the returned pipe and must dispose it. The server process is not tracked
        /// after it starts.
        /// </summary>
        public static NamedPipeClientStream StartRemoteServer(string pipeName, string cmd)
        {
            // Get our process ready to run:
            var server = GetServerProcess(pipeName, cmd);

            // Run it here:
            server.Start();

            // And initiate our client process.
            return Pipe.StartClientWaitConnection(pipeName);
        }

        public static NamedPipeClientStream StartRemoteServer(string pipeName, string cmd, out int PID)
        {
            // Get our process ready to run:
            var server = GetServerProcess(pipeName, cmd);

            // Run it here:
            server.Start();
            // Taken right after Start and before connecting, so the id is set even if the
            // connection wait fails afterwards.
            PID = server.Id;

            // And initiate our client process.
            return Pipe.StartClientWaitConnection(pipeName);
        }


        /// <exception cref="Exception"></exception>
        public static Process GetServerProcess(string pipeName, string cmd)
        {
            string dir;
            // An empty override counts as unset, so the server is looked for beside this assembly.
            if (string.IsNullOrEmpty(OverrideServerDirectory))
            {
                // Building Server name:
                dir = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
                Console.WriteLine("Current executing assembly Folder: " + dir);
            }
            else
            {
                dir = OverrideServerDirectory;
                Console.WriteLine("Server directory manual override: " + dir);
            }

            // Server Location:
            var server = Path.Combine(dir, ServerExeName);
            // Checked before building the process so a missing exe fails here with its full path,
            // not later at Start.
            if(!File.Exists(server))
            {
               throw new Exception("Server " + server + " was not found."); 
            }
            Console.WriteLine("Server: " + server);

            // Set up our Process
            var process = new Process();
            // The command and pipe name both travel as command-line arguments; the server must use
            // this pipe name for the client to connect.
            var info = new ProcessStartInfo(server, Pipe.FormatArgs(cmd, pipeName));
            process.StartInfo = info;

            // Usually, for debugging, we want the console to show up, so we default to showing it.
            // Client can override this based on their preference though.
            if (!ShowServerConsoleWindow)
            {
                // CreateNoWindow only takes effect when UseShellExecute is false, so the two are
                // set together.
                info.UseShellExecute = false;
                info.CreateNoWindow = true;
            }

            return process;
        }
    }
}
