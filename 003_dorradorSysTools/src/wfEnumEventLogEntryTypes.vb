''' <summary>
''' Event log entry kinds, each plain name aliasing its wf-prefixed value.
''' </summary>
Public Enum wfEnumEventLogEntryTypes
    wfError = 1
    wfWarning = 2
    wfInformation = 4
    [Error] = wfError
    Warning = wfWarning
    Information = wfInformation
End Enum
