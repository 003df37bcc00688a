' Builds a polygon layer of soil map units from SSURGO data in the source file's folder. It
' requests polygons for a stored filter extent, reprojected to the shared map projection. Loading
' reads the whole map unit table and pairs each returned polygon with its map unit key. It then
' looks up that unit's hydrologic soil group and texture group and writes one feature row per
' polygon part. The filter extent comes from the constructor or from saved layer XML, and it must
' be set before the table loads.
Imports Geospatial.GDALAssist.Vectors.SSURGO
Imports System.IO
Imports System.Drawing
Imports Geospatial.Vectors
Imports Geospatial

Public Class SsurgoLayer
    Inherits PolygonFeatureLayer

    Private Const sMapUnitKey = "Map Unit Key"
    ''' <summary>
    ''' Set by the file constructor or by XMLLoadMetadata; loading stops with an error while it is
    ''' Nothing.
    ''' </summary>
    Private _filterExtent As Extent
    Private Const sTextureGroup = "Texture Group"
    Public Const sHydrSoilGroup = "Hydrologic Group"
    ''' <summary>
    ''' Column holding the hydrologic group and texture group joined by sMergedDelimeter, for
    ''' example "B : Loam".
    ''' </summary>
    Private Const sMergedGroups = "Merged Hydr : Texture"
    Private Const sMergedDelimeter = " : "
    ''' <summary>
    ''' Written in place of an empty hydrologic or texture group, so neither half of the merged
    ''' column is ever empty.
    ''' </summary>
    Private Const sEmptyStringReplacement = "(none)"

    Private Const sPoPaintHydrGroup = "Paint by Hydrologic Group"
    Private Const sPoPaintTextGroup = "Paint by Texture Group"

    ''' <summary>
    ''' Never set to True here, so the layer always reports that it cannot be edited.
    ''' </summary>
    Private _CanEdit As Boolean = False

    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return _CanEdit
        End Get
    End Property

    Private _ssurgo As SSURGO
    Private _muCollection As MapUnitCollection
    Private ReadOnly _r As Random = New Random()

    ''' <summary>
    ''' There is one color cache per paint mode, filled by TryGetOrAddColor, so a value keeps the
    ''' same random color for the life of the layer.
    ''' </summary>
    Private _muKeyColorDictionary As Dictionary(Of String, Color) = New Dictionary(Of String, Color)()
    Private _hydrGrpColorDictionary As Dictionary(Of String, Color) = New Dictionary(Of String, Color)()
    Private _texGrpColorDictionary As Dictionary(Of String, Color) = New Dictionary(Of String, Color)

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The layer name is the file name without its extension, and the extent decides which polygons
    ''' are requested at load time.
    ''' </summary>
    Public Sub New(ByVal filename As String, ByVal ext As Extent)
        MyBase.New(System.IO.Path.GetFileNameWithoutExtension(filename), filename)
        _filterExtent = ext
    End Sub

    ''' <summary>
    ''' These column names must match the keys written in LoadFeatureTableInternal.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddAttributeColumn(sMapUnitKey, GetType(String))
        AddAttributeColumn(sHydrSoilGroup, GetType(String))
        AddAttributeColumn(sTextureGroup, GetType(String))
        AddAttributeColumn(sMergedGroups, GetType(String))
        AddAttributeColumn("Map Unit Symbol", GetType(String))
    End Sub

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim list = MyBase.GetStaticPlotOptions()
        list.Add(New PlotOption(sPoPaintHydrGroup, "", False))
        list.Add(New PlotOption(sPoPaintTextGroup, "", False))
        Return list
    End Function

    Protected Overrides Sub LoadFeatureTable()
        ' Loads without progress reporting.
        LoadFeatureTableInternal(Utility.Progress.ProgressReporter.None())
    End Sub

    Private Sub LoadFeatureTableInternal(ByVal prog As Utility.Progress.ProgressReporter)
        ' A Nothing reporter is replaced with a no-op one, so the calls below need no null checks.
        prog = If(prog, Utility.Progress.ProgressReporter.None())
        ' Separate sub-reporters are handed to the table read and to the reprojection, so each
        ' stage reports through its own range of the parent reporter.
        Dim subProg1 = prog.WithProgressModifier(0, 0.37)
        Dim subProg2 = prog.WithProgressModifier(37, 0.62)

        ' With no source file name nothing is loaded and no error is set. Each of the three checks
        ' below sets ErrorMessage and leaves the table empty.
        If Not String.IsNullOrEmpty(SourceFilename) Then

            If Not SourceFileExists Then
                ErrorMessage = $"{SourceFilename} does not exist."
                Exit Sub
            End If

            If _filterExtent Is Nothing Then
                ErrorMessage = "No filter extent selected."
                Exit Sub
            End If

            If SharedData.SRSProjection Is Nothing Then
                ErrorMessage = "RasMapper Projection not found."
                Exit Sub
            End If

            Try
                ' The SSURGO reader is given the folder of the source file, not the file itself.
                _ssurgo = New SSURGO(System.IO.Path.GetDirectoryName(SourceFilename))
                prog.ReportMessage("Reading Map Unit Table")
                _muCollection = _ssurgo.ReadMapUnitTableComplete(subProg1)

                Dim dt As DataTable = Nothing
                prog.ReportMessage("Reprojecting Polygons")
                ' Besides returning the polygons, the call fills dt. Row i of dt describes polygon
                ' i, and the loop below relies on this to read each polygon's mukey.
                Dim polys = _ssurgo.GetProjectedPolygons(SharedData.SRSProjection,
                                                         Utilities.Converter.Convert(_filterExtent),
                                                         dt, subProg2)

                For i = 0 To polys.Count - 1
                    Dim poly = polys(i)
                    Dim mukey = dt.Rows(i)("mukey").ToString()
                    Dim mu = _muCollection.FindByKey(mukey)

                    ' Only a key that matches exactly one map unit produces features. Zero or
                    ' several matches skip that polygon entirely.
                    If mu.Count = 1 Then
                        Dim mainMu = mu.First()

                        Dim textureGroupString = ""
                        If Not mainMu.Components.Count = 0 Then
                            ' The texture comes from the component with the largest composition
                            ' percentage. OrderByDescending is stable, so on a tie the first such
                            ' component in list order wins. A missing horizon, group or name
                            ' leaves the string empty.
                            Dim topHorizon = mainMu.Components.OrderByDescending(Function(c) c.RelativeCompositionPercentage).
                                                    First().TopHorizon()
                            If topHorizon IsNot Nothing Then
                                Dim texGroup = topHorizon.DominantTextureGroup()
                                If texGroup IsNot Nothing Then
                                    Dim texName = texGroup.BestTextureName()
                                    If Not String.IsNullOrEmpty(texName) Then
                                        textureGroupString = texName
                                    End If
                                End If
                            End If
                        End If

                        ' Each part of a multi-part polygon becomes its own feature, and every
                        ' part gets the same key and group attributes.
                        For j = 0 To poly.Count - 1
                            Dim row = AddFeature(Utilities.Converter.Convert(poly.Polygons(j)))
                            row(sMapUnitKey) = mukey
                            Dim hydrSoilGroupString = mainMu.HydrologicSoilGroup
                            If String.IsNullOrEmpty(hydrSoilGroupString) Then hydrSoilGroupString = sEmptyStringReplacement

                            If String.IsNullOrEmpty(textureGroupString) Then textureGroupString = sEmptyStringReplacement

                            row(sHydrSoilGroup) = hydrSoilGroupString
                            row(sTextureGroup) = textureGroupString
                            ' Example: an empty hydrologic group with texture "Loam" gives
                            ' "(none)" and "Loam", merged as "(none) : Loam".
                            row(sMergedGroups) = $"{hydrSoilGroupString}{sMergedDelimeter}{textureGroupString}"
                        Next
                    End If
                Next

                prog.ReportProgress(100)
            Catch e As Exception
                ' Any failure during reading or reprojection ends up here as the layer's error
                ' message.
                ErrorMessage = $"Could not load GSSURGO data: {e.Message}"
            End Try
        End If
    End Sub

    Protected Overrides Sub XMLLoadMetadata(xmlLayer As Xml.XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)

        Dim filterExtentEl = xmlLayer.SelectSingleNode("FilterExtent")
        Dim minX = Utilities.XML.DoubleAttribute(filterExtentEl, "MinX")
        Dim maxX = Utilities.XML.DoubleAttribute(filterExtentEl, "MaxX")
        Dim minY = Utilities.XML.DoubleAttribute(filterExtentEl, "MinY")
        Dim maxY = Utilities.XML.DoubleAttribute(filterExtentEl, "MaxY")

        ' Arguments go in the order max X, min X, max Y, min Y; keep that order if the reads above
        ' change.
        _filterExtent = New Extent(maxX, minX, maxY, minY)

    End Sub

    Protected Overrides Sub XMLSaveMetadata(doc As Xml.XmlDocument, xmlLayer As Xml.XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlLayer)

        ' Writes the four extent bounds as attributes of a FilterExtent child, which is the form
        ' XMLLoadMetadata reads back.
        Dim extEl = doc.CreateElement("FilterExtent")
        extEl.SetAttribute("MinX", _filterExtent.MinX.ToString())
        extEl.SetAttribute("MaxX", _filterExtent.MaxX.ToString())
        extEl.SetAttribute("MinY", _filterExtent.MinY.ToString())
        extEl.SetAttribute("MaxY", _filterExtent.MaxY.ToString())

        xmlLayer.AppendChild(extEl)
    End Sub

    ''' <summary>
    ''' Hydrologic group is checked before texture group, so it wins when both options are selected.
    ''' No selection, or neither option, falls back to map unit key.
    ''' </summary>
    Private Function GetPaintByPlotType() As PaintBy
        If SelectedPlotOptions Is Nothing Then
            Return PaintBy.MapUnitKey
        End If

        If SelectedPlotOptions.Contains(sPoPaintHydrGroup) Then
            Return PaintBy.HydrologicGroup
        End If

        If SelectedPlotOptions.Contains(sPoPaintTextGroup) Then
            Return PaintBy.TextureGroup
        End If

        Return PaintBy.MapUnitKey
    End Function

    ''' <summary>
    ''' The first request for a key draws an opaque random color and caches it; each channel is 0 to
    ''' 255 because Next excludes its upper bound. Later calls reuse that color. The alpha is
    ''' applied only to the returned copy, so with alpha 128 the cached entry stays fully opaque and
    ''' the caller gets the same RGB at about half opacity.
    ''' </summary>
    Private Function TryGetOrAddColor(mukey As String, dic As Dictionary(Of String, Color), alpha As Byte) As Color
        Dim c As Color
        If Not dic.TryGetValue(mukey, c) Then
            c = Color.FromArgb(255, _r.Next(0, 256), _r.Next(0, 256), _r.Next(0, 256))
            dic(mukey) = c
        End If

        c = Color.FromArgb(alpha, c)

        Return c
    End Function

    Enum PaintBy
        MapUnitKey
        HydrologicGroup
        TextureGroup
    End Enum

    ''' <summary>
    ''' These getters read the feature row by fid and pass an empty string as the fallback value.
    ''' </summary>
    Public Function GetMapUnitKey(fid As Integer) As String
        Return FeatureTable().GetString(fid, sMapUnitKey, "")
    End Function

    Public Function GetHydrologicSoilGroup(fid As Integer) As String
        Return FeatureTable().GetString(fid, sHydrSoilGroup, "")
    End Function

    Public Function GetTextureGroup(fid As Integer) As String
        Return FeatureTable().GetString(fid, sTextureGroup, "")
    End Function

    End Class
