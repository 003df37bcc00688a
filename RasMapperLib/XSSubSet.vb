''' <summary>
''' Which part of a cross section to use: all, channel or overbanks.
''' </summary>
Public Enum XSSubSet
    EntireXS
    ChannelOnly
    OverBanksOnly
End Enum
