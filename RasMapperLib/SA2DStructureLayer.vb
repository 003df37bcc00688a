' Presents the connection features of a StructureLayer as a virtual polyline layer. Nearly every
' member forwards to that parent: names, labels, widths, profiles, breakline spacing column names
' and column groups. HDF load and save do nothing, so all stored data lives in the parent.
' FeatureRowFilter passes only rows whose type attribute is empty or "Connection". Plot options
' are the parent's list plus "Plot Breach". Edit sessions raise and lower the parent's
' IsEditingDataSemaphore, so OnStartEditSession and AfterStoppedEditing must run in pairs.
Imports System.ComponentModel
Imports H5Assist.VB

Public Class SA2DStructureLayer
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer
    Implements IVirtualFeatureLayer
    Implements IProvideWidth
    Implements IEnforceBreaklineLayer
    Implements IHasProfileProperties

    Public Const sSA2D As String = "SA/2D Connections"
    ''' <summary>
    ''' ChrW(47) is the slash character, so the group path is the geospatial group name followed by
    ''' "/Structures".
    ''' </summary>
    Public Const HDFGroupName As String = GeospatialGroupName & Global.Microsoft.VisualBasic.ChrW(47) & "Structures"
    ''' <summary>
    ''' Parent layer that holds the real data. Only Geometry and the two plot option methods check
    ''' it for Nothing; every other forwarding member dereferences it directly.
    ''' </summary>
    Private _structLayer As StructureLayer
    ''' <summary>
    ''' Filled on the first call to GetUniqueColumnGroupCopies and returned unchanged after that,
    ''' because nothing here clears it.
    ''' </summary>
    Private _uniqueColumnGroups As List(Of DataColumnGroup)

    Public Overrides Property SimpleFeatureTypeName As String = "SA/2D Connection"
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean = False
    Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean = False 'Doesn't make sense because the coords are always rederived from the parents
    Public Overrides ReadOnly Property CanRename As Boolean = False 'Rename lateral structures, not connections
    Public Overrides ReadOnly Property CanRemove As Boolean = False 'Connections always viewed as part of their 2D mesh, can't be removed
    Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean = True
    Public Overrides ReadOnly Property RefreshOnNodeSelection As Boolean = True

    Public Overrides ReadOnly Property FeatureRowFilter As Predicate(Of DataRow)
        Get
            ' A row whose type is DBNull also passes, because DBNull.ToString returns an empty
            ' string.
            Return Function(row As DataRow) (String.IsNullOrEmpty(row(XMLTypeAttr).ToString) OrElse row(XMLTypeAttr).ToString = "Connection")
        End Get
    End Property

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            ' Returns Nothing instead of throwing when no parent layer was given.
            Return _structLayer?.Geometry
        End Get
    End Property

    ''' <summary>
    ''' Hides the base member of the same name and returns this instance itself.
    ''' </summary>
    Shadows ReadOnly Property Layer As FeatureLayer
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property SourceLayer As FeatureLayer Implements IVirtualFeatureLayer.SourceLayer
        Get
            Return _structLayer
        End Get
    End Property

    ReadOnly Property NearSpacingColumnName As String Implements IEnforceBreaklineLayer.NearSpacingColumnName
        Get
            ' All six spacing and repeat names come from the parent's IEnforceBreaklineLayer
            ' implementation, so both layers read the same columns.
            Return CType(_structLayer, IEnforceBreaklineLayer).NearSpacingColumnName
        End Get
    End Property

    ReadOnly Property NearSpacingDiskName As String Implements IEnforceBreaklineLayer.NearSpacingDiskName
        Get
            Return CType(_structLayer, IEnforceBreaklineLayer).NearSpacingDiskName
        End Get
    End Property

    ReadOnly Property FarSpacingColumnName As String Implements IEnforceBreaklineLayer.FarSpacingColumnName
        Get
            Return CType(_structLayer, IEnforceBreaklineLayer).FarSpacingColumnName
        End Get
    End Property

    ReadOnly Property FarSpacingDiskName As String Implements IEnforceBreaklineLayer.FarSpacingDiskName
        Get
            Return CType(_structLayer, IEnforceBreaklineLayer).FarSpacingDiskName
        End Get
    End Property

    ReadOnly Property NearRepeatsColumnName As String Implements IEnforceBreaklineLayer.NearRepeatsColumnName
        Get
            Return CType(_structLayer, IEnforceBreaklineLayer).NearRepeatsColumnName
        End Get
    End Property

    ReadOnly Property NearRepeatsDiskName As String Implements IEnforceBreaklineLayer.NearRepeatsDiskName
        Get
            Return CType(_structLayer, IEnforceBreaklineLayer).NearRepeatsDiskName
        End Get
    End Property

    ''' <summary>
    ''' Private interface implementation that exposes the shared HDFGroupName constant.
    ''' </summary>
    Private ReadOnly Property GeometryHDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    ''' <summary>
    ''' Column of the child rows (culvert and gate groups, barrels, openings ...) that holds the
    ''' index of their structure.
    ''' </summary>
    Public ReadOnly Property LinkIdxAttributeName As String
        Get
            Return "Structure ID"
        End Get
    End Property

    Public ReadOnly Property CountAttributeName As String Implements IVirtualFeatureLayer.CountAttributeName
        Get
            Return "Connection Count"
        End Get
    End Property

    ''' <summary>
    ''' _structLayer is assigned before the plot option loops, so both overrides below build on the
    ''' parent's lists instead of the base lists.
    ''' </summary>
    Public Sub New(structLayer As StructureLayer)
        MyBase.New(sSA2D)
        _structLayer = structLayer
        Me.AvailablePlotOptions = New PlotOptionCollection
        For Each skalarOption In GetStaticPlotOptions()
            Me.AvailablePlotOptions.Add(skalarOption)
        Next
        For Each defaultOption In GetDefaultPlotOptions()
            SelectedPlotOptions.Add(defaultOption)
        Next
    End Sub

    ''' <summary>
    ''' Takes the parent's static options when a parent exists, otherwise the base options, then
    ''' appends "Plot Breach" to that list.
    ''' </summary>
    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim list As List(Of PlotOption)
        If _structLayer Is Nothing Then
            list = MyBase.GetStaticPlotOptions()
        Else
            list = _structLayer.GetStaticPlotOptions()
        End If
        list.Add(New PlotOption("Plot Breach"))
        Return list
    End Function

    ''' <summary>
    ''' Builds defaults the same way as GetStaticPlotOptions, so "Plot Breach" is selected by
    ''' default.
    ''' </summary>
    Public Overrides Function GetDefaultPlotOptions() As List(Of PlotOption)
        Dim list As List(Of PlotOption)
        If _structLayer Is Nothing Then
            list = MyBase.GetDefaultPlotOptions()
        Else
            list = _structLayer.GetDefaultPlotOptions()
        End If
        list.Add(New PlotOption("Plot Breach"))
        Return list
    End Function

    Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        'Do nothing the geometry data are loaded from structure layer
    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        'Nothing to write. It became a virtual layer
    End Sub

    ''' <summary>
    ''' Returns the parent's groups without filtering; only the copies below get visibility changes.
    ''' </summary>
    Public Overrides Function GetUniqueColumnGroups() As List(Of DataColumnGroup)
        Return _structLayer.GetUniqueColumnGroups()
    End Function

    Public Overrides Function GetUniqueColumnGroupCopies() As List(Of DataColumnGroup)
        ' Every parent group copy is kept, but only the six listed display names are made visible.
        ' For example, a parent group named "Mode" is visible, while any group with another name
        ' is kept but hidden.
        If _uniqueColumnGroups Is Nothing Then
            Dim ucgc = _structLayer.GetUniqueColumnGroupCopies()
            _uniqueColumnGroups = New List(Of DataColumnGroup)
            For Each ucg In ucgc
                If ucg.DisplayName = "Connection Information" OrElse ucg.DisplayName = "Geospatial Relevant" OrElse ucg.DisplayName = "Upstream Information" OrElse ucg.DisplayName = "Downstream Information" OrElse ucg.DisplayName = "Breakline Spacing" OrElse ucg.DisplayName = "Mode" Then 'Only include certain groups
                    ucg.IsVisible = True
                Else
                    ucg.IsVisible = False
                End If
                _uniqueColumnGroups.Add(ucg)
            Next
        End If
        Return _uniqueColumnGroups
    End Function

    Public Overrides Function GetFeatureDisplayLabel(fid As Integer) As String
        Return _structLayer.GetFeatureDisplayLabel(fid)
    End Function

    ''' <summary>
    ''' Raises the parent's editing counter so the parent can tell that connection edits are under
    ''' way.
    ''' </summary>
    Public Overrides Sub OnStartEditSession()
        MyBase.OnStartEditSession()
        _structLayer.IsEditingDataSemaphore += 1
    End Sub

    ''' <summary>
    ''' Undoes the increment from OnStartEditSession, then clears the selection.
    ''' </summary>
    Public Overrides Sub AfterStoppedEditing()
        MyBase.AfterStoppedEditing()
        _structLayer.IsEditingDataSemaphore -= 1
        Me.SelectedFeatures.ClearSelection()
    End Sub

    ''' <summary>
    ''' A connection counts as a bridge only when the parent's mode for that fid is exactly "Bridge
    ''' Opening".
    ''' </summary>
    Public Function GetIsBridge(fid As Integer) As Boolean
        Return _structLayer.GetMode(fid) = "Bridge Opening"
    End Function

    ''' <summary>
    ''' Internal means both ends are 2D and name the same area. For example, US "2D" and DS "2D"
    ''' with the same SA/2D name gives True, while a DS type of "SA" gives False.
    ''' </summary>
    Public Function GetIsInternal(fid As Integer) As Boolean
        Return _structLayer.GetUSType(fid) = "2D" AndAlso _structLayer.GetDSType(fid) = "2D" AndAlso _structLayer.GetUSSA2DName(fid) = _structLayer.GetDSSA2DName(fid)
    End Function

    ''' <summary>
    ''' Width is taken from the parent's IProvideWidth implementation for the same fid.
    ''' </summary>
    Public Function GetWidth(fid As Integer) As Single Implements IProvideWidth.GetWidth
        Return CType(_structLayer, IProvideWidth).GetWidth(fid)
    End Function

    ''' <summary>
    ''' Profile reads and writes go straight to the parent, keyed by xsid, so changes made here are
    ''' stored in the parent.
    ''' </summary>
    Public Function GetProfile(xsid As Integer) As Profile Implements IHasProfileProperties.GetProfile
        Return CType(_structLayer, IHasProfileProperties).GetProfile(xsid)
    End Function

    Public Sub SetProfile(xsid As Integer, pf As Profile) Implements IHasProfileProperties.SetProfile
        CType(_structLayer, IHasProfileProperties).SetProfile(xsid, pf)
    End Sub

    Public Function GetProfileProperties(xsid As Integer) As IProfileInfo Implements IHasProfileProperties.GetProfileProperties
        Return CType(_structLayer, IHasProfileProperties).GetProfileProperties(xsid)
    End Function

    Public Sub SetProfileProperties(xsid As Integer, pfInfo As IProfileInfo) Implements IHasProfileProperties.SetProfileProperties
        CType(_structLayer, IHasProfileProperties).SetProfileProperties(xsid, pfInfo)
    End Sub

    Public Overrides Function GetFeatureName(fid As Integer) As String
        Return _structLayer.GetFeatureName(fid)
    End Function

    ''' <summary>
    ''' Writes the name through to the parent, even though CanRename is False for this layer.
    ''' </summary>
    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        _structLayer.SetFeatureName(fid, newName)
    End Sub
End Class
