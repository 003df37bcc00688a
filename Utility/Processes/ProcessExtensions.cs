/*
 * Builds a new ProcessStartInfo with new arguments, copying only the file name, window,
 * shell-execute and output/error redirection settings from the source. Any other settings, such as
 * working directory or environment, start at their defaults.
 */
using System.Diagnostics;

namespace Utility.Processes;

public static class ProcessExtensions
{
    public static ProcessStartInfo CloneWith(this ProcessStartInfo psi, string args)
    {
        ProcessStartInfo startInfo = new ProcessStartInfo()
        {
            FileName = psi.FileName,
            CreateNoWindow = psi.CreateNoWindow,
            UseShellExecute = psi.UseShellExecute,
            RedirectStandardOutput = psi.RedirectStandardOutput,
            RedirectStandardError = psi.RedirectStandardError,
            Arguments = args,
        };
        return startInfo;
    }
}
