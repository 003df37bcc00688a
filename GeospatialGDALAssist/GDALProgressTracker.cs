/*
 * Turns GDAL's streamed progress text, such as 0...10...20, into percentages, one character at a
 * time. It keeps the last four characters, newest first, and reports a value when they form two
 * dots followed by two digits.
 */
using System;
using Utility.Strings;

namespace Geospatial.GDALAssist
{
    public class GDALProgressTracker
    {
        char[] GDALRecentChars;
        bool has10Happened = false;
        
        public GDALProgressTracker()
        {            
            GDALRecentChars = new char[4];
            GDALRecentChars[0] = ' ';
            GDALRecentChars[1] = ' ';
            GDALRecentChars[2] = ' ';
            GDALRecentChars[3] = ' ';            

        }
        public int? ParseGDALStdOut(char c)
        {
            GDALRecentChars[3] = GDALRecentChars[2];
            GDALRecentChars[2] = GDALRecentChars[1];
            GDALRecentChars[1] = GDALRecentChars[0];
            GDALRecentChars[0] = c;            

            if (GDALRecentChars[3] == '.' &&
                GDALRecentChars[2] == '.' &&
                char.IsNumber(GDALRecentChars[1]) &&
                char.IsNumber(GDALRecentChars[0]))
            {

                int val = System.Convert.ToInt32(System.Convert.ToString(GDALRecentChars[1]) + System.Convert.ToString(GDALRecentChars[0]));
                if (val > 19)
                    has10Happened = true;

                // In ...100 the characters "..10" match first, so once a value above 19 has been
                // seen, a later 10 is reported as 100. For example, 90...100 reports 90 and then
                // 100, and the flag is reset for the next run.
                if (val == 10 && has10Happened)
                {
                    val = 100;
                    has10Happened = false;
                }

                return val;
            }

            return null;
        }
    }
}
