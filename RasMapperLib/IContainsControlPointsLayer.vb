Imports Geospatial

''' <summary>
''' This interface is for layers that contain non-rendered control points referenced by terrain modification perimeters such as breaklines and rigidmeshes.
''' </summary>
<Runtime.InteropServices.ComVisible(False)>
Public Interface IContainsControlPointsLayer
    Function FeatureCount() As Integer
    ''' <summary>
    ''' idx selects the feature whose polyline is searched.
    ''' </summary>
    Function NearestPointOnPolyline(ByVal idx As Integer, ByVal pt As PointM) As PointOnPolyline
    Function GetElevPtTolerance(ByVal fid As Integer) As Single
    Function GetLayerValueAtPoint(pt As PointM, useObstructions As Boolean) As Single
    ''' <summary>
    ''' Returns a dictionary of Integer keys to points for one control-point feature id.
    ''' </summary>
    Function GetElevationChangingPointOnAllPerimeters(crtlPtFID As Integer) As Dictionary(Of Integer, PointM)
    ''' <summary>
    ''' Has the sender/args shape of an event handler, so it can be attached to a
    ''' feature-changed event.
    ''' </summary>
    Sub ControlPointsChanged(sender As Object, args As FeatureChangedEventArgs)

End Interface
