''' <summary>
''' Builds a fixed catalog of shared CulvertScaleNumber entries when the class is first used; each
''' entry gets a description string and a small integer. The entries fall into runs separated by
''' blank lines, and most runs number their entries from 1. The same integer therefore recurs across
''' runs: for example, 1 appears on Headwall, ASmallBevel and SmoothTaperedInletThroat. Callers
''' should select an entry by its field, not by its number. Fields with identical descriptions, such
''' as Projecting1 and Projecting3, differ only in the integer, and their name suffix matches it.
''' </summary>
Public Class CulvertScaleNumbers

    ''' <summary>
    ''' Three entrance variants numbered 1 to 3. Each of these numbers appears again in later runs.
    ''' </summary>
    Public Shared SquareEdgeEntranceWHW As CulvertScaleNumber = New CulvertScaleNumber("Square edge entrance with headwall", 1)
    Public Shared GrooveEndEntranceWHW As CulvertScaleNumber = New CulvertScaleNumber("Groove end entrance with headwall", 2)
    Public Shared GrooveEndEntrancePPFF As CulvertScaleNumber = New CulvertScaleNumber("Groove end entrance; pipe projecting from fill", 3)



    ''' <summary>
    ''' PipeProjectingFromFill gets 3, the same number as GrooveEndEntrancePPFF, so the integer
    ''' alone cannot tell the two apart.
    ''' </summary>
    Public Shared Headwall As CulvertScaleNumber = New CulvertScaleNumber("Headwall", 1)
    Public Shared MiteredToConformToSlope As CulvertScaleNumber = New CulvertScaleNumber("Mitered to conform to slope", 2)
    Public Shared PipeProjectingFromFill As CulvertScaleNumber = New CulvertScaleNumber("Pipe projecting from fill", 3)
    ''' <summary>
    ''' The bevel pair starts again at 1. The b/D, a/D, c/D and d/D ratios appear only inside the
    ''' description text, because the constructor receives no other numbers.
    ''' </summary>
    Public Shared ASmallBevel As CulvertScaleNumber = New CulvertScaleNumber("A Small bevel; b/D=0.042;a/D=0.063;c/D=0.042;d/D=0.083", 1)
    Public Shared BLargeBevel As CulvertScaleNumber = New CulvertScaleNumber("B Large bevel' b/D=0.083; a/D=0.125;c/D=0.042;d/D=0.125", 2)

    ''' <summary>
    ''' A smooth/rough pair numbered 1 and 2. The two entries differ only in the first word of the
    ''' description.
    ''' </summary>
    Public Shared SmoothTaperedInletThroat As CulvertScaleNumber = New CulvertScaleNumber("Smooth tapered inlet throat", 1)
    Public Shared RoughTaperedInletThroat As CulvertScaleNumber = New CulvertScaleNumber("Rough tapered inlet throat", 2)


    ''' <summary>
    ''' Three tapered-inlet edge variants numbered 1 to 3.
    ''' </summary>
    Public Shared TaperedInletBeveledEdges As CulvertScaleNumber = New CulvertScaleNumber("Tapered inlet; Beveled edges", 1)
    Public Shared TaperedInletSquareEdges As CulvertScaleNumber = New CulvertScaleNumber("Tapered inlet; Square edges", 2)
    Public Shared TaperedInletThinEdgeProjecting As CulvertScaleNumber = New CulvertScaleNumber("Tapered inlet; Thin edge projecting", 3)

    ''' <summary>
    ''' Wingwall flare ranges numbered 1 to 3, with the angles given only in the text.
    ''' </summary>
    Public Shared WingwallFlared30To75Deg As CulvertScaleNumber = New CulvertScaleNumber("Wingwall flared 30 to 75 deg.", 1)
    Public Shared WingwallFlared90Or15Deg As CulvertScaleNumber = New CulvertScaleNumber("Wingwall flared 90 or 15 deg.", 2)
    Public Shared WingwallFlared0Deg As CulvertScaleNumber = New CulvertScaleNumber("Wingwall flared 0 deg. (sides extended straight)", 3)
    ''' <summary>
    ''' The numbering starts again at 1. The top edge bevel is written as a fraction of D inside the
    ''' description, for example 0.043D.
    ''' </summary>
    Public Shared FortyfiveDegWingwallFlare As CulvertScaleNumber = New CulvertScaleNumber("45 deg Wingwall flare; inlet top edge bevel=0.043D", 1)
    Public Shared WingwallFlared18To33Deg As CulvertScaleNumber = New CulvertScaleNumber("Wingwall flared 18 to 33.7 deg.; inlet top edge bevel=0.083D", 2)


    ''' <summary>
    ''' Edge treatment sizes such as 3/4 inch and 1/2 inch exist only as text; the integers 1 to 3
    ''' carry no size.
    ''' </summary>
    Public Shared InletEdgesChamfered As CulvertScaleNumber = New CulvertScaleNumber("Inlet edges chamfered 3/4 inch", 1)
    Public Shared InletEdgesBeveledHalfInch As CulvertScaleNumber = New CulvertScaleNumber("Inlet edges beveled 1/2 inch at 45 degrees (1:1)", 2)
    Public Shared InletEdgesBeveled1Inch As CulvertScaleNumber = New CulvertScaleNumber("Inlet edges beveled 1 in/ft at 33.7 degrees (1:1.5)", 3)

    ''' <summary>
    ''' The integers run 1 to 4 in this group. HeawallSkewed10To45Deg takes 4, which only the pair
    ''' at SquareEdges90DegreesHW also reaches.
    ''' </summary>
    Public Shared HeadwallSkewed45DegInletChamfered As CulvertScaleNumber = New CulvertScaleNumber("Headwall skewed 45 deg.; inlet edges chamfered 3/4 inch", 1)
    Public Shared HeadwallSkewed30Deg As CulvertScaleNumber = New CulvertScaleNumber("Headwall skewed 30 deg.; inlet edges chamfered 3/4 inch", 2)
    Public Shared HeadwallSkewed15Deg As CulvertScaleNumber = New CulvertScaleNumber("Headwall skewed 15 deg.; inlet edges chamfered 3/4 inch", 3)
    Public Shared HeawallSkewed10To45Deg As CulvertScaleNumber = New CulvertScaleNumber("Headwall skewed 10 to 45 deg.; inlet edges beveled", 4)

    ''' <summary>
    ''' Three flared-wingwall entries numbered 1 to 3. Their slope ratios, such as 3:1, appear only
    ''' in the text.
    ''' </summary>
    Public Shared WingwallsFlared45Deg As CulvertScaleNumber = New CulvertScaleNumber("Wingwalls flared 45 deg. (1:1); inlet not skewed", 1)
    Public Shared WingwallsFlared18Deg3To1 As CulvertScaleNumber = New CulvertScaleNumber("Wingwalls flared 18.4 deg. (3:1); inlet not skewed", 2)
    Public Shared WingwallsFlared18Deg1To1 As CulvertScaleNumber = New CulvertScaleNumber("Wingwalls flared 18.4 deg. (1:1); inlet skewed 30 degrees", 3)

    ''' <summary>
    ''' A second run of flared wingwalls numbered 1 to 3, with bevels given as fractions of D in the
    ''' text.
    ''' </summary>
    Public Shared WingwallsFlared45TopEdgeBezel As CulvertScaleNumber = New CulvertScaleNumber("Wingwalls flared 45 deg. (1:1); inlet top edge bevel=0.042D", 1)
    Public Shared WingwallsFlared33Deg As CulvertScaleNumber = New CulvertScaleNumber("Wingwalls flared 33.7 deg. (1.5:1); inlet top edge bevel=0.083D", 2)
    Public Shared WingwallsFlared18DegInletTopEdgeBez As CulvertScaleNumber = New CulvertScaleNumber("Wingwalls flared 18.4 deg. (3:1); inlet top edge bevel=0.083D", 3)

    ''' <summary>
    ''' ThinWallProjecting3 has the same description as ThinWallProjecting2 further down; only the
    ''' integer differs.
    ''' </summary>
    Public Shared NinetyDegreeHeadwall As CulvertScaleNumber = New CulvertScaleNumber("90 degree headwall", 1)
    Public Shared ThickWallProjecting As CulvertScaleNumber = New CulvertScaleNumber("Thick wall projecting", 2)
    Public Shared ThinWallProjecting3 As CulvertScaleNumber = New CulvertScaleNumber("Thin wall projecting", 3)


    ''' <summary>
    ''' TaperedInletThroat stands alone with number 1.
    ''' </summary>
    Public Shared TaperedInletThroat As CulvertScaleNumber = New CulvertScaleNumber("Tapered inlet throat", 1)
    ''' <summary>
    ''' The side-tapered pair uses the same less/more favorable wording as the slope-tapered pair
    ''' below. Both pairs are numbered 1 and 2.
    ''' </summary>
    Public Shared SideTaperedLessFavorable As CulvertScaleNumber = New CulvertScaleNumber("Side tapered; Less favorable edges", 1)
    Public Shared SideTaperedMoreFavorable As CulvertScaleNumber = New CulvertScaleNumber("Side tapered; More favorable edges", 2)

    Public Shared SlopeTaperedLessFavorable As CulvertScaleNumber = New CulvertScaleNumber("Slope tapered; Less favorable edges", 1)
    Public Shared SlopeTaperedMoreFavorable As CulvertScaleNumber = New CulvertScaleNumber("Slope tapered; More favorable edges", 2)

    ''' <summary>
    ''' This pair starts at 2 rather than 1. Its name suffixes, 2 and 3, follow the integers.
    ''' </summary>
    Public Shared MiteredToSlope2 As CulvertScaleNumber = New CulvertScaleNumber("Mitered to slope", 2)
    Public Shared Projecting3 As CulvertScaleNumber = New CulvertScaleNumber("Projecting", 3)

    ''' <summary>
    ''' Projecting1 repeats the description of Projecting3 but carries 1.
    ''' </summary>
    Public Shared Projecting1 As CulvertScaleNumber = New CulvertScaleNumber("Projecting", 1)
    Public Shared NoBeveles As CulvertScaleNumber = New CulvertScaleNumber("No bevels", 2)
    Public Shared ThirtyThreeDegBevels As CulvertScaleNumber = New CulvertScaleNumber("33.7 degree bevels", 3)


    ''' <summary>
    ''' Square and grooved end variants numbered 1 to 3.
    ''' </summary>
    Public Shared SquareEdgeWithHeadwall As CulvertScaleNumber = New CulvertScaleNumber("Square edge with headwall", 1)
    Public Shared GroovedEndWithHeadwall As CulvertScaleNumber = New CulvertScaleNumber("Grooved end with headwall", 2)
    Public Shared GroovedEndProjecting As CulvertScaleNumber = New CulvertScaleNumber("Grooved end projecting", 3)

    ''' <summary>
    ''' MiteredToSlope1 repeats the text of MiteredToSlope2 with number 1. This pair takes 1 and 2,
    ''' and the next pair continues with 3 and 4.
    ''' </summary>
    Public Shared MiteredToSlope1 As CulvertScaleNumber = New CulvertScaleNumber("Mitered to slope", 1)
    Public Shared ThinWallProjecting2 As CulvertScaleNumber = New CulvertScaleNumber("Thin wall projecting", 2)

    Public Shared SquareEdges90DegreesHW As CulvertScaleNumber = New CulvertScaleNumber("Square edges; 90 Degree headwall", 3)
    Public Shared BeveledEdges90DegreesHW As CulvertScaleNumber = New CulvertScaleNumber("Beveled edges; 90 Degree headwall", 4)

    ''' <summary>
    ''' Wing wall angles of 0, 45 and 90 degrees are numbered 1 to 3 in ascending angle order.
    ''' </summary>
    Public Shared ZeroDegreeWingWallAngle As CulvertScaleNumber = New CulvertScaleNumber("0 degree wing wall angle", 1)
    Public Shared FortyFiveDegreeWingWallAngle As CulvertScaleNumber = New CulvertScaleNumber("45 degree wing wall angle", 2)
    Public Shared NinetyDegreeWingWallAngle As CulvertScaleNumber = New CulvertScaleNumber("90 degree wing wall angle", 3)

End Class
