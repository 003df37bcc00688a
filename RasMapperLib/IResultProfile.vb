''' <summary>
''' Not a critical interface, simply useful for considering a layer a result layer since they are animating
''' </summary>
''' <remarks></remarks>
Public Interface IResultProfile

    ''' <summary>
    ''' Read and write access to the layer's result profile.
    ''' </summary>
    Property Profile() As ResultProfile

End Interface
