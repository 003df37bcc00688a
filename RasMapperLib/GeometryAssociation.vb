''' <summary>
''' This class represents an associated spatially-varying landcover layer for a given RasArea
''' </summary>
''' <remarks></remarks>
Public Class GeometryAssociation

    ''' <summary>
    ''' Raised by ChangeAssociation on every call. It is also raised by the Layer getter, but only
    ''' when lazy resolution produces a layer; in that case before is Nothing.
    ''' </summary>
    Event AssociationChanged(before As Layer, after As Layer)

    ''' <summary>
    ''' These match the helper-built names: FileNameAttribute("Terrain") yields "Terrain Filename",
    ''' and FileDateModifiedAttribute("Terrain") yields "Terrain File Date".
    ''' </summary>
    Public Const sTerrainAssociationName As String = "Terrain"
    Public Const sTerrainFilename As String = "Terrain Filename"
    Public Const sTerrainFileDate As String = "Terrain File Date"
    Public Const sTerrainLayername As String = "Terrain Layername"


    ''' <summary>
    ''' The helpers prefix "Land Cover" the same way, producing "Land Cover Filename", "Land Cover
    ''' File Date" and "Land Cover Layername".
    ''' </summary>
    Public Const sLandCoverAssociationName As String = "Land Cover"
    Public Const sLandCoverFilename As String = "Land Cover Filename"
    Public Const sLandCoverFileDate As String = "Land Cover File Date"
    Public Const sLandCoverLayername As String = "Land Cover Layername"

    ''' <summary>
    ''' Follows the same prefix pattern for "Infiltration".
    ''' </summary>
    Public Const sInfiltrationAssociationName As String = "Infiltration"
    Public Const sInfiltrationFilename As String = "Infiltration Filename"
    Public Const sInfiltrationFileDate As String = "Infiltration File Date"
    Public Const sInfiltrationLayername As String = "Infiltration Layername"

    Public Const sPercentImperviousAssociationName As String = "Percent Impervious"

    Public Const sSedimentSoilsAssociationName As String = "Sediment Bed Material"

    ''' <summary>
    ''' Lists four names and leaves out the terrain association. A caller can pass this list to
    ''' UpdateAssociations.
    ''' </summary>
    Public Shared ReadOnly AllKnownAssociationNames() As String =
    {sLandCoverAssociationName,
     sInfiltrationAssociationName,
     sPercentImperviousAssociationName,
     sSedimentSoilsAssociationName}

    ''' <summary>
    ''' Used as the prefix for all four attribute names that this instance reads, writes or deletes.
    ''' </summary>
    Private ReadOnly _associationName As String
    ''' <summary>
    ''' Invoked by the Layer getter only while no layer is cached. It may be Nothing, in which case
    ''' Layer returns Nothing.
    ''' </summary>
    Private ReadOnly _resolveLayer As Func(Of GeometryAssociation, Layer)
    ''' <summary>
    ''' The base path against which _relativeFilename is made absolute or relative.
    ''' </summary>
    Private ReadOnly _pathRelative As String

    ''' <summary>
    ''' When empty or Nothing, the instance has no association; HasAssociation, AbsoluteFilename and
    ''' SaveAssociation all test this.
    ''' </summary>
    Private _relativeFilename As String
    Private _layerName As String

    ''' <summary>
    ''' Once set, this cached layer is returned by Layer without calling the resolver again.
    ''' </summary>
    Private _resolvedLayer As Layer
    ''' <summary>
    ''' These hold the date strings as last read by LoadAssociation. ChangeAssociation blanks them,
    ''' and SaveAssociation writes freshly computed dates rather than these.
    ''' </summary>
    Private _fileDateStringFromDisk As String
    Private _layerDateModStringFromDisk As String


    Public ReadOnly Property LayerName As String
        Get
            Return _layerName
        End Get
    End Property

    Public ReadOnly Property AssociationName As String
        Get
            Return _associationName
        End Get
    End Property

    ''' <summary>
    ''' Date.MinValue means there is no file to date, either because no path can be built or because
    ''' the file does not exist.
    ''' </summary>
    Public ReadOnly Property FileDate As Date
        Get
            Dim fullPath = AbsoluteFilename
            If String.IsNullOrEmpty(fullPath) Then Return Date.MinValue
            If Not IO.File.Exists(fullPath) Then Return Date.MinValue
            Return IO.File.GetLastWriteTime(fullPath)
        End Get
    End Property

    ''' <summary>
    ''' Turns the MinValue sentinel into "", so SaveAssociation skips writing the date attribute for
    ''' a missing file.
    ''' </summary>
    Public ReadOnly Property FileDateString As String
        Get
            Dim d = FileDate
            If d = Date.MinValue Then Return ""
            Return Utilities.DSS.ConvertToDSSDateTime(d)
        End Get
    End Property


    Public ReadOnly Property RelativeFilename As String
        Get
            Return _relativeFilename
        End Get
    End Property

    ''' <summary>
    ''' Needs both the relative name and the base path; if either is empty the result is
    ''' String.Empty, which FileDate treats as missing.
    ''' </summary>
    Public ReadOnly Property AbsoluteFilename As String
        Get
            If String.IsNullOrEmpty(_relativeFilename) Then Return String.Empty
            If String.IsNullOrEmpty(_pathRelative) Then Return String.Empty
            Return Utilities.Path.MakeAbsolute(_relativeFilename, _pathRelative)
        End Get
    End Property

    Public ReadOnly Property SavedFileDateString As String
        Get
            Return _fileDateStringFromDisk
        End Get
    End Property

    Public ReadOnly Property SavedLayerDateModifiedString As String
        Get
            Return _layerDateModStringFromDisk
        End Get
    End Property


    ''' <summary>
    ''' A failed resolution leaves the cache empty, so the next read calls the resolver again. A
    ''' successful one overwrites _layerName with the resolved layer's name, replacing any name
    ''' loaded from the file. Because the early return handles a cached layer, before is always
    ''' Nothing here.
    ''' </summary>
    Public ReadOnly Property Layer As Layer
        Get
            If _resolvedLayer IsNot Nothing Then Return _resolvedLayer
            Dim before = _resolvedLayer
            _resolvedLayer = _resolveLayer?.Invoke(Me)
            If _resolvedLayer IsNot Nothing Then
                _layerName = _resolvedLayer.Name
            End If

            If before IsNot Nothing OrElse _resolvedLayer IsNot Nothing Then
                RaiseEvent AssociationChanged(before, _resolvedLayer)
            End If
            Return _resolvedLayer
        End Get
    End Property

    ''' <summary>
    ''' Depends only on the stored filename, not on whether a layer resolves or the file exists.
    ''' </summary>
    Public ReadOnly Property HasAssociation As Boolean
        Get
            Return Not String.IsNullOrEmpty(_relativeFilename)
        End Get
    End Property

    Public Sub New(associationName As String, relativePathName As String, resolveLayer As Func(Of GeometryAssociation, Layer))
        _associationName = associationName
        _pathRelative = relativePathName
        _resolveLayer = resolveLayer
    End Sub

    ''' <summary>
    ''' The saved dates are cleared first because they described the previous file. Passing Nothing
    ''' removes the association. The event fires even if newLayer is the layer already held.
    ''' </summary>
    Public Sub ChangeAssociation(newLayer As Layer)
        _fileDateStringFromDisk = ""
        _layerDateModStringFromDisk = ""

        Dim before = _resolvedLayer

        If newLayer Is Nothing Then
            _relativeFilename = ""
            _layerName = ""
            _resolvedLayer = Nothing
        Else
            ' The layer's source path is stored relative to _pathRelative so that AbsoluteFilename
            ' can rebuild it later.
            _relativeFilename = Utilities.Path.MakeRelative(newLayer.SourceFilename, _pathRelative)
            _layerName = newLayer.Name
            _resolvedLayer = newLayer
        End If

        RaiseEvent AssociationChanged(before, _resolvedLayer)
    End Sub

    ''' <summary>
    ''' Without an association, all four attributes are removed from the group and nothing is
    ''' written. Reading Layer here can trigger resolution and raise AssociationChanged during the
    ''' save.
    ''' </summary>
    Public Sub SaveAssociation(hw As H5Assist.VB.H5Writer, group As String)
        If Not HasAssociation Then
            DeleteAssociationAttributes(hw, group)
            Return
        End If

        Dim dateOnDisk = FileDateString
        Dim dateOfLayer = Layer?.DateLastModifiedString

        ' For the association "Land Cover" this writes the attribute "Land Cover Filename". The
        ' date and name attributes that follow are written only when non-empty.
        hw.WriteAttribute(group, FileNameAttribute(_associationName), _relativeFilename)
        If Not String.IsNullOrEmpty(dateOnDisk) Then hw.WriteAttribute(group, FileDateModifiedAttribute(_associationName), dateOnDisk)
        If Not String.IsNullOrEmpty(dateOfLayer) Then hw.WriteAttribute(group, LayerDateModifiedAttribute(_associationName), dateOfLayer)
        If Not String.IsNullOrEmpty(_layerName) Then hw.WriteAttribute(group, LayerNameAttribute(_associationName), _layerName)

    End Sub

    ''' <summary>
    ''' Reads the four attributes named from _associationName. It does not touch _resolvedLayer.
    ''' </summary>
    Public Sub LoadAssociation(hr As H5Assist.VB.H5Reader, group As String, Optional ensureIsHDF5Filename As Boolean = True)
        hr.TryReadAttributeScalar(group, FileNameAttribute(_associationName), _relativeFilename)
        ' A name such as "landcover.tif" becomes "landcover.hdf". Names that RoughlyEndsWith
        ' ".hdf" or ".h5" are kept unchanged, and empty names pass through.
        If ensureIsHDF5Filename Then _relativeFilename = EnsureHDFFilename(_relativeFilename)
        hr.TryReadAttributeScalar(group, FileDateModifiedAttribute(_associationName), _fileDateStringFromDisk)
        hr.TryReadAttributeScalar(group, LayerDateModifiedAttribute(_associationName), _layerDateModStringFromDisk)
        hr.TryReadAttributeScalar(group, LayerNameAttribute(_associationName), _layerName)

    End Sub

    ''' <summary>
    ''' The modifier is applied only to a non-empty filename, so it never receives an empty string.
    ''' It must be non-null whenever a filename is read.
    ''' </summary>
    Public Sub LoadAssociation(hr As H5Assist.VB.H5Reader, group As String, filenameModifier As Func(Of String, String))
        hr.TryReadAttributeScalar(group, FileNameAttribute(_associationName), _relativeFilename)
        If Not String.IsNullOrEmpty(_relativeFilename) Then _relativeFilename = filenameModifier.Invoke(_relativeFilename)
        hr.TryReadAttributeScalar(group, FileDateModifiedAttribute(_associationName), _fileDateStringFromDisk)
        hr.TryReadAttributeScalar(group, LayerDateModifiedAttribute(_associationName), _layerDateModStringFromDisk)
        hr.TryReadAttributeScalar(group, LayerNameAttribute(_associationName), _layerName)
    End Sub

    Private Function EnsureHDFFilename(fn As String) As String
        If String.IsNullOrEmpty(fn) Then Return fn
        If fn.RoughlyEndsWith(".hdf") OrElse fn.RoughlyEndsWith(".h5") Then Return fn
        Return IO.Path.ChangeExtension(fn, "hdf")
    End Function

    ''' <summary>
    ''' Removes the same four prefixed attributes that SaveAssociation can write.
    ''' </summary>
    Public Sub DeleteAssociationAttributes(hw As H5Assist.VB.H5Writer, group As String)
        hw.DeleteAttribute(group, FileNameAttribute(_associationName))
        hw.DeleteAttribute(group, FileDateModifiedAttribute(_associationName))
        hw.DeleteAttribute(group, LayerDateModifiedAttribute(_associationName))
        hw.DeleteAttribute(group, LayerNameAttribute(_associationName))
    End Sub

    ''' <summary>
    ''' Rebases each stored relative filename from prevFilename to the writer's current file. Names
    ''' with no filename attribute are skipped, and only the Filename attribute is rewritten, so the
    ''' date and layer name attributes stay as they were.
    ''' </summary>
    Public Shared Sub UpdateAssociations(hw As H5Assist.VB.H5Writer, prevFilename As String, groupname As String, associationNames As IList(Of String))
        If associationNames.IsNullOrEmpty Then Return
        Dim currentFilename = hw.Filename

        For Each assName As String In associationNames
            Dim attribName As String = FileNameAttribute(assName)
            Dim relativeFilename As String = hw.TryReadStringAttributeScalar(groupname, attribName, "")
            If String.IsNullOrEmpty(relativeFilename) Then Continue For

            'convert the relative filename to be relative to the new HDF filename.
            relativeFilename = Utilities.Path.MakeRelative(Utilities.Path.MakeAbsolute(relativeFilename, prevFilename), currentFilename)
            hw.WriteAttribute(groupname, attribName, relativeFilename)
        Next
    End Sub

    ''' <summary>
    ''' For the prefix "Infiltration", these four helpers give "Infiltration Filename",
    ''' "Infiltration File Date", "Infiltration Date Last Modified" and "Infiltration Layername".
    ''' </summary>
    Private Shared Function FileNameAttribute(prefix As String) As String
        Return prefix & " Filename"
    End Function
    Private Shared Function FileDateModifiedAttribute(prefix As String) As String
        Return prefix & " File Date"
    End Function
    Private Shared Function LayerDateModifiedAttribute(prefix As String) As String
        Return prefix & " Date Last Modified"
    End Function
    Private Shared Function LayerNameAttribute(prefix As String) As String
        Return prefix & " Layername"
    End Function

End Class
