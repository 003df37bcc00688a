''' <summary>
''' TIN layer that shows the M surface of a cross section interpolation surface as a virtual,
''' read-only view. SourceLayer returns the interpolation surface, and Geometry comes from it
''' through a null-conditional, so it is Nothing without a surface. The constructor switches on the
''' "TIN Plot M Surface" plot option so the M values are drawn. The HDF load and save methods are
''' empty and the group and count attribute names are empty strings, so this layer is not persisted
''' on its own.
''' </summary>
Public Class InterpolationSurfaceMLayer : Inherits TinFeatureLayer : Implements IGeometryLayer, IVirtualFeatureLayer

    Private _CanEdit As Boolean = False

    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return _CanEdit
        End Get
    End Property

    Private _interpSurface As RASXSInterpolationSurface

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _interpSurface?.Geometry
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Interpolation M"
        End Get
    End Property

    Public ReadOnly Property Layer As FeatureLayer
        Get
            Return Me
        End Get
    End Property
    Public ReadOnly Property SourceLayer As FeatureLayer Implements IVirtualFeatureLayer.SourceLayer
        Get
            Return _interpSurface
        End Get
    End Property

    Public ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property CountAttributeName As String Implements IVirtualFeatureLayer.CountAttributeName
        Get
            Return ""
        End Get
    End Property

    Shared ReadOnly InterpolationMDefaultValues() As Double = New Double() {-2, -1, 0, 1, 2}

    Sub New(xsSurface As RASXSInterpolationSurface)
        MyBase.New("Interpolation M")
        _interpSurface = xsSurface

        SelectedPlotOptions("TIN Plot M Surface") = True
    End Sub

    Public Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable

    End Sub
    Public Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable

    End Sub

End Class
