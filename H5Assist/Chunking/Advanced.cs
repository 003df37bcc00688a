using System.Runtime.InteropServices;

namespace H5Assist.Chunking
{
    /// <summary>
    /// Direct wrappers for HDF5 C API calls for reading chunks from native HDF5 library.
    /// </summary>
    /// <remarks>For more information see:<para></para>
    /// http://www.hdfgroup.org/HDF5/doc/RM/ADVR/DirectChunkIO.html</remarks>
	public static class Advanced
    {
        #region Wrappers (for read_chunk in H5DO)

        /// <summary>
        /// Chunked read from HDF directly into memory.
        /// </summary>
        /// <param name="dset_id">Identifier of the dataset to read from.</param>
        /// <param name="dxpl_id">Identifier of the dataset transfer property list.</param>
        /// <param name="filter_mask">Filter mask of the chunk being read.  (see HDF5 documentation for specifics)</param>
        /// <param name="offset">Position of the chunk within a dataset expressed as multidimensional indices.</param>
        /// <param name="buf">Buffer in memory to hold the read chunk.</param>
        [DllImport("hdf5_hl", CallingConvention = CallingConvention.Cdecl, EntryPoint = "H5DOread_chunk"),
        System.Security.SuppressUnmanagedCodeSecurity,
        System.Security.SecuritySafeCritical]	// enables calls from WinForms to HDF5 DLL
        public static extern int read_chunk(long dset_id, long dxpl_id,
            [MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0)] ulong[] offset,
            ref uint filter_mask, nint buf);

        /// <summary>
        /// Chunked write from memory directly into HDF.
        /// </summary>
        /// <param name="dset_id">Identifier of the dataset to write to.</param>
        /// <param name="dxpl_id">Identifier of the dataset transfer property list.</param>
        /// <param name="filter_mask">Filters to be applied while writing the chunk.  (see HDF5 documentation for specifics)</param>
        /// <param name="offset">Position of the chunk within a dataset expressed as multidimensional indices.</param>
        /// <param name="data_size">Size of the actual chunk to be written.</param>
        /// <param name="buf">Buffer in memory containing the chunk to be written to HDF5 file.</param>
        [DllImport("hdf5_hl", CallingConvention = CallingConvention.Cdecl, EntryPoint = "H5DOwrite_chunk"),
        System.Security.SuppressUnmanagedCodeSecurity,
        System.Security.SecuritySafeCritical]	// enables calls from WinForms to HDF5 DLL
        public static extern int write_chunk(long dset_id, long dxpl_id, uint filter_mask,
           [MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0)] ulong[] offset,
            nint data_size, nint buf);

        #endregion Wrappers (for read_chunk in H5DO)
	}
}
