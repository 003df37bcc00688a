/*
 * Starts a server process with the command "ImportMetRasterData", sends the import inputs over the
 * named pipe, then reads back a success flag and a summary message. Launch hands Compute to
 * Client.StartRemoteServer, which connects, runs Compute, disposes the pipe and then waits for the
 * server process to exit before returning the result.
 */
using System;
using System.IO;
using System.IO.Pipes;
using System.Runtime.InteropServices;
using System.Text;
using Utility.Systems;

namespace PipeClient
{
    public static class ImportMetData
    {
        public static MetImporterOutputs Launch(string pipeName, MetImporterInputs args)
        {
            // This overload calls WaitForExit after Compute returns, so Launch blocks until the
            // server process has ended, not just until the reply has been read.
            var outargs = Client.StartRemoteServer(pipeName, "ImportMetRasterData", client => Compute(client, args));
            return outargs;
        }

        private static MetImporterOutputs Compute(NamedPipeClientStream client, MetImporterInputs args)
        {
            MetImporterOutputs stream = new MetImporterOutputs();

            // leaveOpen is true so disposing the reader and writer leaves the pipe open; Client
            // owns the pipe and disposes it after Compute returns.
            using (BinaryReader br = new BinaryReader(client, Encoding.Default, true))
            using (BinaryWriter bw = new BinaryWriter(client, Encoding.Default, true))
            {
                // Write data to send:
                Pipe.WriteString(bw, args.OutputFilename);
                // The server reads these values in this exact order, so adding, removing or
                // reordering a write here breaks every read after it.
                Pipe.WriteString(bw, args.OutputDataset);
                Pipe.WriteString(bw, args.Variable);
                Pipe.WriteStringArray(bw, args.CandidateFiles);
                Pipe.WriteString(bw, args.SubDatasetName);
                Pipe.WriteString(bw, args.Title);

                // Pipe stuff isn't implemented everywhere..  this will throw a PNSE on Linux without the following guard.
                // See: https://learn.microsoft.com/en-us/dotnet/api/system.io.pipes.pipestream.waitforpipedrain?view=net-9.0
                if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
                    client.WaitForPipeDrain();

                // Process results:
                try
                {
                    return new MetImporterOutputs()
                    {
                        Success = br.ReadBoolean(),
                        Summary = br.ReadString()
                    };
                }
                catch (Exception ex)
                {
                    // Any exception while reading the reply, such as the pipe closing before both
                    // values arrive, becomes Success = false with the exception message instead of
                    // being thrown.
                    return new MetImporterOutputs()
                    {
                        Success = false,
                        Summary = ex.Message
                    };
                } 
            }            
        }
    }

    public class MetImporterInputs
    {
        public string OutputFilename;
        public string OutputDataset;
        public string Variable;
        public string[] CandidateFiles;
        public string SubDatasetName;
        public string Title;
    }

    public class MetImporterOutputs
    {
        public bool Success;
        public string Summary;
    }
}
