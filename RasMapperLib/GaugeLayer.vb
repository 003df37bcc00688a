' A point feature layer for gauges that adds a time-series attribute column and stores its points
' in the layer's HDF5 source file under a fixed group, which loading and saving both use.
Imports RasMapperLib.Functional
Imports H5Assist.VB

Public Class GaugeLayer
    Inherits PointFeatureLayer

    Public Const HDFGroupName As String = "//Gauges"

    Public Sub New()
        MyBase.New("Gauge Layer")
    End Sub

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub

    Protected Overloads Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' Appended after the base columns, so each gauge point can hold a TimeSeriesCollection.
        Me.AddAttributeColumn("Time Series Data", GetType(TimeSeriesCollection), Nothing, DataColumnViewState.FreeRange)
    End Sub

    Protected Overloads Overrides Sub LoadFeatureTable()
        MyBase.LoadFeatureTable()
        ' A missing file or a missing group is not an error; the table stays as the base class
        ' loaded it.
        If Not Me.SourceFileExists Then
            Return
        End If
        Try
            Using hdf As New H5Reader(Me.SourceFilename)
                If Not hdf.ExistsAsGroup(HDFGroupName) Then
                    Return
                End If
                HDF5Storage.ReadPointFeatures(Me, hdf, $"{HDFGroupName}/Point")
            End Using

        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Overloads Overrides Function SaveFeatureTable() As Boolean
        Using hdf As New H5Writer(Me.SourceFilename)
            ' The group is created before points are written to the "//Gauges/Point" path, the
            ' same path LoadFeatureTable reads.
            hdf.CreateGroup(HDFGroupName)
            HDF5Storage.WritePointFeatures(Me, hdf, $"{HDFGroupName}/Point")
        End Using
        Return True
    End Function
    
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True
End Class
