''' <summary>
''' Enumerates value kinds and rounding modes, numbered from zero in declared order.
''' </summary>
Public Enum wfEnumDataTypes
    wfDataTypeString
    wfDataTypeInt
    wfDataTypeNumber
    wfDataTypeDate
    wfDataTypeDateTime
    wfDataTypeTime
End Enum
Public Enum wfEnumRoundMode
    wfRoundModeNormal
    wfRoundModeDown
    wfRoundModeUp
    wfRoundModeBusiness
End Enum
