using GARNEMEX.Plotting.SciChart2D.DataModel;
using System.Collections.Generic;
using System.IO;

namespace GARNEMEX.Plotting.SciChart2D.Serialization
{
    /// <summary>
    /// Helper class for reading line data from tab-separated data files
    /// </summary>
    public static class ParseRasData
    {
        public static Dictionary<string, List<SciLineData>> ParseLineDataFromFiles(params string[] fileNames)
        {
            Dictionary<string, List<SciLineData>> headerToLines = new Dictionary<string, List<SciLineData>>();
            foreach (var fileName in fileNames)
            {
                // The file name is the key, so a repeated name is parsed once; names that differ
                // only in spelling of the same path are read twice.
                if (!headerToLines.ContainsKey(fileName))
                {
                    headerToLines.Add(fileName, ParseLineDataFromFile(fileName));
                }
            }

            return headerToLines;
        }

        private static List<SciLineData> ParseLineDataFromFile(string fileName)
        {
            var file = new FileInfo(fileName);
            // Reads with StreamReader's default UTF-8 detection, and disposal of the stream also
            // closes the file.
            string fileContents = "";
            using (var f = file.OpenRead())
            {
                fileContents = new StreamReader(f).ReadToEnd();
            }

            return ParseLineData(fileContents);
        }

        public static List<SciLineData> ParseLineData(string lineData)
        {
            List<SciLineData> lines = new List<SciLineData>();
            List<RasData> rasDataList = new List<RasData>();
            // Splits on "\r\n", "\n" or "\r" line endings. Empty strings are kept, and lines with
            // fewer tabs than the first one are still passed on.
            string[] allLines = lineData.Split(new string[] {"\r\n", "\n", "\r"}, System.StringSplitOptions.None);
            bool isFirstLine = true;
            foreach (string line in allLines)
            {
                // The first line only sets how many lines exist; it is then still processed below
                // like every other line.
                if (isFirstLine)
                {
                    AddRasData(line, rasDataList);
                    isFirstLine = false;
                }

                ProcessLine(line, rasDataList);
            }

            foreach (RasData rasData in rasDataList)
            {
                var line = rasData.BuildLineData();
                // Lines for which BuildLineData returns null are left out, so the result can hold
                // fewer lines than column pairs.
                if (line != null)
                {
                    lines.Add(line);
                }
            }

            return lines;
        }

        /// <summary>
        /// each Line is a list of X and Y pairs.  Total number of lines will be half of this list
        /// </summary>
        /// <param name="line"></param>
        /// <param name="rasDataList"></param>
        private static void AddRasData(string line, List<RasData> rasDataList)
        {
            // Tab-separated fields divided by two; e.g. 5 fields gives 2 lines and the odd field
            // is ignored.
            var numberOfLines = line.Split('\t').Length / 2;
            for (int i = 0; i < numberOfLines; i++)
            {
                rasDataList.Add(new RasData());
            }
        }

        private static void ProcessLine(string line, List<RasData> rasDataList)
        {
            var lines = line.Split('\t');
            // Stops before a trailing unpaired field. Any later line with more pairs than the
            // first line indexes past rasDataList and throws ArgumentOutOfRangeException.
            for (int i = 0; i < lines.Length - 1; i+=2) //these lines are broken up into X-Y pairs separated by a tab
            {
                var x = lines[i];
                var y = lines[i + 1];
                rasDataList[i / 2].AddLine($"{x}\t{y}");
            }
        }
    }
}
