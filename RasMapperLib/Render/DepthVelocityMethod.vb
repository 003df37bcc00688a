' Derived hydraulic quantities that are combined from depth and velocity.
Namespace Render
    Public Enum DepthVelocityMethod
        DepthTimesVelocity
        DepthTimesVelocitySquared
        EnergyDepth
        EnergyElevation
        Froude
    End Enum

End Namespace
