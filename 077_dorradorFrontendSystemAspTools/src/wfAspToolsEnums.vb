#Region "wfEnumAspListViewButtonTypes"

''' <summary>
''' Values start at 1, so a button type of zero matches no member.
''' </summary>
Public Enum wfEnumAspListViewButtonTypes

   wfButtonDelete = 1
   wfButtonDetails = 2
   wfButtonAppointment = 3
   wfButtonEMail = 4
   wfButtonSalesContact = 5
   wfButtonTask = 6
   wfButtonClipboard = 7
   wfButtonSearch = 8
   wfButtonNew = 9
   wfButtonInfo = 10
   wfButtonChoose = 11
   wfButtonEntity = 12
   wfButtonUp = 13
   wfButtonDown = 14
   wfButtonChoose500 = 15

End Enum

#End Region

#Region "wfEnumAspListViewColTypes"

Public Enum wfEnumAspListViewColTypes
   ''' <summary>
   ''' Minus one marks the default, below the concrete column types that start at zero.
   ''' </summary>
   wfColTypeDefault = -1
   wfColTypeText = 0
   wfColTypeCheckBox = 1
   wfColTypeButton = 2
   wfColTypeImage = 3
   wfColTypeInput = 4
   wfColTypeOptionButton = 5
   wfColTypeListCombo = 6
   wfColTypeEditHTML = 7
   wfColTypeEntityInput = 8
   wfColTypePassword = 9
   wfColTypeInputNumber = 10
   wfColTypeContextMenu = 11
   wfColTypeEntityCombo = 12
   wfColTypeHtmlEmpty = 13
   wfColTypeProgress = 14
   wfColTypeRating = 15
   wfColTypeFileLink = 16
   wfColTypeUnknown = 17
   ''' <summary>
   ''' These are aliases: Combo shares value 6 with ListCombo and Html shares 7 with EditHTML, so a
   ''' value of 6 or 7 cannot tell the two names apart.
   ''' </summary>
   wfColTypeCombo = wfColTypeListCombo
   wfColTypeHtml = wfColTypeEditHTML
End Enum

#End Region

#Region "wfEnumAspListViewOrderTypes"

Public Enum wfEnumAspListViewOrderTypes
   wfOrderTypeNone = 0
   wfOrderTypeOrdered = 1
   wfOrderTypeDesc = 2
End Enum

#End Region

''' <summary>
''' wfAlignEmpty at minus one sits outside the left, center and right range that starts at zero.
''' </summary>
Public Enum wfEnumAligns
   wfAlignEmpty = -1
   wfAlignLeft = 0
   wfAlignCenter = 1
   wfAlignRight = 2
End Enum

Public Enum wfEnumCompareTypes
   wfCompareTypeEqual = 0
   wfCompareTypeLess = 1
   ''' <summary>
   ''' Members without explicit values count on from the previous one: LessEq is 2, Greater 3,
   ''' through Between at 8 and EqualExact at 9.
   ''' </summary>
   wfCompareTypeLessEq
   wfCompareTypeGreater
   wfCompareTypeGreateEq
   wfCompareTypeNotEqual
   wfCompareTypeLike
   wfCompareTypeNotLike
   wfCompareTypeBetween
   ''' <summary>
   ''' Exaktes vergleiche (keine Wild-Card-Einstellungen)
   ''' </summary>
   wfCompareTypeEqualExact
End Enum

Public Enum wfEnumFilterFieldSelectTypes
   wfEnumFilterFieldSelectTypeDirect = 0
   wfEnumFilterFieldSelectTypeEntityNumber = 1
   wfEnumFilterFieldSelectTypeEntityDesc = 2
End Enum

Public Enum wfEnumBarCodeTypes
   wfEnumBarCode39 = 1
   wfEnumBarCodeEAN13 = 2
End Enum

Public Enum wfEnumFilterMethods
   wfFilterMethodCompare = 0
   wfFilterMethodSelect = 1
   wfFilterMethodMultiSelect = 2
End Enum
