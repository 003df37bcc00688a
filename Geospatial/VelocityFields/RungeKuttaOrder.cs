namespace Geospatial.VelocityFields
{
    /// <summary>
    /// The number gives the integration order; only orders 1, 2 and 4 are members.
    /// </summary>
    public enum RungeKuttaOrder { RK1, RK2, RK4, Euler = RK1, Two = RK2 } // RK3 is not currently implemented
}
