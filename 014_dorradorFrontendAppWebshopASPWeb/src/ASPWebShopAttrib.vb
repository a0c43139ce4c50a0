Public Class ASPWebShopAttrib

	Public sKey As String
	Public sValue As String
	Public sDesc As String
	Public lType As wfEnumAttributeTypes
	Public bOrderAttrib As Boolean

	''' <summary>
	''' AttributeType values from tdAttributes are assigned to this directly, so these numbers
	''' must match the stored codes.
	''' </summary>
	Public Enum wfEnumAttributeTypes
		wfAttributeTypesText = 0
		wfAttributeTypesDescimal = 1
		wfAttributeTypesNumber = 2
		wfAttributeTypesDate = 3
		wfAttributeTypesBoolean = 4
		wfAttributeTypesList = 5
		wfAttributeTypesWebAddress = 6
	End Enum

End Class
