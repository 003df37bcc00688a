Option Explicit On
Option Strict On
Option Infer Off

Imports Geospatial
Imports Utility.Extensions

''' <summary>
''' A histogram class used to compute the histogram and quantiles of a set of values
''' </summary>
Public Class Histogram

    Private _minimum As Double
    ''' <summary>
    ''' Minimum plus half a bin, so that CInt's rounding in BinIndex selects the bin containing the
    ''' value.
    ''' </summary>
    Private _min_offset As Double
    Private _maximum As Double
    Private _delta As Double
    Private _increment As Double
    ''' <summary>
    ''' Precomputed so BinIndex can multiply instead of divide. When minimum equals maximum it is
    ''' infinite but never used, because BinIndex then returns the first or last bin.
    ''' </summary>
    Private _invIncrement As Double
    ''' <summary>
    ''' Actually area per bin
    ''' </summary>
    Private _bin() As Double
    ''' <summary>Computes a histogram from provided values</summary>
    Public Shared Function ComputeFrom(values() As Single, binCt As Integer, Optional ignoreNoData As Boolean = True) As Histogram
        ' Each value adds an area of 1, so bins hold counts. If every value is skipped, the
        ' minimum stays Double.MaxValue, the maximum stays Double.MinValue, and all bins stay
        ' zero.
        Dim min As Double = Double.MaxValue
        Dim max As Double = Double.MinValue
        Dim i As Integer
        Dim value As Single
        For i = 0 To values.Length - 1
            value = values(i)
            If ignoreNoData AndAlso value = -9999.0F Then Continue For
            min = Math.Min(value, min)
            max = Math.Max(value, max)
        Next
        Dim h As New Histogram(min, max, binCt)
        For i = 0 To values.Length - 1
            value = values(i)
            If ignoreNoData AndAlso value = -9999.0F Then Continue For
            h.AddArea(value, 1)
        Next
        Return h
    End Function


    ''' <summary>Returns true if the contents of the histogram are null (resized to 0)</summary>
    Public Function IsNull() As Boolean
        If _bin.IsNullOrEmpty() Then Return True
        Return False
    End Function

    ''' <summary>Returns a null histogram</summary>
    Public Shared Function NullHistogram() As Histogram
        ' Zero bins, so the increment is 0/0, which is NaN.
        NullHistogram = New Histogram(0, 0, New Integer() {}, 0)
    End Function

    ''' <summary>Creates a new unitialized Histogram</summary>
    Public Sub New(binCount As Integer)
        ' Only the bins are allocated. The range fields stay zero until Reset is called.
        ReDim Preserve _bin(binCount - 1)
    End Sub

    ''' <summary>Creates a new Histogram</summary>
    ''' <param name="minimum">Minimum value encompassed by histogram</param>
    ''' <param name="maximum">Maximum value encompassed by histogram</param>
    Public Sub New(minimum As Double, maximum As Double)
        _minimum = minimum
        _maximum = maximum
        _delta = _maximum - _minimum
        ReDim Preserve _bin(255)
        ' For example, minimum 0, maximum 10 and 256 bins give an increment of 0.0390625.
        _increment = (_maximum - _minimum) / _bin.Count
        _invIncrement = 1 / _increment
        _min_offset = _minimum + _increment * 0.5
    End Sub

    ''' <summary>Creates a new Histogram</summary>
    ''' <param name="minimum">Minimum value encompassed by histogram</param>
    ''' <param name="maximum">Maximum value encompassed by histogram</param>
    ''' <param name="binCount">Number of bins in histogram</param>
    Public Sub New(minimum As Double, maximum As Double, binCount As Integer)
        _minimum = minimum
        _maximum = maximum
        _delta = _maximum - _minimum
        ReDim Preserve _bin(binCount - 1)
        _increment = (_maximum - _minimum) / _bin.Count
        _invIncrement = 1 / _increment
        _min_offset = _minimum + _increment * 0.5
    End Sub

    ''' <summary>Creates a new Histogram</summary>
    ''' <param name="minimum">Minimum value encompassed by histogram</param>
    ''' <param name="maximum">Maximum value encompassed by histogram</param>
    ''' <param name="bins">Array of bin values in cell counts</param>
    ''' <param name="areaPerCell">Area for each cell</param>
    Public Sub New(minimum As Double, maximum As Double, bins() As Integer, areaPerCell As Double)
        _minimum = minimum
        _maximum = maximum
        _delta = _maximum - _minimum
        ReDim Preserve _bin(bins.Count - 1)
        _increment = (_maximum - _minimum) / _bin.Count
        _invIncrement = 1 / _increment
        _min_offset = _minimum + _increment * 0.5
        Dim index As Integer
        For index = 0 To bins.Count - 1
            ' Bins store area, so 12 cells with an area per cell of 4.0 give 48.
            _bin(index) = bins(index) * areaPerCell
        Next
    End Sub

    ''' <summary>Resets the histogram with the given minimum and maximum values</summary>
    ''' <param name="minimum">Minimum value encompassed by histogram</param>
    ''' <param name="maximum">Maximum value encompassed by histogram</param>
    ''' <remarks>The number of bins stays the same</remarks>
    Public Sub Reset(minimum As Double, maximum As Double)
        _minimum = minimum
        _maximum = maximum
        _delta = _maximum - _minimum
        ' The bin count is kept and all areas are cleared.
        Array.Clear(_bin, 0, _bin.Count)
        _increment = (_maximum - _minimum) / _bin.Count
        _invIncrement = 1 / _increment
        _min_offset = _minimum + _increment * 0.5
    End Sub

    ''' <summary>Adds an area corresponding to a given value to the histogram</summary>
    ''' <param name="value">Value that is used to determine the bin which receives the area</param>
    ''' <param name="area">Area to be added</param>
    Public Sub AddArea(value As Double, area As Double)
        ' Values outside the range go into the first or last bin.
        _bin(BinIndex(value)) += area
    End Sub

    ''' <summary>Adds an area corresponding to a given value to the histogram</summary>
    ''' <param name="binIndex">The bin to receive the area</param>
    ''' <param name="area">Area to be added</param>
    Public Sub AddArea(binIndex As Integer, area As Double)
        ' There is no range check; an index outside the bins throws.
        _bin(binIndex) += area
    End Sub

    ''' <summary>Adds a triangle with given area to the histogram</summary>
    ''' <param name="area">Area of the triangle</param>
    ''' <param name="v0">Triangle vertex value</param>
    ''' <param name="v1">Triangle vertex value</param>
    ''' <param name="v2">Triangle vertex value</param>
    Public Sub AddTriangle(area As Double, v0 As Double, v1 As Double, v2 As Double)
        ' The triangle's area, spread over the value range, forms a triangular density that peaks
        ' at the middle vertex value. For example, area 6 with values 0, 1, 3 gives a peak of 4,
        ' with 2 added below 1 and 4 added above it.
        If Double.IsNaN(v0) OrElse Double.IsNaN(v1) OrElse Double.IsNaN(v2) Then Return 'do not handle null values
        Dim sVal0 As Double = v0
        Dim sVal1 As Double = v1
        Dim sVal2 As Double = v2

        ' The code below relies on sVal0 <= sVal1 <= sVal2.
        Call Utilities.Math.Sort3(sVal0, sVal1, sVal2)
        Dim b0 As Integer = BinIndex(sVal0)
        Dim b1 As Integer = BinIndex(sVal1)
        Dim b2 As Integer = BinIndex(sVal2)

        ' When all vertices fall in one bin, the whole area goes there. This also avoids dividing
        ' by sVal2 - sVal0 when it is zero.
        If b2 = b0 Then
            AddArea(b2, area)
            Return
        End If

        Dim totalHgt As Double = 2 * area / (sVal2 - sVal0)
        Dim totalIHgt As Double
        Dim totalIArea As Double
        Dim index As Integer

        'Split into upper and lower pieces
        If sVal0 < sVal1 Then
            ' Density rises linearly from 0 at sVal0 to totalHgt at sVal1. This part is skipped
            ' when the two are equal, which avoids a zero divisor.
            totalIHgt = totalHgt / (sVal1 - sVal0)
            For index = b0 To b1
                Dim bMin As Double = Me.BinMinimum(index)
                Dim bMax As Double = Me.BinMaximum(index)
                ' End bins are clipped to the segment's range, so only their covered part receives
                ' area.
                If bMin < sVal0 Then bMin = sVal0
                If bMax > sVal1 Then bMax = sVal1
                Dim bMid As Double = (bMax + bMin) / 2
                ' Width times density at the midpoint is the exact integral of a linear density.
                totalIArea = (bMax - bMin) * (bMid - sVal0) * totalIHgt
                AddArea(index, totalIArea)
            Next
        End If

        If sVal1 < sVal2 Then
            ' Density falls linearly from totalHgt at sVal1 to 0 at sVal2.
            totalIHgt = totalHgt / (sVal2 - sVal1)
            For index = b1 To b2
                Dim bMin As Double = Me.BinMinimum(index)
                Dim bMax As Double = Me.BinMaximum(index)
                If bMin < sVal1 Then bMin = sVal1
                If bMax > sVal2 Then bMax = sVal2
                Dim bMid As Double = (bMax + bMin) / 2
                totalIArea = (bMax - bMin) * (sVal2 - bMid) * totalIHgt
                AddArea(index, totalIArea)
            Next
        End If

    End Sub

    ''' <summary>Adds a statistics to the histogram</summary>
    ''' <param name="SurfaceStatistics">Surface statistics object describing a surface area and distribution</param>
    Public Sub AddSurfaceStatistics(SurfaceStatistics As SurfaceStatistics)
        If SurfaceStatistics IsNot Nothing Then
            AddQuantiles(SurfaceStatistics.Area, SurfaceStatistics.Quantiles)
        End If
    End Sub

    ''' <summary>Adds quantiles solution to the histogram</summary>
    ''' <param name="surfaceArea">Area in the quantile solution</param>
    ''' <param name="quantiles">Quantile values</param>
    Public Sub AddQuantiles(surfaceArea As Double, quantiles As IList(Of Double))
        ' Consecutive quantiles bound equal shares of the area, spread evenly over each value
        ' interval. For example, area 100 with 5 quantiles gives 25 per interval. With one
        ' quantile nothing is added.
        Dim increment As Double = surfaceArea / (quantiles.Count - 1)
        Dim cBin As Integer
        Dim pBin As Integer = Me.BinIndex(quantiles(0))
        Dim index As Integer
        Dim pV As Double
        Dim cV As Double
        Dim dv As Double
        For index = 1 To quantiles.Count - 1
            cBin = BinIndex(quantiles(index))
            pV = quantiles(index - 1)
            cV = quantiles(index)
            dv = cV - pV
            If dv = 0 Then
                ' Equal quantiles put the whole interval share at that single value.
                _bin(cBin) += increment
                Continue For
            End If
            For binIdx As Integer = pBin To cBin
                Dim bMin As Double = BinMinimum(binIdx)
                Dim bMax As Double = bMin + _increment
                Dim max As Double = Math.Max(bMin, pV)
                Dim min As Double = Math.Min(bMax, cV)
                ' Overlap of the bin with [pV, cV] as a fraction of the interval. For example, the
                ' interval 2 to 4 holding 25 and the bin 3 to 3.5 receive 0.5 / 2 * 25 = 6.25.
                Dim ia As Double = (min - max) / dv * increment
                _bin(binIdx) += ia
            Next
            ' The shared bin is visited again for the next interval.
            pBin = cBin
        Next

    End Sub

    ''' <summary>
    ''' Each source bin's whole area goes into the bin that contains its middle. Nothing is split,
    ''' and middles outside this range are clamped.
    ''' </summary>
    Public Sub AddHistrogam(histogram As Histogram)
        For index As Integer = 0 To histogram.BinCount - 1
            Dim value As Double = histogram.BinArea(index)
            Dim middle As Double = histogram.BinMiddle(index)
            Me.AddArea(middle, value)
        Next
    End Sub


    Public ReadOnly Property Maximum() As Double
        Get
            Return _maximum
        End Get
    End Property

    Public ReadOnly Property Minimum() As Double
        Get
            Return _minimum
        End Get
    End Property

    ''' <summary>Computes the cumulative quantiles for the distribution.  The minimum and maximum quantiles (0, 1) are included</summary>
    ''' <returns>Values for the quantiles</returns>
    Public Function ComputeQuantiles(Optional quantilesCount As Integer = 1024) As Double()
        ' A single-valued histogram returns one value, whatever quantilesCount is.
        If _minimum = _maximum Then Return {_maximum}

        Dim quantiles(quantilesCount - 1) As Double
        quantiles(0) = _minimum

        Dim inc As Double = 1 / (quantilesCount - 1)
        Dim totalArea As Double = ComputeArea()

        ' An empty histogram returns Nothing. SurfaceStatistics turns that into a single quantile
        ' equal to the minimum.
        If totalArea = 0 Then Return Nothing

        Dim previousQuantile As Double = 0
        Dim index As Integer = 1
        Dim mark As Double = inc
        Dim areaSum As Double = 0
        For binIdx As Integer = 0 To _bin.Count - 1
            areaSum += _bin(binIdx)
            Dim current As Double = areaSum / totalArea
            Do Until mark > current
                ' Interpolates linearly within the bin. For example, previous 0.40, current 0.60
                ' and mark 0.45 give BinMinimum plus a quarter of the bin width.
                quantiles(index) = Me.BinMinimum(binIdx) + ((mark - previousQuantile) / (current - previousQuantile)) * _increment
                index += 1
                mark += inc
            Loop
            previousQuantile = current
        Next
        ' The last entry is set to the maximum, so it does not depend on the rounding accumulated
        ' in mark.
        quantiles(quantilesCount - 1) = _maximum
        Return quantiles

    End Function

    ''' <summary>
    ''' Adds cumulative values to the points collection.  Does not add minimum value.
    ''' </summary>
    ''' <param name="pts"></param>
    ''' <remarks>Points collection is cleared first</remarks>
    Public Sub ComputeCumulativeValues(pts As Point2DCollection)
        pts.Clear()

        If pts.Capacity < _bin.Count Then
            pts.Capacity = _bin.Count
        End If

        Dim areaSum As Double = 0
        For index As Integer = 0 To _bin.Count - 1
            areaSum += _bin(index)
            ' X is the cumulative area through this bin, Y is the bin's lower edge, and both are
            ' stored as Single.
            pts.Add(New Point2D(CSng(areaSum), CSng(Me.BinMinimum(index))))
        Next
    End Sub

    ''' <summary>Returns the total area ecompassed by the histogram</summary>
    ''' <returns></returns>
    Public Function ComputeArea() As Double
        ComputeArea = 0
        For index As Integer = 0 To _bin.Count - 1
            ComputeArea += _bin(index)
        Next
    End Function

    ''' <summary>Returns the statistical mean of the distribution assuming areal distribution</summary>
    ''' <returns></returns>
    Public Function ComputeMean() As Double
        Dim mean As Double = 0
        ' Middles are measured from _minimum to keep products small, and _minimum is added back at
        ' the end. Zero total area gives NaN.
        Dim middle As Double = _increment / 2
        For index As Integer = 0 To _bin.Count - 1
            mean += middle * _bin(index)
            middle += _increment
        Next
        Return mean / ComputeArea() + _minimum
    End Function

    ''' <summary>Returns the standard deviation of the distrubition assuming areal destribution</summary>
    ''' <returns></returns>
    Public Function ComputeStandardDeviation() As Double
        Dim mean As Double = Me.ComputeMean
        Dim variance As Double = 0
        For index As Integer = 0 To _bin.Count - 1
            ' Uses bin middles and divides by the total area (population form).
            variance += ((Me.BinMiddle(index) - mean) ^ 2) * _bin(index)
        Next
        Return Math.Sqrt(variance / Me.ComputeArea)
    End Function

    Public Function ComputeSurfaceStatistics() As SurfaceStatistics
        ' SurfaceStatistics takes the maximum before the minimum.
        Return New SurfaceStatistics(Me.Maximum, Me.Minimum, Me.ComputeMean, Me.ComputeStandardDeviation, Me.ComputeArea(), Me.ComputeQuantiles(1024))
    End Function

    ''' <summary>Returns the bin index corresponding to the given value</summary>
    ''' <param name="value">The value that determines the bin index</param>
    ''' <returns>Index of the matching bin</returns>
    Public Function BinIndex(value As Double) As Integer
        If value <= _minimum Then
            BinIndex = 0
        ElseIf value >= _maximum Then
            BinIndex = _bin.Count - 1
        Else
            ' A value exactly on a bin boundary rounds to whichever neighbouring bin has an even
            ' index. With minimum 0 and width 1, the value 1.0 gives bin 0 and 2.0 gives bin 2.
            BinIndex = CInt((value - _min_offset) * _invIncrement)
        End If
    End Function

    ''' <summary>Returns the bin index corresponding to the given value</summary>
    ''' <param name="value">The value that determines the bin index</param>
    ''' <param name="minInclusive">The mininim (incluseive) value of the bin</param>
    ''' <param name="maxExclusive">The maximum (exclusive) value of the bin</param>
    ''' <returns>Index of the matching bin</returns>
    Public Function BinIndex(value As Double, ByRef minInclusive As Double, ByRef maxExclusive As Double) As Integer
        If value <= _minimum Then
            minInclusive = _minimum
            maxExclusive = _minimum + _increment
            Return 0
        ElseIf value >= _maximum Then
            ' Values at or above the maximum report the last bin and its bounds.
            minInclusive = _maximum - _increment
            maxExclusive = _maximum
            Return _bin.Count - 1
        Else
            Dim idx As Integer = CInt((value - _min_offset) * _invIncrement)
            minInclusive = _minimum + idx * _increment
            maxExclusive = minInclusive + _increment
            Return idx
        End If
    End Function

    ''' <summary>Returns the number of bins used in the histogram</summary>
    Public ReadOnly Property BinCount As Integer
        Get
            Return _bin.Count
        End Get
    End Property

    ''' <summary>Returns the area in the bin specified by index</summary>
    ''' <param name="index">Index of the bin for inquiry</param>
    Default Public ReadOnly Property BinArea(index As Integer) As Double
        Get
            Return _bin(index)
        End Get
    End Property

    ''' <summary>
    ''' Gets the width of the bins
    ''' </summary>
    Public ReadOnly Property BinWidth As Double
        Get
            Return _increment
        End Get
    End Property

    ''' <summary>Returns the maximum value of the bin specified by index</summary>
    ''' <param name="index">Index of the bin for inquiry</param>
    Public ReadOnly Property BinMaximum(index As Integer) As Double
        Get
            Return _minimum + _increment * (index + 1)
        End Get
    End Property

    ''' <summary>Returns the minimum value of the bin specified by index</summary>
    ''' <param name="index">Index of the bin for inquiry</param>
    Public ReadOnly Property BinMinimum(index As Integer) As Double
        Get
            Return _minimum + _increment * index
        End Get
    End Property

    ''' <summary>Returns the middle value of the bin specified by index</summary>
    ''' <param name="index">Index of the bin for inquiry</param>
    Public ReadOnly Property BinMiddle(index As Integer) As Double
        Get
            Return _minimum + _increment * (index + 0.5)
        End Get
    End Property

    ''' <summary>Writes the center coordinate and accumulated area for each bin a tab-delimited text file</summary>
    ''' <param name="filename">Path for output file</param>
    Public Sub WriteDataToFile(filename As String)
        ' Overwrites any existing file. Numbers use the current culture's format.
        Dim file As New System.IO.StreamWriter(filename)
        file.WriteLine("Bin Center" & ControlChars.Tab & "Area")
        For index As Integer = 0 To _bin.Count - 1
            file.WriteLine(BinMiddle(index).ToString & ControlChars.Tab & _bin(index).ToString())
        Next
        file.Close()
    End Sub

    ''' <summary>
    ''' Creates a merge of the given histograms
    ''' </summary>
    ''' <param name="histograms"></param>
    ''' <returns></returns>
    Public Shared Function MergeHistograms(histograms As List(Of Histogram)) As Histogram
        ' The merged histogram spans all input ranges with 256 bins, whatever the inputs' bin
        ' counts. An empty list leaves the minimum at Double.MaxValue and the maximum at
        ' Double.MinValue.
        Dim minVal As Double = Double.MaxValue
        Dim maxVal As Double = Double.MinValue
        For Each h As Histogram In histograms
            minVal = Math.Min(h.Minimum, minVal)
            maxVal = Math.Max(h.Maximum, maxVal)
        Next

        Dim f As New Histogram(minVal, maxVal)
        For Each h As Histogram In histograms
            f.AddHistrogam(h)
        Next

        Return f
    End Function

End Class
