Imports Geospatial.GDALAssist
Imports Geospatial.Rasters
Imports H5Assist.VB
Imports Utility.Buffers
Imports Utility.Progress

Public Class ConstantMetLayer
	Inherits InterpolatedLayer
	Implements IMeteorologyLayer

	Public Property Value As Single
	Public Property OverrideProjection As Projection
	Public Property RasterInterpMode As InterpolationMode Implements IMeteorologyLayer.RasterInterpMode

	Public Property Ratio As Single = 1 Implements IMeteorologyLayer.Ratio

	Public Overrides ReadOnly Property Extent As Extent
		Get
			Return Extent.Infinite
		End Get
	End Property

	Public Sub New(layerName As String, value As Single)
		MyBase.New(layerName)
		Me.Value = value
	End Sub

	''' <summary>
	''' Resamples onto the values array. If values is null, or the array length does not match the count of the <paramref name="raster"/> it will be reinstantiated.
	''' </summary>
	''' <param name="raster">The raster geometry to match.</param>
	''' <param name="values">Values in the raster.</param>
	Public Overrides Function Resample(raster As RasterM, ByRef values As Single()) As Boolean
		If raster Is Nothing Then
			Return False
		End If

		' A matching-length array is reused and overwritten. Otherwise a new one replaces the
		' caller's reference through ByRef.
		If values Is Nothing OrElse values.Length <> raster.CellCount Then
			values = New Single(raster.CellCount - 1) {}
		End If

		' Every cell gets the scaled value. For example, Value 2 and Ratio 0.5 give 1.0 in each
		' cell.
		ArraySetAllVB(values, Me.Value * Me.Ratio)
		Return True
	End Function

	Public Function RasterizeSaveData(hdfFilename As String, folder As String, res As RASResults, Optional prog As ProgressReporter = Nothing) As Boolean Implements IMeteorologyLayer.RasterizeSaveData
		' A non-null reporter lets the catch block and the save calls report without null checks.
		If prog Is Nothing Then prog = ProgressReporter.None()
		Dim geoSimple = res.Geometry
		Dim rasterGeo As RasterM = Nothing
		Try
			Using h5 As New H5Writer(hdfFilename)
				If Not h5.ExistsAsGroup(folder) Then
					' This should actually be created when the mesh layer is compiled.
					h5.CreateGroup(folder)
				End If

				' Save the single timestamp of the constant layer
				Dim timestamp = {Date.MinValue.ToString("ddMMMyyyy HH:mm:ss.fff")}
				h5.WriteArray($"{folder}/Timestamp", timestamp)

				' There's probably a more clever way to do this. This will put the constant value in the file for purposes of "plugging in" to the
				' existing interpolation routines from RAS.
				Dim data(,) = {{Me.Value * Ratio}}
				' A 1x1 array holding the already-scaled value, paired with the single timestamp
				' written above.
				h5.WriteArray($"{folder}/Values", data)

				' Save a "raster" for internal purposes like the metadata extent.
				rasterGeo = New RasterM(1, 1, RasMapperLib.Extent.PracticallyInfinite)

				' Returning here still disposes the writer, and no metadata is saved for this
				' folder.
				If Not geoSimple.SampleElementsAndSave(h5, rasterGeo, Nothing, folder, prog) Then Return False
				MultiBandInterpolatedLayer.SaveMetadata(h5, folder, "Unknown", "Generic Met Data", rasterGeo, Nothing, prog)
			End Using
		Catch ex As Exception
			prog.ReportMessage($"Error processing data: {ex.Message}")
			Return False
		End Try

		Return True
	End Function

	Public Sub AlertTimeWindowChanged(startDt As Date, endDt As Date) Implements IMeteorologyLayer.AlertTimeWindowChanged
		' Do nothing
	End Sub

	Public Function GetTimeSeries(pt As PointM, ByRef values() As Single, ByRef times() As Date) As Boolean Implements IMeteorologyLayer.GetTimeSeries
		' A constant layer has no time series, so this always fails and leaves values and times
		' untouched.
		Return False
	End Function
End Class

Public Class MetPairedData
	Private ReadOnly _xValues As List(Of Single)
	Private ReadOnly _yValues As List(Of Single)

	Public ReadOnly Property TotalCount As Integer
		Get
			Return _xValues.Count
		End Get
	End Property

	Public ReadOnly Property XValues As List(Of Single)
		Get
			Return _xValues
		End Get
	End Property

	Public ReadOnly Property YValues As List(Of Single)
		Get
			Return _yValues
		End Get
	End Property

	Public ReadOnly Property XUnitString As String

	Public ReadOnly Property XDataType As String

	Public ReadOnly Property YUnitString As String

	Public ReadOnly Property YDataType As String

	Public Sub New(xvals As IList(Of Single), yvals As IList(Of Single), xUnits As String, xDataType As String, yUnits As String, yDataType As String)
		If xvals Is Nothing OrElse yvals Is Nothing Then Throw New ArgumentNullException()
		' ToList copies the inputs, so later changes to the caller's lists do not reach this
		' object.
		_xValues = xvals.ToList()
		_yValues = yvals.ToList()
		_XUnitString = xUnits
		_XDataType = xDataType
		_YUnitString = yUnits
		_YDataType = yDataType
	End Sub

End Class
