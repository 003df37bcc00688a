/*
 * Starts a server process with the command "Mapper" and sends it a file path and an XML string
 * over the named pipe; neither Launch overload waits for the server to exit.
 */
using System.IO;
using System.IO.Pipes;
using System.Text;
using Utility.Systems;

namespace PipeClient
{
    public static class StartRasMapper
    {
        public static void Launch(string pipeName, string rasmapFile, string xml)
        {
            // blockUntilExit is false, so this returns once both strings are written.
            Client.RunRemote(pipeName, "Mapper", false, client => RunClient(client, rasmapFile, xml));
        }

        public static void Launch(string pipeName, string rasmapFile, string xml, out int procID)
        {
            // Same exchange, but also reports the server's process ID.
            Client.StartRemoteServer(pipeName, "Mapper", client => RunClient(client, rasmapFile, xml), out procID);
        }

        private static void RunClient(NamedPipeClientStream client, string rasmapFile, string xml)
        {
            using (BinaryReader br = new BinaryReader(client, Encoding.Default, true))
            using (BinaryWriter bw = new BinaryWriter(client, Encoding.Default, true))
            {
                // Write data to send:
                Pipe.WriteString(bw, rasmapFile);
                Pipe.WriteString(bw, xml);
            }
        }
    }
}
