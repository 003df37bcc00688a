/*
 * Finds a process's parent by rewriting its id as its name plus its position among same-named
 * processes, then resolving that name back to a process whose Id goes to
 * Processes.ProcessHelper.GetParentProcess.
 */
using System.Diagnostics;
using System.Runtime.Versioning;

namespace Utility.Extensions;


public static partial class ProcessExtensions {


    private static string FindIndexedProcessName(int pid) {
        var processName = Process.GetProcessById(pid).ProcessName;
        var processesByName = Process.GetProcessesByName(processName);
        string? processIndexdName = null;
        // Position 0 gets the bare name and later ones a suffix, e.g. the third match becomes
        // "name#2"; the result stays null if no match has the pid.
        for (int i = 0; i < processesByName.Length && processIndexdName == null; i++)
            if (processesByName[i].Id == pid)
                processIndexdName = i == 0 ? processName : processName + "#" + i;
        return processIndexdName;
    }

    /// <summary>
    /// The parent of the process named "name" or "name#k", the k-th process of that name.
    /// </summary>
    private static Process FindPidFromIndexedProcessName(string indexedProcessName) {
        string[] parts = indexedProcessName.Split('#');
        int index = parts.Length > 1 ? int.Parse(parts[1]) : 0;
        return Processes.ProcessHelper.GetParentProcess(Process.GetProcessesByName(parts[0])[index].Id);
    }

    public static Process Parent(this Process process) {
        return FindPidFromIndexedProcessName(FindIndexedProcessName(process.Id));
    }
}
