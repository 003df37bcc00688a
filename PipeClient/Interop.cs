/*
 * Runs mesh generation in a separate server process started with the command "GenerateMesh".
 * Compute writes the geometry, perimeter, breakline and cell-point inputs to the pipe in a fixed
 * order, waits on Windows for the server to read them, then reads the cell, face-point, face and
 * face-internal-point arrays, size statistics and a status. Launch blocks until the server process
 * exits, because StartRemoteServer waits for it after Compute returns.
 */
using System;
using System.IO;
using System.IO.Pipes;
using System.Runtime.InteropServices;
using System.Text;
using Utility.Systems;

namespace PipeClient
{
    public static class GenerateMesh
    {
        public static MeshOutputs Launch(string pipeName, MeshInputs args)
        {
            var outargs = Client.StartRemoteServer(pipeName, "GenerateMesh", client => Compute(client, args));
            return outargs;
        }

        /// <summary>
        /// Reads and writes must follow the server's order field by field; a single mismatch shifts
        /// every later value and corrupts or stalls the exchange.
        /// </summary>
        private static MeshOutputs Compute(NamedPipeClientStream client, MeshInputs args)
        {
            MeshOutputs stream = new MeshOutputs();

            // The reader and writer leave the pipe open; it is disposed by Client once Compute
            // returns.
            using (BinaryReader br = new BinaryReader(client, Encoding.Default, true))
            using (BinaryWriter bw = new BinaryWriter(client, Encoding.Default, true))
            {
                // Write data to send:
                Pipe.WriteString(bw, args.GeomFilename);
                Pipe.WriteString(bw, args.GeomTitle);
                Pipe.WriteString(bw, args.MeshName);
                Pipe.WriteString(bw, args.MeshDate);
                bw.Write(args.ProgXLocation);
                bw.Write(args.ProgYLocation);
                // The flag goes over the wire as a 32-bit int, 1 for true and 0 for false, not as
                // a one-byte bool.
                bw.Write(Convert.ToInt32(args.IsSIUnits));

                Pipe.WriteArray(bw, args.PerimeterX);
                Pipe.WriteArray(bw, args.PerimeterY);
                Pipe.WriteArray(bw, args.BreaklinesStartIndex);
                Pipe.WriteArray(bw, args.BreaklineX);
                Pipe.WriteArray(bw, args.BreaklineY);

                // CellCount is sent as its own int ahead of the CellX and CellY arrays, separately
                // from whatever WriteArray writes for those arrays.
                bw.Write(args.CellCount);
                Pipe.WriteArray(bw, args.CellX);
                Pipe.WriteArray(bw, args.CellY);

                // Pipe stuff isn't implemented everywhere..  this will throw a PNSE on Linux without the following guard.
                // See: https://learn.microsoft.com/en-us/dotnet/api/system.io.pipes.pipestream.waitforpipedrain?view=net-9.0
                if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
                    client.WaitForPipeDrain();

                // Process results:
                try
                {
                    // Cell Face data
                    stream.CellFacesCount = Pipe.ReadArray<int>(br);        // Array of face counts for each cell
                    stream.CellFacesStartIndex = Pipe.ReadArray<int>(br);   // Start index for the per cell face list
                    stream.CellFaces = Pipe.ReadArray<int>(br);             // One large array of all faces.

                    // Face Point data
                    stream.FacePointX = Pipe.ReadArray<double>(br);
                    stream.FacePointY = Pipe.ReadArray<double>(br);
                    // Face-point perimeter flags use ReadArrayBool while face perimeter flags
                    // below use ReadArray<bool>, so the server has to write each in the form its
                    // helper expects.
                    stream.FacePointIsPerim = Pipe.ReadArrayBool(br);

                    // Face data
                    stream.FaceFPA = Pipe.ReadArray<int>(br);
                    stream.FaceFPB = Pipe.ReadArray<int>(br);
                    stream.FaceCellA = Pipe.ReadArray<int>(br);
                    stream.FaceCellB = Pipe.ReadArray<int>(br);
                    stream.FaceIsPerimeter = Pipe.ReadArray<bool>(br);

                    // Face Internal Point data
                    stream.FaceInternalStartIndex = Pipe.ReadArray<int>(br);
                    stream.FaceInternalCount = Pipe.ReadArray<int>(br);
                    stream.FaceInternalX = Pipe.ReadArray<double>(br);
                    stream.FaceInternalY = Pipe.ReadArray<double>(br);

                    // Statistics
                    stream.CellMaxIndex = br.ReadInt32();
                    stream.CellMaxSize = br.ReadSingle();
                    stream.CellMinSize = br.ReadSingle();
                    stream.CellAvgSize = br.ReadSingle();

                    // Status
                    stream.Status = br.ReadInt32();
                    stream.StatusMsg = Pipe.ReadString(br);
                    stream.BadPtCount = br.ReadInt32();
                    // BadPoints is read only when the count is nonzero; for a count of 0 nothing
                    // more is read and BadPoints stays null.
                    if (stream.BadPtCount != 0)
                        stream.BadPoints = Pipe.ReadArray<int>(br);
                }
                catch (OutOfMemoryException)
                {
                    // Only OutOfMemoryException is caught: partial results are discarded and
                    // Status is set to -1, while other exceptions, such as the pipe ending early,
                    // propagate out of Launch.
                    stream = new MeshOutputs();
                    stream.Status = -1;
                    stream.StatusMsg = "System ran out of memory.";
                }
            }

            // Returned after the reader and writer are disposed; the arrays are already in memory.
            return stream;
        }        
    }

    /// <summary>
    /// Inputs for GenerateMesh; Compute sends each field once, in the order they are declared here.
    /// </summary>
    public class MeshInputs
    {
        public string GeomFilename;
        public string GeomTitle;
        public string MeshName;
        public string MeshDate;
        public int ProgXLocation;
        public int ProgYLocation;

        public bool IsSIUnits;
        public double[] PerimeterX;
        public double[] PerimeterY;
        public int[] BreaklinesStartIndex;
        public double[] BreaklineX;
        public double[] BreaklineY;

        public int CellCount;
        public double[] CellX;
        public double[] CellY;
    }

    /// <summary>
    /// Filled in the order Compute reads them; after an out-of-memory failure every array is null
    /// and only Status and StatusMsg are set.
    /// </summary>
    public class MeshOutputs
    {
        public int[] CellFacesCount;
        public int[] CellFacesStartIndex;
        public int[] CellFaces;
        public double[] FacePointX;
        public double[] FacePointY;
        public bool[] FacePointIsPerim;
        public int[] FaceFPA;
        public int[] FaceFPB;
        public int[] FaceCellA;
        public int[] FaceCellB;
        public bool[] FaceIsPerimeter;
        public int[] FaceInternalStartIndex;
        public int[] FaceInternalCount;
        public double[] FaceInternalX;
        public double[] FaceInternalY;
        public int CellMaxIndex;
        public float CellMaxSize;
        public float CellMinSize;
        public float CellAvgSize;
        public int Status;
        public int BadPtCount;
        public int[] BadPoints;
        public string StatusMsg;
    }
}
