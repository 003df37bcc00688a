Imports H5Assist.VB
Imports Utility.VB
Imports System.IO
Imports Geospatial.VB
Imports RasMapperLib.Mapping
''' <summary>
''' Polylines that trace the edges of inundation.  
''' Stored in the group "Geometry/River Edge Lines"
''' </summary>
Public Class RASEdgeLines
  Inherits PolylineFeatureLayer
  Implements IGeometryLayer
  Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName

  'HDF and data storage
  Public Const HDFGroupName = "Geometry/River Edge Lines"
  Public Const HashAttributeName As String = "Source Data Hash"

  Private _Geometry As RASGeometry
  Private _ForwardEditRequestsToParent As Boolean = True
  Private _CanRename As Boolean = False

  Private _SimpleFeatureTypeName As String

#Region " Properties "
  Public ReadOnly Property Geometry() As RASGeometry Implements IGeometryLayer.Geometry
    Get
      Return _Geometry
    End Get
  End Property

  Public Overrides ReadOnly Property ForwardEditRequestsToParent() As Boolean
    Get
      Return _ForwardEditRequestsToParent
    End Get
  End Property

  Public Overrides ReadOnly Property CanRename() As Boolean
    Get
      Return _CanRename
    End Get
  End Property

  Public Overrides Property SimpleFeatureTypeName As String
    Get
      Return _SimpleFeatureTypeName
    End Get
    Set(value As String)
      _SimpleFeatureTypeName = value
    End Set
  End Property

  Public Overrides ReadOnly Property DefaultLayerName As String
    Get
      Return "Edge Lines"
    End Get
  End Property
#End Region

  Sub New(ByVal geometry As RASGeometry)
    MyBase.New("Edge Lines", geometry.SourceFilename, True, True)
    SimpleFeatureTypeName = "Edge Line"
    Me._Geometry = geometry
  End Sub

#Region " I/O "
  Protected Sub HDFLoadFeatureTable(ByVal hr As H5Reader)
    HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName & "/Polyline", False, False)
  End Sub
  Private Sub IGeometryLayer_HDFLoadFeatureTable(ByVal hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
    Me.HDFLoadFeatureTable(hr)
  End Sub
  Protected Sub HDFSaveFeatureTable(ByVal hw As H5Writer)
    ' Deleting the group also removes the hash attribute stored on it, so an empty layer is
    ' recomputed at the next check.
    If Me.FeatureCount = 0 Then
      hw.Delete(HDFGroupName)
      Exit Sub
    End If
    hw.CreateGroup(HDFGroupName)
    HDF5Storage.WritePolylineFeatures(Me, hw, HDFGroupName & "/Polyline")
  End Sub
  Private Sub IGeometryLayer_HDFSaveFeatureTable(ByVal hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
    Me.HDFSaveFeatureTable(hw)
  End Sub
  Public Sub Stream(ByVal bw As BinaryWriter)
    bw.Write(Me.FeatureCount)
    For i As Integer = 0 To Me.FeatureCount - 1
      Me.GetPolyline(i).Stream(bw)
    Next
  End Sub

  Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
    Dim stuff = MyBase.GetStaticPlotOptions()
    stuff.Add(New PlotOption(sPlotComputedEdgeLines, "", False))
    Return stuff
  End Function

  ''' <summary>
  ''' The name ends with a space, and the lookup below matches it exactly, so both must stay
  ''' identical.
  ''' </summary>
  Private Const sPlotComputedEdgeLines As String = "Plot Computed Edge Lines "
  Private Sub PlotComputedEdgeLines()
    Dim matchingOpt = Me.AvailablePlotOptions.Where(Function(plotopt) plotopt.Name = sPlotComputedEdgeLines).FirstOrDefault
    If matchingOpt IsNot Nothing Then
      Me.SelectedPlotOptions.Add(matchingOpt)
    End If
  End Sub

  '======================================================================
  '- ReadBy/Stream

  Public Shared Function Stream(ByVal br As BinaryReader, ByVal geom As RASGeometry) As RASEdgeLines
    Dim xl As New RASEdgeLines(geom)
    xl.InitializeEmptyFeatureTable()
    xl.SuppressTableReload(True)

    ' The count is stored first by Stream(bw); subtracting one makes the inclusive loop read
    ' exactly that many polylines, and a count of 0 reads none.
    Dim numFeatures As Integer = br.ReadInt32 - 1
    For i As Integer = 0 To numFeatures
      Dim pl As Polyline = RasMapperLib.Polyline.Stream(br)
      xl.AddFeature(pl)
    Next
    Return xl
  End Function

#End Region

  'Computing the edge lines is expensive (sometimes 20 seconds or more for 
  '0.01 mesh resolution).  This code stores a hash of various source variables
  '(see ComputeSourceDataHash() below) as an attribute on the HDF Group.  Then
  'whenever someone wants the edge lines, it checks that the hash matches the
  'current hash.  This way if a user uploads new bank lines using a result 
  'v2 HDF file using the Geometry Editor, the the edge lines will
  'recompute, even though it wraps around the mapper layer and the RASGeometry class.

  Public Function EnsureEdgeLines() As Boolean
    ' Recomputes only when the cross-section hash differs from the one stored on the HDF group;
    ' otherwise the loaded lines are kept and True is returned.
    If NeedToRecompute() Then
      Return ComputeEdgeLines()
    End If
    Return True
  End Function

  Private Function NeedToRecompute() As Boolean
    Dim NewHash = ComputeSourceDataHash()
    ' No hash means no cross sections or a result file, so the existing lines are used as they
    ' are.
    If NewHash Is Nothing Then Return False
    Dim storedHash = ReadStoredHash()
    If Utilities.Hash.HashEquals(NewHash, storedHash) Then
      Return False
    End If
    Return True
  End Function

  'this is the data that effects the computation of edge lines
  Private Function ComputeSourceDataHash() As Byte()
    Dim geom = Me.Geometry
    If geom.XS.FeatureCount = 0 Then Return Nothing
    If geom.IsResultFile Then Return Nothing 'not editable so no need to compute
    Dim hash As New Utilities.Hash()
    geom.XS.MD5HashAppend(hash)
    Return hash.HashBytes
  End Function

  Private Function ReadStoredHash() As Byte()
    ' A geometry file that is not yet on disk has no stored hash.
    If File.Exists(SourceFilename) = False Then Return Nothing
    Using hr As New H5Reader(SourceFilename)
      If hr.ExistsAsGroup(HDFGroupName) AndAlso hr.ExistsAsAttribute(HDFGroupName, HashAttributeName) Then
        Dim data As Byte() = Nothing
        If hr.TryReadAttribute(Of Byte)(HDFGroupName, HashAttributeName, data) Then
          Return data
        End If
      End If
    End Using
    Return Nothing
  End Function

  ''' <summary>
  ''' Computes edge lines and then replots them, with a wait cursor 
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  Private Sub ComputeEdgeLines(ByVal sender As Object, ByVal e As EventArgs)
    ' The wait cursor is released before the replot.
    Using New WaitCursor(SharedData.RasMapper)
      ComputeEdgeLines()
    End Using
    SharedData.RASMapperReplot(Nothing)
  End Sub

  ''' <summary>
  ''' Generate the edge lines. </summary>
  Public Function ComputeEdgeLines(Optional ByVal saveToHDF As Boolean = True) As Boolean
    Try
      'read geometry
      Console.WriteLine("LAYER=" & Me.Name)

      'clear layer and suppress
      Using New FeatureTableReloadSuppressor(Me)
        ' Runs inside the suppressor, so no table reload happens until the whole computation
        ' finishes.
        Me.ResetFeatureTable()

        'determine filter distance
        Dim geom = Me.Geometry
        Dim river As RASRiver = geom.River
        Dim XS As RASXS = geom.XS
        Dim bl As RASBankLines = geom.BankLines
        ' Bank lines must exist before cross sections are intersected with them.
        bl.EnsureBankLines()

        Dim XSTable = XS.FeatureTable
        Dim riverTable = river.FeatureTable
        ' Nothing is saved and no hash is written, so the layer stays empty.
        If XSTable.Rows.Count = 0 Or riverTable.Rows.Count = 0 Then Return True

        Dim filterTol As Double = geom.FilterToleranceXY
        ' The offset factory gets twice the filter tolerance, e.g. 0.5 gives 1.0.
        Dim OffsetSlineFact As New OffsetStreamLinesFactory(filterTol * 2)

        'storage
        Dim StartPoint As New PointMs
        Dim EndPoint As New PointMs
        Dim StartPointSup As New PointMs
        Dim EndPointSup As New PointMs
        Dim slStart As New PointMs
        Dim slEnd As New PointMs

        'For each reach ...
        SharedData.ReportMessage("Computing Edge Lines", False, False)
        Dim sw As New Stopwatch
        sw.Start()
        For iR As Integer = 0 To river.FeatureCount - 1
          ' Integer division in VB yields a Double, e.g. reach 2 of 4 reports 0.5.
          Console.WriteLine("PROGRESS=" & (iR + 1) / river.FeatureCount)

          Dim rchLine As Polyline = TryCast(river.Feature(iR), Polyline)
          Dim XSInter As List(Of PolylineIntersection) = geom.RiverXSIntersections(iR)

          'storage
          slStart.Clear()
          slEnd.Clear()

          'For each interval ...  (prime the loop with the first river station)
          For ii As Integer = 1 To XSInter.Count - 1
            Dim XSInterNm1 As PolylineIntersection = XSInter(ii - 1)
            Dim XSInterN As PolylineIntersection = XSInter(ii)

            'define subsection of river:
            '  _N   is the nth cross section
            '  _Nm1 is the (n-1)th cross section
            Dim rchPointN As PointOnPolyline = XSInterN.APointOnPolyline
            Dim rchPointNm1 As PointOnPolyline = XSInterNm1.APointOnPolyline
            Dim XSPointNm1_rch As PointOnPolyline = XSInterNm1.BPointOnPolyline
            Dim XSPointN_rch As PointOnPolyline = XSInterN.BPointOnPolyline


            rchLine.PointSubsection(rchPointNm1, rchPointN, StartPoint)

            Dim XSIndexNm1 As Integer = XSInterNm1.BPolylineIndex
            Dim XSIndexN As Integer = XSInterN.BPolylineIndex
            ' A cross section that meets the reach twice in a row gives no interval.
            If XSIndexNm1 <> XSIndexN Then
              Dim XSRowNm1 As DataRow = XSTable.Rows(XSIndexNm1)
              Dim XSRowN As DataRow = XSTable.Rows(XSIndexN)
              Dim slNm1 As Polyline = XS.GetPolyline(XSIndexNm1)
              Dim slN As Polyline = XS.GetPolyline(XSIndexN)
              Dim bankInterNm1 As List(Of PolylineIntersection) = geom.XSIntersectBanks(XSIndexNm1)
              Dim bankInterN As List(Of PolylineIntersection) = geom.XSIntersectBanks(XSIndexN)
              bankInterNm1.Sort(AddressOf PolylineIntersection.CompareB)
              bankInterN.Sort(AddressOf PolylineIntersection.CompareB)

              ' Double.MaxValue marks that no bank pair was found on that side; it is checked
              ' before offsetting.
              Dim XSIGeoMNm1 As Double = Double.MaxValue 'distance between twice-intersected polyline and start points
              Dim XSIGeoMN As Double = Double.MaxValue
              Dim ismin1 As Integer
              Dim isMin2 As Integer
              Dim isSup1 As Integer
              Dim isSup2 As Integer

              For iXSb1 As Integer = 0 To bankInterNm1.Count - 1
                For iXSb2 As Integer = 0 To bankInterN.Count - 1
                  ' Both cross sections must meet the same bank line, so the bank index taken from
                  ' either list is the same.
                  If bankInterNm1(iXSb1).APolylineIndex = bankInterN(iXSb2).APolylineIndex Then    'if both begin on the same bank
                    Dim XSPointNm1_bank As PointOnPolyline = bankInterNm1(iXSb1).BPointOnPolyline
                    Dim XSPointN_bank As PointOnPolyline = bankInterN(iXSb2).BPointOnPolyline
                    ' Sum of the distances from each bank crossing to the reach crossing, e.g. 3 +
                    ' 4 = 7; the smallest sum wins, and with strict less-than a tie keeps the
                    ' first pair found.
                    Dim XSIGeoM As Double = XSPointNm1_bank.PointM.DistanceTo(XSPointNm1_rch.PointM) + XSPointN_bank.PointM.DistanceTo(XSPointN_rch.PointM)
                    If XSPointNm1_bank.LessThan(XSPointNm1_rch) AndAlso XSPointN_bank.LessThan(XSPointN_rch) Then 'if both XS points are below the intersection
                      If XSIGeoM < XSIGeoMNm1 Then
                        ismin1 = iXSb1
                        isMin2 = iXSb2
                        XSIGeoMNm1 = XSIGeoM
                      End If
                    ElseIf XSPointNm1_rch.LessThan(XSPointNm1_bank) AndAlso XSPointN_rch.LessThan(XSPointN_bank) AndAlso XSIGeoM < XSIGeoMN Then    'the same but above
                      isSup1 = iXSb1
                      isSup2 = iXSb2
                      XSIGeoMN = XSIGeoM
                    End If
                  End If    'Here we have points and length of the intersections
                Next
              Next

              ' The lower side is offset from the first points of the cross sections.
              Dim slPOPStRM1 As PointOnPolyline = slNm1.FirstPointOnPolyline
              Dim slPOPStRN As PointOnPolyline = slN.FirstPointOnPolyline

              If XSIGeoMNm1 < Double.MaxValue Then    'if there is an intersection on the lower side
                Dim bnk1rNm1 As Polyline = bl.GetPolyline(bankInterNm1(ismin1).APolylineIndex)
                bnk1rNm1.PointSubsection(bankInterNm1(ismin1).APointOnPolyline, bankInterN(isMin2).APointOnPolyline, StartPointSup) 'collapse on the banks lines
                ' With a bank pair, the offset follows the bank line between the two crossings
                ' instead of the reach.
                OffsetSlineFact.ComputeOffset(StartPointSup, bankInterNm1(ismin1).BPointOnPolyline, bankInterN(isMin2).BPointOnPolyline, slNm1, slPOPStRM1, slN, slPOPStRN, EndPoint)
                slStart.AddRange(EndPoint, filterTol)
              Else
                ' Without a bank pair the reach subsection is used.
                OffsetSlineFact.ComputeOffset(StartPoint, XSPointNm1_rch, XSPointN_rch, slNm1, slPOPStRM1, slN, slPOPStRN, EndPoint)
                slStart.AddRange(EndPoint, filterTol)
              End If

              ' The upper side is offset from the last points of the cross sections.
              Dim slPOPEnRM1 As PointOnPolyline = slNm1.LastPointOnPolyline
              Dim slPOPEnRN As PointOnPolyline = slN.LastPointOnPolyline

              If XSIGeoMN < Double.MaxValue Then
                Dim bnk1rN As Polyline = bl.GetPolyline(bankInterNm1(isSup1).APolylineIndex)
                bnk1rN.PointSubsection(bankInterNm1(isSup1).APointOnPolyline, bankInterN(isSup2).APointOnPolyline, EndPointSup)
                OffsetSlineFact.ComputeOffset(EndPointSup, bankInterNm1(isSup1).BPointOnPolyline, bankInterN(isSup2).BPointOnPolyline, slNm1, slPOPEnRM1, slN, slPOPEnRN, EndPoint)
                slEnd.AddRange(EndPoint, filterTol)
              Else
                ' Without a bank pair the upper side also falls back to the reach subsection.
                OffsetSlineFact.ComputeOffset(StartPoint, XSPointNm1_rch, XSPointN_rch, slNm1, slPOPEnRM1, slN, slPOPEnRN, EndPoint)
                slEnd.AddRange(EndPoint, filterTol)
              End If
            End If

          Next 'River Line Iteration
          '\\For each reach ... (done)

          slStart.TrimSelfIntersections() 'Slows down the computation of edge line
          slEnd.TrimSelfIntersections()

          ' An empty side is skipped, so a reach can add zero, one or two features and feature
          ' indices do not map to reaches.
          If slStart.Count > 0 Then
            AddFeature(New Polyline(slStart))
          End If
          If slEnd.Count > 0 Then
            AddFeature(New Polyline(slEnd))
          End If
        Next 'River Reach iteration

        sw.Stop()
        SharedData.ReportMessage("Edge Lines generated in " & sw.ElapsedMilliseconds & " ms", True, False)

        If saveToHDF Then
          Me.SaveFeatureTable()
          If Me.FeatureCount > 0 Then
            Using hw As New H5Writer(SourceFilename)
              ' The hash is written as an attribute on the group after the feature table is saved,
              ' and is recomputed here from the current cross sections.
              hw.WriteAttribute(Of Byte)(HDFGroupName, HashAttributeName, ComputeSourceDataHash())
            End Using
          End If
        End If

        Return True
      End Using
    Catch ex As Exception
      ' Any failure returns False without saving, and the layer keeps whatever features were added
      ' before it.
      SharedData.ReportMessage("Error generating edge lines", False, False)
      Return False
    End Try
  End Function

End Class
