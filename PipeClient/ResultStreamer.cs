using System;
using System.IO;
using System.IO.Pipes;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading.Tasks;
using Utility.Extensions;
using Utility.Systems;

namespace PipeClient
{
    /// <summary>
    /// Starts a result server on a new random pipe name and records its process id on the reader.
    /// </summary>
    public static class ResultStreamer
    {
        public static ResultProcessReader Launch()
        {
            int pid = 0;
            var client = Client.StartRemoteServer(Guid.NewGuid().ToString(), "StreamResult", out pid);
            // ServerPID is set after construction, so it reads 0 until this initializer has run.
            return new ResultProcessReader(client) { ServerPID = pid };
        }
    }

    /// <summary>
    /// Similar to a VBD or File Reader, this class encapsulates a connection
    /// to the server process created by main GARNEMEX-RAS.
    /// This allows users to host this connection and read data through it
    /// as regularly as they would like without ever having to reconnect or
    /// constantly start new processes. The process is start when loading the
    /// data set, and only shutdown when the data set is closed by the user.
    /// </summary>
    public class ResultProcessReader : IDisposable
    {
        public int ServerPID;

        private NamedPipeClientStream _client;
        private BinaryReader _br;
        private BinaryWriter _bw;


        internal ResultProcessReader(NamedPipeClientStream client)
        {
            _client = client;
            _br = new BinaryReader(client, Encoding.Default, true);
            _bw = new BinaryWriter(client, Encoding.Default, true);
        }

        /// <summary>
        /// Read a single result at the given filename
        /// </summary>
        public void ReadResult(string filename, IStreamableObject streamer)
        {
            // If the result file doesn't exist, there's nothing to do - leave.
            if (!File.Exists(filename))
                return;

            // Ask for the result file through BinaryWriter.
            _bw.WriteStringA(filename);

            // Have streamer read streams inside the client.
            streamer.StreamIn(_br);
        }


        public void Dispose()
        {
            // Here, we just write some junk to signify the client no longer needs
            // the server to send any more information, and it's time to close this process down.
            _bw.Write("-");
            _bw.Dispose();
            _br.Dispose();
            _client.Dispose();
        }


    }



    /// <summary>
    /// Has no launcher in this file; whoever creates it must set ServerPID.
    /// </summary>
    public class ResultProcessReaderAsync : IDisposable
    {
        public int ServerPID;
        private NamedPipeClientStream _client;
        private BinaryReader _br;
        private BinaryWriter _bw;


        internal ResultProcessReaderAsync(NamedPipeClientStream client)
        {
            _client = client;
            _br = new BinaryReader(client, Encoding.Default, true);
            _bw = new BinaryWriter(client, Encoding.Default, true);
        }


        public async Task ReadResultAsync(string filename, IStreamableObject streamer)
        {
            // If the result file doesn't exist, there's nothing to do - leave.
            if (!File.Exists(filename))
                return;

            // Ask for the result file through BinaryWriter.
            _bw.WriteStringA(filename);

            // Have streamer read streams inside the client async.
            await _client.ReadAsync(new byte[] {}, 0, 0);
            streamer.StreamIn(_br);
        }


        public void Dispose()
        {
            // Here, we just write some junk to signify the client no longer needs
            // the server to send any more information, and it's time to close this process down.
            _bw.Write("-");
            _bw.Dispose();
            _br.Dispose();
            _client.Dispose();
        }
    }
}
