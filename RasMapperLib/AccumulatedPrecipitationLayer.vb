' Wraps a reference precipitation layer as an accumulated view, so the extent and the profile list
' come from that layer. Both pass through TryCast, and so are Nothing when the reference is
' Nothing or lacks the needed type. The current profile is an integer index into the reference's
' profile list. Any index outside 0 to ProfileCount-1, including the -1 set by SetToMinProfile,
' counts as the null profile. Each change made through CurrentProfileIndex calls the overridable
' OnCurrentBandChanged hook.
Imports RasMapperLib.IO
Imports RasMapperLib.Mapping
Imports System.Drawing.Imaging

Public Class AccumulatedPrecipitationLayer
    Inherits Layer
    Implements IAnimatingLayer

    'Statics
    Public ReferencePrecipLayer As IPrecipitationLayer

    'Fields
    Protected _currentBandIndex As Integer = 0
    Private _raster As RasterM  'for larger raster that could not fit into memory
    Private _buffer As Single()


    'Properties
    Public Overrides ReadOnly Property Extent As Extent
        Get
            Return TryCast(ReferencePrecipLayer, Layer)?.Extent
        End Get
    End Property

#Region "Construction"
    Public Sub New(precipLayer As IPrecipitationLayer)
        MyBase.New("Precipitation (Accumulated)")
        Me.ReferencePrecipLayer = precipLayer
    End Sub
#End Region

#Region " Rendering "

    Public Sub EnsureDataLoaded()
    End Sub
    Private Sub RasterizeAccumulatedRatesInternal(raster As RasterM, endTime As Date, ByRef rasterBuffer As Single())
    End Sub
#End Region

#Region "IRasterLayer Interface"
    Private _CanProvideMinMax As Boolean = True
    Public ReadOnly Property CanProvideMinMax As Boolean Implements IAnimatingLayer.CanProvideMinMax
        Get
            Return _CanProvideMinMax
        End Get
    End Property
    Public ReadOnly Property IsMinProfile As Boolean Implements IAnimatingLayer.IsMinProfile
        Get
            Return _IsMinProfile
        End Get
    End Property
    Dim _IsMinProfile As Boolean = False
    Dim _IsMaxProfile As Boolean = False
    Public ReadOnly Property IsMaxProfile As Boolean Implements IAnimatingLayer.IsMaxProfile
        Get
            Return _IsMaxProfile
        End Get
    End Property

#End Region

#Region "IAnimatingLayer Interface"
    Private _CanAnimate As Boolean = True
    Public ReadOnly Property CanAnimate As Boolean
        Get
            Return _CanAnimate
        End Get
    End Property

    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            Return TryCast(ReferencePrecipLayer, IAnimatingLayer)?.AvailableProfiles
        End Get
    End Property
    Public ReadOnly Property ProfileCount As Integer
        Get
            If AvailableProfiles Is Nothing Then Return 0
            Return AvailableProfiles.Count
        End Get
    End Property
    Public ReadOnly Property CurrentProfileName As String
        Get
            EnsureDataLoaded()
            ' Returning "None" for the null profile keeps the index below from going out of range,
            ' e.g. at -1 after SetToMinProfile.
            If IsNullProfile Then Return "None"
            Return AvailableProfiles(_currentBandIndex)
        End Get
    End Property
    Public ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
        Get
            ' With 5 profiles, indices 0 to 4 are profiles; -1 or 5 are null.
            Return _currentBandIndex >= 0 AndAlso _currentBandIndex < ProfileCount
        End Get
    End Property
    Public ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            Return Not IsProfile
        End Get
    End Property
    Public Property CurrentProfileIndex As Integer
        Get
            Return _currentBandIndex
        End Get
        Set(value As Integer)
            ' No range check: any value is stored, and an out-of-range one just makes
            ' IsNullProfile true.
            _currentBandIndex = value
            OnCurrentBandChanged()
        End Set
    End Property
    Protected Overridable Sub OnCurrentBandChanged()
    End Sub
    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
        ' A Nothing list makes the null-conditional yield Nothing, which falls back to -1, and
        ' IndexOf also gives -1 for an unknown name; in both cases the index stays unchanged and
        ' the hook is not called.
        Dim index As Integer = If(AvailableProfiles?.IndexOf(profile), -1)
        If index <> -1 Then Me.CurrentProfileIndex = index
    End Sub
    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
        ' With zero profiles this sets -1, the same null profile that SetToMinProfile selects.
        Me.CurrentProfileIndex = ProfileCount - 1
    End Sub
    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
        Me.CurrentProfileIndex = -1
    End Sub

#End Region

End Class
