' Loads, for each cross section, tables of flow-normalized velocity and shear factors from the
' results HDF file, with one row per tabulated water-surface elevation and one column per
' horizontal subsection, along with subsection hydraulic properties at the same elevations. The
' constructor fills every per-section array in a single sequential pass. Callers then call
' ComputeWSInterpData for a section and water surface, and pass the returned weights to Velocity,
' Shear, the depth-times-velocity methods or the along-subsection methods. Those methods scale the
' interpolated factor by flow or by flow squared. GetHorizontalIndex is shared by the point
' queries and blends neighbouring subsections by station.
Imports H5Assist.VB
Imports Utility.Buffers.VB


Namespace Render

    Public Class FlowDistributionData

        ''' <summary>
        ''' Vertical interpolation weights for one water surface: two rows of the elevation table
        ''' and their weights, which sum to 1 in every case ComputeWSInterpData builds.
        ''' </summary>
        Public Structure WSInterpData
            Public IndexAbove As Integer, FractionAbove As Single
            Public IndexBelow As Integer, FractionBelow As Single
        End Structure

        ''' <summary>Data that may be needed for several recurring computations with the same water surface elevation</summary>
        Private _elevations As Single()()

        ''' <summary>
        ''' Per cross section, subsection boundary stations shifted by the section's stationing
        ''' offset; there is one more station than subsections, so subsection i spans entries i and
        ''' i+1.
        ''' </summary>
        Private _stations As Single()()
        ''' <summary>
        ''' Per cross section, matrices indexed (elevation row, subsection); velocity factors are
        ''' multiplied by flow and shear factors by flow squared to give actual values.
        ''' </summary>
        Private _divideAreaVelocity As Single()(,), _divideAreaShear As Single()(,)
        ''' <summary>
        ''' Per cross section, subsection properties at each tabulated elevation, indexed like the
        ''' factor matrices; an entry is Nothing when the geometry returns no profile for that
        ''' section.
        ''' </summary>
        Private _hydraulicProperties As ProfileHydraulicPropertiesTable.HydraulicProperties()(,)

        Public FlowDatasetsLoaded As Boolean = False

        Public ReadOnly Property Elevations As Single()()
            Get
                Return _elevations
            End Get
        End Property

        Public ReadOnly Property Stations As Single()()
            Get
                Return _stations
            End Get
        End Property

        ''' <summary>
        ''' Throws unless all five datasets exist. Info rows map one-to-one onto cross section
        ''' indices, and the other datasets are consumed strictly in order, so each section's rows
        ''' must follow the previous section's rows in the file.
        ''' </summary>
        Public Sub New(results As RASResults)
            Dim geom As RASGeometry = results.Geometry

            Const sHDFGroupName As String = "Geometry/Cross Sections/Flow Distribution"
            Const sInfoDataset As String = sHDFGroupName & "/Info"
            Const sStationsDataset As String = sHDFGroupName & "/Stations"
            Const sWaterSurfaceDataset As String = sHDFGroupName & "/Water Surface"
            Const sVelocityFactorDataset As String = sHDFGroupName & "/Flow Normalized Velocity Factor"
            Const sShearFactorDataset As String = sHDFGroupName & "/Flow Normalized Shear Factor"

            Using f As New H5Reader(results.SourceFilename)

                If Not (f.ExistsAsDataset(sInfoDataset) AndAlso f.ExistsAsDataset(sStationsDataset) AndAlso
                    f.ExistsAsDataset(sShearFactorDataset) AndAlso f.ExistsAsDataset(sWaterSurfaceDataset) AndAlso
                    f.ExistsAsDataset(sVelocityFactorDataset)) Then
                    Throw New Exception("Some results datasets are missing. The current results file may be from a previous version of RAS. You will need to rerun the model to visualize some output for this dataset.")
                End If

                ' Each reader advances one row per ReadRow call; the readers are disposed in the
                ' Finally block, apart from the file handle that the Using closes.
                Dim infoReader As New HDFBufferedReader(Of Integer)(f, sInfoDataset)
                Dim stationReader As New HDFBufferedReader(Of Single)(f, sStationsDataset)
                Dim elevReader As New HDFBufferedReader(Of Single)(f, sWaterSurfaceDataset)
                Dim vfReader As New HDFBufferedReader(Of Single)(f, sVelocityFactorDataset)
                Dim sfReader As New HDFBufferedReader(Of Single)(f, sShearFactorDataset)
                Try

                _elevations = (New Single(infoReader.Rows - 1)() {})
                _stations = (New Single(infoReader.Rows - 1)() {})
                _divideAreaVelocity = (New Single(infoReader.Rows - 1)(,) {})
                _divideAreaShear = (New Single(infoReader.Rows - 1)(,) {})
                _hydraulicProperties = (New ProfileHydraulicPropertiesTable.HydraulicProperties(infoReader.Rows - 1)(,) {})

                For profileIdx As Integer = 0 To infoReader.Rows - 1
                    Dim startIdx As Integer
                    Dim elevCount As Integer
                    Dim stationCount As Integer
                    Dim stations As Single() = Nothing
                    Dim vf As Single(,) = Nothing
                    Dim vfArray As Single() = Nothing
                    Dim sf As Single(,) = Nothing

                    ' An Info row gives a start index, the number of tabulated elevations and the
                    ' number of subsections; the start index is not used because rows are read
                    ' sequentially.
                    infoReader.ReadRow(startIdx, elevCount, stationCount)
                    ReDim _elevations(profileIdx)(elevCount - 1)

                    'Read elevations
                    For elevIdx As Integer = 0 To elevCount - 1
                        ' The elevations must come out ascending, because ComputeWSInterpData
                        ' binary-searches them.
                        elevReader.ReadRow(_elevations(profileIdx)(elevIdx))
                    Next

                    'Read stations
                    ReDim stations(stationCount)
                    ' The ReDim above sizes the array to stationCount + 1 entries, which are the
                    ' boundaries of stationCount subsections.
                    stationReader.ReadRow(stations)
                    ' The array is stored before the offset is applied, so the shift below also
                    ' changes the stored stations.
                    _stations(profileIdx) = stations

                    Dim stationAdjust As Single = geom.XS.GetStationingOffset(profileIdx)
                    ' A zero or NaN offset leaves the stations untouched; an offset of 50 turns
                    ' stations 0 and 10 into 50 and 60.
                    If stationAdjust <> 0 AndAlso Single.IsNaN(stationAdjust) = False Then
                        For station As Integer = 0 To stations.Length - 1
                            stations(station) += stationAdjust
                        Next
                    End If

                    ' One row per elevation and one column per subsection, matching the length of
                    ' each dataset row.
                    vf = New Single(elevCount - 1, stationCount - 1) {}
                    vfArray = New Single(stationCount - 1) {}

                    For elevIdx As Integer = 0 To elevCount - 1
                        vfReader.ReadRow(vfArray)
                        ' Copies the row into the row-major 2D array by byte offset, at 4 bytes
                        ' per Single; with 12 subsections, row 3 starts at byte 12 * 3 * 4 = 144.
                        Buffer.BlockCopy(vfArray, 0, vf, vfArray.Count * elevIdx * 4, vfArray.Count * 4)
                    Next

                    _divideAreaVelocity(profileIdx) = vf

                    sf = New Single(elevCount - 1, stationCount - 1) {}
                    For elevIdx As Integer = 0 To elevCount - 1
                        ' The velocity row buffer is reused here, which relies on shear rows
                        ' having the same subsection count.
                        sfReader.ReadRow(vfArray)
                        Buffer.BlockCopy(vfArray, 0, sf, vfArray.Count * elevIdx * 4, vfArray.Count * 4)
                    Next

                    ' The next statement computes subsection properties from the stored elevations
                    ' and the shifted stations; the null-conditional call stores Nothing when
                    ' there is no profile.
                    _divideAreaShear(profileIdx) = sf

                    'Load the prof to compute the subsection hyd parameters
                    _hydraulicProperties(profileIdx) = geom.XS.GetProfile(profileIdx)?.ComputeSubSectionProperties(_elevations(profileIdx), stations)
                Next

                Finally
                ' The readers are disposed even when a read throws, before the Using closes the
                ' file.
                infoReader.Dispose()
                stationReader.Dispose()
                elevReader.Dispose()
                vfReader.Dispose()
                sfReader.Dispose()
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Public copies of the dataset paths; the constructor declares local constants with the
        ''' same values.
        ''' </summary>
        Public Const sHDFGroupName As String = "Geometry/Cross Sections/Flow Distribution"
        Public Const sInfoDataset As String = sHDFGroupName & "/Info"
        Public Const sStationsDataset As String = sHDFGroupName & "/Stations"
        Public Const sWaterSurfaceDataset As String = sHDFGroupName & "/Water Surface"
        Public Const sVelocityFactorDataset As String = sHDFGroupName & "/Flow Normalized Velocity Factor"
        Public Const sShearFactorDataset As String = sHDFGroupName & "/Flow Normalized Shear Factor"


        ''' <summary>
        ''' Requires the section's elevations to be ascending. Below the first elevation all weight
        ''' goes to row 0, and above the last elevation all weight goes to the last row, so values
        ''' are never extrapolated. Otherwise the bracketing rows come from a binary search: for
        ''' elevations 100, 102, 106 and ws 103, FractionAbove = (103 - 102) / (106 - 102) = 0.25 on
        ''' row 2 and FractionBelow = 0.75 on row 1.
        ''' </summary>
        Public Function ComputeWSInterpData(xsID As Integer, ws As Single) As WSInterpData
            Dim wsidata As New WSInterpData
            Dim profileElevs As Single() = _elevations(xsID)
            If ws <= profileElevs(0) Then
                wsidata.IndexAbove = 0
                wsidata.FractionAbove = 0
                wsidata.IndexBelow = 0
                wsidata.FractionBelow = 1
            ElseIf ws >= profileElevs.Last Then
                wsidata.IndexAbove = profileElevs.Count - 1
                wsidata.FractionAbove = 1
                wsidata.IndexBelow = profileElevs.Count - 1
                wsidata.FractionBelow = 0
            Else
                Dim index = Array.BinarySearch(profileElevs, ws)
                ' An exact hit is always positive here because ws is above the first elevation, so
                ' all weight goes to the matched row.
                If index > 0 Then
                    wsidata.IndexAbove = index
                    wsidata.FractionAbove = 1
                    wsidata.IndexBelow = index - 1
                    wsidata.FractionBelow = 0
                Else
                    ' The bitwise complement of a negative BinarySearch result is the index of the
                    ' first larger elevation, so index - 1 is the row just below.
                    index = Not index
                    Dim fractionAbove = (ws - profileElevs(index - 1)) / (profileElevs(index) - profileElevs(index - 1))
                    wsidata.IndexAbove = index
                    wsidata.FractionAbove = fractionAbove
                    wsidata.IndexBelow = index - 1
                    wsidata.FractionBelow = 1 - fractionAbove
                End If
            End If

            Return wsidata
        End Function

        ''' <summary>
        ''' Interpolates the velocity factor vertically and horizontally at the station, then scales
        ''' it by flow; for example, a factor of 0.02 with flow 500 gives 10.
        ''' </summary>
        Public Function Velocity(xsID As Integer, wsinterpdata As WSInterpData, station As Single, flow As Single) As Single
            Return VelocityAndShearDividedArea1D(_divideAreaVelocity(xsID), xsID, wsinterpdata, station) * flow
        End Function

        ''' <summary>
        ''' Uses the same interpolation on the shear factors, which scale with the square of flow,
        ''' so callers pass flow squared.
        ''' </summary>
        Public Function Shear(xsID As Integer, wsinterpdata As WSInterpData, station As Single, flowSquared As Single) As Single
            Return VelocityAndShearDividedArea1D(_divideAreaShear(xsID), xsID, wsinterpdata, station) * flowSquared
        End Function

        ''' <summary>
        ''' Velocity factor and hydraulic depth are blended with the same vertical and horizontal
        ''' weights before they are multiplied.
        ''' </summary>
        Public Function DepthTimesVelocity(xsID As Integer, wsinterpdata As WSInterpData, station As Single, flow As Single) As Single
            Dim depth As Single
            Dim vDivFlow As Single
            VelocityAndHydrDepth(_divideAreaVelocity(xsID), _hydraulicProperties(xsID), xsID, wsinterpdata, station, vDivFlow, depth)
            vDivFlow *= flow
            Return depth * vDivFlow
        End Function

        ''' <summary>
        ''' Only the scaled velocity is squared, not the depth: depth 2 and velocity 3 give 18.
        ''' </summary>
        Public Function DepthTimesVelocitySquared(xsID As Integer, wsinterpdata As WSInterpData, station As Single, flow As Single) As Single
            Dim depth As Single
            Dim vDivFlow As Single
            VelocityAndHydrDepth(_divideAreaVelocity(xsID), _hydraulicProperties(xsID), xsID, wsinterpdata, station, vDivFlow, depth)
            vDivFlow *= flow
            Return depth * vDivFlow * vDivFlow
        End Function

        ''' <summary>
        ''' Returns one value per subsection, one fewer than the stations, using vertical
        ''' interpolation only; AveragedMValue can then sample the result at a station.
        ''' </summary>
        Public Function ComputeShearAlongSubsections(xsID As Integer, wsinterpdata As WSInterpData, flowSquared As Single) As Single()
            Dim stations As Single() = _stations(xsID)
            Dim shears(stations.Count - 2) As Single

            For stIdx As Integer = 0 To stations.Count - 2
                Dim shear As Single = _divideAreaShear(xsID)(wsinterpdata.IndexAbove, stIdx) * wsinterpdata.FractionAbove +
                    _divideAreaShear(xsID)(wsinterpdata.IndexBelow, stIdx) * wsinterpdata.FractionBelow
                shears(stIdx) = shear * flowSquared
            Next
            Return shears
        End Function

        ''' <summary>
        ''' For each subsection: interpolated hydraulic depth times interpolated velocity factor
        ''' times flow, with no horizontal blending.
        ''' </summary>
        Public Function ComputeDVAlongSubsections(xsID As Integer, wsinterpdata As WSInterpData, flow As Single) As Single()
            Dim stations As Single() = _stations(xsID)
            Dim profProperties As ProfileHydraulicPropertiesTable.HydraulicProperties(,) = _hydraulicProperties(xsID)
            Dim dvs(stations.Count - 2) As Single

            For stIdx As Integer = 0 To stations.Count - 2
                Dim vDivFlow As Single = _divideAreaVelocity(xsID)(wsinterpdata.IndexAbove, stIdx) * wsinterpdata.FractionAbove +
                        _divideAreaVelocity(xsID)(wsinterpdata.IndexBelow, stIdx) * wsinterpdata.FractionBelow

                Dim hydrDepth As Single = profProperties(wsinterpdata.IndexAbove, stIdx).HydraulicDepth * wsinterpdata.FractionAbove +
                        profProperties(wsinterpdata.IndexBelow, stIdx).HydraulicDepth * wsinterpdata.FractionBelow

                dvs(stIdx) = hydrDepth * vDivFlow * flow
            Next
            Return dvs
        End Function

        ''' <summary>
        ''' Same as ComputeDVAlongSubsections, except that the velocity is squared after scaling by
        ''' flow.
        ''' </summary>
        Public Function ComputeDVSqAlongSubsections(xsID As Integer, wsinterpdata As WSInterpData, flow As Single) As Single()
            Dim stations As Single() = _stations(xsID)
            Dim profProperties As ProfileHydraulicPropertiesTable.HydraulicProperties(,) = _hydraulicProperties(xsID)
            Dim dvs(stations.Count - 2) As Single

            For stIdx As Integer = 0 To stations.Count - 2
                Dim vDivFlow As Single = _divideAreaVelocity(xsID)(wsinterpdata.IndexAbove, stIdx) * wsinterpdata.FractionAbove +
                        _divideAreaVelocity(xsID)(wsinterpdata.IndexBelow, stIdx) * wsinterpdata.FractionBelow

                Dim hydrDepth As Single = profProperties(wsinterpdata.IndexAbove, stIdx).HydraulicDepth * wsinterpdata.FractionAbove +
                        profProperties(wsinterpdata.IndexBelow, stIdx).HydraulicDepth * wsinterpdata.FractionBelow

                Dim vq As Single = vDivFlow * flow
                dvs(stIdx) = hydrDepth * vq * vq
            Next
            Return dvs
        End Function

        ''' <summary>
        ''' Finds the subsection that holds the station and, in the interior, a neighbour to blend
        ''' with, treating each subsection's value as located at its midpoint. horizIndexR is
        ''' written only when blending applies and is then at least 1, so callers pass 0 and read 0
        ''' as no blend. Example: for stations 0, 10, 30, 40 and station 12, the subsection is 1
        ''' with midpoint 20; 12 lies left of 20, so the pair becomes subsections 0 and 1 (midpoints
        ''' 5 and 20) with fractionR = (12 - 5) / 15 ≈ 0.47.
        ''' </summary>
        Private Sub GetHorizontalIndex(xsID As Integer, station As Single, ByRef horizIndex As Integer,
                               ByRef horizIndexR As Integer, ByRef fractionR As Single)
            Dim sts As Single() = _stations(xsID)
            fractionR = 0
            ' This holds the station count, so the last subsection index is this value minus 2.
            Dim subsectionCount As Integer = sts.Length
            ' Stations at or beyond either end clamp to the end subsection with no blending.
            If station <= sts(0) Then
                horizIndex = 0
            ElseIf station >= sts(subsectionCount - 1) Then
                horizIndex = subsectionCount - 2
            Else
                horizIndex = Array.BinarySearch(sts, station)
                ' An exact hit on a boundary keeps that boundary's index, which is the subsection
                ' to its right; otherwise the complement minus 1 is the left boundary.
                If horizIndex < 0 Then horizIndex = (Not horizIndex) - 1
                Dim middle As Single = (sts(horizIndex) + sts(horizIndex + 1)) * 0.5
                If station < middle Then
                    ' The first subsection has no left neighbour, so its value stays flat up to
                    ' its midpoint.
                    If horizIndex > 0 Then
                        horizIndexR = horizIndex
                        horizIndex -= 1
                        Dim mpleft As Single = (sts(horizIndex) + sts(horizIndex + 1)) * 0.5
                        Dim mpright As Single = middle
                        fractionR = (station - mpleft) / (mpright - mpleft)
                    End If
                Else
                    ' The last subsection has no right neighbour, so its value stays flat beyond
                    ' its midpoint.
                    If horizIndex < subsectionCount - 2 Then
                        horizIndexR = horizIndex + 1
                        Dim mpleft As Single = middle
                        Dim mpright As Single = (sts(horizIndexR) + sts(horizIndexR + 1)) * 0.5
                        fractionR = (station - mpleft) / (mpright - mpleft)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Samples a per-subsection array, such as the output of the along-subsection methods, at a
        ''' station using the same midpoint blend; values 4 and 10 with fractionR 0.4 give 4 * 0.6 +
        ''' 10 * 0.4 = 6.4.
        ''' </summary>
        Public Function AveragedMValue(xsID As Integer, station As Single, valuePerSubSection As Single()) As Single
            Dim horizIndex As Integer, horizIndexR As Integer = 0, fractionR As Single
            GetHorizontalIndex(xsID, station, horizIndex, horizIndexR, fractionR)

            If horizIndexR > 0 Then
                Dim avFromLeft As Single = valuePerSubSection(horizIndex)
                Dim avFromRight As Single = valuePerSubSection(horizIndexR)

                AveragedMValue = avFromLeft * (1 - fractionR) + avFromRight * fractionR
            Else
                AveragedMValue = valuePerSubSection(horizIndex)
            End If

        End Function


        ''' <summary>
        ''' Interpolates vertically at the found subsection and, when a neighbour applies with
        ''' positive weight, also at the neighbour, then blends the two linearly by fractionR.
        ''' </summary>
        Private Function VelocityAndShearDividedArea1D(divAreas As Single(,), xsID As Integer, wsinterpdata As WSInterpData,
                                           station As Single) As Single
            Dim horizIndex As Integer, horizIndexR As Integer = 0, fractionR As Single
            GetHorizontalIndex(xsID, station, horizIndex, horizIndexR, fractionR)

            Dim divAreaV As Single = divAreas(wsinterpdata.IndexAbove, horizIndex) * wsinterpdata.FractionAbove +
                                     divAreas(wsinterpdata.IndexBelow, horizIndex) * wsinterpdata.FractionBelow

            If (horizIndexR > 0 AndAlso fractionR > 0) Then
                Dim divAreaVR As Single = divAreas(wsinterpdata.IndexAbove, horizIndexR) * wsinterpdata.FractionAbove +
                                          divAreas(wsinterpdata.IndexBelow, horizIndexR) * wsinterpdata.FractionBelow

                divAreaV = divAreaV * (1 - fractionR) + divAreaVR * fractionR
            End If
            Return divAreaV
        End Function

        ''' <summary>
        ''' Returns, through the ByRef arguments, the velocity factor (not yet scaled by flow) and
        ''' the hydraulic depth, each interpolated vertically and then blended horizontally with the
        ''' same weights; the section must have a properties table.
        ''' </summary>
        Private Sub VelocityAndHydrDepth(divAreas As Single(,), hydrProperties As ProfileHydraulicPropertiesTable.HydraulicProperties(,),
                                xsID As Integer, wsinterpdata As WSInterpData, station As Single,
                                ByRef velDivFlow As Single, ByRef d As Single)
            Dim horizIndex As Integer, horizIndexR As Integer = 0, fractionR As Single
            GetHorizontalIndex(xsID, station, horizIndex, horizIndexR, fractionR)

            velDivFlow = divAreas(wsinterpdata.IndexAbove, horizIndex) * wsinterpdata.FractionAbove +
                                     divAreas(wsinterpdata.IndexBelow, horizIndex) * wsinterpdata.FractionBelow

            If (horizIndexR > 0) Then
                Dim divAreaVR As Single = divAreas(wsinterpdata.IndexAbove, horizIndexR) * wsinterpdata.FractionAbove +
                                          divAreas(wsinterpdata.IndexBelow, horizIndexR) * wsinterpdata.FractionBelow

                velDivFlow = velDivFlow * (1 - fractionR) + divAreaVR * fractionR
            End If

            d = hydrProperties(wsinterpdata.IndexAbove, horizIndex).HydraulicDepth * wsinterpdata.FractionAbove +
                hydrProperties(wsinterpdata.IndexBelow, horizIndex).HydraulicDepth * wsinterpdata.FractionBelow
            If (horizIndexR > 0) Then
                Dim drr As Single = hydrProperties(wsinterpdata.IndexAbove, horizIndexR).HydraulicDepth * wsinterpdata.FractionAbove +
                          hydrProperties(wsinterpdata.IndexBelow, horizIndexR).HydraulicDepth * wsinterpdata.FractionBelow
                d = d * (1 - fractionR) + drr * fractionR
            End If
        End Sub

        ''' <summary>
        ''' Interpolates depth the same way VelocityAndHydrDepth does, without the velocity part;
        ''' divAreas is not read.
        ''' </summary>
        Private Function HydrDepth(divAreas As Single(,), hydrProperties As ProfileHydraulicPropertiesTable.HydraulicProperties(,),
                                xsID As Integer, wsinterpdata As WSInterpData, station As Single) As Single
            Dim horizIndex As Integer, horizIndexR As Integer = 0, fractionR As Single
            GetHorizontalIndex(xsID, station, horizIndex, horizIndexR, fractionR)

            Dim d As Single = hydrProperties(wsinterpdata.IndexAbove, horizIndex).HydraulicDepth * wsinterpdata.FractionAbove +
                    hydrProperties(wsinterpdata.IndexBelow, horizIndex).HydraulicDepth * wsinterpdata.FractionBelow
            If (horizIndexR > 0) Then
                Dim drr As Single = hydrProperties(wsinterpdata.IndexAbove, horizIndexR).HydraulicDepth * wsinterpdata.FractionAbove +
                          hydrProperties(wsinterpdata.IndexBelow, horizIndexR).HydraulicDepth * wsinterpdata.FractionBelow
                d = d * (1 - fractionR) + drr * fractionR
            End If

            Return d
        End Function

    End Class


End Namespace
