using System;
using System.IO;
using System.IO.Pipes;
using System.Runtime.InteropServices;
using System.Text;
using Utility.Systems;

namespace PipeClient
{

    /// <summary>
    /// Each reader gets its own server process on a random pipe name, opened on one file and
    /// dataset.
    /// </summary>
    public static class ReadHDF5
    {
        public static H5ProcessReader Launch(string h5File, string h5Dset)
        {
            var client = Client.StartRemoteServer(Guid.NewGuid().ToString(), "ReadHDF5");
            return new H5ProcessReader(client, h5File, h5Dset);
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
    public class H5ProcessReader:IDisposable
    {
        private NamedPipeClientStream _client;
        private BinaryReader _br;
        private BinaryWriter _bw;
        private string _file;
        private string _dataset;


        /// <summary>
        /// The file and dataset are sent at once, so the server is bound to that dataset for the
        /// life of this reader.
        /// </summary>
        internal H5ProcessReader(NamedPipeClientStream client, string h5File, string h5Dset)
        {
            _client = client;
            _br = new BinaryReader(client, Encoding.Default, true);
            _bw = new BinaryWriter(client, Encoding.Default, true);
            _file = h5File;
            _dataset = h5Dset;

            // Always Process These Two Messages Right Away:
            Pipe.WriteString(_bw, _file);
            Pipe.WriteString(_bw, _dataset);
        }

        /// <summary>
        /// Read a specified amount of rows starting at specified row number.
        /// This can be used to extract subsets of data from larger data sets.
        /// </summary>
        public float[] ReadRows(int rowNumber, int rowCount)
        {
            // Ask for row number and count through BinaryWriter:
            // we expect 2 values - both ints.
            _bw.Write(rowNumber);
            // Each request is the two ints rowNumber then rowCount; the reply is one float array.
            // Example: (100, 10) asks for 10 rows starting at row 100.
            _bw.Write(rowCount);
            return Pipe.ReadArray<float>(_br);
        }


        public void Dispose()
        {
            // Here, we just write some junk to signify the client no longer needs
            // the server to send any more information, and it's time to close this process down.
            _bw.Write(-1);
            _bw.Dispose();
            _br.Dispose();
            _client.Dispose();
        }
    }
}
