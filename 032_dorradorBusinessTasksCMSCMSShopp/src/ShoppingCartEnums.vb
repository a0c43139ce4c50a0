''' <summary>Which positions glGetPositions counts.</summary>
Public Enum eCountType
    AllMembers = 0
    OnlyNoSysArticles = 1
End Enum

''' <summary>Value of the Hidden_* members on positions the cart adds itself.</summary>
Public Enum eHiddenType
    OnlyHidden = -1
End Enum

''' <summary>CalculationBase of tdShipmentConditions: 0 order value, 1 weight.</summary>
Public Enum eShipmentCalculationBase
    SalesAmount = 0
    Weight = 1
End Enum
