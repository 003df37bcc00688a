Namespace Names
    ''' <summary>
    ''' Dataset names in a results post-process file (written by PostProcessor, read by the
    ''' renderers): per-profile extremes for cross sections, and per 2D flow area.
    ''' </summary>
    Public Class PostProcessDatasets
        ''' <summary>
        ''' Root of every name here; each nested Path ends with "/", so names join by plain
        ''' concatenation, e.g. CrossSections.MaxDV becomes "Post Process/Profile/Cross
        ''' Sections/Maximum Depth Velocity".
        ''' </summary>
        Public Const Path As String = "Post Process/"

        Public Class Profile
            ''' <summary>
            ''' Qualified with PostProcessDatasets because inside Profile a bare Path would refer to
            ''' this constant itself.
            ''' </summary>
            Public Const Path As String = PostProcessDatasets.Path + "Profile/"

            Public Class CrossSections
                ''' <summary>
                ''' Profile is named explicitly for the same reason; the bare Path in the constants
                ''' below resolves to this CrossSections.Path.
                ''' </summary>
                Public Const Path As String = Profile.Path + "Cross Sections/"
                Public Const MaxDV As String = Path + "Maximum Depth Velocity"
                Public Const MinDV As String = Path + "Minimum Depth Velocity"
                Public Const MaxDVSq As String = Path + "Maximum Depth Velocity^2"
                Public Const MinDVSq As String = Path + "Minimum Depth Velocity^2"
                Public Const MaxShear As String = Path + "Maximum Shear Stress"
                Public Const MinShear As String = Path + "Minimum Shear Stress"
            End Class

            ''' <summary>
            ''' Each name is that of a 2D flow area; the array forms give one name per area.
            ''' </summary>
            Public Class FlowAreas
                ''' <summary>
                ''' Gives "Post Process/Profile/2D Flow Areas/"; area names are added under it by
                ''' Named.
                ''' </summary>
                Public Const Path As String = Profile.Path + "2D Flow Areas/"

                ''' <summary>
                ''' Inserts the area name as given, with no escaping, so area "Upper" and variable
                ''' "Hydraulic Area" give "Post Process/Profile/2D Flow Areas/Upper/Hydraulic Area".
                ''' </summary>
                Private Shared Function Named(area As String, variable As String) As String
                    Return Path + area + "/" + variable
                End Function

                Public Shared Function HydraulicArea(area As String) As String
                    Return Named(area, "Hydraulic Area")
                End Function
                Public Shared Function HydraulicDepth(area As String) As String
                    Return Named(area, "Hydraulic Depth")
                End Function
                Public Shared Function HydraulicRadius(area As String) As String
                    Return Named(area, "Hydraulic Radius")
                End Function
                ''' <summary>
                ''' The variable strings from here on match the last segment of the CrossSections
                ''' names, so a flow-area name differs from its cross-section counterpart only in
                ''' the path before it.
                ''' </summary>
                Public Shared Function MaxDV(area As String) As String
                    Return Named(area, "Maximum Depth Velocity")
                End Function
                Public Shared Function MinDV(area As String) As String
                    Return Named(area, "Minimum Depth Velocity")
                End Function
                Public Shared Function MaxDVSq(area As String) As String
                    Return Named(area, "Maximum Depth Velocity^2")
                End Function
                Public Shared Function MinDVSq(area As String) As String
                    Return Named(area, "Minimum Depth Velocity^2")
                End Function
                Public Shared Function MaxShear(area As String) As String
                    Return Named(area, "Maximum Shear Stress")
                End Function
                Public Shared Function MinShear(area As String) As String
                    Return Named(area, "Minimum Shear Stress")
                End Function

                ''' <summary>
                ''' One name per area, in the input order; an empty sequence gives an empty list.
                ''' Since a is a String, the lambda calls the single-area overload.
                ''' </summary>
                Public Shared Function HydraulicRadius(areas As IEnumerable(Of String)) As List(Of String)
                    Return areas.Select(Function(a) HydraulicRadius(a)).ToList()
                End Function
                ''' <summary>
                ''' Same pattern as HydraulicRadius, using the single-area MaxShear.
                ''' </summary>
                Public Shared Function MaxShear(areas As IEnumerable(Of String)) As List(Of String)
                    Return areas.Select(Function(a) MaxShear(a)).ToList()
                End Function
                Public Shared Function MinShear(areas As IEnumerable(Of String)) As List(Of String)
                    Return areas.Select(Function(a) MinShear(a)).ToList()
                End Function
            End Class
        End Class
    End Class
End Namespace
