Imports System.Collections.Generic
Imports Utility.Extensions
''' <summary>
''' Pier layer whose features replace terrain elevations along cross-section profiles wherever a
''' pier's area crosses the profile line.
''' </summary>
Public Class PierElevationModificationLayer
	Inherits PierFeatureLayer
	Implements IElevationModificationLayer

	Private _CanMoveToAnotherLevel As Boolean = False
	Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean
		Get
			Return _CanMoveToAnotherLevel
		End Get
	End Property
	Private _CanMoveWithinLevel As Boolean = False
	Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean
		Get
			Return _CanMoveWithinLevel
		End Get
	End Property
	Public Overrides ReadOnly Property CanRename As Boolean
		Get
			' Renaming and removal are allowed only while the layer is being edited.
			Return If(IsEditing, True, False)
		End Get
	End Property
	Public Overrides ReadOnly Property CanRemove As Boolean
		Get
			Return If(IsEditing, True, False)
		End Get
	End Property
	Private _UsesParentSourceFilename As Boolean = True
	Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean
		Get
			Return _UsesParentSourceFilename
		End Get
	End Property
	Private _ForwardEditRequestsToParent As Boolean = True
	Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
		Get
			Return _ForwardEditRequestsToParent
		End Get
	End Property
	Public Overrides ReadOnly Property HDFGroup As String
		Get
			' For a layer named "Piers" this gives "/Modifications/Piers".
			Return "/Modifications/" & LayerName
		End Get
	End Property

	Public Sub New(lyrName As String)
		MyBase.New(lyrName)
	End Sub

	Protected Overrides Sub LoadDefaultAttributeColumns()
		MyBase.LoadDefaultAttributeColumns()
		' Runs before the column typed as ElevationModificationType is added below.
		ElevationModificationGroup.InitializeElevationModTypeSerializer
#Region "Prototype code"
		AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
		AddManagedAttributeColumn("Elevation Value", "Elevation Value", GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
		AddManagedAttributeColumn("Elevation Type", "Elevation Type", GetType(ElevationModificationType), Nothing, DataColumnViewState.GrayedOut, False)

#End Region
	End Sub

	Protected Overrides Function GetAssociatedTerrainLayer() As TerrainLayer
		Dim resultLyr As TerrainLayer
		Dim par As TreeNode = Me
		' The nearest TerrainLayer ancestor wins; with none, the loop ends on Nothing and falls
		' back to the base terrain.
		Do Until par Is Nothing
			par = par.Parent
			If TypeOf par Is TerrainLayer Then
				resultLyr = CType(par, TerrainLayer)
				Return resultLyr
			End If
		Loop
		'Go to the base terrain
		resultLyr = MyBase.GetAssociatedTerrainLayer
		Return resultLyr
	End Function

	Public Sub ObstructRaster(raster As RasterM, values() As Single) Implements IElevationModificationLayer.ObstructRaster
		If FeatureCount = 0 Then Exit Sub
#Disable Warning CA1416

		Throw New System.NotImplementedException("System.Drawing.Matrix removed.")
#Enable Warning CA1416
	End Sub

	Public Sub ObstructProfiles(polylines As IList(Of Polyline), profiles As IList(Of Profile)) Implements IElevationModificationLayer.ObstructProfiles
		If FeatureCount() = 0 Then Exit Sub
		' Marks profiles already sorted, so each profile is sorted at most once and only when some
		' pier overlaps it.
		Dim profDone(profiles.Count - 1) As Boolean
		For feat As Integer = 0 To FeatureCount - 1
			Dim pier = Me.Pier(feat)
			If RasMapperLib.Pier.IsValid(pier) Then
				'Sequenced from most likely to least likely. (this avoids unneeded execution of expensive operations
				'Naturally determine the modification extent
				Dim elevModType As ElevationModificationType = GetElevationModificationType(feat)
				Dim elev As Single = GetElevationModificationValue(feat)
				'The way this layer currently behaves, modifications can only come into play if they have an elevation specified
				If Single.IsNaN(elev) Then Continue For
				' The bounding-box overlap test is the cheap rejection before the costlier
				' Contains and GetContainedSubsegments checks.
				Dim extent As Extent = pier.ModificationBoundingBox.GetExtent
				For i As Integer = 0 To polylines.Count - 1
					Dim profLine As Polyline = polylines.Item(i)
					' Profiles and polylines are paired by index, so both lists must have the same
					' order and count.
					If extent.Overlaps(profLine) Then
						Dim curProfile As Profile = profiles.Item(i)
						Dim profLen As Single = CSng(profLine.Length)
						If profDone(i) = False Then
							'Since we modify specific chainages, sort the profile first
							curProfile.SortByStation()
							profDone(i) = True
						End If
						If pier.Contains(profLine) Then
							'The modification encompasses the whole Profile - covers entire polyline line - replace the whole profile
							RasMapperLib.ElevationModificationGroup.ReplaceProfileSubsection(curProfile, profLen, 0, profLen, elevModType, elev)
							' Store the changed profile back so the caller's list holds it.
							profiles.Item(i) = curProfile
						Else
							'Calculate segments of the profile line that are fully contained by modification
							Dim lstInts As List(Of Tuple(Of Double, Double)) = pier.GetContainedSubsegments(profLine)
							If lstInts.IsNullOrEmpty Then
								'Do nothing since there are no points within the polygon
								'This happens with cross sections that interact slightly
							Else
								Debug.Assert(lstInts.Count > 0)
								For j As Integer = 0 To lstInts.Count - 1
									Dim interval As Tuple(Of Double, Double) = lstInts(j)

									' Later piers apply on top of earlier ones, so feature order
									' decides overlapping results.
									RasMapperLib.ElevationModificationGroup.ReplaceProfileSubsection(curProfile, profLen, CSng(interval.Item1), CSng(interval.Item2), elevModType, elev)
									profiles.Item(i) = curProfile 'curProfile is a structure and local, so we need to explicitly set it
								Next
							End If
						End If
					End If
				Next
			Else 'pier is null
				Continue For
			End If
		Next
	End Sub

	Public Sub ObstructPoints(points As IPoints, valuesPerPoint() As Single, pointSpIdx As SpatialIndex(Of Integer)) Implements IElevationModificationLayer.ObstructPoints
		Dim ftrCnt As Integer = FeatureCount()
		If ftrCnt = 0 Then Exit Sub
	End Sub

	Public Function GetElevationModificationValue(fid As Integer) As Single
		' A missing value comes back as NaN, which ObstructProfiles treats as no modification.
		Return FeatureTable.GetSingle(fid, "Elevation Value", Single.NaN)
	End Function

	Public Sub SetElevationModificationValue(fid As Integer, value As Single)
		FeatureRow(fid).Item("Elevation Value") = value
	End Sub

	Public Function GetElevationModificationType(fid As Integer) As ElevationModificationType
		Dim modType As Object = FeatureRow(fid).Item("Elevation Type")
		' Both Nothing and DBNull mean the type was never set.
		If modType Is Nothing OrElse IsDBNull(modType) Then
			Return ElevationModificationType.SetValue 'If unspecified assume a set value
		End If
		Return CType(modType, ElevationModificationType)
	End Function

	Public Sub SetElevationModificationType(fid As Integer, modType As ElevationModificationType)
		FeatureRow(fid).Item("Elevation Type") = modType
	End Sub

End Class
