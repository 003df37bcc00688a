/*
 * Runs the GDAL and OGR command-line tools by building argument strings and passing them, with one
 * of the shared static ProcessStartInfo templates, to Run. Run starts the process, reads stdout
 * and stderr on two background workers, waits for both the exit and the end of both streams, and
 * returns the captured text through out parameters. The templates are shared static state, and
 * each one must name an executable before any wrapper that uses it is called. The two
 * GdalTranslate overloads that take a progress parser go through ProcessHelper.Run instead.
 * ReadWLD reads a six-line world file, and SafeAppend appends text to a file, retrying while the
 * file is locked.
 */
using OSGeo.GDAL;
using OSGeo.OGR;
using System;
using System.Linq;
using System.Text;
using System.Diagnostics;
using System.IO;
using System.Globalization;
using Utility.Extensions;
using System.ComponentModel;
using Utility.Strings;
using System.Threading;
using Utility.Processes;
using Utility.Progress;

namespace Geospatial.GDALAssist
{
    /// <summary>
    /// Somewhat flushed out model for calling the GDAL exetutables.
    /// </summary>
    public static class Executables
    {
        /// <summary>
        /// Run takes only FileName, CreateNoWindow, UseShellExecute and the two redirect flags from
        /// these templates. Settings such as a working directory or environment variables are not
        /// carried over.
        /// </summary>
        internal static ProcessStartInfo PsiWarp;
        internal static ProcessStartInfo PsiTranslate;
        internal static ProcessStartInfo PsiOgr;
        internal static ProcessStartInfo PsiGdalInfo;
        internal static ProcessStartInfo PsiOgrInfo;
        internal static ProcessStartInfo PsiAddo;
        internal static ProcessStartInfo PsiDem;
        internal static ProcessStartInfo PsiContour;
        internal static ProcessStartInfo PsiVRT;
        internal static ProcessStartInfo PsiRasterize;

        /// <summary>
        /// Makes GeoTIFF output as Float32, tiled, DEFLATE-compressed at level 1, with BigTIFF
        /// allowed. The trailing space lets file arguments follow directly.
        /// </summary>
        public const string RAS_TIFF_OUTPUT_ARGS = "-of GTIFF -ot Float32 -co TILED=YES -co COMPRESS=DEFLATE -co ZLEVEL=1 -co BIGTIFF=YES ";

        /// <summary>
        /// Blocks until the process has exited and both streams have been read to the end. The
        /// template must redirect both stdout and stderr, because StandardOutput and StandardError
        /// throw InvalidOperationException on a stream that isn't redirected.
        /// </summary>
        private static void Run(ProcessStartInfo GDALExe, string args, out string StdOut, out string StdErr, Action<char> StdOutReport,
            Action<char> StdErrReport, Action<Process> ProcessReport)            
        {
            using (Process exeProcess = new Process())
            {
                // A new ProcessStartInfo is built for each call, so setting Arguments never
                // changes the shared template, and concurrent calls don't overwrite each other's
                // arguments.
                exeProcess.StartInfo = new ProcessStartInfo
                {
                    FileName = GDALExe.FileName,
                    CreateNoWindow = GDALExe.CreateNoWindow,
                    UseShellExecute = GDALExe.UseShellExecute,
                    RedirectStandardOutput = GDALExe.RedirectStandardOutput,
                    RedirectStandardError = GDALExe.RedirectStandardError,
                    Arguments = args
                };

                
                // Each stream gets its own reader so that a full pipe buffer on one stream can't
                // stall the child process while the other stream is being read.
                BackgroundWorker worker1 = new BackgroundWorker();
                worker1.DoWork += stream_DoWork;
                BackgroundWorker worker2 = new BackgroundWorker();
                worker2.DoWork += stream_DoWork;

                //Create multiple thread to read the streamwriter of error and output individually to avoid thread locking.
                exeProcess.Start();

                // The process is handed to the caller right after it starts and before its output
                // is read, so the caller can watch or kill it while it runs.
                ProcessReport?.Invoke(exeProcess);
                    

                var swOut = new EXEContext(exeProcess.StandardOutput, StdOutReport);
                var swErr = new EXEContext(exeProcess.StandardError, StdErrReport);

                worker1.RunWorkerAsync(swOut);
                worker2.RunWorkerAsync(swErr);

                exeProcess.WaitForExit();


                // The process can exit before the readers have taken its last buffered output, so
                // this loop spins until both workers have set completed. Because the flag is
                // volatile, the loop sees each worker's write.
                do
                {
                    //wait for both to complete
                } while (!swOut.completed || !swErr.completed);


                // The builders are read only after both completed flags are set, which is when the
                // workers have stopped appending.
                StdOut = swOut.sb.ToString();
                StdErr = swErr.sb.ToString();
            }
        }

        /// <summary>
        /// Per-stream state passed to a worker: the reader, the buffer that collects the text, the
        /// done flag that Run polls, and an optional callback that receives each character.
        /// </summary>
        private class EXEContext
        {
            public StreamReader stream;
            public StringBuilder sb;
            public volatile bool completed;
            public Action<char> pr;

            public EXEContext(StreamReader sr, Action<char> ProgressReport)
            {
                this.stream = sr;
                this.sb = new StringBuilder();
                this.completed = false;
                pr = ProgressReport;
                    
            }
        }

        /// <summary>
        /// Without a callback, the stream is read line by line with AppendLine, which ends every
        /// line, including the last one, with Environment.NewLine. With a callback, the stream is
        /// read one character at a time, so progress dots reach the callback as they arrive rather
        /// than at the end of a line.
        /// </summary>
        private static void stream_DoWork(object sender, DoWorkEventArgs e)
        {
            EXEContext ec = (EXEContext)e.Argument;
            var ProgressReport = ec.pr;

            if (ProgressReport == null)
            {
                while (!ec.stream.EndOfStream)
                {
                    ec.sb.AppendLine(ec.stream.ReadLine());
                }
            }
            else
            {
                char[] ch = new char[1];
                while (!ec.stream.EndOfStream)
                {
                    ec.stream.Read(ch, 0, 1);
                    ec.sb.Append(ch[0]);
                    ProgressReport(ch[0]);
                }


            }
            // This is set only after the stream has ended, and it is the signal that releases
            // Run's wait loop.
            ec.completed = true;
        }



        /// <summary>
        /// The output VRT comes first, then every input file in quotes. For example, inputs
        /// {"a.tif","b.tif"} and output "o.vrt" give "o.vrt" "a.tif" "b.tif" -resolution highest
        /// -allow_projection_difference. An empty array leaves only the output and the options.
        /// </summary>
        public static void GdalBuildVRT(string[] InputFiles, string OutputVRTFile, out string StdOut, out string StdErr,
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            var argsPart = "";
            for (var k = 0; k < InputFiles.Length; k++)
            {
                argsPart += " \"" + InputFiles[k] + "\"";
            }

            var args = "\"" + OutputVRTFile + "\"" + argsPart + " -resolution highest -allow_projection_difference";           
                        
            Run(PsiVRT, args, out StdOut, out StdErr, StdOutReport, StdErrReport, SetProcess);
        }
        /// <summary>
        /// The inputs are read from a list file, and unlike the array overload this one does not
        /// add -allow_projection_difference.
        /// </summary>
        public static void GdalBuildVRT(string inputFileList, string OutputVRTFile, out string StdOut, out string StdErr, 
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            var args = "-input_file_list \"" + inputFileList + "\"";

            args += " \"" + OutputVRTFile + "\" -resolution highest";
            
            Run(PsiVRT, args, out StdOut, out StdErr, StdOutReport, StdErrReport, SetProcess);
        }
        public static void GdalBuildVRT(string args, out string StdOut, out string StdErr, 
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            Run(PsiVRT, args, out StdOut, out StdErr, StdOutReport, StdErrReport, SetProcess);
        }
        
        public static void GdalRasterize(string args, out string stdOut, out string stdErr, 
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            Run(PsiRasterize, args, out stdOut, out stdErr, StdOutReport, StdErrReport, SetProcess);
        }

        /// <summary>
        /// The interval is formatted with the invariant culture, so it always uses a dot decimal
        /// separator.
        /// </summary>
        public static void GdalContour(string InputFile, string OutputShpFile, float ContourLineDelta, ref string stdOut, ref string stdErr,
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            // For example, a delta of 2.5 gives "in.tif" "out.shp" -i 2.5, even when the current
            // culture uses a decimal comma.
            var args = "\"" + InputFile + "\" \"" + OutputShpFile + "\" -i " + ContourLineDelta.ToString(CultureInfo.InvariantCulture);

            GdalContour(args, out stdOut, out stdErr, StdOutReport, StdErrReport, SetProcess);
        }

        public static void GdalContour(string args, out string StdOut, out string StdErr, 
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            Run(PsiContour, args, out StdOut, out StdErr, StdOutReport, StdErrReport, SetProcess);
        }


        /// <summary>
        /// These gdaldem wrappers throw away the captured stdout and stderr. A caller that needs
        /// the tool's messages must call GdalDem with its own argument string.
        /// </summary>
        public static void GdalDemHillshade(string InputFile, string OutputFile, int Azimuth = 315, int Altitude = 45,
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            GdalDem("hillshade \"" + InputFile + "\" \"" + OutputFile + "\" -az " + Azimuth.ToString() + " -alt " + Altitude.ToString(), out var StdOut, out var StdErr, StdOutReport, StdErrReport, SetProcess);
        }
        public static void GdalDemSlope(string InputFile, string OutputFile, bool UsePercentSlope = false,
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            var percentTag = "";
            if (UsePercentSlope) { percentTag = " -p"; }
            // For example, UsePercentSlope = true gives slope "in" "out" -p. When it is false, no
            // flag is added and the default slope units are used.
            GdalDem("slope \"" + InputFile + "\" \"" + OutputFile + "\"" + percentTag, out var StdOut, out var StdErr, StdOutReport, StdErrReport, SetProcess);
        }

        public static void GdalDemAspect(string InputFile, string OutputFile, bool UseTrigonometric = false, bool UseZeroForFlat = false,
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            var TrigonometricTag = "";
            var ZeroForFlatTag = "";
            var MultiDirectionTag = "";

            if (UseTrigonometric) { TrigonometricTag = " -trigonometric"; }
            if (UseZeroForFlat) { ZeroForFlatTag = " -zero_for_flat"; }
            
            // The two flags combine. With both set, the suffix is " -trigonometric
            // -zero_for_flat", and with neither it is empty.
            MultiDirectionTag = TrigonometricTag + ZeroForFlatTag;

            GdalDem("aspect \"" + InputFile + "\" \"" + OutputFile + "\"" + MultiDirectionTag, out var StdOut, out var StdErr, StdOutReport, StdErrReport, SetProcess);
        }

        public static void GdalDemTRI(string InputFile, string OutputFile,
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            GdalDem("TRI \"" + InputFile + "\" \"" + OutputFile + "\"", out var StdOut, out var StdErr, StdOutReport, StdErrReport, SetProcess);
        }
        public static void GdalDemTPI(string InputFile, string OutputFile,
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            GdalDem("TPI \"" + InputFile + "\" \"" + OutputFile + "\"", out var StdOut, out var StdErr, StdOutReport, StdErrReport, SetProcess);
        }
        public static void GdalDemColor(string InputFile, string OutputFile, string ColorRampFile,
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            // color-relief takes its arguments in the order input, color file, output. The -alpha
            // option is placed before them.
            GdalDem("color-relief -alpha \"" + InputFile + "\" \"" + ColorRampFile + "\" \"" + OutputFile + "\"", out var StdOut, out var StdErr, StdOutReport, StdErrReport, SetProcess);
        }

        public static void GdalDem(string args, out string StdOut, out string StdErr, 
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            Run(PsiDem, args, out StdOut, out StdErr, StdOutReport, StdErrReport, SetProcess);
        }

        public static void GdalInfo(string args, out string StdOut, out string StdErr, 
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            Run(PsiGdalInfo, args, out StdOut, out StdErr, StdOutReport, StdErrReport, SetProcess);
        }

        public static void OgrInfo(string args, out string StdOut, out string StdErr, 
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            Run(PsiOgrInfo, args, out StdOut, out StdErr, StdOutReport, StdErrReport, SetProcess);
        }

        public static void Ogr2ogr(string args, out string StdOut, out string StdErr, 
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            Run(PsiOgr, args, out StdOut, out StdErr, StdOutReport, StdErrReport, SetProcess);
        }
        public static void GdalTranslate(string args, out string StdOut, out string StdErr, 
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            Run(PsiTranslate, args, out StdOut, out StdErr, StdOutReport, StdErrReport, SetProcess);
        }
        /// <summary>
        /// Goes through ProcessHelper.Run with a progress parser rather than through Run, so no
        /// stdout or stderr text is returned.
        /// </summary>
        public static void GdalTranslate(string args, GDALConsoleProgressParser reporter = null)
        {
            ProcessHelper.Run(PsiTranslate, args, reporter);
        }
        public static void GdalTranslate(string inFile, string outFile, GDALConsoleProgressParser reporter = null)
        {
            // For example, "in.tif" and "out.tif" give RAS_TIFF_OUTPUT_ARGS followed by "in.tif"
            // "out.tif".
            Executables.GdalTranslate(RAS_TIFF_OUTPUT_ARGS + " \"" + inFile + "\" \"" + outFile + "\"", reporter);
        }

        public static void GdalWarp(string args, out string StdOut, out string StdErr, 
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            Run(PsiWarp, args, out StdOut, out StdErr, StdOutReport, StdErrReport, SetProcess);
        }
        /// <summary>
        /// Filename is added in quotes, so a path with spaces stays one argument.
        /// </summary>
        public static void GdalAddo(string Filename, int[] OverviewLevels, bool CreateSeparateOVR, out string StdOut, out string StdErr,
            string Compression = "DEFLATE", Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            // Arguments are built in this order: the config option, then -ro, the resampling
            // method, the file and the levels. For example, "a.tif" with levels {2,4,8},
            // CreateSeparateOVR = true and the default compression give --config COMPRESS_OVERVIEW
            // DEFLATE -ro -r average "a.tif" 2 4 8.
            var args = "";

            // A null or empty Compression leaves out the whole --config pair.
            if (!string.IsNullOrEmpty(Compression))
            {
                args += "--config COMPRESS_OVERVIEW " + Compression + " ";
            }
            
            if (CreateSeparateOVR)
            {
                // With -ro the dataset is opened read-only, so gdaladdo writes the overviews to an
                // external .ovr file.
                args += "-ro ";
            }
            args += "-r average "; //AVERAGE
            args += "\"" + Filename + "\"";
            
            for (var k = 0; k < OverviewLevels.Length; k++)
            {
                args += " " + OverviewLevels[k].ToString();
            }

            GdalAddo(args, out StdOut, out StdErr, StdOutReport, StdErrReport, SetProcess);
        }

        public static void GdalAddo(string args, out string StdOut, out string StdErr,
            Action<char> StdOutReport = null, Action<char> StdErrReport = null, Action<Process> SetProcess = null)
        {
            Run(PsiAddo, args, out StdOut, out StdErr, StdOutReport, StdErrReport, SetProcess);
        }

        /// <summary>
        /// Reads the ESRI standard world file.
        /// 
        /// a = pixel dimension (usually positive, always > 0)
        /// b = rotation term
        /// c = rotation term
        /// d = pixel dimension (usually negative!, always < 0)
        /// e = x coordinate of upper left pixel center (NOT UL corner, so offset of half a pixel is to be accounted for when using this)
        /// f = y coordinate of upper left pixel center (NOT UL corner, so offset of half a pixel is to be accounted for when using this)
        /// </summary>
        /// <param name="worldfile">Filename.</param>
        /// <returns>Six doubles representing the 3x3 world transform matrix.</returns>
        public static double[] ReadWLD(string worldfile)
        {
            // Returns null if the file is missing and throws unless there are exactly six lines.
            // Each line is parsed with the invariant culture.
            double[] inputTransform = new double[6];
            string[] ws = null;
            if (File.Exists(worldfile))
            {
                ws = File.ReadAllLines(worldfile);
            }
            else
            {
                return null;

            }

            // Both too many and too few lines throw, and the message includes the whole file text.
            if (ws.Length > 6)
            {
                throw new Exception("Incorrect world file: " + File.ReadAllText(worldfile));
            }
            else if (ws.Length < 6)
            {
                throw new Exception("Incorrect world file: " + File.ReadAllText(worldfile));
            }
            else
            {
                for (int i = 0; i < ws.Length; i++)
                {
                    inputTransform[i] = Convert.ToDouble(ws[i], CultureInfo.InvariantCulture);
                }
            }

            return inputTransform;
        }

        /// <summary>
        /// The file is created if it is missing, because WaitForFile opens it with OpenOrCreate.
        /// The text is encoded as ASCII, and ASCIIEncoding replaces each non-ASCII character with
        /// '?'.
        /// </summary>
        internal static void SafeAppend(string filename, string text)
        {
            FileStream stream = WaitForFile(filename);
            //Reset the position to make sure it will append.
            stream.Position = stream.Length;
            byte[] bt = new ASCIIEncoding().GetBytes(text);
            stream.Write(bt, 0, bt.Length);
            stream.Close();
        }

        /// <summary>
        /// Retries opening the file every 10 ms, and any exception counts as a failed try. It
        /// throws once the 251st try has failed, after about 2.5 s. The returned stream is left
        /// open, and the caller must close it.
        /// </summary>
        private static FileStream WaitForFile(string pathName)
        {
            var count = 0;

            FileStream fs;
            while (true)
            {
                count += 1;
                try
                {
                    fs =
                        new FileStream(pathName, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read);
                    // Reading one byte checks that the stream is usable, and on an empty file it
                    // returns -1 without throwing. The read moves Position, which is why
                    // SafeAppend seeks to the end afterwards.
                    fs.ReadByte();
                    break;
                }
                catch
                {
                    if (count > 250)//2500ms
                    {
                        //This is for when a file handler somewhere keeps the shapefile open.
                        throw new Exception("File handles appear to have frozen");
                    }
                    Thread.Sleep(10);
                }
            }

            return fs;
        }

    }
}
