' Lists countries under three-letter codes; Unknown is zero, so an unset value reads as Unknown.
Namespace Picture.ColorProfile
Public Enum Country
    Unknown = 0
    AUS = 1
    BEL = 2
    DEU = 3
    DNK = 4
    ESP = 5
    FIN = 6
    FRA = 7
    GBR = 8
    HKG = 9
    IDN = 10
    ISR = 11
    ITA = 12
    JPN = 13
    KOR = 14
    MCO = 15
    NLD = 16
    PRK = 17
    SWE = 18
    TWN = 19
    USA = 20
End Enum
End Namespace
