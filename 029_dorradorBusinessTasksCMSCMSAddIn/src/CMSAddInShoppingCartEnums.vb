''' <summary>The module an error of the add-ins is recorded under (oErrors.bAdd's number).</summary>
Public Enum wfEnumModules
    wfSysWeb = 0
End Enum
