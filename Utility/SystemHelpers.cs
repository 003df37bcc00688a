using System.Collections.Concurrent;
using System.Runtime.Loader;
using System.Security.Cryptography;

namespace Utility
{
    /// <summary>
    /// Contains functions that interface with system-level operations.
    /// </summary>
    public static class SystemHelpers
    {

        /// <summary>
        /// Opens a system browser to a specific URL. The URL is handed to the 
        /// operating system shell, which opens it with the browser registered 
        /// in the operating system. 
        /// </summary>
        /// <param name="url">The URL to open in the default browser.</param>
        public static void LaunchBrowser(string url)
        {
            // UseShellExecute must be true for a URL. Without the shell, FileName is treated as an
            // executable path and the start fails.
            var startInfo = new System.Diagnostics.ProcessStartInfo
            {
                FileName = url,
                WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden,
                UseShellExecute = true,
                CreateNoWindow = true,
            };

            System.Diagnostics.Process.Start(startInfo);
        }
    }
}
