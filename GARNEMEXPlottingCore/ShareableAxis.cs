namespace GARNEMEX.Plotting.Core
{
    /// <summary>
    /// Steal from <see cref="Axis"/> and other method for determining ShareableAxis to not be dependent on library
    /// </summary>
    public enum ShareableAxis
    {
        /// <summary>
        /// The first three values equal Axis values, so X, Y and Z convert directly between the two
        /// enums.
        /// </summary>
        X = Axis.X,
        Y = Axis.Y,
        Z = Axis.Z,
        /// <summary>
        /// Values from Contextual onward continue after Z; None is placed apart at 255.
        /// </summary>
        Contextual = Axis.Z + 1,
        Both,
        XY,
        XZ,
        YZ,
        None = 255
    }
}
