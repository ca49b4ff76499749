' Enumerates picture formats in numbered bands: photo and raw formats below 100, FAST variants at
' their base value plus 100, 3D JPEG layouts from 1001 and stereo layouts from 2001.
Namespace Picture
Public Enum Type As Integer
    [Nothing] = 0

#Region "Photos"

    JPEG = 1

    TIFF = 2

    BMP = 3

    PNG = 4

    ORF = 5
    CR2 = 6
    NEF = 7
    PEF = 8
    ARW = 9
    ERF = 10
    DNG = 11
    NRW = 12
    RAF = 13
    CRW = 14
    SR2 = 15
    KDC = 16
    MRW = 17
    PANALEICA = 18
    SRW = 19
    MEF = 20
    PPM = 21
    _3FR = 22
    FFF = 23
    MOS = 24
    DCR = 25
    MPO = 26
    JPS = 27
    PNS = 28
    SSI = 29

    ''' <summary>
    ''' RAW holds 100 itself rather than being a FAST variant; RAF, CRW, KDC and MRW have no FAST
    ''' counterpart.
    ''' </summary>
    RAW = 100
    FASTJPEG = 101
    FASTTIFF = 102
    FASTBMP = 103
    FASTPNG = 104
    FASTORF = 105
    FASTCR2 = 106
    FASTNEF = 107
    FASTPEF = 108
    FASTARW = 109
    FASTERF = 110
    FASTDNG = 111
    FASTNRW = 112
    FASTSR2 = 115
    FASTPANALEICA = 118
    FASTSRW = 119
    FASTMEF = 120
    FASTPPM = 121
    FAST3FR = 122
    FASTFFF = 123
    FASTMOS = 124
    FASTDCR = 125
    FASTMPO = 126
    FASTJPS = 127
    FASTPNS = 128
    FASTSSI = 129

#End Region

#Region "3D"

    JPEG3DParallel = 1001
    JPEG3DCross = 1002
    JPEG3DSBSParallel = 1003
    JPEG3DSBSCross = 1004
    JPEG3DSBSHDTV = 1005

#End Region

#Region "Stereo"

    ''' <summary>
    ''' Stereo values repeat the 3D band's last-digit order, so 2001 pairs with JPEG3DParallel at
    ''' 1001.
    ''' </summary>
    StereoParallel = 2001
    StereoCross = 2002
    StereoSBSParallel = 2003
    StereoSBSCross = 2004
    StereoSBSHDTV = 2005

#End Region

    IOError = -1
End Enum
End Namespace
