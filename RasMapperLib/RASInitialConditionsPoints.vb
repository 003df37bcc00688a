''' <summary>
''' A point layer of initial condition points that belongs to a RASGeometry and keeps Name, SA/2D
''' Area and Cell Index columns for each point. The points are read from and written to the
''' "Geometry/IC Points" group of the geometry's HDF file, with the attribute columns kept in an
''' Attributes dataset inside that group. ReadICP and its two DSS wrappers read a single stage
''' series for a point from the geometry's results file. EnsureInitialConditions calls
''' ComputeInitialConditions only when NeedToRecompute allows it.
''' </summary>
Public Class RASInitialConditionsPoints
  Inherits PointFeatureLayer
  Implements IGeometryLayer
  Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName

  Public Const PointDatasetName = "Geometry/IC Points/Points"
  Public Const HDFGroupName = "Geometry/IC Points"

#Region " Constructors/Dispose "

  Public Sub New(geometry As RASGeometry)
    MyBase.New("Initial Condition Points", geometry.SourceFilename)
    Me._Geometry = geometry
  End Sub

  ''' <summary>
  ''' Managed columns are the ones that ReadManagedColumns and WriteManagedColumns move to and from
  ''' the Attributes dataset.
  ''' </summary>
  Protected Overrides Sub LoadDefaultAttributeColumns()
    MyBase.LoadDefaultAttributeColumns()
    AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
    AddManagedAttributeColumn("SA/2D Area", "SA/2D", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
    AddManagedAttributeColumn("Cell Index", "Cell Index", GetType(Integer), Nothing, DataColumnViewState.FreeRange, False)
  End Sub

#End Region

#Region " Properties and things that the rest of the system knows about this layer "

  Public Overloads Overrides Property SimpleFeatureTypeName As String = "IC Points"

  Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
    Get
      Return Me._Geometry
    End Get
  End Property
  Private _Geometry As RASGeometry

  ''' <summary>
  ''' Edit requests go to the owning geometry layer instead of being handled here.
  ''' </summary>
  Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
    Get
      Return True
    End Get
  End Property

  ''' <summary>
  ''' This layer is controlled and thus named by the RASGeometry layer as Initial Conditions Points
  ''' </summary>
  Public Overrides ReadOnly Property CanRename As Boolean
    Get
      Return False
    End Get
  End Property

  Public Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
    ' When the group is missing, the layer stays empty. The Attributes dataset is optional, so the
    ' points can load without their column values.
    If hr.ExistsAsGroup(HDFGroupName) Then
      HDF5Storage.ReadPointFeatures(Me, hr, PointDatasetName)
      Dim groupPath As String = "Geometry/IC Points/Attributes"
      If hr.ExistsAsDataset(groupPath) Then ReadManagedColumns(hr, groupPath)
    End If
  End Sub

  Public Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
    ' Deleting the group when the layer is empty keeps removed points from coming back on the next
    ' load.
    If FeatureCount() = 0 Then
      hw.Delete(HDFGroupName)
      Return
    End If
    hw.CreateGroup(HDFGroupName)
    HDF5Storage.WritePointFeatures(Me, hw, PointDatasetName)
    ' This must be the same attributes path that HDFLoadFeatureTable reads from.
    WriteManagedColumns(hw, "Geometry/IC Points/Attributes")
  End Sub

#End Region

#Region " IC Computation "

  ''' <summary>
  ''' Returns True without computing anything when NeedToRecompute reports False.
  ''' </summary>
  Public Function EnsureInitialConditions() As Boolean
    If NeedToRecompute() Then
      Return ComputeInitialConditions()
    Else
      Return True
    End If
  End Function

  ''' <param name="fid">The Global Feature Index</param>
  Public Function ReadICP(fid As Integer, Optional outputBlock As String = "Base Output") As List(Of TimeSeriesVariable)
    Dim results As RASResults = Me.Geometry.Results
    ' With no results, the method returns Nothing rather than an empty list.
    If results Is Nothing Then Return Nothing
    Dim variables As New List(Of TimeSeriesVariable)
    ' Example: outputBlock "DSS Profile Output" gives ".../Output Blocks/DSS Profile
    ' Output/Unsteady Time Series/Reference Points/Water Surface".
    Dim path As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Reference Points/Water Surface".Replace("Base Output", outputBlock)
    ' The units stay an empty string when the dataset or its Units attribute is absent.
    Dim units As String = ""
    ' Units should probably be stored by the computer data structure itself.
    Using hr As New H5Assist.VB.H5Reader(Geometry.Results.SourceFilename)
      If hr.ExistsAsDataset(path) AndAlso hr.ExistsAsAttribute(path, "Units") Then
        hr.ReadAttributeScalar(Of String)(path, "Units", units)
      End If
    End Using

    Dim wse() As Single = Nothing
    'Use low-level in case the datasets have not been generated yet.
    results.ReadUnsteadyTimeSeries(path, fid, wse, True)
    ' The list always holds exactly one variable, named "Stage".
    variables.Add(New TimeSeriesVariable("Stage", units, wse))


    Return variables
  End Function

  Public Function ReadICP_DSSHydrograph(fid As Integer) As List(Of TimeSeriesVariable)
    Return ReadICP(fid, "DSS Hydrograph Output")
  End Function

  Public Function ReadICP_DSSProfile(fid As Integer) As List(Of TimeSeriesVariable)
    Return ReadICP(fid, "DSS Profile Output")
  End Function

  ''' <summary>
  ''' Example: a plan file with no 2D flow areas and two storage areas falls through to the feature
  ''' count, so three IC points give True and zero points give False. A result file always gives
  ''' False.
  ''' </summary>
  Private Function NeedToRecompute() As Boolean
    With Geometry
      If .IsResultFile Then Return False
      If .D2FlowArea.FeatureCount() = 0 Then
        If .StorageArea.FeatureCount() = 0 Then Return False
      End If
      Return (FeatureCount() > 0)
    End With
  End Function

  Private Sub ComputeInitialConditions(sender As Object, e As EventArgs)
    Using wc As New WaitCursor(SharedData.RasMapper)
      ComputeInitialConditions()
    End Using
    SharedData.RASMapperReplot(Nothing)
  End Sub

  Public Function ComputeInitialConditions() As Boolean
    Try
      Console.WriteLine("LAYER=" & Name)
      Return True
    Catch ex As Exception
      SharedData.ReportMessage("Error computing BC Lines connectivity", False, False)
      Return False
    End Try
  End Function

#End Region

  Public Function GetSAD2Name(fID As Integer) As String
    ' A missing value gives an empty string.
    Return FeatureTable().GetString(fID, "SA/2D Area", "")
  End Function

  Public Sub SetSA2DName(fid As Integer, name As String)
    ' Only the in-memory row changes. The value reaches the file when HDFSaveFeatureTable runs.
    FeatureRow(fid)("SA/2D Area") = name
  End Sub

  Public Function GetCellIndex(fID As Integer) As Integer
    ' A missing value gives 0.
    Return FeatureTable().GetInteger(fID, "Cell Index", 0)
  End Function

  Public Sub SetCellIndex(fid As Integer, cellIdx As Integer)
    FeatureRow(fid)("Cell Index") = cellIdx
  End Sub

  Public Overrides Sub StopEditing(save As Boolean)
    MyBase.StopEditing(save)
  End Sub

End Class
