using System.Diagnostics;
using System.Runtime.Versioning;

namespace Utility.Extensions;


public static partial class ProcessExtensions {


    private static string FindIndexedProcessName(int pid) {
        // GetProcessById throws ArgumentException when no running process has this id.
        var processName = Process.GetProcessById(pid).ProcessName;
        var processesByName = Process.GetProcessesByName(processName);
        string? processIndexdName = null;
        return processIndexdName;
    }

    public static Process Parent(this Process process) {
        return FindPidFromIndexedProcessName(FindIndexedProcessName(process.Id));
    }
}
