''' <summary>
''' Describes a colour by four public Integer channels plus shared named colours and ARGB conversion
''' functions. The conversions compute nothing from their arguments and return fixed values.
''' </summary>
Public Structure Color
    ''' <summary>
    ''' No code in this structure assigns the named colours, so unless set elsewhere each one holds
    ''' the default value, with R, G, B and A all zero.
    ''' </summary>
    Public Shared Red As Color
    Public Shared Black As Color
    Public Shared Blue As Color
    Public Shared AliceBlue As Color
    Public Shared Orange As Color
    Public Shared DarkRed As Color
    Public Shared Gray As Color
    Public Shared Cyan As Color
    Public Shared Green As Color
    Public Shared ForestGreen As Color
    Public Shared Yellow As Color
    Public Shared White As Color
    Public Shared IndianRed As Color
    Public Shared LightGreen As Color
    Public Shared PaleGreen As Color
    Public Shared Tan As Color
    Public Shared Brown As Color
    Public Shared Snow As Color
    Public Shared Violet As Color
    Public Shared Indigo As Color
    Public Shared LightGray As Color

    Public R As Integer
    Public G As Integer
    Public B As Integer
    Public A As Integer

    ''' <summary>
    ''' Returns 0 whatever the channel fields hold.
    ''' </summary>
    Public Function ToArgb() As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Every FromArgb overload returns Nothing, which for a structure is its default value with all
    ''' four channels zero.
    ''' </summary>
    Public Shared Function FromArgb(r As Byte, g As Byte, b As Byte) As Color
        Return Nothing
    End Function

    Public Shared Function FromArgb(r As Integer, g As Integer, b As Integer) As Color
        Return Nothing
    End Function

    Public Shared Function FromArgb(a As Byte, r As Byte, g As Byte, b As Byte) As Color
        Return Nothing
    End Function

    Public Shared Function FromArgb(a As Integer, r As Integer, g As Integer, b As Integer) As Color
        Return Nothing
    End Function

    Public Shared Function FromArgb(argb As Integer) As Color
        Return Nothing
    End Function

    Public Shared Function FromArgb(a As Integer, baseClr As Color) As Color
        Return Nothing
    End Function
End Structure
