' Stand-in for the SOLIDWORKS API: the constants the add-in names. Only their values' differences matter,
' except that the add-in passes 0 for swDocNONE.
Namespace SolidWorks.Interop.swconst
    Public Enum swDocumentTypes_e
        swDocNONE = 0
        swDocPART = 1
        swDocASSEMBLY = 2
        swDocDRAWING = 3
    End Enum

    Public Enum swSelectType_e
        swSelEDGES = 1
        swSelSKETCHSEGS = 2
        swSelSKETCHPOINTS = 3
        swSelDIMENSIONS = 4
        swSelDRAWINGVIEWS = 5
        swSelEXTSKETCHSEGS = 6
    End Enum

    Public Enum swSketchSegments_e
        swSketchLINE = 0
        swSketchARC = 1
    End Enum
End Namespace
