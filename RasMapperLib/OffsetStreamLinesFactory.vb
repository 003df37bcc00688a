' Builds offset polylines beside a centerline. ComputeSimpleOffset shifts each segment sideways by
' half a width, joins inner corners at segment intersections and fills outer corners with arc
' points from ComputeSimpleOffsetArc. ComputeDirectionalOffset shifts by separate left and right
' distances and does not join corners. The ComputeOffset overloads instead bend a stream toward
' target points on its upstream and downstream cross sections over several lateral steps; each
' step blends the signed offset along the line with SmoothOffset, and its result becomes the base
' line for the next step. The instance fields are working buffers that every call reuses and
' overwrites.
Imports Geospatial.Core

''' <summary>
''' Used to create offset polylines from
''' centerline polylines.  
''' </summary>
Public Class OffsetStreamLinesFactory
  ''' <summary>
  ''' When True, each lateral step's polyline is written with ToImmediateWindow.
  ''' </summary>
  Public DebugMode As Boolean = False
  '''<summary>If computed offset distance is less than this value
  ''' then the returned offset will be inaccurate
  '''</summary>
  Private _minimumOffset As Double = 0.1
  ''' <summary>
  ''' Working copies: the first ComputeOffset overload fills _usxs and _dsxs, and the second trims
  ''' them step by step.
  ''' </summary>
  Private _stream As New PointMs
  Private _usxs As New PointMs
  Private _dsxs As New PointMs
  Private _resampledStream As New PointMs
  ''' <summary>
  ''' Reused result list for intersections between the offset and the cross-section pieces.
  ''' </summary>
  Private _intersections As New List(Of PointIntersect)
  ''' <summary>
  ''' Create a new offset polyline factory.
  ''' </summary>
  Public Sub New(Optional minimumOffset As Double = 0.1)
    _minimumOffset = minimumOffset
  End Sub

  ''' <summary>
  ''' Computes a simple offset polyline.
  ''' </summary>
  Public Shared Sub ComputeSimpleOffset( width As Double,
                                         stream As PointMs,
                                         leftOffset As PointMs,
                                         rightOffset As PointMs,
                                         Optional useFiltering As Boolean = True,
                                         Optional ArcTolRatio As Double = 0.95)
    ' The filter tolerance is 1/16 of the offset distance; e.g. width 32 gives dist 16 and
    ' tolerance 1.
    Dim dist As Double = width * 0.5

    Dim tolerance As Double = dist / 16
    Dim maxTol As Double = 0.9999
    ' The arc recursion keeps splitting while the chord-midpoint-to-radius ratio is below this
    ' value. That ratio stays under 1 for any chord of nonzero length, so a limit of 1 or more
    ' could never be reached.
    If ArcTolRatio > maxTol Then
      Throw New Exception("Error computing offset lines. The arc tolerance ratio cannot be greater than " & maxTol.ToString)
    End If
    If useFiltering Then
      ' FilterXY is called on the caller's stream object, thinning it before the offsets are
      ' built.
      stream.FilterXY(tolerance)
    End If


    Dim oSeg As SegmentM, Lseg As SegmentM, lastSeg As SegmentM
    Dim Rseg As SegmentM, rLastSeg As SegmentM
    Dim M As Double = 0
    Dim offL As PointM, offR As PointM
    For i = 0 To stream.SegmentCount - 1
      oSeg = stream.Segment(i)
      ' The perpendicular unit vector scaled by dist gives the left shift, and its negation gives
      ' the right shift.
      offL = oSeg.PerpendicularUnitVector.Ratio(dist)
      offR = offL.NegateXY
      Lseg.A = oSeg.A.Translate(offL)
      Rseg.A = oSeg.A.Translate(offR)
      Lseg.B = oSeg.B.Translate(offL)
      Rseg.B = oSeg.B.Translate(offR)
      ' M on both offsets is the cumulative centerline length, not the offset's own length; e.g.
      ' segments of length 3 and 4 give M values 0, 3 and 7 at the vertices.
      Lseg.A.M = M
      Rseg.A.M = M
      Dim segLength As Double = oSeg.Length
      M += segLength
      Lseg.B.M = M
      Rseg.B.M = M
      ' The first segment contributes only its start points; every later vertex comes from the
      ' corner handling below or from the end points added after the loop.
      If i = 0 Then
        leftOffset.Add(Lseg.A)
        rightOffset.Add(Rseg.A)
      Else
        ' A zero-length segment adds no corner point, but lastSeg and rLastSeg still take its
        ' offset copies below.
        If segLength <> 0 Then
          Dim newPt As PointM
          Dim x As Double, y As Double, yf As Double, xf As Double
          ' When consecutive offset segments intersect, the corner is an inner one and the
          ' intersection replaces both segment ends, with Z and M averaged from the two segments
          ' at the crossing.
          If lastSeg.Intersects(Lseg, x, y, xf, yf, 0.000001) Then
            newPt.X = x
            newPt.Y = y
            newPt.Z = (lastSeg.PointAtFraction(xf).Z + Lseg.PointAtFraction(yf).Z) * 0.5
            newPt.M = (lastSeg.PointAtFraction(xf).M + Lseg.PointAtFraction(yf).M) * 0.5
            leftOffset.Add(newPt)
          Else
            'segments created a gap, add a curve
            leftOffset.Add(lastSeg.B)
            ' For an outer corner, arc points around the centerline vertex at radius dist run from
            ' the previous end to the new start; the arc routine adds its own end point, so Lseg.A
            ' is already included.
            ComputeSimpleOffsetArc(dist, oSeg.A, lastSeg.B, Lseg.A, leftOffset, ArcTolRatio)
          End If

          Dim x2 As Double, y2 As Double, yf2 As Double, xf2 As Double
          ' The right side gets the same corner handling, and its inner and outer corners are the
          ' reverse of the left's.
          If rLastSeg.Intersects(Rseg, x2, y2, xf2, yf2, 0.000001) Then
            newPt.X = x2
            newPt.Y = y2
            newPt.Z = (rLastSeg.PointAtFraction(xf2).Z + Rseg.PointAtFraction(yf2).Z) * 0.5
            newPt.M = (rLastSeg.PointAtFraction(xf2).M + Rseg.PointAtFraction(yf2).M) * 0.5
            rightOffset.Add(newPt)
          Else
            'segments created a gap, add a curve
            rightOffset.Add(rLastSeg.B)
            ComputeSimpleOffsetArc(dist, oSeg.A, rLastSeg.B, Rseg.A, rightOffset, ArcTolRatio)
          End If
        End If
      End If
      lastSeg = Lseg
      rLastSeg = Rseg
    Next
    ' Lseg and Rseg still hold the last segment, so these points are the ends of the final offset
    ' segments.
    leftOffset.Add(Lseg.B)
    rightOffset.Add(Rseg.B)

    ' Removes the loops left where an offset crosses itself at a tight bend.
    leftOffset.TrimSelfIntersections
    rightOffset.TrimSelfIntersections

  End Sub
  ''' <summary>
  ''' Adds points in order from startArc to endArc around center at radius r, adding endArc but not
  ''' startArc. The chord midpoint is pushed out to the circle; e.g. with r 10 and ratio 0.95, a 90°
  ''' corner gives ratio 0.707 and splits, each 45° half gives 0.924 and splits again, and each
  ''' 22.5° quarter gives 0.981 and is kept, so four chords result.
  ''' </summary>
  Public Shared Sub ComputeSimpleOffsetArc( r As Double, center As PointM, startArc As PointM,
                                            endArc As PointM, arcpoints As PointMs,
                                            ArcTolRatio As Double)
    Dim arcseg As SegmentM
    arcseg.A = startArc
    arcseg.B = endArc
    Dim mid As PointM = arcseg.MidPoint
    Dim seg As SegmentM
    seg.A = center
    seg.B = mid

    Dim rat As Double = seg.Length / r
    If rat < ArcTolRatio Then
      ' Fraction 1/rat along center→midpoint lands at exactly distance r from center.
      Dim halfPt As PointM = seg.PointAtFraction(1 / rat)
      ComputeSimpleOffsetArc(r, center, startArc, halfPt, arcpoints, ArcTolRatio)
      ComputeSimpleOffsetArc(r, center, halfPt, endArc, arcpoints, ArcTolRatio)
    Else
      arcpoints.Add(endArc)
    End If
  End Sub
  Public Shared Sub ComputeDirectionalOffset( distanceLeft As Double, distanceRight As Double,
                                              stream As PointMs, leftOffset As PointMs,
                                              rightOffset As PointMs, Optional tieShoelaces As Boolean = False)
    ' The filter tolerance is 1/16 of the mean of the two distances.
    Dim tolerance As Double = (distanceLeft + distanceRight) / 2 / 16
    stream.FilterXY(tolerance)
    ' With tieShoelaces, both offsets start and end at the centerline endpoints while
    ' TrimSelfIntersections runs, so the trimming works on lines anchored to the stream.
    If tieShoelaces Then
      leftOffset.Add(stream.FirstPointM)
      rightOffset.Add(stream.FirstPointM)
    End If
    Dim oseg As SegmentM, offL As PointM, offR As PointM
    Dim lp1 As PointM, rp1 As PointM, lp2 As PointM, rp2 As PointM
    For i = 0 To stream.SegmentCount - 1
      oseg = stream.Segment(i)
      offL = oseg.PerpendicularUnitVector.Ratio(distanceLeft)
      ' The right shift is the perpendicular scaled by the negated distanceRight.
      offR = oseg.PerpendicularUnitVector.Ratio(-1 * distanceRight)
      lp1 = oseg.A.Translate(offL)
      rp1 = oseg.A.Translate(offR)
      lp2 = oseg.B.Translate(offL)
      rp2 = oseg.B.Translate(offR)
      ' Both ends of every shifted segment are added, so corners are left as overlaps or gaps, and
      ' TrimSelfIntersections then removes the overlaps.
      leftOffset.Add(lp1)
      leftOffset.Add(lp2)
      rightOffset.Add(rp1)
      rightOffset.Add(rp2)

    Next
    If tieShoelaces Then
      Dim leftp0 As PointM = leftOffset.LastPointM
      Dim rightp0 As PointM = rightOffset.LastPointM
      Dim leftp1 As PointM = leftOffset(1)
      Dim rightp1 As PointM = rightOffset(1)
      leftOffset.Add(stream.LastPointM)
      rightOffset.Add(stream.LastPointM)
      leftOffset.TrimSelfIntersections
      rightOffset.TrimSelfIntersections
      ' Drops the first and last points, where the anchors were placed.
      leftOffset.RemoveAt(0)
      leftOffset.RemoveAt(leftOffset.Count - 1)
      rightOffset.RemoveAt(0)
      rightOffset.RemoveAt(rightOffset.Count - 1)
      Return
    End If
    leftOffset.TrimSelfIntersections
    rightOffset.TrimSelfIntersections
  End Sub

  ''' <summary>
  ''' Computes an offset polyline for a section of a
  ''' centerline polyline.
  ''' </summary>
  ''' <param name="streamPart">
  ''' A section of a centerline polyline
  ''' </param>
  ''' <param name="usStreamPt">
  ''' The start of the streamPart polyline
  ''' </param>
  ''' <param name="dsStreamPt">
  ''' the end of the streamPart polyline
  ''' </param>
  ''' <param name="usxsPolyline">
  ''' The cross section line that represents the start of the streampath
  ''' </param>
  ''' <param name="usxsPt">
  ''' The point the streamline intersects the usxs
  ''' </param>
  ''' <param name="dsxsPolyline">
  ''' The cross section line that represents the end of the streampath
  ''' </param>
  ''' <param name="dsxsPt">
  ''' The point the streamline intersects the dsxs
  ''' </param>
  ''' <param name="offset">
  ''' Returned offset polyline
  ''' </param>
  Public Sub ComputeOffset( streamPart As PointMs,
                            usStreamPt As PointOnPolyline,
                            dsStreamPt As PointOnPolyline,
                            usxsPolyline As Polyline,
                            usxsPt As PointOnPolyline,
                            dsxsPolyline As Polyline,
                            dsxsPt As PointOnPolyline,
                            offset As PointMs)

    ' Extracts the piece of the upstream cross section between the stream crossing and the target,
    ' reversed when needed so that it starts at the stream crossing.
    If usStreamPt.LessThan(usxsPt) Then
      usxsPolyline.PointSubsection(usStreamPt, usxsPt, _usxs)
    Else
      usxsPolyline.PointSubsection(usxsPt, usStreamPt, _usxs)
      _usxs.Reverse()
    End If


    If dsStreamPt.LessThan(dsxsPt) Then
      dsxsPolyline.PointSubsection(dsStreamPt, dsxsPt, _dsxs)
    Else
      dsxsPolyline.PointSubsection(dsxsPt, dsStreamPt, _dsxs)
      _dsxs.Reverse()
    End If
    ' Passing the fields themselves lets the next overload skip copying them.
    ComputeOffset(streamPart, _usxs, _dsxs, offset)
  End Sub
  ''' <summary>
  ''' Expects usxs and dsxs to run outward from the stream's first and last points, as the overload
  ''' above builds them.
  ''' </summary>
  Public Sub ComputeOffset(stream As PointMs,
                          usxs As PointMs,
                          dsxs As PointMs,
                          offset As PointMs)

    offset.Clear()
    stream.CopyTo(_stream)
    If usxs IsNot _usxs Then
      usxs.CopyTo(_usxs)
    End If
    If dsxs IsNot _dsxs Then
      dsxs.CopyTo(_dsxs)
    End If


    ' An empty cross-section piece becomes the single stream end point, a zero-length line that
    ' keeps that end of the offset on the stream.
    If _usxs.Count = 0 Then
      _usxs.Add(_stream.First)
    End If
    If _dsxs.Count = 0 Then
      _dsxs.Add(_stream.Last)
    End If

    Dim lenStream As Double = _stream.ComputeLength
    Dim lenUsxs As Double = _usxs.ComputeLength
    Dim lenDsxs As Double = _dsxs.ComputeLength
    Dim avgOffsetLength As Double = 0.5 * (lenUsxs + lenDsxs)

    If lenUsxs < _minimumOffset AndAlso lenDsxs < _minimumOffset Then
      ' None of offset distances are large enough to provide an accurate offset result
      _stream.CopyTo(offset)
      Return
    End If
    ' The divisor is the number of lateral steps. Starting at 4, it grows until the stream is at
    ' least 8 step-sizes long or the divisor reaches 16; e.g. a mean offset of 100 and a stream of
    ' 150 give 6 lines at divisor 4 and 7.5, rounded to 8, at divisor 5, so 5 steps are used.
    Dim divisor As Integer = 4
    Dim linesize As Double = avgOffsetLength / divisor
    Dim numLines As Integer = CInt(lenStream / linesize)
    While numLines < 8 And divisor <> 16
      divisor += 1
      linesize = avgOffsetLength / divisor
      numLines = CInt(lenStream / linesize)
    End While

    ' The point filter tolerance is 1/64 of the mean offset, floored at 0.001.
    Dim ptTol As Double = avgOffsetLength / 64
    If ptTol < 0.001 Then ptTol = 0.001
    Dim lineTol As Double = 0.000001
    _stream.FilterXY(ptTol)
    _usxs.FilterXY(ptTol)
    _dsxs.FilterXY(ptTol)

    For l = 1 To divisor

      ' Because each piece is trimmed at the previous target, f = 1/(divisor-l+1) moves by equal
      ' shares of the original piece; with divisor 4 the steps are 1/4, then 1/3 of the remaining
      ' 3/4, then 1/2 of the remaining 1/2, then all of it.
      Dim f As Double = 1 / (divisor - l + 1)
      Dim usOpt As PointOnPolyline = _usxs.PointAtFraction(f)
      Dim dsOpt As PointOnPolyline = _dsxs.PointAtFraction(f)
      Dim d1 As Double = usOpt.PointM.DistanceTo(_stream.First)
      Dim d2 As Double = dsOpt.PointM.DistanceTo(_stream.Last)
      Dim d3 As Double = (d1 + d2) * 0.5
      ' The resample spacing is the mean of the two end step distances.
      _stream.Resample(d3, _resampledStream)
      Dim SDus As Double = d1
      Dim SDds As Double = d2
      ' Signed perpendicular distances from the end segments tell which side each target lies on;
      ' when there are no segments, the unsigned distances are kept.
      If _resampledStream.SegmentCount > 0 Then
        Dim SegUs As SegmentM = _resampledStream.SegmentFirst
        Dim SegDs As SegmentM = _resampledStream.SegmentLast
        SDus = SegUs.PerpendicularSignedDistance(usOpt.PointM)
        SDds = SegDs.PerpendicularSignedDistance(dsOpt.PointM)
      End If
      Dim dSD As Double = SDds - SDus
      offset.Clear()
      offset.Add(usOpt.PointM)
      ' Apply translation for each point along profile so
      ' that the ends of the transect match the PointOnPolylines.
      For iRs As Integer = 2 To _resampledStream.Count - 3
        ' The chord between the two neighbours gives the shift direction, and its midpoint is the
        ' base point for the shift.
        Dim seg As New SegmentM(_resampledStream(iRs - 1), _resampledStream(iRs + 1))
        ' Create initial offset point
        Dim pnt As PointM
        Dim f2 As Double = iRs / _resampledStream.Count
        Dim newSD As Double = SmoothOffset(f2, SDus, dSD)
        pnt = seg.PerpendicularUnitVector.Ratio(newSD)
        Dim newPnt As PointM = seg.MidPoint.Translate(pnt)
        offset.Add(newPnt, lineTol)
      Next

      offset.Add(dsOpt.PointM, lineTol)
      If DebugMode Then
        offset.ToImmediateWindow("Lateral Step " & l.ToString)
      End If
      ' Cutting the cross sections at the targets makes the next step measure from this step's end
      ' points.
      _usxs.TrimBeginning(usOpt)
      _dsxs.TrimBeginning(dsOpt)
      offset.TrimSelfIntersections()
      ' When the offset crosses the remaining upstream piece more than once, the crossing that
      ' comes last in CompareB order is kept; the offset is made to start there and the piece is
      ' cut there.
      offset.Intersections(_usxs, _intersections)
      If _intersections.Count > 1 Then
        _intersections.Sort(AddressOf PointIntersect.CompareB)
        offset.TrimBeginning(_intersections.Last.APointOnPolyline)
        _usxs.TrimBeginning(_intersections.Last.BPointOnPolyline)
      End If
      offset.Intersections(_dsxs, _intersections)
      If _intersections.Count > 1 Then
        _intersections.Sort(AddressOf PointIntersect.CompareB)
        offset.TrimEnd(_intersections.Last.APointOnPolyline)
        _dsxs.TrimBeginning(_intersections.Last.BPointOnPolyline)
      End If
      ' The last step's result is only filtered, while each earlier result replaces _stream as the
      ' base line for the next step.
      If l = divisor Then
        offset.FilterXY(ptTol)
      Else
        offset.CopyTo(_stream)
        ' After the first pass, use the new offset polyline as
        ' the base polyline for the next offset round
      End If


    Next



  End Sub

  ''' <summary>
  ''' Cubic easing 3t² − 2t³ is 0 at t = 0 and 1 at t = 1, with zero slope at both ends. E.g. t 0.25
  ''' gives 0.15625, so with startingDistance 2 and DeltaDistance 8 the result is 3.25.
  ''' </summary>
  Private Function SmoothOffset( fractionAlong As Double,
                                     startingDistance As Double, DeltaDistance As Double) As Double



    Dim relOffset As Double = (-2 * (fractionAlong ^ 3)) + 3 * (fractionAlong ^ 2)
    Return startingDistance + DeltaDistance * relOffset

  End Function
End Class
