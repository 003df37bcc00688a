''' <summary>
''' Builds fixed lookup tables that pair integer category codes with display colors and names, in
''' four separate lists, and merges three of them into one name-to-color map. Each list function
''' builds and returns a new list on every call, so a caller can change its result without affecting
''' later calls; GetGlobalNameColorMap relies on this when it appends to the first list it gets.
''' Every color comes from the three-argument Color.FromArgb, so every entry is fully opaque,
''' including code 0 "NoData". Colors repeat within and across lists, so a color alone cannot be
''' mapped back to a single code or name.
''' </summary>
Public Class LandCoverCategories

    ''' <summary>
    ''' Returns 21 entries in ascending code order, from 0 to 95. The codes are sparse (0, 11, 12,
    ''' 21, ...), so a code is not a list index, and lookups must match on the code itself.
    ''' </summary>
    Public Shared Function NLCD2011Categories() As List(Of LandCoverCategory)
        ' The same code means different things in different lists. For example, 11 is "Open Water"
        ' here, "Residential" in AndersonLevel2Categories and "Mixed Forest" in CCAPCategories, so
        ' a code only has meaning together with the list it came from.
        Return New List(Of LandCoverCategory) From {
                     New LandCoverCategory(0, Color.FromArgb(&H0, &H0, &H0), "NoData"),
                     New LandCoverCategory(11, Color.FromArgb(&H54, &H75, &HA8), "Open Water"),
                     New LandCoverCategory(12, Color.FromArgb(&HFF, &HFF, &HFF), "Perennial Ice/Snow"),
                     New LandCoverCategory(21, Color.FromArgb(&HE8, &HD1, &HD1), "Developed, Open Space"),
                     New LandCoverCategory(22, Color.FromArgb(&HE2, &H9E, &H8C), "Developed, Low Intensity"),
                     New LandCoverCategory(23, Color.FromArgb(&HFF, &H0, &H0), "Developed, Medium Intensity"),
                     New LandCoverCategory(24, Color.FromArgb(&HB5, &H0, &H0), "Developed, High Intensity"),
                     New LandCoverCategory(31, Color.FromArgb(&HD2, &HCD, &HC0), "Barren Land Rock/Sand/Clay"),
                     New LandCoverCategory(41, Color.FromArgb(&H85, &HC7, &H7E), "Deciduous Forest"),
                     New LandCoverCategory(42, Color.FromArgb(&H38, &H81, &H4E), "Evergreen Forest"),
                     New LandCoverCategory(43, Color.FromArgb(&HD4, &HE7, &HB0), "Mixed Forest"),
                     New LandCoverCategory(51, Color.FromArgb(&HAF, &H96, &H3C), "Dwarf Scrub"),
                     New LandCoverCategory(52, Color.FromArgb(&HDC, &HCA, &H8F), "Shrub/Scrub"),
                     New LandCoverCategory(71, Color.FromArgb(&HFD, &HE9, &HAA), "Grassland/Herbaceous"),
                     New LandCoverCategory(72, Color.FromArgb(&HD1, &HD1, &H82), "Sedge/Herbaceous"),
                     New LandCoverCategory(73, Color.FromArgb(&HA3, &HCC, &H51), "Lichens"),
                     New LandCoverCategory(74, Color.FromArgb(&H82, &HBA, &H9E), "Moss"),
                     New LandCoverCategory(81, Color.FromArgb(&HFB, &HF6, &H5D), "Pasture/Hay"),
                     New LandCoverCategory(82, Color.FromArgb(&HCA, &H91, &H46), "Cultivated Crops"),
                     New LandCoverCategory(90, Color.FromArgb(&HC8, &HE6, &HF8), "Woody Wetlands"),
                     New LandCoverCategory(95, Color.FromArgb(&H64, &HB3, &HCB), "Emergent Herbaceous Wetlands")}
    End Function

    ''' <remarks>
    ''' Listed FROM: <see href="https://landcover.usgs.gov/documents/Anderson_Level_I_and_II.pdf"/> (See: <see href="https://landcover.usgs.gov/documents/Anderson_Level_I_and_II.pdf#page=2"/>)
    ''' </remarks>
    Public Shared Function AndersonLevel2Categories() As List(Of LandCoverCategory)
        ' Returns 38 entries in ascending code order. Several codes share one color: 51 through 54
        ' are all the same blue, 71 through 77 share one grey, and 91 and 92 are both white, so a
        ' map drawn from this list shows each of those groups as one color. Code 14 uses the same
        ' black as 0 "NoData", so those two look alike on a map.
        Return New List(Of LandCoverCategory) From {
                     New LandCoverCategory(0, Color.FromArgb(&H0, &H0, &H0), "NoData"),
                     New LandCoverCategory(11, Color.FromArgb(&HE2, &H9E, &H8C), "Residential"),
                     New LandCoverCategory(12, Color.FromArgb(&HFF, &H0, &H0), "Commercial and services"),
                     New LandCoverCategory(13, Color.FromArgb(&HB5, &H0, &H0), "Industrial"),
                     New LandCoverCategory(14, Color.FromArgb(&H0, &H0, &H0), "Transportation, communication, utilities"),
                     New LandCoverCategory(15, Color.FromArgb(&HB5, &H0, &H0), "Industrial and commercial complexes"),
                     New LandCoverCategory(16, Color.FromArgb(&HE2, &H9E, &H8C), "Mixed urban or built-up land"),
                     New LandCoverCategory(17, Color.FromArgb(&HE8, &HD1, &HD1), "Other urban or built-up land"),
                     New LandCoverCategory(21, Color.FromArgb(&HFB, &HF6, &H5D), "Cropland and pasture"),
                     New LandCoverCategory(22, Color.FromArgb(&HCA, &H91, &H46), "Orchards, groves, vineyards, nurseries, and ornamental horticultural"),
                     New LandCoverCategory(23, Color.FromArgb(&HFB, &HF6, &H5D), "Confined feeding operations"),
                     New LandCoverCategory(24, Color.FromArgb(&HE1, &HC8, &H50), "Other agricultural land"),
                     New LandCoverCategory(31, Color.FromArgb(&HFD, &HE9, &HAA), "Herbaceous rangeland"),
                     New LandCoverCategory(32, Color.FromArgb(&HDC, &HCA, &H8F), "Shrub and brush rangeland"),
                     New LandCoverCategory(33, Color.FromArgb(&HEB, &HD2, &H9B), "Mixed rangeland"),
                     New LandCoverCategory(41, Color.FromArgb(&H85, &HC7, &H7E), "Deciduous forest land"),
                     New LandCoverCategory(42, Color.FromArgb(&H38, &H81, &H4E), "Evergreen forest land"),
                     New LandCoverCategory(43, Color.FromArgb(&HD4, &HE7, &HB0), "Mixed forest land"),
                     New LandCoverCategory(51, Color.FromArgb(&H54, &H75, &HA8), "Streams and canals"),
                     New LandCoverCategory(52, Color.FromArgb(&H54, &H75, &HA8), "Lakes"),
                     New LandCoverCategory(53, Color.FromArgb(&H54, &H75, &HA8), "Reservoirs"),
                     New LandCoverCategory(54, Color.FromArgb(&H54, &H75, &HA8), "Bays and estuaries"),
                     New LandCoverCategory(61, Color.FromArgb(&HC8, &HE6, &HF8), "Forested wetland"),
                     New LandCoverCategory(62, Color.FromArgb(&H64, &HB3, &HD5), "Nonforested wetland"),
                     New LandCoverCategory(71, Color.FromArgb(&HD2, &HCD, &HC0), "Dry salt flats"),
                     New LandCoverCategory(72, Color.FromArgb(&HD2, &HCD, &HC0), "Beaches"),
                     New LandCoverCategory(73, Color.FromArgb(&HD2, &HCD, &HC0), "Sandy areas not beaches"),
                     New LandCoverCategory(74, Color.FromArgb(&HD2, &HCD, &HC0), "Bare exposed rock"),
                     New LandCoverCategory(75, Color.FromArgb(&HD2, &HCD, &HC0), "Strip mines, quarries, gravel pits"),
                     New LandCoverCategory(76, Color.FromArgb(&HD2, &HCD, &HC0), "Transitional areas"),
                     New LandCoverCategory(77, Color.FromArgb(&HD2, &HCD, &HC0), "Mixed Barren Land"),
                     New LandCoverCategory(81, Color.FromArgb(&HAA, &HBA, &H9E), "Shrub and brush tundra"),
                     New LandCoverCategory(82, Color.FromArgb(&H82, &HD2, &H9E), "Herbaceous tundra"),
                     New LandCoverCategory(83, Color.FromArgb(&HD2, &HCD, &HC0), "Bare ground"),
                     New LandCoverCategory(84, Color.FromArgb(&H82, &HBA, &HDC), "Wet tundra"),
                     New LandCoverCategory(85, Color.FromArgb(&H82, &HBA, &H9E), "Mixed tundra"),
                     New LandCoverCategory(91, Color.FromArgb(&HFF, &HFF, &HFF), "Perennial snowfields"),
                     New LandCoverCategory(92, Color.FromArgb(&HFF, &HFF, &HFF), "Glaciers")
                    }
    End Function

    ''' <summary>
    ''' Returns 26 entries covering every code from 0 to 25, but not in code order. Codes 20, 24 and
    ''' 25 come right after 12 and before 13, so the list position of an entry differs from its
    ''' code. Code must not assume that index v holds code v, or that the list is sorted.
    ''' </summary>
    Public Shared Function CCAPCategories() As List(Of LandCoverCategory)
        ' Both 0 "NoData" and 1 "Unclassified" are black. Names shared with the NLCD list, such as
        ' "Open Water", carry different colors here, which matters for which color the merged map
        ' keeps.
        Return New List(Of LandCoverCategory) From {
                     New LandCoverCategory(0, Color.FromArgb(&H0, &H0, &H0), "NoData"),
                     New LandCoverCategory(1, Color.FromArgb(&H0, &H0, &H0), "Unclassified"),
                     New LandCoverCategory(2, Color.FromArgb(&HFF, &HFF, &HFF), "Developed - High Intensity"),
                     New LandCoverCategory(3, Color.FromArgb(&HC2, &HC2, &HC2), "Developed - Medium Intensity"),
                     New LandCoverCategory(4, Color.FromArgb(&H97, &H97, &H97), "Developed - Low Intensity"),
                     New LandCoverCategory(5, Color.FromArgb(&HCC, &HCC, &H0), "Developed - Open Space"),
                     New LandCoverCategory(6, Color.FromArgb(&H54, &H21, &H0), "Cultivated Crops"),
                     New LandCoverCategory(7, Color.FromArgb(&HC1, &HA0, &H4F), "Pasture/Hay"),
                     New LandCoverCategory(8, Color.FromArgb(&HF2, &HBA, &H87), "Grassland/Herbaceous"),
                     New LandCoverCategory(9, Color.FromArgb(&H0, &HF2, &H0), "Deciduous Forest"),
                     New LandCoverCategory(10, Color.FromArgb(&H0, &H3A, &H0), "Evergreen Forest"),
                     New LandCoverCategory(11, Color.FromArgb(&H7, &HA0, &H3A), "Mixed Forest"),
                     New LandCoverCategory(12, Color.FromArgb(&H6D, &H6D, &H0), "Scrub/Shrub"),
                     New LandCoverCategory(20, Color.FromArgb(&HF2, &HF2, &H0), "Barren Land"),
                     New LandCoverCategory(24, Color.FromArgb(&HF9, &HD1, &H0), "Tundra"),
                     New LandCoverCategory(25, Color.FromArgb(&HAA, &HF9, &HEF), "Perennial Ice/Snow"),
                     New LandCoverCategory(13, Color.FromArgb(&H0, &H5B, &H5B), "Palustrine Forested Wetland"),
                     New LandCoverCategory(14, Color.FromArgb(&HF2, &H6D, &HF8), "Palustrine Scrub/Shrub Wetland"),
                     New LandCoverCategory(15, Color.FromArgb(&HF2, &H0, &HF2), "Palustrine Emergent Wetland"),
                     New LandCoverCategory(16, Color.FromArgb(&H3D, &H0, &H3D), "Estuarine Forested Wetland"),
                     New LandCoverCategory(17, Color.FromArgb(&H6D, &H0, &H6D), "Estuarine Scrub/Shrub Wetland"),
                     New LandCoverCategory(18, Color.FromArgb(&HAF, &H0, &HAF), "Estuarine Emergent Wetland"),
                     New LandCoverCategory(19, Color.FromArgb(&H0, &HF2, &HF2), "Unconsolidated Shore"),
                     New LandCoverCategory(21, Color.FromArgb(&H0, &H0, &H77), "Open Water"),
                     New LandCoverCategory(22, Color.FromArgb(&H0, &H0, &HF2), "Palustrine Aquatic Bed"),
                     New LandCoverCategory(23, Color.FromArgb(&H66, &H75, &HDB), "Estuarine Aquatic Bed")
                    }
    End Function


    ''' <summary>
    ''' Returns 36 entries: 0 "NoData" plus 35 large, non-contiguous codes, each with a short symbol
    ''' as its name. After the first two entries, the codes run largest-first with gaps (for
    ''' example, 568338 and 568339 are absent). This list is not part of GetGlobalNameColorMap.
    ''' </summary>
    Public Shared Function SoilCategories() As List(Of LandCoverCategory)
        ' Many symbols share colors. LoD2 through LoB2 and Gs all use the same grey, for example,
        ' so a map drawn from this list cannot tell those codes apart by color.
        Return New List(Of LandCoverCategory) From {
             New LandCoverCategory(0, Color.FromArgb(&H0, &H0, &H0), "NoData"),
             New LandCoverCategory(1908238, Color.FromArgb(&HE2, &H9E, &H8C), "W"),
             New LandCoverCategory(2108778, Color.FromArgb(&HDC, &HCA, &H8F), "GP"),
             New LandCoverCategory(568346, Color.FromArgb(&HFD, &HE9, &HAA), "RpF2"),
             New LandCoverCategory(568345, Color.FromArgb(&HDC, &HCA, &H8F), "RpE2"),
             New LandCoverCategory(568344, Color.FromArgb(&HEB, &HD2, &H9B), "Mx"),
             New LandCoverCategory(568343, Color.FromArgb(&H85, &HC7, &H7E), "MnF2"),
             New LandCoverCategory(568342, Color.FromArgb(&H38, &H81, &H4E), "MlF3"),
             New LandCoverCategory(568341, Color.FromArgb(&HD4, &HE7, &HB0), "MlF2"),
             New LandCoverCategory(568340, Color.FromArgb(&H54, &H75, &HA8), "MeC3"),
             New LandCoverCategory(568337, Color.FromArgb(&H54, &H75, &HA8), "LoE3"),
             New LandCoverCategory(568336, Color.FromArgb(&HC8, &HE6, &HF8), "LoE2"),
             New LandCoverCategory(568335, Color.FromArgb(&H64, &HB3, &HD5), "LoD3"),
             New LandCoverCategory(568334, Color.FromArgb(&HD2, &HCD, &HC0), "LoD2"),
             New LandCoverCategory(568333, Color.FromArgb(&HD2, &HCD, &HC0), "LoD"),
             New LandCoverCategory(568332, Color.FromArgb(&HD2, &HCD, &HC0), "LoC3"),
             New LandCoverCategory(568331, Color.FromArgb(&HD2, &HCD, &HC0), "LoC2"),
             New LandCoverCategory(568330, Color.FromArgb(&HD2, &HCD, &HC0), "LoC"),
             New LandCoverCategory(568329, Color.FromArgb(&HD2, &HCD, &HC0), "LoB3"),
             New LandCoverCategory(568328, Color.FromArgb(&HD2, &HCD, &HC0), "LoB2"),
             New LandCoverCategory(568327, Color.FromArgb(&HAA, &HBA, &H9E), "He"),
             New LandCoverCategory(568326, Color.FromArgb(&H82, &HD2, &H9E), "Gu"),
             New LandCoverCategory(568325, Color.FromArgb(&HD2, &HCD, &HC0), "Gs"),
             New LandCoverCategory(568324, Color.FromArgb(&H82, &HBA, &HDC), "GrD3"),
             New LandCoverCategory(568323, Color.FromArgb(&H82, &HBA, &H9E), "GrD2"),
             New LandCoverCategory(568322, Color.FromArgb(&HFF, &HFF, &HFF), "GrC3"),
             New LandCoverCategory(568321, Color.FromArgb(&HFF, &HFF, &HFF), "GrC2"),
             New LandCoverCategory(568320, Color.FromArgb(&H54, &H75, &HA8), "GrB3"),
             New LandCoverCategory(568319, Color.FromArgb(&H54, &H75, &HA8), "GrB2"),
             New LandCoverCategory(568314, Color.FromArgb(&HEB, &HD2, &H9B), "Fl"),
             New LandCoverCategory(568313, Color.FromArgb(&H1, &HC7, &H7E), "Fa"),
             New LandCoverCategory(568311, Color.FromArgb(&H38, &H1, &H4E), "CpF2"),
             New LandCoverCategory(568310, Color.FromArgb(&HD4, &HE7, &H1), "Co"),
             New LandCoverCategory(568309, Color.FromArgb(&H1, &H75, &HA8), "Cm"),
             New LandCoverCategory(568308, Color.FromArgb(&H54, &H1, &HA8), "CaB"),
             New LandCoverCategory(568307, Color.FromArgb(&H54, &H75, &H1), "CaA")
        }
    End Function

    ''' <summary>
    ''' Returns a map from category name to color, built from the NLCD, Anderson and CCAP lists in
    ''' that order. When a name repeats, the first entry seen wins.
    ''' </summary>
    Public Shared Function GetGlobalNameColorMap() As Dictionary(Of String, Color)
        ' The dictionary uses the default string comparer, which is case-sensitive, so only exact
        ' spellings collide. For example, "Deciduous Forest" and "Deciduous forest land" stay
        ' separate keys, as do "Shrub/Scrub" and "Scrub/Shrub".
        Dim namecolormap As New Dictionary(Of String, Color)
        ' This list is a new one, so appending the other two lists to it changes nothing that a
        ' later NLCD2011Categories call returns. Its entries come first, so NLCD colors take
        ' priority.
        Dim cats = NLCD2011Categories()
        cats.AddRange(AndersonLevel2Categories)
        cats.AddRange(CCAPCategories)
        ' The order of the combined list decides which color survives a duplicate name. For
        ' example, "Open Water" is (&H54,&H75,&HA8) in NLCD and (&H0,&H0,&H77) in CCAP. The NLCD
        ' entry is seen first, so the map keeps its color and skips the CCAP one. The same applies
        ' to "Cultivated Crops", "Pasture/Hay", "Perennial Ice/Snow" and the three forest names.
        For Each cat In cats
            ' Checking for the key first keeps Dictionary.Add from throwing on a repeated name.
            ' Without this check, the method would fail on the second "NoData", since that name
            ' appears in all three lists.
            If Not namecolormap.ContainsKey(cat.Name) Then
                namecolormap.Add(cat.Name, cat.Color)
            End If
        Next
        ' The result holds one color per distinct name and drops the codes, so it supports lookup
        ' by label, not by raster value. Every call rebuilds all three lists and the map from
        ' scratch.
        Return namecolormap
    End Function

End Class
