''' <summary>
''' Implements the animating-layer contract for a NetCDF raster, where the profiles are the file's
''' timestamps read through NetCDFDescription. EnsureFileInfo builds that description once per
''' layer, and each profile name query goes through it. Resampling is left to the base class
''' whatever index is selected. TrySetProfile, SetToMaxProfile and SetToMinProfile all reset the
''' selection to the null profile.
''' </summary>
Public Class NetCDFRasterLayer
    Inherits InterpolatedLayer
    Implements IAnimatingLayer

    ''' <summary>
    ''' -1 marks the null profile, and a new layer starts there.
    ''' </summary>
    Private _currentIndex As Integer = -1
    Private _layers As List(Of String)

    Private _CanProvideMinMax As Boolean = False
    Public ReadOnly Property CanProvideMinMax As Boolean Implements IAnimatingLayer.CanProvideMinMax
        Get
            Return _CanProvideMinMax
        End Get
    End Property

    Private _CanAnimate As Boolean = True
    Public ReadOnly Property CanAnimate As Boolean
        Get
            Return _CanAnimate
        End Get
    End Property

    Private _IsMinProfile As Boolean = False
    Private _IsMaxProfile As Boolean = False
    Public ReadOnly Property IsMinProfile As Boolean Implements IAnimatingLayer.IsMinProfile
        Get
            Return _IsMinProfile
        End Get
    End Property
    Public ReadOnly Property IsMaxProfile As Boolean Implements IAnimatingLayer.IsMaxProfile
        Get
            Return _IsMaxProfile
        End Get
    End Property

    Public ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            Return _currentIndex = -1
        End Get
    End Property

    Public ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
        Get
            Return _currentIndex <> -1
        End Get
    End Property

    Public Property CurrentProfileIndex As Integer
        Get
            Return _currentIndex
        End Get
        Set(value As Integer)
            ' Setting this runs no change hook and does no range check.
            _currentIndex = value
        End Set
    End Property

    Public ReadOnly Property CurrentProfileName As String
        Get
            EnsureFileInfo()
            ' An index past the timestamp count also reports None. AvailableProfiles rebuilds the
            ' full name list on each call, so this lookup formats every timestamp.
            If _currentIndex = -1 OrElse _currentIndex >= _fileDesc.DateTimes.Count Then
                Return "None"
            End If
            Return AvailableProfiles(_currentIndex)
        End Get
    End Property


    ''' <summary>
    ''' Gets a list of available profile names.
    ''' </summary>
    ''' <value>The available profile names.</value>
    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            EnsureFileInfo()
            ' Profile names are each timestamp's default ToString, so they follow the current
            ' culture.
            Return _fileDesc.DateTimes.Select(Function(dt) dt.ToString()).ToList()
        End Get
    End Property

    Private _fileDesc As NetCDFDescription
    Sub New()
        MyBase.New("NetCDF Layer")
    End Sub

    Sub New(filename As String)
        MyBase.New("NetCDF Layer", filename)
    End Sub

    Sub New(layername As String, filename As String)
        MyBase.new(layername, filename)
    End Sub

    Private Sub EnsureFileInfo()
        If _fileDesc Is Nothing Then
            _fileDesc = New NetCDFDescription(SourceFilename)
        End If
    End Sub

    Public Overrides Function Resample(raster As RasterM, ByRef values() As Single) As Boolean
        Return MyBase.Resample(raster, values)
    End Function

    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
        ' The requested name is ignored; the layer always returns to the null profile.
        _currentIndex = -1
    End Sub

    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
        _currentIndex = -1
    End Sub

    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
        _currentIndex = -1
    End Sub


End Class
