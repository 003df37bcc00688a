' Defines the fixed catalogue of result map kinds as shared read-only instances. Each kind carries
' an XML name, a display name, a layer name, a long description, capability flags, a unit category
' and a list of default values. Because the constructor is protected, only this class and its
' subclasses create kinds, and the shared lists group those instances for unsteady, steady,
' time-series plot and uncertainty use. The lookups by XML name, description or layer name all
' search AvailableTypes. XML loading reads the MapType attribute, sends Generic2D to
' Generic2DMapType, and otherwise falls back to Unknown when no name matches.
Imports RasMapperLib.Utilities
Imports Utility.Extensions
Namespace Mapping
Public Class MapTypes
  ''' <summary>
  ''' Unit category of a kind's values; LengthUnits, SpeedUnits, TimeUnits and PercentUnits each
  ''' test for one member.
  ''' </summary>
  Public Enum UnitType
    Length
    Speed
    LengthTimesSpeed
    LengthTimesSpeedSquared
    PoundsPerArea
    PoundsPerLengthTime
    VolumetricFlow
    Time
    Percent
    Unitless
  End Enum

  ''' <summary>
  ''' Whether the kind applies to 1D, storage-area and 2D results, taken from the constructor's
  ''' validIn1D, validInStorage and validIn2D arguments.
  ''' </summary>
  Public ReadOnly Property ValidIn1DAreas As Boolean
  Public ReadOnly Property ValidInStorageAreas As Boolean
  Public ReadOnly Property ValidIn2DAreas As Boolean
  Public ReadOnly Property MapUnitType As UnitType

  ''' <summary>
  ''' Default value lists handed to the constructor. Some arrays are shared by several kinds:
  ''' DepthDefaultValues by Depth, EnergyDepth and CellWet, and CourantDefaultValues by Courant,
  ''' ResidenceTime and Froude.
  ''' </summary>
  Private Shared ReadOnly DepthDefaultValues() As Double = {0, 15}
  Private Shared ReadOnly WSELDefaultValues() As Double = {0, 100}
  Private Shared ReadOnly FlowDefaultValues() As Double = {0, 10000}
  Private Shared ReadOnly DepthMMCDefaultValues() As Double = {0, 2, 6, 15}
  Private Shared ReadOnly VelocityDefaultValues() As Double = {0, 2, 4, 6, 8, 10, 15}
  Private Shared ReadOnly DVDefaultValues() As Double = {0, 10}
  Private Shared ReadOnly DVSquaredDefaultValues() As Double = {0, 30}
  Private Shared ReadOnly CourantDefaultValues() As Double = {0, 0.25, 0.5, 0.75, 1, 1.25, 1.5, 1.75, 2}
  Private Shared ReadOnly ArrivalTimeDefaultValues() As Double = {0, 1, 2, 4, 6, 8}
  Private Shared ReadOnly DurationDefaultValues() As Double = {0, 1, 3, 6, 12, 24}
  Private Shared ReadOnly ShearDefaultValues() As Double = {0, 0.02, 0.04, 0.06, 0.08, 0.1}
  Private Shared ReadOnly StreamPowerDefaultValues() As Double = {0, 2, 5, 10, 25, 50}
  Private Shared ReadOnly IceDefaultValues() As Double = {0, 10}
  Private Shared ReadOnly DepthForecastDefaultValues() As Double = {0, 2, 6, 15}
  'New Manning's default values based on RAS2D data
  Private Shared ReadOnly ManningsDefaultValues() As Double = {0.02, 0.03, 0.04, 0.06, 0.08, 0.1, 0.2}


  ''' <summary>
  ''' Arguments in order: XML name, display name, layer name and long description; then the
  ''' time-profile flag (CanAnimate), static min/max, dynamic min/max, depth threshold, and validity
  ''' in 1D, storage and 2D; then unit type, default values and dataset min/max use. For example,
  ''' Depth animates, supports both min/max profiles, needs no depth threshold and is valid in all
  ''' three area types.
  ''' </summary>
  Public Shared ReadOnly Depth As New MapTypes("depth", "Depth", "Depth", "Flood Inundation Depths", True, True, True, False, True, True, True, UnitType.Length, DepthDefaultValues, False)
  ''' <summary>
  ''' LaplacianU and LaplacianV are valid only in 2D and appear in none of the shared lists, so
  ''' LoadFromXMLName returns Unknown for their names.
  ''' </summary>
  Public Shared ReadOnly LaplacianU As New MapTypes("laplacianU", "Laplacian U", "Laplacian U", "Laplacian U", True, False, False, False, False, False, True, UnitType.Unitless, {0.0, 0.1}, False)
  Public Shared ReadOnly LaplacianV As New MapTypes("laplacianV", "Laplacian V", "Laplacian V", "Laplacian V", True, False, False, False, False, False, True, UnitType.Unitless, {0.0, 0.1}, False)
  ''' <summary>
  ''' Elevation is the only kind here built with the last argument True, so only its
  ''' DefaultUseDatasetMinMax is set.
  ''' </summary>
  Public Shared ReadOnly Elevation As New MapTypes("elevation", "Water Surface Elevation", "WSE", "Water Surface Elevations", True, True, True, False, True, True, True, UnitType.Length, WSELDefaultValues, True)
  ''' <summary>
  ''' Flow is valid in 1D and storage areas but not in 2D.
  ''' </summary>
  Public Shared ReadOnly Flow As New MapTypes("flow", "Flow (1D Only)", "Flow", "Total Flow", True, True, True, False, True, False, False, UnitType.VolumetricFlow, FlowDefaultValues, False)
  Public Shared ReadOnly Courant As New MapTypes("courant", "Courant (Velocity/Length)", "Courant (Velocity/Length)", "Courant (Velocity/Length) = cell's Maximum(face abs(velocity) * dt / cell to cell distance)", True, False, False, False, True, False, True, UnitType.Unitless, CourantDefaultValues, False)
  Public Shared ReadOnly ResidenceTime As New MapTypes("residenceTime", "Courant (Residence Time, 2D Only)", "Courant (Residence Time)", "Courant (Residence Time) = cell outflow * dt / cell volume", True, False, False, False, False, False, True, UnitType.Unitless, CourantDefaultValues, False)
  Public Shared ReadOnly Froude As New MapTypes("froude", "Froude", "Froude", "Froude number v/sqrt(gd)", True, True, False, False, True, False, True, UnitType.Unitless, CourantDefaultValues, False)
  Public Shared ReadOnly Velocity As New MapTypes("velocity", "Velocity", "Velocity", "Velocities", True, True, True, False, True, False, True, UnitType.Speed, VelocityDefaultValues, False)
  Public Shared ReadOnly DepthTimesVelocity As New MapTypes("depth and velocity", "Depth * Velocity", "D * V", "Depth times Velocity", True, True, False, False, True, False, True, UnitType.LengthTimesSpeed, DVDefaultValues, False)
  Public Shared ReadOnly DepthTimesVelocitySquared As New MapTypes("depth and velocity squared", "Depth * Velocity^2", "D * V^2", "Depth times Velocity squared", True, True, False, False, True, False, True, UnitType.LengthTimesSpeedSquared, DVSquaredDefaultValues, False)
  Public Shared ReadOnly EnergyDepth As New MapTypes("energy_depth", "Energy (Depth)", "Energy (Depth)", "Kinetic + Potential Energy Map", True, True, False, False, True, True, True, UnitType.Length, DepthDefaultValues, False)
  Public Shared ReadOnly EnergyElevation As New MapTypes("energy_elevation", "Energy (Elevation)", "Energy (Elevation)", "Kinetic + Potential Energy Map", True, True, False, False, True, True, True, UnitType.Length, WSELDefaultValues, False)
  ''' <summary>
  ''' ArrivalTime, Duration, Recession, FractionInundated and ArrivalRange need a depth threshold
  ''' and cannot animate. ArrivalTimeMax has none of the first four flags set.
  ''' </summary>
  Public Shared ReadOnly ArrivalTime As New MapTypes("arrival time", "Arrival Time", "Arrival Time", "The time (from a specified Start Time) for water to reach a specified flood depth", False, False, False, True, True, True, True, UnitType.Time, ArrivalTimeDefaultValues, False)
  Public Shared ReadOnly ArrivalTimeMax As New MapTypes("arrival time max", "Arrival Time (Max)", "Arrival Time (Max)", "The time (from a specified Start Time) for water to reach its maximum flood depth", False, False, False, False, True, True, True, UnitType.Time, ArrivalTimeDefaultValues, False)
  Public Shared ReadOnly Duration As New MapTypes("duration", "Duration", "Duration", "Length of Time a location is inundated to a specified flood depth", False, False, False, True, True, True, True, UnitType.Time, DurationDefaultValues, False)
  Public Shared ReadOnly Recession As New MapTypes("recession", "Recession", "Recession", "Length of Time until a location ceases to be inundated to a specified flood depth", False, False, False, True, True, True, True, UnitType.Time, DurationDefaultValues, False)
  Public Shared ReadOnly FractionInundated As New MapTypes("fraction inundated", "Percent Time Inundated", "Percent Time Inundated", "Percent of Time a location is inundated during the simulation", False, False, False, True, True, True, True, UnitType.Percent, {0.0, 100.0}, False)
  Public Shared ReadOnly ShearStress As New MapTypes("Shear", "Shear Stress", "Shear Stress", "Shear Stress", True, True, True, False, True, False, True, UnitType.PoundsPerArea, ShearDefaultValues, False)
  Public Shared ReadOnly StreamPower As New MapTypes("stream power", "Stream Power", "Stream Power", "Stream Power", True, True, True, False, True, False, True, UnitType.PoundsPerLengthTime, StreamPowerDefaultValues, False)
  ''' <summary>
  ''' CellWet sets all seven flags and reuses the length unit and the depth defaults.
  ''' </summary>
  Public Shared ReadOnly CellWet As New MapTypes("wet cells", "Wet Cells", "Wet Cells", "Fill cell with wet/dry value", True, True, True, True, True, True, True, UnitType.Length, DepthDefaultValues, False)
  ''' <summary>
  ''' Arbitrary2D's XML name is "Sediment"; it is in AvailableTypes but not in UnsteadyTypes.
  ''' </summary>
  Public Shared ReadOnly Arbitrary2D As New MapTypes("Sediment", "Sediment", "Sediment", "Sediment", True, False, False, False, False, False, True, UnitType.Unitless, {0, 1}, False)
  ''' <summary>
  ''' DepthRange, VelocityRange and ArrivalRange are in no list below, so the name, description and
  ''' layer lookups never return them.
  ''' </summary>
  Public Shared ReadOnly DepthRange As New MapTypes("depth range", "Depth Range", "Depth Range", "Depth Range", True, True, True, False, True, True, True, UnitType.Speed, {0, 1}, False)
  Public Shared ReadOnly VelocityRange As New MapTypes("velocity range", "Velocity Range", "Velocity Range", "Velocity Range", True, True, True, False, True, True, True, UnitType.Speed, {0, 1}, False)
  Public Shared ReadOnly ArrivalRange As New MapTypes("arrival time range", "Arrival Time Range", "Arrival Time Range", "Arrival Time Range", False, False, False, True, True, True, True, UnitType.Time, {0, 1}, False)
  ''' <summary>
  ''' Every flag is False; LoadFromXMLName returns this kind when nothing matches.
  ''' </summary>
  Public Shared ReadOnly Unknown As New MapTypes("Unknown", "Unknown", "Unknown", "Unknown", False, False, False, False, False, False, False, UnitType.Unitless, {0, 1}, False)


  ''' <summary>
  ''' Every lookup searches this list, and FirstOrDefault returns the earliest match in this order.
  ''' </summary>
  Public Shared ReadOnly AvailableTypes As New List(Of MapTypes)({Elevation, Velocity, Flow, Depth, Courant, ResidenceTime, Froude, ShearStress, DepthTimesVelocity, DepthTimesVelocitySquared, EnergyDepth, EnergyElevation, ArrivalTime,
                                                                  ArrivalTimeMax, Duration, Recession, FractionInundated, StreamPower, Arbitrary2D, CellWet})
  ''' <summary>
  ''' AvailableTypes without Arbitrary2D, with Recession listed before Duration.
  ''' </summary>
  Public Shared ReadOnly UnsteadyTypes As New List(Of MapTypes)({Elevation, Velocity, Flow, Depth, Courant, ResidenceTime, Froude,
        ShearStress, DepthTimesVelocity, DepthTimesVelocitySquared,
        EnergyDepth, EnergyElevation,
        ArrivalTime, ArrivalTimeMax, Recession, Duration, FractionInundated, StreamPower, CellWet})

  'Do we have a special class for valid timeseries plot types?
  Public Shared ReadOnly TimeSeriesPlotTypes As New List(Of MapTypes)({Elevation, Velocity, Depth, Courant})

  ''' <summary>
  ''' No time-based kinds and no Courant, ResidenceTime or Froude.
  ''' </summary>
  Public Shared ReadOnly SteadyTypes As New List(Of MapTypes)({Elevation, Velocity, Flow, Depth, ShearStress, DepthTimesVelocity, DepthTimesVelocitySquared, EnergyDepth, EnergyElevation, StreamPower})
  Public Shared ReadOnly UncertaintyAnalysisTypes As New List(Of MapTypes)({FractionInundated})

  ''' <summary>
  ''' Looks for an XMLName match in AvailableTypes; for example, "stream power" gives StreamPower,
  ''' and an unmatched name gives Unknown rather than Nothing.
  ''' </summary>
  Public Shared Function LoadFromXMLName(name As String) As MapTypes
    Dim found As MapTypes = AvailableTypes.FirstOrDefault(Function(ByVal mt As MapTypes) mt.XMLName = name)
    If found Is Nothing Then Return Unknown
    Return found
  End Function

  Public Shared Function LoadFromXML(node As XmlNode) As MapTypes
    Dim mName As String = StringAttribute(node, "MapType", "")
    ' Generic2D is matched with RoughlyEquals and built by Generic2DMapType.XMLLoad; any other
    ' name is looked up in AvailableTypes.
    If mName.RoughlyEquals("Generic2D") Then Return Generic2DMapType.XMLLoad(node)
    Return LoadFromXMLName(mName)
  End Function

  ''' <summary>
  ''' Writes only XMLName into the attribute that LoadFromXML reads back; subclasses may override
  ''' this to write more.
  ''' </summary>
  Public Overridable Sub XMLSave(node As XmlElement)
    node.SetAttribute("MapType", Me.XMLName)
  End Sub

  ''' <summary>
  ''' Unlike LoadFromXMLName, returns Nothing when no Description matches; for example, "Flow (1D
  ''' Only)" gives Flow.
  ''' </summary>
  Public Shared Function LoadFromDescription(desc As String) As MapTypes
    Return AvailableTypes.FirstOrDefault(Function(ByVal mt As MapTypes) mt.Description = desc)
  End Function

  ''' <summary>
  ''' Matches on DefaultLayerName and returns Nothing when nothing matches; for example, "D * V"
  ''' gives DepthTimesVelocity.
  ''' </summary>
  Public Shared Function LoadFromLayerName(layerName As String) As MapTypes
    Return AvailableTypes.FirstOrDefault(Function(ByVal mt As MapTypes) mt.DefaultLayerName = layerName)
  End Function

  'Thankfully, the map tags are ubiquitous across map data sets, I hope.
  Protected Sub New(xmlName As String, longName As String, layerName As String, longDesc As String,
                    supportsTimeProfile As Boolean, supportsStaticMinMaxProfile As Boolean, supportsDynamicMinMaxProfile As Boolean,
                    needsDepthThreshold As Boolean, validIn1D As Boolean, validInStorage As Boolean,
                    validIn2D As Boolean, unitType As UnitType, defaultValues() As Double, defaultUseDatasetMinMax As Boolean)

    ' Sets the backing fields of the ReadOnly auto-properties directly; supportsTimeProfile
    ' becomes CanAnimate.
    Me._XMLName = xmlName
    Me._Description = longName
    Me._DefaultLayerName = layerName
    Me._LongDescription = longDesc
    Me._CanAnimate = supportsTimeProfile
    Me._SupportsStaticMinMaxProfile = supportsStaticMinMaxProfile
    Me._SupportsDynamicMinMaxProfile = supportsDynamicMinMaxProfile
    Me._NeedsDepthThreshold = needsDepthThreshold
    Me._ValidIn1DAreas = validIn1D
    Me._ValidInStorageAreas = validInStorage
    Me._ValidIn2DAreas = validIn2D
    Me._MapUnitType = unitType
    Me._DefaultValues = defaultValues
    Me._DefaultUseDatasetMinMax = defaultUseDatasetMinMax
  End Sub

  ''' <summary>
  ''' Nothing equals only Nothing; when both sides are set, Equals decides.
  ''' </summary>
  Public Shared Operator =(ByVal a As MapTypes, ByVal b As MapTypes) As Boolean
    If a Is Nothing AndAlso b Is Nothing Then Return True
    If a Is Nothing OrElse b Is Nothing Then Return False
    Return a.Equals(b)
  End Operator

  Public Shared Operator <>(ByVal a As MapTypes, ByVal b As MapTypes) As Boolean
    Return Not (a = b)
  End Operator

#Region "Properties"

  Public ReadOnly Property XMLName As String
  Public ReadOnly Property Description As String
  Public ReadOnly Property DefaultLayerName As String
  Public ReadOnly Property LongDescription As String
  Public ReadOnly Property CanAnimate As Boolean
  Public ReadOnly Property SupportsStaticMinMaxProfile As Boolean
  Public ReadOnly Property SupportsDynamicMinMaxProfile As Boolean
  Public ReadOnly Property NeedsDepthThreshold As Boolean
  Public ReadOnly Property DefaultValues As Double()
  Public ReadOnly Property DefaultUseDatasetMinMax As Boolean

  ''' <summary>
  ''' True when any of the three profile flags is set; for example, ArrivalTimeMax has all three
  ''' False and needs no profile, while Flow needs one.
  ''' </summary>
  Public ReadOnly Property NeedsProfile As Boolean
    Get
      Return CanAnimate OrElse SupportsStaticMinMaxProfile OrElse SupportsDynamicMinMaxProfile
    End Get
  End Property
  ''' <summary>
  ''' Each of these four checks one UnitType, so a Unitless or LengthTimesSpeed kind returns False
  ''' from all of them.
  ''' </summary>
  Public ReadOnly Property TimeUnits As Boolean
    Get
      Return MapUnitType = UnitType.Time
    End Get
  End Property
  Public ReadOnly Property LengthUnits As Boolean
    Get
      Return MapUnitType = UnitType.Length
    End Get
  End Property
  Public ReadOnly Property SpeedUnits As Boolean
    Get
      Return MapUnitType = UnitType.Speed
    End Get
  End Property
  Public ReadOnly Property PercentUnits As Boolean
    Get
      Return MapUnitType = UnitType.Percent
    End Get
  End Property


#End Region


End Class
End Namespace
