''' <summary>
''' Result codes of the line routines in Module_SolraVex. Getbisector dispatches on the
''' EpPreSetLinePattern values 1 to 6; IsSameLine and IsNASITADAKEYO lie outside that range.
''' </summary>
Module EPTs
    ''' <summary>How two infinite lines meet (Interp_lin_lin, Interp_lin_lin2).</summary>
    Public Enum EpInterpCode
        IsSameLinCode = 1
        IsInnerPointCode = 2
        IsOutPointCode = 3
        IsIntNotExistCode = 4
        IsIntOnAllLinesCode = 5
    End Enum

    ''' <summary>Where a point lies on a segment (IsInnerP2).</summary>
    Public Enum EpPointIsSameSPorEP
        IsSame_StartOREndPoint = 1
        IsInnerPoint = 2
        IsOutPoint = 3
    End Enum

    ''' <summary>How PresetLine classified the two selected lines.</summary>
    Public Enum EpPreSetLinePattern
        IsSameLine = 0
        IsStartAtSamePoint = 1          ' the lines share an end point
        IsBisectorIsBisector = 2        ' parallel
        IsVsVec2AtMiddle = 3            ' crossing inside both
        IsImagenary = 4                 ' meeting only when both are extended
        IsIntersect = 5                 ' meeting inside one line only
        IsPerpointIsSameVec1StPoint = 6 ' one line's end inside the other, a T
        IsNASITADAKEYO = 7
    End Enum
End Module
