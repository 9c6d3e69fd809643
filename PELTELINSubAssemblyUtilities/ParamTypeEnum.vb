''' <summary>
''' The kinds of logical names a subassembly registers in ParamsLong; the values are the corridor's own target kinds
''' (ParamLogicalNameType OffsetTarget and ElevationTarget), so the targets come back in ParamsOffsetTarget and
''' ParamsElevationTarget.
''' </summary>
Public Enum ParamTypeEnum
    kWidthTarget = 4
    kProfileTarget = 5
End Enum
