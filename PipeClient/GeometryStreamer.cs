using System;
using System.IO;
using System.IO.Pipes;
using System.Runtime.InteropServices;
using System.Text;
using Utility.Systems;

namespace PipeClient
{
    /// <summary>
    /// Each launch starts its own server on a new random pipe name.
    /// </summary>
    public static class GeometryStreamer
    {
        public static GeometryProcessReader Launch()
        {
            var client = Client.StartRemoteServer(Guid.NewGuid().ToString(), "StreamGeometry");
            return new GeometryProcessReader(client);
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
    public class GeometryProcessReader:IDisposable
    {
        private NamedPipeClientStream _client;
        private BinaryReader _br;
        private BinaryWriter _bw;


        /// <summary>
        /// The reader and writer leave the pipe open so Dispose can close them in order and then
        /// the pipe.
        /// </summary>
        internal GeometryProcessReader(NamedPipeClientStream client)
        {
            _client = client;
            _br = new BinaryReader(client, Encoding.Default, true);
            _bw = new BinaryWriter(client, Encoding.Default, true);
        }

        /// <summary>
        /// Read a single geometry inside given filen
        /// </summary>
        public void ReadGeometry(string filename, IStreamableObject streamer)
        {
            // Ask for the geometry file through BinaryWriter.
            Pipe.WriteString(_bw, filename);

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
}
