Namespace Mapping

    ''' <summary>
    ''' The 1D network of a geometry as RASGeometry.CreateRiverMap builds it: rivers made of reaches,
    ''' the junctions, storage areas and 2D areas that join them, and the cross sections, banks,
    ''' flow paths, stationing and structures on them, each element with the errors found while
    ''' building the map.
    ''' </summary>
    Public Class RiverMap

        Public HasSpatialData As Boolean
        Public Valid As Boolean
        Public InvalidMessage As String = ""

        Public ReadOnly StorageAreas As New List(Of StorageArea)
        Public ReadOnly D2Connections As New List(Of D2Connection)
        Public ReadOnly Meshes As New List(Of Mesh)
        Public ReadOnly Junctions As New List(Of Junction)
        Public ReadOnly Rivers As New List(Of River)
        Public ReadOnly Banklines As New List(Of Bankline)
        Public ReadOnly CrossSections As New List(Of CrossSection)
        Public ReadOnly FlowPathLines As New List(Of FlowPathLine)
        Public ReadOnly RiverStations As New List(Of RiverStation)
        Public ReadOnly Structures As New List(Of StructureElement)
        Public ReadOnly IntersectionErrors As New List(Of GeometryIntersectionErrorCollection)

        ''' <summary>
        ''' The reach of that name on the river of that name, or Nothing.
        ''' </summary>
        Public Function GetReach(riverName As String, reachName As String) As Reach
            Dim r = Rivers.FirstOrDefault(Function(x) x.Name = riverName)
            Return r?.Reaches.FirstOrDefault(Function(x) x.Name = reachName)
        End Function

        ''' <summary>
        ''' The reach of that name on the given river, or Nothing.
        ''' </summary>
        Public Function GetReach(river As River, reachName As String) As Reach
            Return river?.Reaches.FirstOrDefault(Function(x) x.Name = reachName)
        End Function

        ''' <summary>
        ''' The cross section of the given feature index, or Nothing.
        ''' </summary>
        Public Function GetRiver(riverName As String) As River
            Return Rivers.FirstOrDefault(Function(x) x.Name = riverName)
        End Function

        ''' <summary>
        ''' The cross sections of the named river, top down; empty when there is no such river.
        ''' </summary>
        Public Function GetCrossSectionsOnRiver(riverName As String) As List(Of CrossSection)
            Dim r = GetRiver(riverName)
            Return If(r Is Nothing, New List(Of CrossSection), r.GetCrossSections())
        End Function

        Public Function GetCrossSection(id As Integer) As CrossSection
            Return CrossSections.FirstOrDefault(Function(x) x.ID = id)
        End Function

        ''' <summary>
        ''' Records that feature fid1 of lyr1 and feature fid2 of lyr2 cross at the points.
        ''' </summary>
        Public Sub AddIntersectionError(lyr1 As FeatureLayer, lyr2 As FeatureLayer, fid1 As Integer, fid2 As Integer, points As PointMs, err As GeometryError)
            IntersectionErrors.Add(New GeometryIntersectionErrorCollection(lyr1, lyr2, fid1, fid2, New MultiPoint(points), New List(Of GeometryError) From {err}))
        End Sub

        ''' <summary>
        ''' A map element: the feature index it comes from, its name and its errors.
        ''' </summary>
        Public MustInherit Class Element
            Public ID As Integer
            Public Name As String = ""
            Public ReadOnly Errors As New List(Of GeometryError)

            Public Sub AddError(message As String)
                Errors.Add(New GeometryError(message))
            End Sub

            Public Overrides Function ToString() As String
                Return Name
            End Function
        End Class

        ''' <summary>
        ''' What a reach end is joined to: the reaches that flow into it (US) and out of it (DS).
        ''' </summary>
        Public MustInherit Class Connection
            Inherits Element
            Public ReadOnly USReaches As New List(Of Reach)
            Public ReadOnly DSReaches As New List(Of Reach)
        End Class

        ''' <summary>
        ''' A reach end whose named connection does not exist (or has no name).
        ''' </summary>
        Public Class MissingConnection
            Inherits Connection
        End Class

        ''' <summary>
        ''' A reach end that is a boundary of the model.
        ''' </summary>
        Public Class ExternalConnection
            Inherits Connection
        End Class

        Public Class Junction
            Inherits Connection
        End Class

        ''' <summary>
        ''' A storage area or 2D flow area that reaches connect to, by name.
        ''' </summary>
        Public Class D2Connection
            Inherits Connection
        End Class

        Public Class StorageArea
            Inherits Element
        End Class

        Public Class Mesh
            Inherits Element
            Public CellCount As Integer
            Public NonVirtualCellCount As Integer
            Public FaceCount As Integer
            Public FacePointCount As Integer
            Public CellAverageSize As Double
        End Class

        Public Class Bankline
            Inherits Element
            Public NPoints As Integer
            Public Length As Double
        End Class

        Public Class FlowPathLine
            Inherits Element
            Public NPoints As Integer
            Public Length As Double
        End Class

        Public Class StructureElement
            Inherits Element
        End Class

        ''' <summary>
        ''' A river stationing marker: the river it is on and its user station.
        ''' </summary>
        Public Class RiverStation
            Inherits Element
            Public ReadOnly RiverName As String
            Public ReadOnly UserStation As Single

            Public Sub New(riverName As String, userStation As Single)
                Me.RiverName = riverName
                Me.UserStation = userStation
            End Sub
        End Class

        ''' <summary>
        ''' A river: its reaches joined end to end through junctions (or 2D connections), the
        ''' combined line upstream to downstream and the user stationing along it.
        ''' </summary>
        Public Class River
            Inherits Element
            Public ReadOnly Reaches As New List(Of Reach)
            Public CombinedPolyline As Polyline
            Public UserStationing As UserStationingComputer
            Public CumulativeSegLengths As Double()

            ''' <summary>
            ''' Length of the combined river line (0 before it is built).
            ''' </summary>
            Public ReadOnly Property Length As Double
                Get
                    If CombinedPolyline Is Nothing Then Return 0
                    Return CombinedPolyline.Length
                End Get
            End Property

            ''' <summary>
            ''' Reaches of this river from the top down, following each reach's downstream
            ''' connection to the reach of this river leaving it. Reaches not on that chain are left
            ''' out (they are disconnected from the river line).
            ''' </summary>
            Public Function GetReachesUpstreamToDownstream() As List(Of Reach)
                Dim result As New List(Of Reach)
                Dim first = Reaches.FirstOrDefault(Function(r) r.UpstreamConnection Is Nothing OrElse Not r.UpstreamConnection.USReaches.Any(Function(u) u.River Is Me))
                Dim current = first
                While current IsNot Nothing AndAlso Not result.Contains(current)
                    result.Add(current)
                    current = current.DownstreamConnection?.DSReaches.FirstOrDefault(Function(d) d.River Is Me)
                End While
                Return result
            End Function

            Public Function GetReachesDownstreamToUpstream() As List(Of Reach)
                Dim result = GetReachesUpstreamToDownstream()
                result.Reverse()
                Return result
            End Function

            ''' <summary>
            ''' Index of the reach's first segment in CombinedPolyline, which appends the reach
            ''' lines top down whole (one joining segment between reaches); -1 when the reach is
            ''' not on the river line.
            ''' </summary>
            Public Function ReachStartingSegmentIndex(reach As Reach) As Integer
                Dim index = 0
                For Each r In GetReachesUpstreamToDownstream()
                    If r Is reach Then Return index
                    index += r.SegmentCount + 1
                Next
                Return -1
            End Function

            ''' <summary>
            ''' The cross sections of the river, reach by reach from the top down.
            ''' </summary>
            Public Function GetCrossSections() As List(Of CrossSection)
                Return GetReachesUpstreamToDownstream().SelectMany(Function(r) r.CrossSections).ToList()
            End Function
        End Class

        Public Class Reach
            Inherits Element
            Public River As River
            Public Length As Double
            Public SegmentCount As Integer
            Public Property UpstreamConnection As Connection
            Public Property DownstreamConnection As Connection
            Public CumulativeSegLengths As Double()
            Public ReadOnly CrossSections As New List(Of CrossSection)

            ''' <summary>
            ''' Orders the cross sections from the top of the reach down.
            ''' </summary>
            Public Sub SortCrossSections()
                Dim sorted = CrossSections.OrderBy(Function(x) x.DistanceFromTopOfReach).ToList()
                CrossSections.Clear()
                CrossSections.AddRange(sorted)
            End Sub

            ''' <summary>
            ''' The top cross section of the reach; without any, a cross section with ID -1.
            ''' </summary>
            Public Function UpstreamCrossSection() As CrossSection
                Return If(CrossSections.FirstOrDefault(), New CrossSection With {.ID = -1})
            End Function

            ''' <summary>
            ''' The bottom cross section of the reach; without any, a cross section with ID -1.
            ''' </summary>
            Public Function DownstreamCrossSection() As CrossSection
                Return If(CrossSections.LastOrDefault(), New CrossSection With {.ID = -1})
            End Function

            ''' <summary>
            ''' The cross sections of the reach on either side of a station measured along the river
            ''' from its upstream end; either is Nothing past the reach's first or last section.
            ''' </summary>
            Public Sub UpstreamAndDownstreamCrossSection(station As Double, ByRef us As CrossSection, ByRef ds As CrossSection)
                us = Nothing
                ds = Nothing
                For Each xs In CrossSections
                    If River.Length - xs.DistanceFromEndOfRiver <= station Then
                        us = xs
                    ElseIf ds Is Nothing Then
                        ds = xs
                    End If
                Next
            End Sub
        End Class

        ''' <summary>
        ''' A cross section: its name (the river station as named), bank stations and reach
        ''' lengths, and where it lies on its reach and river.
        ''' </summary>
        Public Class CrossSection
            Inherits Element
            Public Description As String = ""
            Public LeftBankStation As Single
            Public RightBankStation As Single
            Public LeftOBLength As Single
            Public RightOBLength As Single
            Public ChannelLength As Single
            Public RiverStationUser As Double = Double.NaN
            Public ChannelStation As Double = Double.NaN
            Public Reach As Reach
            Public DistanceFromTopOfReach As Double = Double.NaN
            Public DistanceFromEndOfRiver As Double = Double.NaN
            Public Property RiverStationComputed_WithRMM As Double = Double.NaN

            ''' <summary>
            ''' The next cross section up the river (across reaches), or Nothing.
            ''' </summary>
            Public Function UpstreamCrossSection() As CrossSection
                Return Neighbour(-1)
            End Function

            Public Function DownstreamCrossSection() As CrossSection
                Return Neighbour(1)
            End Function

            Private Function Neighbour(offset As Integer) As CrossSection
                If Reach Is Nothing OrElse Reach.River Is Nothing Then Return Nothing
                Dim all = Reach.River.GetCrossSections()
                Dim i = all.IndexOf(Me) + offset
                Return If(i >= 0 AndAlso i < all.Count AndAlso all.Contains(Me), all(i), Nothing)
            End Function
        End Class

    End Class

End Namespace
