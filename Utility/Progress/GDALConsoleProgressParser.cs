/*
 * Turns a stream of standard-output characters in a dotted progress format into percent values.
 * Each character shifts into a four-character window, and a value is reported whenever the window
 * reads two dots followed by two digits.
 */
using System;

namespace Utility.Progress
{
    public class GDALConsoleProgressParser: ConsoleProgressParser
    {
        private Char[] GDALRecentChars;
        private bool has10Happened;
        public GDALConsoleProgressParser()
        {
            // Spaces start the window empty, so nothing can match until four characters have
            // arrived.
            GDALRecentChars = new Char[4];
            GDALRecentChars[0] = ' ';
            GDALRecentChars[1] = ' ';
            GDALRecentChars[2] = ' ';
            GDALRecentChars[3] = ' ';

        }
        public override void ReportStdOut(char c) {
            base.ReportStdOut(c);
            var prog = ParseGDALStdOut(c);
            if(prog != null)
            {
                ReportProgress(prog.Value);
            }
        }
        private int? ParseGDALStdOut(char c)
        {
            this.GDALRecentChars[3] = this.GDALRecentChars[2];
            this.GDALRecentChars[2] = this.GDALRecentChars[1];
            this.GDALRecentChars[1] = this.GDALRecentChars[0];
            this.GDALRecentChars[0] = c;

            if (this.GDALRecentChars[3] == '.' && this.GDALRecentChars[2] == '.' && Char.IsNumber(this.GDALRecentChars[1]) && Char.IsNumber(this.GDALRecentChars[0]))
            {
                int guess = Convert.ToInt32(Convert.ToString(this.GDALRecentChars[1]) + Convert.ToString(this.GDALRecentChars[0]));
                // Only two digits are captured, so 100 arrives as "..10" and looks like 10. Once a
                // value above 19 has been seen, a later 10 is taken as 100 and the flag resets.
                // For example, "..90" sets the flag and a following "..10" yields 100.
                if (guess > 19)
                {
                    this.has10Happened = true;
                }
                if (guess == 10 && this.has10Happened)
                {
                    guess = 100;
                    this.has10Happened = false;
                }
                return guess;
            }
            return null;
        }
    }
}
