''' <summary>
''' Mutable holder for the current mouse-hover state, hovered feature, insert segment, initial point
''' and HasControl flag, all cleared on construction.
''' </summary>
Public Class MouseHoverAction

    Public State As MouseHoverState
    Public HoveredFeature As SelectedFeature
    Public InsertSegment As SegmentM
    Public InitialPoint As PointM
    Public HasControl As Boolean

    Public Sub New()
        State = MouseHoverState.None
        InitialPoint = Nothing
        InsertSegment = Nothing
        HoveredFeature = Nothing
        HasControl = False
    End Sub

End Class
