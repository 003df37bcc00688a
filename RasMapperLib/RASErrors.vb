Imports H5Assist.VB

'''<summary>
''' Layer that displays Errors in a geometry
'''</summary>
Public Class RASErrors
    Inherits FeatureLayer
    Implements IGeometryLayer

    Public Const sDescription As String = "Description"
    Public Const sErrorCollection As String = "Errors"
    Public Const sLayerName As String = "Layer Name"
    Public Const sFeatureName As String = "Feature Name"
    Public Const HDFGroupName As String = "Geometry/Errors"

    Private _Geometry As RASGeometry
    Private _CanEdit As Boolean = False

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return _CanEdit
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName() As String
        Get
            Return sErrorCollection
        End Get
    End Property

    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    Public Sub New(geometry As RASGeometry)
        ' The base layer name "Errors" is the same value that DefaultLayerName returns through
        ' sErrorCollection.
        MyBase.New("Errors")
        _Geometry = geometry
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' The three text columns are grayed out because their values are copied from the
        ' source layers when an error is added. They are not meant to be edited here.
        AddAttributeColumn(sLayerName, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sFeatureName, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sDescription, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        ' The whole collection object is kept in a hidden column so GetErrors can return the
        ' original errors behind each row.
        AddAttributeColumn(sErrorCollection, GetType(GeometryErrorCollectionBase), Nothing, DataColumnViewState.Invisible)
    End Sub

    Protected Sub HDFLoadFeatureTable(hr As H5Reader)

    End Sub

    Private Sub IGeometryLayer_HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        HDFLoadFeatureTable(hr)
    End Sub

    Protected Sub HDFSaveFeatureTable(hw As H5Writer)

    End Sub

    Private Sub IGeometryLayer_HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        HDFSaveFeatureTable(hw)
    End Sub

    Protected Overrides Sub OnLayerCheckChanged()
        MyBase.OnLayerCheckChanged()
        ' Checking the layer re-runs geometry validation so the table reflects the current
        ' geometry. Unchecking it does nothing here.
        If Checked Then Geometry.ValidateGeometry(False)
    End Sub

    ''' <summary>
    ''' Create a new error entity from an ErrorCollection
    ''' </summary>
    ''' <param name="errors">error collection to add</param>
    Public Sub AddError(errors As GeometryErrorCollectionBase)
        ' GetCurrentFeature returns Nothing when the source row is no longer in its layer, so
        ' EnsureImmutable is called only on a real feature.
        Dim f = errors.GetCurrentFeature()
        If f IsNot Nothing Then f.EnsureImmutable()
        AddFeature(f)
        ' The new row is taken to be the last one, so its index is FeatureCount - 1. For
        ' example, with 3 rows before AddFeature, the new row is fid 3.
        Dim fid As Integer = FeatureCount() - 1
        SetDescription(fid, errors.GetErrorDescription())
        SetLayerName(fid, errors.GetLayerNames())
        SetFeatureName(fid, errors.GetFeatureNames())
        SetErrors(FeatureCount() - 1, errors)
    End Sub

    ''' <summary>
    ''' Clear error table
    ''' </summary>
    Public Sub ClearErrors()
        ClearFeatureTable()
    End Sub

    ''' <summary>
    ''' Retrieve the FeatureRow description
    ''' </summary>
    ''' <param name="errFid">FeatureID</param>
    ''' <returns>error description at errFid</returns>
    Public Function GetDescription(errFid As Integer) As String
        ' A row with no description reads as an empty string instead of failing.
        Return FeatureTable.GetString(errFid, sDescription, "")
    End Function

    ''' <summary>
    ''' Set the FeatureRow description
    ''' </summary>
    ''' <param name="errFid">FeatureID</param>
    ''' <param name="desc">new description</param>
    Public Sub SetDescription(errFid As Integer, desc As String)
        FeatureRow(errFid)(sDescription) = desc
    End Sub

    ''' <summary>
    ''' Retrieve the ErrorCollection at FeatureRow
    ''' </summary>
    ''' <param name="errFid">FeatureID</param>
    ''' <returns>ErrorCollection at errFid</returns>
    Public Function GetErrors(errFid As Integer) As GeometryErrorCollectionBase
        ' TryCast yields Nothing when the cell is empty or holds another type, rather than
        ' throwing.
        Dim ecb = TryCast(FeatureRow(errFid)(sErrorCollection), GeometryErrorCollectionBase)
        Return ecb
    End Function

    ''' <summary>
    ''' Set the ErrorCollection at FeatureRow
    ''' </summary>
    ''' <param name="errFid">FeatureID</param>
    ''' <param name="errors">new ErrorCollection</param>
    Public Sub SetErrors(errFid As Integer, errors As GeometryErrorCollectionBase)
        FeatureRow(errFid)(sErrorCollection) = errors
    End Sub

    ''' <summary>
    ''' Retrieve the FeatureRow Layer Name
    ''' </summary>
    ''' <param name="fid">FeatureID</param>
    ''' <returns>Layer name where error is generated at fid</returns>
    Public Function GetLayerName(fid As Integer) As String
        Return FeatureTable.GetString(fid, sLayerName, "")
    End Function

    ''' <summary>
    ''' Set the FeatureRow Layer Name
    ''' </summary>
    ''' <param name="fid">FeatureID</param>
    ''' <param name="lyrName">new layer name</param>
    Public Sub SetLayerName(fid As Integer, lyrName As String)
        FeatureRow(fid)(sLayerName) = lyrName
    End Sub

    ''' <summary>
    ''' Retrieve the FeatureRow feature name
    ''' </summary>
    ''' <param name="fid">FeatureID</param>
    ''' <returns>feature name where error is generated at fid</returns>
    Public Overrides Function GetFeatureName(fid As Integer) As String
        Return FeatureTable.GetString(fid, sFeatureName, "")
    End Function

    ''' <summary>
    ''' Set the FeatureRow feature name
    ''' </summary>
    ''' <param name="fid">FeatureID</param>
    ''' <param name="newName">new feature name</param>
    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        FeatureRow(fid)(sFeatureName) = newName
    End Sub
End Class

'''<summary>
''' Base class for collections of errors from geometry layers
'''</summary>
Public MustInherit Class GeometryErrorCollectionBase
    ' List of errors created from one operation on one or two layers
    Public Errors As List(Of GeometryError)

    Public MustOverride Function GetLayerNames() As String
    Public MustOverride Function GetFeatureNames() As String
    Public MustOverride Function GetCurrentFeature() As Feature

    Public Sub New(errs As IList(Of GeometryError))
        ' ToList builds a new list, so later changes to the caller's list do not reach this
        ' collection. A null argument throws here.
        Errors = errs.ToList
    End Sub

    ''' <summary>
    ''' Error messages joined by commas
    ''' </summary>
    ''' <returns>error string</returns>
    Public Function GetErrorDescription() As String
        ' For messages "A" and "B" this returns "A, B". An empty error list returns an empty
        ' string.
        Return String.Join(", ", Errors.Select(Function(gerr) gerr.Message))
    End Function

    ''' <summary>
    ''' Parsed str for text box 
    ''' </summary>
    ''' <returns>new line for each error</returns>
    Public Function GetParsedErrorDescription() As String
        ' Same messages as GetErrorDescription, but one per line for display in a text box.
        Return String.Join(Environment.NewLine, Me.Errors.Select(Function(gerr) gerr.Message))
    End Function
End Class

'''<summary>
''' GeometryErrorCollection used when an error is generated from one layer
''' </summary>
Public Class GeometryErrorCollection
    Inherits GeometryErrorCollectionBase

    Public Layer As FeatureLayer
    Public Row As DataRow

    Public Sub New(lyr As FeatureLayer, fid As Integer, errs As IList(Of GeometryError))
        MyBase.New(errs)
        Me.Layer = lyr
        ' The DataRow is stored instead of the fid, so the lookups below still find the
        ' feature after other rows are added or removed.
        Me.Row = Me.Layer.FeatureRow(fid)
    End Sub

    Public Overloads Overrides Function GetFeatureNames() As String
        ' IndexOf returns -1 once the row has been removed from the layer. The name then reads
        ' "N/A".
        Dim index = Me.Layer.FeatureTable.Rows.IndexOf(Row)
        If index = -1 Then
            Return "N/A"
        End If
        Return Me.Layer.GetFeatureName(index)
    End Function

    Public Overloads Overrides Function GetCurrentFeature() As Feature
        Dim index = Me.Layer.FeatureTable.Rows.IndexOf(Row)
        ' A removed source row gives no feature, and AddError handles the Nothing.
        If index = -1 Then
            Return Nothing
        End If
        Return Me.Layer.Feature(index)
    End Function

    Public Overloads Overrides Function GetLayerNames() As String
        Return Me.Layer.Name
    End Function
End Class

'''<summary>
''' Different ErrorCollection used when errors are generated by intersection of two layers
''' </summary>
Public Class GeometryIntersectionErrorCollection
    Inherits GeometryErrorCollectionBase

    Public Layer1 As FeatureLayer
    Public Layer2 As FeatureLayer
    Public Row1 As DataRow
    Public Row2 As DataRow
    Public IntersectionPoints As MultiPoint

    Public Sub New(lyr1 As FeatureLayer, lyr2 As FeatureLayer, fid1 As Integer,
                   fid2 As Integer, intersectionPoints As MultiPoint, errs As IList(Of GeometryError))
        MyBase.New(errs)
        Me.Layer1 = lyr1
        Me.Layer2 = lyr2
        ' Both rows are stored rather than fids, so each name is resolved against the layer's
        ' current row order.
        Me.Row1 = Me.Layer1.FeatureRow(fid1)
        Me.Row2 = Me.Layer2.FeatureRow(fid2)
        Me.IntersectionPoints = intersectionPoints
    End Sub

    Public Overrides Function GetFeatureNames() As String
        Dim index1 = Me.Layer1.FeatureTable.Rows.IndexOf(Row1)
        Dim index2 = Me.Layer2.FeatureTable.Rows.IndexOf(Row2)
        Dim name1 = ""
        Dim name2 = ""
        ' Each side falls back to "N/A" on its own. If only the first row was removed, the
        ' result reads "N/A, " followed by the second feature's name.
        If index1 = -1 Then
            name1 = "N/A"
        Else
            name1 = Me.Layer1.GetFeatureName(index1)
        End If
        If index2 = -1 Then
            name2 = "N/A"
        Else
            name2 = Me.Layer2.GetFeatureName(index2)
        End If

        Return name1 & ", " & name2
    End Function

    Public Overrides Function GetCurrentFeature() As Feature
        ' The marker is the intersection geometry, not either feature, so it does not depend
        ' on either row still being in its layer.
        Return Me.IntersectionPoints
    End Function

    Public Overrides Function GetLayerNames() As String
        ' Layer names use the same "first, second" order as GetFeatureNames.
        Return Me.Layer1.Name & ", " & Me.Layer2.Name
    End Function
End Class

'''<summary>
''' Geometry error reported by Fix/unfix, Validate Geometry and Assess Geometry
''' <remarks>Errors are grouped into an ErrorCollection</remarks>
'''</summary>
Public Class GeometryError
    Public Message As String
    Public Level As GeometryErrorLevel
    Public Process As String

    ''' <summary>
    ''' If no level is given, an error counts as Fatal, and its process defaults to an empty
    ''' string.
    ''' </summary>
    Public Sub New(msg As String, Optional proc As String = "", Optional lvl As GeometryErrorLevel = GeometryErrorLevel.Fatal)
        Me.Message = msg
        Me.Level = lvl
        Me.Process = proc
    End Sub
End Class
