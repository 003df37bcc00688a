Imports System.Collections.Generic
Imports System.Runtime.InteropServices
''' <summary>
''' This interface handles all styles of animating inlcuding volume, dss, and raster layers
''' </summary>
''' <remarks>
''' The base capability of an animating layer is to SetToMinProfile or other profile equivalents.
''' </remarks>
<ComVisible(False)>
Public Interface IAnimatingLayer

    ''' <summary>
    ''' Callers can check this before asking a layer for a minimum or maximum profile.
    ''' </summary>
    ReadOnly Property CanProvideMinMax As Boolean
    ReadOnly Property IsProfile() As Boolean
    ReadOnly Property IsMinProfile() As Boolean
    ReadOnly Property IsMaxProfile() As Boolean
    ReadOnly Property IsNullProfile() As Boolean
    ReadOnly Property AvailableProfiles() As IList(Of String)
    ''' <summary>
    ''' Takes a profile name as a string, the same type that AvailableProfiles lists.
    ''' </summary>
    Sub TrySetProfile(ByVal profile As String)
    Sub SetToMaxProfile()
    Sub SetToMinProfile()

End Interface

''' <summary>
''' Does not inherit IAnimatingLayer. A layer that needs both must implement both.
''' </summary>
Public Interface IAnimatingLayer2

    ReadOnly Property AnimationContext As AnimationContext

End Interface

''' <summary>
''' An animating layer that can also give velocities (result maps of velocity).
''' </summary>
Public Interface IVelocityLayer
    Inherits IAnimatingLayer

    ReadOnly Property CanProvideVelocity As Boolean

End Interface
