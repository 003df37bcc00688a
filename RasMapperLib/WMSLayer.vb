' Defines an image layer for Web Map Service imagery. Whether it can render depends on the shared
' SRS projection. Its extent is unbounded, so zooming to the layer is turned off.
Imports Geospatial

Public Class WMSLayer
    Inherits ImageLayer

    Public Overrides ReadOnly Property CanZoomToLayer As Boolean = False

    Public Sub New()
        MyBase.New("Web Map Service")
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub

    ''' <summary>
    ''' Sets ErrorMessage according to whether an SRS file name was given, and clears it when a
    ''' projection is available.
    ''' </summary>
    Private Function CanRender() As Boolean
        If SharedData.SRSProjection Is Nothing Then
            If SharedData.SRSFilename = "" Then
                ErrorMessage = "Error loading WMS imagery - SRS Projection not specifed."
            Else
                ErrorMessage = "Error loading WMS imagery - SRS Projection file: '" & SharedData.SRSFilename & "' not found."
            End If
            Return False
        Else
            ErrorMessage = ""
            Return True
        End If
    End Function

#Region "Not Used"
    ''' <summary>
    ''' Returns an infinite extent because the layer has no fixed bounds.
    ''' </summary>
    Public Overrides ReadOnly Property Extent As Extent
        Get
            Return Extent.Infinite
        End Get
    End Property
#End Region

End Class
