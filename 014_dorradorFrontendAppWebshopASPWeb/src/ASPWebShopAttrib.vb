''' <summary>
''' Holds one attribute of a webshop product or order as public fields: its key, current value,
''' description, data type and whether it is an order attribute. The enum numbers the data types 0
''' to 10, then adds alias names that each equal one of those numbers, so different names for the
''' same type compare equal.
''' </summary>
Public Class ASPWebShopAttrib

	Public sKey As String
	Public sValue As String
	Public sDesc As String
	''' <summary>
	''' Set from the raw AttributeType column of a database row, so it holds whatever number is
	''' stored there, even one outside the named values.
	''' </summary>
	Public lType As wfEnumAttributeTypes
	''' <summary>
	''' True when the attribute is listed in tdWebshopAttributes as an order attribute; otherwise it
	''' keeps the default False.
	''' </summary>
	Public bOrderAttrib As Boolean

	Public Enum wfEnumAttributeTypes
		wfAttributeTypesText = 0
		wfAttributeTypesDescimal = 1
		wfAttributeTypesNumber = 2
		wfAttributeTypesDate = 3
		wfAttributeTypesBoolean = 4
		wfAttributeTypesList = 5
		wfAttributeTypesWebAddress = 6
		wfAttributeTypesTextLong = 7
		wfAttributeTypesTextLongEdit = 8
		wfAttributeTypesEntityReference = 9
		wfAttributeTypesUser = 10
		' The names the callers use for the types above (times count as dates).
		wfString = wfAttributeTypesText
		atText = wfAttributeTypesText
		wfAttributeTypetext = wfAttributeTypesText
		wfFloat = wfAttributeTypesDescimal
		wfLong = wfAttributeTypesNumber
		atNumber = wfAttributeTypesNumber
		wfAttributeTypeNumberGT = wfAttributeTypesNumber
		wfDate = wfAttributeTypesDate
		atDate = wfAttributeTypesDate
		atTime = wfAttributeTypesDate
		atTimestamp = wfAttributeTypesDate
		wfAttributeTypeDateGT = wfAttributeTypesDate
		wfBool = wfAttributeTypesBoolean
		atBoolean = wfAttributeTypesBoolean
		wfAttributeTypebool = wfAttributeTypesBoolean
		wfTypeBool = wfAttributeTypesBoolean
		atList = wfAttributeTypesList
		wfTypeList = wfAttributeTypesList
		wfAttributeTypeCollection = wfAttributeTypesList
		wfLink = wfAttributeTypesWebAddress
		wfText = wfAttributeTypesTextLong
		wfAttributeTypeObjectCollection = wfAttributeTypesEntityReference
		wfAttributeTypeUser = wfAttributeTypesUser
	End Enum

End Class
