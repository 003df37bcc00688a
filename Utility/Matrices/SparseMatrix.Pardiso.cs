/*
 * Declares P/Invoke bindings to the native Pardiso sparse direct solver: one class exposes pardiso
 * and the other pardisoinit, which fills the handle and iparm arrays for a matrix type before they
 * are passed to pardiso.
 */
namespace Utility.Matrices;

using System;
using System.Runtime.InteropServices;


/// The Pardiso native library interface
/// https://software.intel.com/en-us/mkl-developer-reference-c-pardiso
[System.Security.SuppressUnmanagedCodeSecurity]
sealed class PardisoNative
{
    const string mklrtdll = "C:\\Program Files (x86)\\Intel\\oneAPI\\mkl\\latest\\redist\\intel64\\mkl_rt.1.dll";

    /// <summary>
    /// Cdecl with exact spelling binds the unmangled export; handle and iparm are marshalled both
    /// ways so solver state carries across phase calls.
    /// </summary>
    [DllImport(mklrtdll, SetLastError = false, ExactSpelling = true, EntryPoint = "pardiso", CallingConvention = CallingConvention.Cdecl)]
    internal static extern int pardiso([In, Out] nint[] handle,
        ref int maxfct, ref int mnum, ref int mtype, ref int phase,
        ref int n, [In] Double[] a, [In] int[] ia, [In] int[] ja, [In] int[] perm, ref int nrhs,
        [In, Out] int[] iparm, ref int msglvl, [In, Out] Double[] b, [Out] Double[] x, ref int error);

    /// <summary>
    /// A private constructor keeps this static-only wrapper from being instantiated.
    /// </summary>
    private PardisoNative() {
    }
}

[System.Security.SuppressUnmanagedCodeSecurity]
sealed class PardisoInitNative
{
    const string mklrtdll = "C:\\Program Files (x86)\\Intel\\oneAPI\\mkl\\latest\\redist\\intel64\\mkl_rt.1.dll";

    [DllImport(mklrtdll, SetLastError = false, ExactSpelling = true, EntryPoint = "pardisoinit", CallingConvention = CallingConvention.Cdecl)]
    internal static extern int pardisoinit([In, Out] nint[] handle, ref int mtype, [In, Out] int[] iparm);

    private PardisoInitNative() {
    }
}
