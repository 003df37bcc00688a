/*
 * Holds the Windows process basic information record and the ntdll NtQueryInformationProcess
 * import that fills it, so InheritedFromUniqueProcessId yields the parent process ID of the
 * queried process.
 */
using System.Runtime.InteropServices;

namespace Utility.Processes;

public struct ParentProcessUtilities
{
	// These members must match PROCESS_BASIC_INFORMATION
	internal nint Reserved1;
	internal nint PebBaseAddress;
	internal nint Reserved2_0;
	internal nint Reserved2_1;
	internal nint UniqueProcessId;
	internal nint InheritedFromUniqueProcessId;

	[DllImport("ntdll.dll")]
	public static extern int NtQueryInformationProcess(nint processHandle, int processInformationClass,
		ref ParentProcessUtilities processInformation, int processInformationLength, out int returnLength);
}
