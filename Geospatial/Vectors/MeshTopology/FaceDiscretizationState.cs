namespace Geospatial.Vectors.MeshTopology
{
    /// <summary>
    /// This state is needed to enable partial discretization
    /// </summary>
    public enum FaceDiscretizationState
    {
        //all edges are free to discretize
        FREE=0,
        //all edges are already discretized and are fitted to constraints
        DISCRETIZED=1,
        //all edges are already discretized and are kept fixed through adaptation
        FIXED=2
    }


}
