Partial Module modVer3

    ''' <summary>
    ''' Kind of a model file line (rvtLines.LineType).
    ''' </summary>
    Friend Enum enumLineType
        alColumn = 1
        alBeam = 2
        alBrace = 3
    End Enum

    ''' <summary>
    ''' Elevation tolerance of the level lookups, as cLevelElevCompare.mergeTolerance (one tenth of an inch).
    ''' </summary>
    Friend Const cTol As Double = 1.0 / 120.0

End Module

''' <summary>
''' Kind of a frame object to place, as rvtLines.LineType.
''' </summary>
Friend Enum ObjectTypes
    eColumn = 1
    eBeam = 2
    eBrace = 3
End Enum

Namespace Parameters
    ''' <summary>
    ''' Release type values of STRUCTURAL_MEMBER_RELEASE_START/END; Select lets each component be set.
    ''' </summary>
    Friend Enum ParameterValueElemFlags
        ParameterValueSelect = 3
    End Enum
End Namespace
