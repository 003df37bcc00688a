' Builds the slash-separated path strings under which plan data, results, summaries and their
' attributes are looked up, as a tree of nested classes whose nesting mirrors the folder layout.
' Fixed paths are Const strings concatenated at compile time from a parent's BASE, BaseOutput or
' Path. Paths that depend on a mesh, structure, connection or variable name are Shared functions
' that append those names to the same prefixes. Many of these come in pairs: a single-name form,
' and a list form that maps each name through it in order and returns Nothing for Nothing. The
' only state is the two Shared fields in Uncertainty; the import supplies MapTypes for the Steady
' lookups.
Imports RasMapperLib.Mapping

Namespace Names
    ''' <summary>
    ''' Serves only as a container for the nested classes; it has no members of its own to create or
    ''' call.
    ''' </summary>
    Public Class ResultsDatasets

        Public Class Geometry
            ''' <summary>
            ''' The trailing slash lets a child name be appended directly, with no separator added
            ''' by the caller.
            ''' </summary>
            Public Const Path As String = "Geometry/"

            Public Class Attributes
            End Class
        End Class

        Public Class PlanData
            ''' <summary>
            ''' The nested paths below spell out "Plan Data/" again instead of concatenating this
            ''' constant, so editing Path does not move them.
            ''' </summary>
            Public Const Path As String = "Plan Data/"

            Public Class BreachData
                Public Const Path As String = "Plan Data/Breach Data"
            End Class

            Public Class PlanInfo
                ''' <summary>
                ''' No trailing slash: this names one location whose attribute keys are listed
                ''' below, not a folder to append to.
                ''' </summary>
                Public Const Path As String = "Plan Data/Plan Information"

                ''' <summary>
                ''' Attribute keys must match exactly, including spaces and capitals, e.g. "Plan
                ''' ShortID" but "Computation Time Step".
                ''' </summary>
                Public Class Attributes
                    Public Const ComputationTimeStep As String = "Computation Time Step"
                    Public Const GeometryName As String = "Geometry Name"
                    Public Const GeometryTitle As String = "Geometry Title"
                    Public Const OutputInterval As String = "Output Interval"
                    Public Const PlanFile As String = "Plan File"
                    Public Const PlanName As String = "Plan Name"
                    Public Const PlanShortID As String = "Plan ShortID"
                    Public Const TimeWindow As String = "Time Window"
                End Class
            End Class

            Public Class PlanParameters
                Public Const Path As String = "Plan Data/Plan Parameters"
            End Class
        End Class

        Public Class Unsteady
            Public Const Path As String = "Results/Unsteady/"
            ''' <summary>
            ''' Repeats the text of Path literally rather than building on it, so the two must be
            ''' edited together.
            ''' </summary>
            Public Const OutputBlockBase As String = "Results/Unsteady/Output/Output Blocks/"
            ''' <summary>
            ''' Traced: "Results/Unsteady/Output/Output Blocks/" + "Base Output/" gives
            ''' "Results/Unsteady/Output/Output Blocks/Base Output/", the prefix for SummaryOutput
            ''' and TimeSeriesOutput.
            ''' </summary>
            Public Const BaseOutput As String = OutputBlockBase + "Base Output/"

            ''' <summary>
            ''' Sits under "Plan Data/", not under Results, even though it is declared in the
            ''' Unsteady class.
            ''' </summary>
            Public Const Encroachments As String = "Plan Data/Fixed Encroachments"

            Public Class SummaryOutput
                ''' <summary>
                ''' Resolves to "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/".
                ''' </summary>
                Public Const BASE As String = BaseOutput + "Summary Output/"

                ''' <summary>
                ''' These leaf names are private to SummaryOutput but visible to its nested classes,
                ''' so CrossSections, FlowAreas and StorageAreas all share the same spellings.
                ''' </summary>
                Private Const MaxWS As String = "Maximum Water Surface"
                Private Const MinWS As String = "Minimum Water Surface"

                Private Const MaxFaceVel As String = "Maximum Face Velocity"
                Private Const MinFaceVel As String = "Minimum Face Velocity"
                Private Const MaxChannelVel As String = "Maximum Channel Velocity"
                Private Const MinChannelVel As String = "Minimum Channel Velocity"

                Private Const MaxFlowVar As String = "Maximum Flow"
                Private Const MinFlowVar As String = "Minimum Flow"
                Private Const MaxShearVar As String = "Maximum Face Shear Stress"

                Private Const MaxDVVar As String = "Maximum Face Depth Velocity"
                Private Const MaxDVSqVar As String = "Maximum Face Depth Velocity^2"

                Private Const MaxVelFlowDistrVar As String = "Maximum Velocity Flow Distribution"
                Private Const MinVelFlowDistrVar As String = "Minimum Velocity Flow Distribution"

                Public Class CrossSections
                    ''' <summary>
                    ''' Fully qualified because this class declares its own BASE; an unqualified
                    ''' BASE here would name this constant itself and make it circular.
                    ''' </summary>
                    Public Const BASE As String = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.BASE + "Cross Sections/"

                    Public Class MaxWaterSurface
                        ''' <summary>
                        ''' Inside this nested class BASE resolves to the nearest enclosing one,
                        ''' CrossSections.BASE, giving ".../Summary Output/Cross Sections/Maximum
                        ''' Water Surface".
                        ''' </summary>
                        Public Const Name As String = BASE + MaxWS
                        ''' <summary>
                        ''' Zero-based row indices, numbered consecutively, for the values held at
                        ''' Name: elevation, then flow, then time.
                        ''' </summary>
                        Public Const WSELRow As Integer = 0
                        Public Const CorrespondingFlowRow As Integer = 1
                        Public Const CorrespondingTimeRow As Integer = 2
                    End Class
                    Public Class MinWaterSurface
                        Public Const Name As String = BASE + MinWS
                        Public Const WSELRow As Integer = 0
                        Public Const CorrespondingFlowRow As Integer = 1
                        Public Const CorrespondingTimeRow As Integer = 2
                    End Class
                    Public Class MaxFlow
                        Public Const Name As String = BASE + MaxFlowVar
                        ''' <summary>
                        ''' The order differs from the water-surface classes: the extreme flow comes
                        ''' first, then stage, then time.
                        ''' </summary>
                        Public Const MaxFlowRow As Integer = 0
                        Public Const CorrespondingStageRow As Integer = 1
                        Public Const CorrespondingTimeRow As Integer = 2
                    End Class
                    Public Class MinFlow
                        Public Const Name As String = BASE + MinFlowVar
                        Public Const MinFlowRow As Integer = 0
                        Public Const CorrespondingStageRow As Integer = 1
                        Public Const CorrespondingTimeRow As Integer = 2
                    End Class
                    Public Class MaxChannelVelocity
                        Public Const Name As String = BASE + MaxChannelVel
                        ''' <summary>
                        ''' Velocity classes carry four rows, one more than the flow and
                        ''' water-surface ones, with stage before flow.
                        ''' </summary>
                        Public Const VelocityRow As Integer = 0
                        Public Const CorrespondingStageRow As Integer = 1
                        Public Const CorrespondingFlowRow As Integer = 2
                        Public Const CorrespondingTimeRow As Integer = 3
                    End Class
                    Public Class MinChannelVelocity
                        Public Const Name As String = BASE + MinChannelVel
                        Public Const VelocityRow As Integer = 0
                        Public Const CorrespondingStageRow As Integer = 1
                        Public Const CorrespondingFlowRow As Integer = 2
                        Public Const CorrespondingTimeRow As Integer = 3
                    End Class
                    Public Class MaxChannelSubsectionVelocity
                        ''' <summary>
                        ''' Only a path is defined here; no row indices accompany it.
                        ''' </summary>
                        Public Const Name As String = BASE + MaxVelFlowDistrVar
                    End Class
                    Public Class MinChannelSubsectionVelocity
                        Public Const Name As String = BASE + MinVelFlowDistrVar
                    End Class
                End Class
                Public Class FlowAreas
                    ''' <summary>
                    ''' Paths under this prefix include a mesh name, so the classes below expose
                    ''' functions instead of Const names.
                    ''' </summary>
                    Public Const BASE As String = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.BASE + "2D Flow Areas/"

                    Public Class MaxWaterSurface
                        ''' <summary>
                        ''' Because + binds tighter than &amp;, "/" + MaxWS is joined first; the
                        ''' result is the same. For mesh "Area1" this gives ".../Summary Output/2D
                        ''' Flow Areas/Area1/Maximum Water Surface". With Nothing the &amp; operator
                        ''' treats it as empty, yielding ".../2D Flow Areas//Maximum Water Surface".
                        ''' </summary>
                        Public Shared Function Name(meshName As String) As String
                            Return BASE & meshName & "/" + MaxWS
                        End Function
                        ''' <summary>
                        ''' Returns Nothing for Nothing, an empty list for an empty list, and
                        ''' otherwise one path per mesh in input order; the lambda's String argument
                        ''' selects the single-name overload, not this one.
                        ''' </summary>
                        Public Shared Function Name(meshNames As IList(Of String)) As List(Of String)
                            If meshNames Is Nothing Then Return Nothing
                            Return meshNames.Select(Function(n) Name(n)).ToList
                        End Function
                        ''' <summary>
                        ''' Mesh results carry two rows, value then time, unlike the three- and
                        ''' four-row cross-section datasets.
                        ''' </summary>
                        Public Const WSELRow As Integer = 0
                        Public Const TimeRow As Integer = 1
                    End Class
                    Public Class MinWaterSurface
                        Public Shared Function Name(meshName As String) As String
                            Return BASE & meshName & "/" + MinWS
                        End Function
                        Public Shared Function Name(meshNames As IList(Of String)) As List(Of String)
                            If meshNames Is Nothing Then Return Nothing
                            Return meshNames.Select(Function(n) Name(n)).ToList
                        End Function
                        Public Const WSELRow As Integer = 0
                        Public Const TimeRow As Integer = 1
                    End Class
                    Public Class MaxShear
                        Public Shared Function Name(meshName As String) As String
                            ' Same pattern as MaxWaterSurface with the shared shear leaf name;
                            ' there is no minimum shear counterpart.
                            Return BASE & meshName & "/" + MaxShearVar
                        End Function
                        Public Shared Function Name(meshNames As IList(Of String)) As List(Of String)
                            If meshNames Is Nothing Then Return Nothing
                            Return meshNames.Select(Function(n) Name(n)).ToList
                        End Function
                        Public Const ShearRow As Integer = 0
                        Public Const TimeRow As Integer = 1
                    End Class
                    Public Class MaxFaceVelocity
                        Public Shared Function Name(meshName As String) As String
                            Return BASE & meshName & "/" + MaxFaceVel
                        End Function
                        Public Shared Function Name(meshNames As IList(Of String)) As List(Of String)
                            If meshNames Is Nothing Then Return Nothing
                            Return meshNames.Select(Function(n) Name(n)).ToList
                        End Function
                        Public Const VelocityRow As Integer = 0
                        Public Const TimeRow As Integer = 1
                    End Class
                    Public Class MinFaceVelocity
                        Public Shared Function Name(meshName As String) As String
                            Return BASE & meshName & "/" + MinFaceVel
                        End Function
                        Public Shared Function Name(meshNames As IList(Of String)) As List(Of String)
                            If meshNames Is Nothing Then Return Nothing
                            Return meshNames.Select(Function(n) Name(n)).ToList
                        End Function
                        Public Const VelocityRow As Integer = 0
                        Public Const TimeRow As Integer = 1
                    End Class
                    Public Class MaxFaceDV
                        Public Shared Function Name(meshName As String) As String
                            ' The leaf names for depth-velocity and its square differ only by the
                            ' literal "^2", which is part of the stored name.
                            Return BASE & meshName & "/" + MaxDVVar
                        End Function
                        Public Shared Function Name(meshNames As IList(Of String)) As List(Of String)
                            If meshNames Is Nothing Then Return Nothing
                            Return meshNames.Select(Function(n) Name(n)).ToList
                        End Function
                        Public Const DVRow As Integer = 0
                        Public Const TimeRow As Integer = 1
                    End Class
                    Public Class MaxFaceDVSq
                        Public Shared Function Name(meshName As String) As String
                            Return BASE & meshName & "/" + MaxDVSqVar
                        End Function
                        Public Shared Function Name(meshNames As IList(Of String)) As List(Of String)
                            If meshNames Is Nothing Then Return Nothing
                            Return meshNames.Select(Function(n) Name(n)).ToList
                        End Function
                        Public Const DVSqRow As Integer = 0
                        Public Const TimeRow As Integer = 1
                    End Class
                End Class
                Public Class StorageAreas
                    ''' <summary>
                    ''' Storage-area summaries are single datasets for all areas, so Name is a Const
                    ''' here rather than a per-area function.
                    ''' </summary>
                    Public Const BASE As String = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.BASE + "Storage Areas/"

                    Public Class MaxWaterSurface
                        ''' <summary>
                        ''' &amp; and + give the same result here since both operands are strings.
                        ''' </summary>
                        Public Const Name As String = BASE & MaxWS
                        Public Const WSELRow As Integer = 0
                        ''' <summary>
                        ''' Two rows, elevation then time; no flow row unlike the cross-section
                        ''' summaries.
                        ''' </summary>
                        Public Const CorrespondingTimeRow As Integer = 1
                    End Class
                    Public Class MinWaterSurface
                        Public Const Name As String = BASE & MinWS
                        Public Const WSELRow As Integer = 0
                        Public Const CorrespondingTimeRow As Integer = 1
                    End Class
                End Class
            End Class
            Public Class TimeSeriesOutput
                ''' <summary>
                ''' Resolves to "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time
                ''' Series/".
                ''' </summary>
                Public Const BASE As String = BaseOutput + "Unsteady Time Series/"
                Public Class CrossSections
                    ''' <summary>
                    ''' Qualified for the same reason as in SummaryOutput: the class's own BASE
                    ''' would otherwise refer to itself.
                    ''' </summary>
                    Public Const BASE As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.BASE + "Cross Sections/"
                    Public Const WaterSurface As String = BASE + "Water Surface"
                    Public Const Flow As String = BASE + "Flow"
                    Public Const VelocityTotal As String = BASE + "Velocity Total"
                    Public Const VelocityChannel As String = BASE + "Velocity Channel"

                    ''' <summary>
                    ''' Appends varname with no separator, so it must be a bare leaf name or carry
                    ''' its own subfolder path.
                    ''' </summary>
                    Public Shared Function ArbitraryVar(varname As String) As String
                        Return BASE + varname
                    End Function
                End Class
                Public Class FlowAreas
                    Public Const BASE As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.BASE + "2D Flow Areas/"

                    ''' <summary>
                    ''' For mesh "Area1" gives ".../Unsteady Time Series/2D Flow Areas/Area1/Water
                    ''' Surface"; each single-name function below follows this BASE, mesh, "/" and
                    ''' leaf shape.
                    ''' </summary>
                    Public Shared Function WaterSurface(meshName As String) As String
                        Return BASE & meshName & "/Water Surface"
                    End Function
                    ''' <summary>
                    ''' The list forms map each mesh name through the single-name overload in order
                    ''' and return Nothing when given Nothing.
                    ''' </summary>
                    Public Shared Function WaterSurface(meshNames As IList(Of String)) As List(Of String)
                        If meshNames Is Nothing Then Return Nothing
                        Return meshNames.Select(Function(name) WaterSurface(name)).ToList
                    End Function
                    Public Shared Function ComputeTimeStep(meshName As String) As String
                        Return BASE & meshName & "/Time Step"
                    End Function
                    Public Shared Function ComputeTimeStep(meshNames As IList(Of String)) As List(Of String)
                        If meshNames Is Nothing Then Return Nothing
                        Return meshNames.Select(Function(name) ComputeTimeStep(name)).ToList
                    End Function
                    ''' <summary>
                    ''' U and V are separate datasets, each with its own single and list overload.
                    ''' </summary>
                    Public Shared Function FaceLaplacianU(meshName As String) As String
                        Return BASE & meshName & "/Laplacian Scalar U"
                    End Function
                    Public Shared Function FaceLaplacianV(meshName As String) As String
                        Return BASE & meshName & "/Laplacian Scalar V"
                    End Function
                    Public Shared Function FaceLaplacianU(meshNames As IList(Of String)) As List(Of String)
                        If meshNames Is Nothing Then Return Nothing
                        Return meshNames.Select(Function(name) FaceLaplacianU(name)).ToList
                    End Function
                    Public Shared Function FaceLaplacianV(meshNames As IList(Of String)) As List(Of String)
                        If meshNames Is Nothing Then Return Nothing
                        Return meshNames.Select(Function(name) FaceLaplacianV(name)).ToList
                    End Function
                    Public Shared Function Depth(meshName As String) As String
                        Return BASE & meshName & "/Depth"
                    End Function
                    Public Shared Function Depth(meshNames As IList(Of String)) As List(Of String)
                        If meshNames Is Nothing Then Return Nothing
                        Return meshNames.Select(Function(name) Depth(name)).ToList
                    End Function
                    Public Shared Function FaceVelocity(meshName As String) As String
                        Return BASE & meshName & "/Face Velocity"
                    End Function
                    Public Shared Function FaceVelocity(meshNames As IList(Of String)) As List(Of String)
                        If meshNames Is Nothing Then Return Nothing
                        Return meshNames.Select(Function(name) FaceVelocity(name)).ToList
                    End Function
                    Public Shared Function FaceFlow(meshName As String) As String
                        ' The stored leaf name is "Face Q", not "Face Flow"; only a single-mesh
                        ' form exists.
                        Return BASE & meshName & "/Face Q"
                    End Function
                    Public Shared Function FacePointVelocityX(meshName As String) As String
                        ' Face-point velocities are stored as "Node X Vel" and "Node Y Vel", one
                        ' dataset per axis.
                        Return BASE & meshName & "/Node X Vel"
                    End Function
                    Public Shared Function FacePointVelocityX(meshNames As IList(Of String)) As List(Of String)
                        If meshNames Is Nothing Then Return Nothing
                        Return meshNames.Select(Function(name) FacePointVelocityX(name)).ToList
                    End Function
                    Public Shared Function FacePointVelocityY(meshName As String) As String
                        Return BASE & meshName & "/Node Y Vel"
                    End Function
                    Public Shared Function FacePointVelocityY(meshNames As IList(Of String)) As List(Of String)
                        If meshNames Is Nothing Then Return Nothing
                        Return meshNames.Select(Function(name) FacePointVelocityY(name)).ToList
                    End Function
                    Public Shared Function ShearStress(meshName As String) As String
                        Return BASE & meshName & "/Face Shear Stress"
                    End Function
                    Public Shared Function ShearStress(meshNames As IList(Of String)) As List(Of String)
                        If meshNames Is Nothing Then Return Nothing
                        Return meshNames.Select(Function(name) ShearStress(name)).ToList
                    End Function
                    Public Shared Function Flow(meshName As String) As String
                        Return BASE & meshName & "/Flow"
                    End Function
                    Public Shared Function Flow(meshNames As IList(Of String)) As List(Of String)
                        If meshNames Is Nothing Then Return Nothing
                        Return meshNames.Select(Function(name) Flow(name)).ToList
                    End Function
                    ''' <summary>
                    ''' Unlike CrossSections.ArbitraryVar, this inserts the "/" between the mesh and
                    ''' the variable name itself.
                    ''' </summary>
                    Public Shared Function ArbitraryVar(meshname As String, varname As String) As String
                        Return BASE & meshname & "/" & varname
                    End Function
                    Public Shared Function ArbitraryVar(meshNames As IList(Of String), varName As String) As List(Of String)
                        ' The ?. short-circuits the whole chain, so Nothing input returns Nothing
                        ' without calling ToList; varName is reused for every mesh.
                        Return meshNames?.Select(Function(name) ArbitraryVar(name, varName)).ToList
                    End Function

                    ''' <summary>
                    ''' This layout nests boundary conditions under a mesh: BASE, mesh, "/Boundary
                    ''' Conditions/", line name.
                    ''' </summary>
                    Public Shared Function BoundaryConditionBase_Old(meshName As String, bcLineName As String) As String
                        Return BASE & meshName & "/Boundary Conditions/" & bcLineName
                    End Function
                    Public Shared Function FlowBoundaryConditionPerCell_Old(meshName As String, bcLineName As String) As String
                        ' The suffix is joined with " - " onto the line name itself, e.g. "Line1 -
                        ' Flow", not placed in a subfolder.
                        Return BoundaryConditionBase_Old(meshName, bcLineName) & " - Flow"
                    End Function
                    Public Shared Function StageBoundaryConditionPerCell_Old(meshName As String, bcLineName As String) As String
                        Return BoundaryConditionBase_Old(meshName, bcLineName) & " - Stage"
                    End Function

                    Public Shared Function BoundaryConditionBase(bcLineName As String) As String
                        ' Written as a full literal instead of from BASE: it equals
                        ' TimeSeriesOutput.BASE plus "Boundary Conditions/", so it sits outside
                        ' "2D Flow Areas" and takes no mesh, and it does not follow later edits to
                        ' those constants.
                        Return $"Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Boundary Conditions/{bcLineName}"
                    End Function
                    Public Shared Function FlowBoundaryConditionPerCell(bcLineName As String) As String
                        ' Differs from the mesh-based form by the suffix text " - Flow per Cell"
                        ' as well as by location.
                        Return BoundaryConditionBase(bcLineName) & " - Flow per Cell"
                    End Function
                    Public Shared Function StageBoundaryConditionPerCell(bcLineName As String) As String
                        Return BoundaryConditionBase(bcLineName) & " - Stage per Cell"
                    End Function

                End Class
                Public Class LateralStructures
                    ''' <summary>
                    ''' Resolves to ".../Unsteady Time Series/Lateral Structures/".
                    ''' </summary>
                    Public Const BASE As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.BASE & "Lateral Structures/"

                    Public Shared Function FlowSegments(lsName As String) As String
                        ' Shares GroupName's prefix, then adds the "HW TW Segments" subfolder and
                        ' a "Flow" leaf.
                        Return BASE & lsName & "/HW TW Segments/" & "Flow"
                    End Function

                    Public Shared Function GroupName(lsName As String) As String
                        ' Every other path in this class is built on this group, so changing it
                        ' moves all of them.
                        Return BASE & lsName
                    End Function

                    Public Shared Function LeveeBreaching(lsName As String) As String
                        Return GroupName(lsName) + "/Levee Breaching"
                    End Function
                    Public Shared Function StructureVariables(lsName As String) As String
                        Return GroupName(lsName) + "/Structure Variables"
                    End Function
                    Public Shared Function BreachingVariables(lsName As String) As String
                        Return GroupName(lsName) + "/Breaching Variables"
                    End Function

                    Public Shared Function CulvertGroup(lsName As String, cgName As String) As String
                        ' The culvert group name becomes the last segment, e.g. GroupName("LS1") &
                        ' "/Culvert Groups/CG1".
                        Return GroupName(lsName) & "/Culvert Groups/" & cgName
                    End Function
                    Public Shared Function GateGroup(lsName As String, ggName As String) As String
                        Return GroupName(lsName) & "/Gate Groups/" & ggName
                    End Function

                    Public Shared Function WeirVariables(lsName As String) As String
                        Return GroupName(lsName) + "/Weir Variables"
                    End Function
                End Class
                Public Class Bridges
                    Public Const BASE As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.BASE & "Bridges/"

                    Public Shared Function GroupName(lsName As String) As String
                        ' The parameter is named lsName but holds the bridge's name; it is only
                        ' appended to BASE.
                        Return BASE & lsName
                    End Function

                    Public Shared Function BridgeVariables(lsName As String) As String
                        Return GroupName(lsName) + "/Bridge Variables"
                    End Function

                End Class
                Public Class Culverts
                    Public Const BASE As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.BASE & "Culverts/"

                    Public Shared Function GroupName(lsName As String) As String
                        Return BASE & lsName
                    End Function

                    Public Shared Function CulvertVariables(lsName As String) As String
                        ' Same shape as Bridges: group path plus one fixed leaf.
                        Return GroupName(lsName) + "/Culvert Variables"
                    End Function
                End Class

                Public Class MultipleOpenings
                    ''' <summary>
                    ''' TimeSeriesOutput.BASE resolves to the enclosing class's constant, so partial
                    ''' qualification is enough here.
                    ''' </summary>
                    Public Const BASE As String = TimeSeriesOutput.BASE & "Multiple Openings/"

                    Public Shared Function GroupName(lsName As String) As String
                        Return BASE & lsName
                    End Function

                    Public Shared Function MultipleOpeningsVariables(lsName As String) As String
                        ' The stored leaf is singular "Opening" while the folder above is plural.
                        Return GroupName(lsName) + "/Multiple Opening Variables"
                    End Function
                End Class
                Public Class InlineStructures
                    ''' <summary>
                    ''' Mirrors LateralStructures under its own folder, without the FlowSegments and
                    ''' WeirVariables paths.
                    ''' </summary>
                    Public Const BASE As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.BASE & "Inline Structures/"

                    Public Shared Function GroupName(lsName As String) As String
                        Return BASE & lsName
                    End Function

                    Public Shared Function LeveeBreaching(lsName As String) As String
                        Return GroupName(lsName) + "/Levee Breaching"
                    End Function
                    Public Shared Function StructureVariables(lsName As String) As String
                        Return GroupName(lsName) + "/Structure Variables"
                    End Function
                    Public Shared Function BreachingVariables(lsName As String) As String
                        Return GroupName(lsName) + "/Breaching Variables"
                    End Function

                    Public Shared Function CulvertGroup(lsName As String, cgName As String) As String
                        Return GroupName(lsName) & "/Culvert Groups/" & cgName
                    End Function
                    Public Shared Function GateGroup(lsName As String, ggName As String) As String
                        Return GroupName(lsName) & "/Gate Groups/" & ggName
                    End Function
                End Class
                Public Class SA2DConnections
                    ''' <summary>
                    ''' The folder is named "SA 2D Area Conn", and connections are addressed either
                    ''' by name alone or by mesh and name.
                    ''' </summary>
                    Public Const BASE As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.BASE & "SA 2D Area Conn/"

                    Public Shared Function FlowSegments(meshName As String, connName As String) As String
                        ' Mesh and connection are joined by a space into one segment, not a
                        ' subfolder: ("Area1", "C1") gives ".../SA 2D Area Conn/Area1 C1/HW TW
                        ' Segments/Flow".
                        Return BASE & meshName & " " & connName & "/HW TW Segments/" & "Flow"
                    End Function

                    Public Shared Function FlowSegments(connName As String) As String
                        Return BASE & connName & "/HW TW Segments/" & "Flow"
                    End Function

                    ''' <summary>
                    ''' The two-argument forms below all go through this, so they share the
                    ''' space-joined segment.
                    ''' </summary>
                    Public Shared Function GroupName(meshName As String, connName As String) As String
                        Return BASE & meshName & " " & connName
                    End Function

                    Public Shared Function GroupName(connName As String) As String
                        Return BASE & connName
                    End Function

                    Public Shared Function LeveeBreaching(meshName As String, connName As String) As String
                        Return GroupName(meshName, connName) + "/Levee Breaching"
                    End Function
                    Public Shared Function LeveeBreaching(connName As String) As String
                        Return GroupName(connName) + "/Levee Breaching"
                    End Function
                    Public Shared Function StructureVariables(meshName As String, connName As String) As String
                        Return GroupName(meshName, connName) + "/Structure Variables"
                    End Function
                    Public Shared Function StructureVariables(connName As String) As String
                        Return GroupName(connName) + "/Structure Variables"
                    End Function
                    Public Shared Function BreachingVariables(meshName As String, connName As String) As String
                        Return GroupName(meshName, connName) + "/Breaching Variables"
                    End Function
                    Public Shared Function BreachingVariables(connName As String) As String
                        Return GroupName(connName) + "/Breaching Variables"
                    End Function


                    Public Shared Function WeirVariables(meshName As String, connName As String) As String
                        Return GroupName(meshName, connName) + "/Weir Variables"
                    End Function

                    Public Shared Function WeirVariables(connName As String) As String
                        Return GroupName(connName) + "/Weir Variables"
                    End Function

                    ''' <summary>
                    ''' Here two strings mean connection and culvert group, whereas in the other
                    ''' two-string overloads they mean mesh and connection; the three-argument form
                    ''' is the mesh-based one.
                    ''' </summary>
                    Public Shared Function CulvertGroup(connName As String, cgName As String) As String
                        Return GroupName(connName) & "/Culvert Groups/" & cgName
                    End Function
                    Public Shared Function CulvertGroup(meshName As String, connName As String, cgName As String) As String
                        Return GroupName(meshName, connName) & "/Culvert Groups/" & cgName
                    End Function
                    ''' <summary>
                    ''' Same argument convention as CulvertGroup: the two-string form takes
                    ''' connection then gate group.
                    ''' </summary>
                    Public Shared Function GateGroup(connName As String, ggName As String) As String
                        Return GroupName(connName) & "/Gate Groups/" & ggName
                    End Function
                    Public Shared Function GateGroup(meshName As String, connName As String, ggName As String) As String
                        Return GroupName(meshName, connName) & "/Gate Groups/" & ggName
                    End Function
                End Class
                Public Class StorageAreas
                    ''' <summary>
                    ''' Resolves to ".../Unsteady Time Series/Storage Areas/"; WaterSurface and Flow
                    ''' are single datasets for all areas.
                    ''' </summary>
                    Public Const BASE As String = TimeSeriesOutput.BASE & "Storage Areas/"
                    Public Const WaterSurface As String = BASE & "Water Surface"
                    Public Const Flow As String = BASE & "Flow"

                    Public Shared Function ArbitraryVar(varname As String) As String
                        Return BASE & varname
                    End Function

                    Public Shared Function StorageAreaVariables(saName As String) As String
                        ' Reuses ArbitraryVar with the area name as the segment, so "SA1" gives
                        ' ".../Storage Areas/SA1/Storage Area Variables".
                        Return ArbitraryVar(saName) & "/Storage Area Variables"
                    End Function
                End Class
                Public Class ReferencePoints
                    Public Const BASE As String = TimeSeriesOutput.BASE & "Reference Points/"
                    ''' <summary>
                    ''' A single dataset under the reference-points folder, not one per point.
                    ''' </summary>
                    Public Const WaterSurface As String = BASE & "Water Surface"
                End Class
                Public Class ReferenceLines
                    Public Const BASE As String = TimeSeriesOutput.BASE & "Reference Lines/"
                    Public Const WaterSurface As String = BASE & "Water Surface"
                    Public Const Flow As String = BASE & "Flow"
                    Public Shared Function VariableName(varName As String) As String
                        ' Appends the name directly under the folder with no separator, like
                        ' ArbitraryVar elsewhere.
                        Return BASE & varName
                    End Function
                End Class
                Public Class PumpStations
                    ''' <summary>
                    ''' The stored folder name is "Pumping Stations", not the class name.
                    ''' </summary>
                    Public Const BASE As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.BASE & "Pumping Stations/"

                    Public Shared Function GroupName(lsName As String) As String
                        Return BASE & lsName
                    End Function

                    Public Shared Function StructureVariables(lsName As String) As String
                        Return GroupName(lsName) + "/Structure Variables"
                    End Function
                End Class
            End Class
            Public Class Attributes
                ''' <summary>
                ''' Keys for attributes read at the Unsteady level; each value must match the stored
                ''' key exactly.
                ''' </summary>
                Public Const PlanTitle As String = "Plan Title"
                Public Const ProgramName As String = "Program Name"
                Public Const ProgramVersion As String = "Program Version"
                Public Const ProjectFileName As String = "Project File Name"
                ''' <summary>
                ''' The stored key has no space, unlike the other multi-word keys here.
                ''' </summary>
                Public Const ProjectTitle As String = "ProjectTitle"
                Public Const ShortID As String = "Short ID"
                Public Const SimTimeWindow As String = "Simulation Time Window"
                Public Const TypeOfRun As String = "Type of Run"
            End Class
            Public Class Summary
                ''' <summary>
                ''' Sits beside Output under "Results/Unsteady/", not inside the output blocks.
                ''' </summary>
                Public Const Path As String = "Results/Unsteady/Summary/"
                Public Class Attributes
                    Public Const MaxWSELErrorFP32 As String = "Maximum WSEL Error"
                    Public Const RunTimeWindow As String = "Run Time Window"
                    Public Const Solution As String = "Solution"
                    Public Const TimeSlnWentUnstable As String = "Time Solution Went Unstable"
                    Public Const TimeStampSolnWentUnstable As String = "Time Stamp Solution Went Unstable"
                    Public Const VolAccounting As String = "Vol Accounting"
                    Public Const VolAccounting2DBDry As String = "Vol Accounting 2D Bdry"
                    Public Const VolAccountingCellEnd As String = "Vol Accounting Cell End"
                    Public Const VolAccountingCellStart As String = "Vol Accounting Cell Start"
                    Public Const VolAccountingDSOutflow As String = "Vol Accounting DS Outflow"
                    Public Const VolAccountingErr As String = "Vol Accounting Error"
                    Public Const VolAccountingErrPct As String = "Vol Accounting Error Percentage"
                    Public Const VolAccountingGroundwater As String = "Vol Accounting Groundwater"
                    ''' <summary>
                    ''' The comma and space are part of the stored key.
                    ''' </summary>
                    Public Const VolAccountingLSPumpDiv As String = "Vol Accounting LS, Pump Div"
                    Public Const VolAccountingLatHydro As String = "Vol Accounting Lat Hydro"
                    Public Const VolAccountingUSInflow As String = "Vol Accounting US Inflow"
                End Class
            End Class

        End Class
        Public Class Steady
            ''' <summary>
            ''' Steady paths follow their own literal prefix; nothing here is built from the
            ''' Unsteady constants.
            ''' </summary>
            Public Const Path As String = "Results/Steady/"
            Public Const OutputBlockBase As String = "Results/Steady/Output/Output Blocks/"
            ''' <summary>
            ''' Includes "Steady Profiles/", a level the Unsteady BaseOutput does not have.
            ''' </summary>
            Public Const BaseOutput As String = OutputBlockBase + "Base Output/Steady Profiles/"
            ''' <summary>
            ''' Maps a map type to a cross-section dataset path: Elevation to the water-surface
            ''' path, Flow to the flow path; CrossSections here resolves to Steady.CrossSections.
            ''' </summary>
            Public Shared Function GetDatasetName1D(mt As MapTypes) As String
                Select Case mt
                    Case MapTypes.Elevation
                        Return CrossSections.WaterSurface
                    Case MapTypes.Flow
                        Return CrossSections.Flow
                    Case Else
                        ' Any other map type throws, so callers must only pass Elevation or Flow.
                        Throw New NotImplementedException
                End Select
            End Function
            ''' <summary>
            ''' Only Elevation has a storage-area path; every other map type throws
            ''' NotImplementedException.
            ''' </summary>
            Public Shared Function GetDatasetNameSA(mt As MapTypes) As String
                Select Case mt
                    Case MapTypes.Elevation
                        Return StorageAreas.WaterSurface
                    Case Else
                        Throw New NotImplementedException
                End Select
            End Function
            Public Class CrossSections
                ''' <summary>
                ''' Resolves to "Results/Steady/Output/Output Blocks/Base Output/Steady
                ''' Profiles/Cross Sections/".
                ''' </summary>
                Public Const BASE As String = Steady.BaseOutput & "Cross Sections/"
                ''' <summary>
                ''' Private, so the subfolder is reachable only through the public constants built
                ''' on it.
                ''' </summary>
                Private Const AdditionalVarFolder As String = BASE & "Additional Variables/"

                Public Const LeftEncroachmentStations As String = AdditionalVarFolder & "Encroachment Station Left"
                Public Const RightEncroachmentStations As String = AdditionalVarFolder & "Encroachment Station Right"
                Public Const HydraulicDepthTotal As String = AdditionalVarFolder & "Hydraulic Depth Total"
                Public Const HydraulicDepthChannel As String = AdditionalVarFolder & "Hydraulic Depth Channel"
                Public Const VelocityTotal As String = AdditionalVarFolder & "Velocity Total"
                Public Const VelocityChannel As String = AdditionalVarFolder & "Velocity Channel"
                Public Const TopWidthTotal As String = AdditionalVarFolder & "Top Width Total"
                Public Const TopWidthChannel As String = AdditionalVarFolder & "Top Width Channel"
                Public Const ManningNTotal As String = AdditionalVarFolder & "Manning n Total"
                Public Const ManningNChannel As String = AdditionalVarFolder & "Manning n Channel"
                Public Const WettedPerimeterTotal As String = AdditionalVarFolder & "Wetted Perimeter Total"
                Public Const WettedPerimeterChannel As String = AdditionalVarFolder & "Wetted Perimeter Channel"
                Public Const HydraulicRadiusTotal As String = AdditionalVarFolder & "Hydraulic Radius Total"
                Public Const HydraulicRadiusChannel As String = AdditionalVarFolder & "Hydraulic Radius Channel"
                Public Const EGSlope As String = AdditionalVarFolder & "EG Slope"
                Public Const MaximumDepthTotal As String = AdditionalVarFolder & "Maximum Depth Total"
                ''' <summary>
                ''' Water surface and flow sit directly under BASE, not in the additional-variables
                ''' subfolder.
                ''' </summary>
                Public Const WaterSurface As String = BASE & "Water Surface"
                Public Const Flow As String = BASE & "Flow"
            End Class
            Public Class StorageAreas
                Public Const BASE As String = Steady.BaseOutput & "Storage Areas/"
                ''' <summary>
                ''' The only storage-area path defined for steady results.
                ''' </summary>
                Public Const WaterSurface As String = BASE & "Water Surface"
            End Class
            Public Class Summary
                ''' <summary>
                ''' Like the unsteady summary, this sits beside Output rather than inside it.
                ''' </summary>
                Public Const Path As String = "Results/Steady/Summary/"
            End Class
            Public Class Output
                Public Const Path As String = "Results/Steady/Output/"
            End Class
        End Class
        Public Class Quasi
            Public Const Path As String = "Results/Sediment/"
            ''' <summary>
            ''' Sediment results live under "Results/Sediment/", separate from the unsteady tree.
            ''' </summary>
            Public Const BaseOutput As String = "Results/Sediment/Output Blocks/Sediment/Sediment Time Series/"
            ''' <summary>
            ''' No trailing slash, unlike OutputBlockBase in the other classes, so a "/" must be
            ''' added before appending.
            ''' </summary>
            Public Const OutputBlockBase As String = "Results/Sediment/Output Blocks"
            Public Class CrossSections
                Public Const BASE As String = BaseOutput + "Cross Sections/"

                Public Shared Function GetDataset(dsetName As String) As String
                    ' Appends the name directly after "Cross Sections/"; the three helpers below
                    ' pass fixed leaf names through here.
                    Return BASE & dsetName
                End Function
                Public Shared Function GetFlowDataset() As String
                    Return GetDataset("Flow")
                End Function
                Public Shared Function GetWSELDataset() As String
                    Return GetDataset("Water Surface")
                End Function
                Public Shared Function GetVelocityDataset() As String
                    Return GetDataset("Velocity")
                End Function
            End Class
        End Class
        Public Class UnsteadySedimentBed
            Public Const Path As String = "Results/Unsteady/"
            ''' <summary>
            ''' Relative: Path &amp; OutputBlockBase gives "Results/Unsteady/Output/Output Blocks/",
            ''' the prefix BaseOutput spells out in full.
            ''' </summary>
            Public Const OutputBlockBase As String = "Output/Output Blocks/"
            Public Const BaseOutput As String = "Results/Unsteady/Output/Output Blocks/Sediment Bed/"
            Public Class TimeSeriesOutput
                Public Const BASE As String = BaseOutput + "Unsteady Time Series/"
                Public Class FlowAreas
                    ''' <summary>
                    ''' Resolves to "Results/Unsteady/Output/Output Blocks/Sediment Bed/Unsteady
                    ''' Time Series/2D Flow Areas/".
                    ''' </summary>
                    Public Const BASE As String = UnsteadySedimentBed.TimeSeriesOutput.BASE + "2D Flow Areas/"
                    Public Shared Function GetDataset(meshName As String, dsetName As String) As String
                        ' Builds BASE, mesh, "/" and dataset name; with + on strings this is plain
                        ' concatenation.
                        Return BASE + meshName + "/" + dsetName
                    End Function
                End Class
            End Class
        End Class
        Public Class UnsteadySediment
            Public Const Path As String = "Results/Unsteady/"
            ''' <summary>
            ''' Same shape as Quasi but rooted under "Results/Unsteady/" instead of
            ''' "Results/Sediment/".
            ''' </summary>
            Public Const BaseOutput As String = "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series/"
            Public Class CrossSections
                Public Const BASE As String = BaseOutput + "Cross Sections/"

                ''' <summary>
                ''' Same append-and-helpers pattern as Quasi.CrossSections, over this class's
                ''' prefix.
                ''' </summary>
                Public Shared Function GetDataset(dsetName As String) As String
                    Return BASE & dsetName
                End Function
                Public Shared Function GetFlowDataset() As String
                    Return GetDataset("Flow")
                End Function
                Public Shared Function GetWSELDataset() As String
                    Return GetDataset("Water Surface")
                End Function
                Public Shared Function GetVelocityDataset() As String
                    Return GetDataset("Velocity")
                End Function
            End Class
        End Class

        Public Class Uncertainty
            ''' <summary>
            ''' A Shared field, not a Const, and without a trailing slash, so the "/" is supplied by
            ''' the path built from it.
            ''' </summary>
            Private Shared BASE As String = "Results/Uncertainty Analysis"
            ''' <summary>
            ''' Shared field initializers run in declaration order, so this depends on BASE being
            ''' declared above it; being a field, a runtime assignment changes it for every reader.
            ''' </summary>
            Public Shared CrossSections As String = BASE & "/Cross Sections"
        End Class
    End Class
End Namespace
