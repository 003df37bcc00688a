namespace Geospatial.IO
{
    /// <summary>
    /// Represents the options to create or open a file specifying the form of read/write access.
    /// </summary>
    public enum ReadWriteMode
    {
        /// <summary>
        /// Specifies read and write access to a file.
        /// </summary>
        ReadWrite = 0,

        /// <summary>
        /// Specifies read only access.
        /// </summary>
        ReadOnly = 1,

        /// <summary>
        /// Specifies write only access to a file.
        /// </summary>
        WriteOnly = 2,
    }
}
