' Describes a gridded time series held in an HDF5 file, such as netCDF-4, that has root datasets
' x, y, z and time. The constructor reads what is cheap right away: time steps, attributes, the
' first three-dimensional variable's shape, type, and packing metadata, and the projection text.
' Bulk arrays are deferred behind delegates that take an open reader at call time.
' GetTransformedData then calls the raw-data delegate, takes one time slice, and applies fill,
' scale and offset. A caller must open a reader on SourceFilename and pass it in, because the
' reader used during loading is disposed before the constructor returns.
Imports H5Assist.VB
Imports Utility.Extensions

Public Class NetCDFDescription

    Public SourceFilename As String
    ''' <summary>
    ''' Minutes counted from 1970-01-01, read from /time; DateTimes holds the same steps as dates.
    ''' </summary>
    Public TimeInMinutes As Double()
    Public DateTimes As Date()
    Public Dimensions As String ' this a x y time dimension info for display
    Public DataType As String
    ''' <summary>
    ''' Set only when all four required datasets exist; otherwise these delegates stay Nothing. Each
    ''' reads its dataset from whatever reader it is given.
    ''' </summary>
    Public GetXLocations As Func(Of H5Reader, Double())
    Public GetYLocations As Func(Of H5Reader, Double())
    Public GetZLocations As Func(Of H5Reader, Double(,))
    Public GetRawDataAsDouble As Func(Of H5Reader, Double(,,))
    ''' <summary>
    ''' NoData, Offset and ScaleFactor use NaN to mean the attribute was not found or could not be
    ''' converted. GetTransformedData skips each step whose value is NaN.
    ''' </summary>
    Public NoData As Double
    Public Offset As Double
    Public ScaleFactor As Double
    Public TransformedData As List(Of Double(,))
    Public WKT As String
    ''' <summary>
    ''' Keyed by "X", "Y", "Z", "Time", the chosen three-dimensional dataset's name and "Spatial
    ''' Reference System". Each value is that dataset's attribute name-to-value map.
    ''' </summary>
    Public Attributes As Dictionary(Of String, Dictionary(Of String, Object))

    Sub New(filename As String)
        SourceFilename = filename
        ' All loading happens here, so a usable object exists only after construction. A missing
        ' or unsuitable file leaves the fields at their defaults instead of throwing.
        LoadFileInfo()
    End Sub

    Private Sub LoadFileInfo()
        ' These early returns, and those just below, leave every field unset. Callers can spot an
        ' unusable file by checking GetRawDataAsDouble or TimeInMinutes for Nothing.
        If String.IsNullOrEmpty(SourceFilename) Then Return
        If Not IO.File.Exists(SourceFilename) Then Return
        Try

            Using h5r As New H5Assist.VB.H5Reader(SourceFilename)

                Dim vars = h5r.GetDatasetNames("/")

                If Not vars.Contains("x") Then Return
                If Not vars.Contains("y") Then Return
                If Not vars.Contains("z") Then Return
                If Not vars.Contains("time") Then Return


                ' The lambdas capture only the dataset paths, not h5r. This lets them run later
                ' against a fresh reader after this Using block has closed its own.
                GetXLocations = New Func(Of H5Reader, Double())(Function(h5rRuntime)
                                                                    Dim result As Double() = Nothing
                                                                    h5rRuntime.ReadDataset("/x", result)
                                                                    Return result

                                                                End Function)


                GetYLocations = New Func(Of H5Reader, Double())(Function(h5rRuntime)
                                                                    Dim result As Double() = Nothing
                                                                    h5rRuntime.ReadDataset("/y", result)
                                                                    Return result

                                                                End Function)

                GetZLocations = New Func(Of H5Reader, Double(,))(Function(h5rRuntime)
                                                                     Dim result As Double(,) = Nothing
                                                                     h5rRuntime.ReadDataset("/z", result)
                                                                     Return result

                                                                 End Function)


                '' these are needed for the time list
                h5r.ReadDataset("/time", TimeInMinutes)

                ' DateTimes is sized to match TimeInMinutes, so index i in one matches index i in
                ' the other.
                ReDim DateTimes(TimeInMinutes.Length - 1)

                Dim startDate As New Date(1970, 1, 1)
                For i = 0 To TimeInMinutes.Length - 1
                    ' Example: a time value of 90 becomes 1970-01-01 01:30. Fractional minutes
                    ' carry through to seconds.
                    DateTimes(i) = startDate.AddMinutes(TimeInMinutes(i))
                Next

                Attributes = New Dictionary(Of String, Dictionary(Of String, Object))
                Attributes.Add("X", h5r.ReadAllAttributes("/x"))
                Attributes.Add("Y", h5r.ReadAllAttributes("/y"))
                Attributes.Add("Z", h5r.ReadAllAttributes("/z"))
                Attributes.Add("Time", h5r.ReadAllAttributes("/time"))

                For Each dset In h5r.GetDatasetNames("/")
                    ' Only the first dataset with three dimensions is used; Exit For stops the
                    ' search. Its axes are taken as time first, then two grid axes, which is how
                    ' GetTransformedData slices it.
                    If h5r.GetDatasetNDims(dset) = 3 Then

                        Dim dims = h5r.GetDatasetDimensions(dset)
                        ' Builds a display string; for example, dimensions {24, 100, 200} give "24
                        ' x 100 x 200".
                        Me.Dimensions = ""
                        For i = 0 To dims.Length - 1
                            If i = dims.Length - 1 Then
                                Me.Dimensions &= dims(i).ToString
                            Else
                                Me.Dimensions &= dims(i).ToString & " x "
                            End If
                        Next

                        TryParseMetadata(h5r, dset, Me.Offset, Me.ScaleFactor, Me.NoData)
                        ' The lambda captures dset, so later calls read this same variable. Each
                        ' call also refreshes DataType and the packing fields.
                        GetRawDataAsDouble = New Func(Of H5Reader, Double(,,))(Function(runtimeH5Reader As H5Reader) Me.TryReadAsDouble(runtimeH5Reader, dset))

                        Attributes.Add(dset, h5r.ReadAllAttributes(dset))


                        Dim t = h5r.GetDatasetType(dset)
                        If t Is GetType(Single) Then
                            Me.DataType = "Single"
                        ElseIf t Is GetType(Byte) Then
                            Me.DataType = "Byte"
                        ElseIf t Is GetType(Short) Then
                            Me.DataType = "Short"
                        ElseIf t Is GetType(Integer) Then
                            Me.DataType = "Integer"
                        ElseIf t Is GetType(Long) Then
                            Me.DataType = "Long"
                        ElseIf t Is GetType(Double) Then
                            Me.DataType = "Double"
                        Else
                            Me.DataType = "Unknown"
                        End If
                        Exit For

                    End If
                Next

                ' Without a crs dataset, WKT stays Nothing. Returning here still disposes the
                ' reader through Using.
                If Not vars.Contains("crs") Then Return

                Dim a = h5r.ReadAllAttributes("/crs")
                Attributes.Add("Spatial Reference System", a)

                Dim wkt As Object = Nothing
                a.TryGetValue("crs_wkt", wkt)
                ' Stores the crs_wkt attribute as text, or Nothing when the attribute is absent.
                Me.WKT = If(wkt IsNot Nothing, wkt.ToString, Nothing)

            End Using

        Catch e As Exception
            ' Rethrows the original exception with its stack trace intact. The reader has already
            ' been disposed by the Using block.
            Throw
        End Try
    End Sub

    Private Sub TryParseMetadata(h5r As H5Reader, dset As String, ByRef offset As Double, ByRef scaleFactor As Double, ByRef noData As Double)

        ' Resetting to NaN first means a value from an earlier call never survives when this
        ' dataset lacks the attribute.
        offset = Double.NaN
        scaleFactor = Double.NaN
        noData = Double.NaN

        Dim dims = h5r.GetDatasetDimensions(dset)

        Dim atts = h5r.ReadAllAttributes(dset)

        For Each item In atts

            Try
                If item.Key.RoughlyEquals("add_offset") Then
                    Dim val = item.Value
                    ' Attributes may come back as one-element arrays, so the first element is
                    ' taken as the scalar value.
                    If TypeOf val Is Array Then
                        val = CType(val, Array).GetValue(0)
                    End If

                    If TypeOf val Is String Then
                        ' String-valued attributes are skipped, and the field keeps NaN. Continue
                        ' For also skips the remaining checks for this same attribute.
                        Continue For
                    End If
                    ' This is a late-bound conversion from Object to Double. A value that cannot
                    ' convert throws, and the Catch below puts the field back to NaN.
                    offset = val
                End If
            Catch ex As Exception
                offset = Double.NaN
            End Try

            Try
                If item.Key.RoughlyEquals("_FillValue") Then
                    Dim val = item.Value
                    If TypeOf val Is Array Then
                        val = CType(val, Array).GetValue(0)
                    End If
                    If TypeOf val Is String Then
                        Continue For
                    End If
                    noData = val
                End If
            Catch ex As Exception
                noData = Double.NaN
            End Try

            Try
                If item.Key.RoughlyEquals("scale_factor") Then
                    Dim val = item.Value
                    If TypeOf val Is Array Then
                        val = CType(val, Array).GetValue(0)
                    End If
                    If TypeOf val Is String Then
                        Continue For
                    End If
                    scaleFactor = val
                End If
            Catch ex As Exception
                scaleFactor = Double.NaN
            End Try

        Next

    End Sub

    Private Function TryReadAsDouble(h5r As H5Reader, dset As String) As Double(,,)

        Dim dims = h5r.GetDatasetDimensions(dset)
        ' Returns Nothing for datasets that are not three-dimensional. GetTransformedData would
        ' then fail on raw.
        If dims.Length <> 3 Then Return Nothing
        Dim atts = h5r.ReadAllAttributes(dset)
        For Each item In atts

            Try
                If item.Key.RoughlyEquals("add_offset") Then
                    ' Assigns the raw attribute value directly, with no array unwrapping or string
                    ' check. If the conversion throws, the error is swallowed and the field keeps
                    ' its previous value.
                    Offset = item.Value
                End If
            Catch ex As Exception

            End Try

            Try
                If item.Key.RoughlyEquals("_FillValue") Then
                    NoData = item.Value
                End If
            Catch ex As Exception

            End Try

            Try
                If item.Key.RoughlyEquals("scale_factor") Then
                    ScaleFactor = item.Value
                End If
            Catch ex As Exception

            End Try
        Next

        ' Allocated from the dataset's own extents, so each typed copy below fits index for index.
        Dim result As Double(,,) = New Double(dims(0) - 1, dims(1) - 1, dims(2) - 1) {}

        Dim v = h5r.GetDatasetType(dset)
        If v Is GetType(Single) Then
            Me.DataType = "Single"
            Dim dt As Single(,,) = Nothing
            h5r.ReadDataset(dset, dt)
            For t1 = 0 To dt.GetLength(0) - 1
                For t2 = 0 To dt.GetLength(1) - 1
                    For t3 = 0 To dt.GetLength(2) - 1
                        ' Widens each element to Double; values are not scaled or masked yet.
                        result(t1, t2, t3) = dt(t1, t2, t3)
                    Next
                Next
            Next
        ElseIf v Is GetType(Byte) Then
            Me.DataType = "Byte"
            Dim dt As Byte(,,) = Nothing
            h5r.ReadDataset(dset, dt)
            For t1 = 0 To dt.GetLength(0) - 1
                For t2 = 0 To dt.GetLength(1) - 1
                    For t3 = 0 To dt.GetLength(2) - 1
                        result(t1, t2, t3) = dt(t1, t2, t3)
                    Next
                Next
            Next
        ElseIf v Is GetType(Short) Then
            Me.DataType = "Short"
            Dim dt As Short(,,) = Nothing
            h5r.ReadDataset(dset, dt)
            For t1 = 0 To dt.GetLength(0) - 1
                For t2 = 0 To dt.GetLength(1) - 1
                    For t3 = 0 To dt.GetLength(2) - 1
                        result(t1, t2, t3) = dt(t1, t2, t3)
                    Next
                Next
            Next
        ElseIf v Is GetType(Integer) Then
            Me.DataType = "Integer"
            Dim dt As Integer(,,) = Nothing
            h5r.ReadDataset(dset, dt)
            For t1 = 0 To dt.GetLength(0) - 1
                For t2 = 0 To dt.GetLength(1) - 1
                    For t3 = 0 To dt.GetLength(2) - 1
                        result(t1, t2, t3) = dt(t1, t2, t3)
                    Next
                Next
            Next
        ElseIf v Is GetType(Long) Then
            Me.DataType = "Long"
            Dim dt As Long(,,) = Nothing
            h5r.ReadDataset(dset, dt)
            For t1 = 0 To dt.GetLength(0) - 1
                For t2 = 0 To dt.GetLength(1) - 1
                    For t3 = 0 To dt.GetLength(2) - 1
                        result(t1, t2, t3) = dt(t1, t2, t3)
                    Next
                Next
            Next
        ElseIf v Is GetType(Double) Then
            Me.DataType = "Double"
            ' A Double dataset is read straight into the destination, with no copy.
            h5r.ReadDataset(dset, result)
        Else
            ' For an unrecognised element type, the array is returned as allocated, with every
            ' element zero.
            Me.DataType = "Unknown"
        End If


        Return result

    End Function

    Public Function GetTransformedData(h5r As H5Reader, pfIdx As Integer) As Double(,)

        'General function to apply no data, offset and scale transforms to the data

        Dim raw As Double(,,) = GetRawDataAsDouble(h5r)

        Dim t As Double(,) = New Double(raw.GetLength(1) - 1, raw.GetLength(2) - 1) {}

        For i = 0 To raw.GetLength(1) - 1
            For j = 0 To raw.GetLength(2) - 1
                ' pfIdx selects the time step along the first axis. It must lie between 0 and
                ' raw.GetLength(0) - 1, or the indexing throws.
                t(i, j) = raw(pfIdx, i, j)
            Next
        Next

        Dim hasnodata = Not Double.IsNaN(Me.NoData)
        Dim hasOffset = Not Double.IsNaN(Me.Offset)
        Dim hasScale = Not Double.IsNaN(Me.ScaleFactor)

        ' With no metadata at all, the slice comes back as the raw stored values.
        If Double.IsNaN(Me.NoData) AndAlso Double.IsNaN(Me.Offset) AndAlso Double.IsNaN(Me.ScaleFactor) Then Return t

        For i = 0 To raw.GetLength(1) - 1
            For j = 0 To raw.GetLength(2) - 1
                Dim v = t(i, j)
                ' Fill cells are matched exactly and left as their raw fill value, never scaled or
                ' offset, so callers can still recognise them.
                If hasnodata AndAlso v = Me.NoData Then Continue For

                'apply offset/scale factor to data if needed
                If hasScale Then
                    v *= Me.ScaleFactor
                End If
                If hasOffset Then
                    ' The offset is added after scaling, e.g. raw 10, offset 2, scale 0.5 gives
                    ' 10 * 0.5 + 2 = 7.
                    v += Me.Offset
                End If
                t(i, j) = v
            Next
        Next

        Return t
    End Function

End Class
