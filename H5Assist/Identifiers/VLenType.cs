using System.Runtime.InteropServices;

namespace H5Assist.Identifiers
{
    /// <summary>
    /// Defines memory structure for variable length HDF5 data types.
    /// </summary>
    [StructLayout (LayoutKind.Explicit)]
    public struct VLenType
    {
        /// <summary>
        /// Memory offset in bytes of the this type object (8-byte int) to read into block memory copy
        /// </summary>
        [FieldOffset (0)]
        public nint Length;

        /// <summary>
        /// This offset assumes 8-byte native integers. On a 32-bit process the fields would not
        /// follow each other.
        /// </summary>
        [FieldOffset (8)]
        public nint Pointer;
    }	
}
