''' <summary>
''' Two read-only geometry access contracts. One gives indexed access to segments. The other gives
''' indexed access to vertices, the first and last vertex, and the bounding extent.
''' </summary>
Public Interface ISegments
    Function SegmentCount() As Integer
    Function Segment(ByVal index As Integer) As SegmentM
End Interface

Public Interface IPoints

    ''' <summary>
    ''' Total number of vertices
    ''' </summary>
    ''' <returns></returns>
    Function PointMCount() As Integer

    Function PointM(ByVal index As Integer) As PointM

    Function FirstPointM() As PointM

    Function LastPointM() As PointM

    Function ComputeExtent() As Extent

End Interface
