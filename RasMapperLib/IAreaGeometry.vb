Imports System.Collections.Generic
Imports System.Runtime.InteropServices
''' <summary>
''' Use this interface when a region layer can be clipped out of a geometry layer and the geometry layer doesn't implicitly define which section of the geometry it
''' should use.
''' </summary>
<ComVisible(False)>
Public Interface IAreaGeometry

    ''' <summary>
    ''' Overloaded for a single point and for a whole polyline.
    ''' </summary>
    Function Contains(ByVal ptm As PointM) As Boolean
    Function Contains(ByVal pline As Polyline) As Boolean
    ''' <summary>
    ''' Each contained piece of the polyline is returned as a pair of Double values.
    ''' </summary>
    Function GetContainedSubsegments(ByVal polyline As Polyline) As List(Of Tuple(Of Double, Double))

End Interface
