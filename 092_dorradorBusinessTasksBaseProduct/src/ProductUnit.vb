Option Strict Off
Option Explicit On

''' <summary>
''' Conversions between a product's base unit (tdProducts.BaseUnit, BaseDecimals) and its other
''' units (tdProductUnits: UnitConversion base units per unit, UnitDecimals). An empty unit is the
''' base unit. A unit that is neither fails with result and factor 0.
''' </summary>
Public Class ProductUnit

	''' <summary>Base unit of the product and factor and decimals of sUnit; False when unknown.</summary>
	Private Shared Function mbGetUnit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductID As Integer, ByRef sUnit As String, ByRef sBaseUnit As String, ByRef cConversion As Decimal, ByRef nDecimals As Integer) As Boolean
		Dim oParams As New Sys.Data.QueryParams()
		Dim rs As Sys.Data.Recordset

		oParams.AddParam("ProductID", lProductID)
		rs = Sys.Data.DataMethods.grsGetDBRecordsetPQ(oClientInfo, "BaseUnit,BaseDecimals", "tdProducts", "ProductID=@ProductID", oParams)
		If rs.EOF Then Return False
		sBaseUnit = rs("BaseUnit").sValue
		nDecimals = rs("BaseDecimals").lValue
		cConversion = 1
		If sUnit = "" Or sUnit = sBaseUnit Then
			sUnit = sBaseUnit
			Return True
		End If

		oParams.AddParam("Unit", sUnit)
		rs = Sys.Data.DataMethods.grsGetDBRecordsetPQ(oClientInfo, "UnitConversion,UnitDecimals", "tdProductUnits", "ProductID=@ProductID AND Unit=@Unit", oParams)
		If rs.EOF Then Return False
		cConversion = rs("UnitConversion").cValue
		nDecimals = rs("UnitDecimals").lValue
		Return cConversion <> 0
	End Function

	''' <summary>Converts cQuantity in sUnit to the base unit.</summary>
	Public Shared Function gbConvertToBaseUnit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal cQuantity As Decimal, ByVal sUnit As String, ByVal lProductID As Integer, ByRef cResult As Decimal, ByRef sBaseUnit As String, ByRef cConversion As Decimal, ByRef nDecimals As Integer) As Boolean
		If Not mbGetUnit(oClientInfo, lProductID, sUnit, sBaseUnit, cConversion, nDecimals) Then
			cResult = 0
			cConversion = 0
			Return False
		End If
		cResult = cQuantity * cConversion
		Return True
	End Function

	''' <summary>
	''' As above for a price (bPrice): a price per base unit times the unit's conversion is the
	''' price per that unit, so a stock price per base unit is scaled the same way.
	''' </summary>
	Public Shared Function gbConvertToBaseUnit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal cValue As Decimal, ByVal sUnit As String, ByVal lProductID As Integer, ByRef cResult As Decimal, ByRef sBaseUnit As String, ByRef cConversion As Decimal, ByRef nDecimals As Integer, ByVal bPrice As Boolean) As Boolean
		Return gbConvertToBaseUnit(oClientInfo, cValue, sUnit, lProductID, cResult, sBaseUnit, cConversion, nDecimals)
	End Function

	Public Shared Function gbConvertToBaseUnit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal cQuantity As Decimal, ByVal sUnit As String, ByVal lProductID As Integer, ByRef cResult As Decimal, ByRef sBaseUnit As String, ByRef cConversion As Decimal) As Boolean
		Return gbConvertToBaseUnit(oClientInfo, cQuantity, sUnit, lProductID, cResult, sBaseUnit, cConversion, 0)
	End Function

	Public Shared Function gbConvertToBaseUnit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal cQuantity As Decimal, ByVal sUnit As String, ByVal lProductID As Integer, ByRef cResult As Decimal) As Boolean
		Return gbConvertToBaseUnit(oClientInfo, cQuantity, sUnit, lProductID, cResult, "", 0, 0)
	End Function

	''' <summary>Converts cQuantity in the base unit to sTargetUnit.</summary>
	Public Shared Function gbConvertToTargetUnit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal cQuantity As Decimal, ByVal sTargetUnit As String, ByVal lProductID As Integer, ByRef cResult As Decimal, ByRef sBaseUnit As String, ByRef cConversion As Decimal, ByRef nDecimals As Integer) As Boolean
		If Not mbGetUnit(oClientInfo, lProductID, sTargetUnit, sBaseUnit, cConversion, nDecimals) Then
			cResult = 0
			cConversion = 0
			Return False
		End If
		cResult = cQuantity / cConversion
		Return True
	End Function

	Public Shared Function gbConvertToTargetUnit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal cQuantity As Decimal, ByVal sTargetUnit As String, ByVal lProductID As Integer, ByRef cResult As Decimal, ByRef sBaseUnit As String, ByRef cConversion As Decimal) As Boolean
		Return gbConvertToTargetUnit(oClientInfo, cQuantity, sTargetUnit, lProductID, cResult, sBaseUnit, cConversion, 0)
	End Function

	Public Shared Function gbConvertToTargetUnit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal cQuantity As Decimal, ByVal sTargetUnit As String, ByVal lProductID As Integer, ByRef cResult As Decimal, ByRef sBaseUnit As String) As Boolean
		Return gbConvertToTargetUnit(oClientInfo, cQuantity, sTargetUnit, lProductID, cResult, sBaseUnit, 0, 0)
	End Function

	Public Shared Function gbConvertToTargetUnit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal cQuantity As Decimal, ByVal sTargetUnit As String, ByVal lProductID As Integer, ByRef cResult As Decimal) As Boolean
		Return gbConvertToTargetUnit(oClientInfo, cQuantity, sTargetUnit, lProductID, cResult, "", 0, 0)
	End Function

	''' <summary>Converts cQuantity in sUnit to sTargetUnit (empty: the base unit).</summary>
	Public Shared Function gbConvertUnitToUnit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal cQuantity As Decimal, ByVal sUnit As String, ByVal lProductID As Integer, ByRef cResult As Decimal, Optional ByVal sBaseUnit As String = "", Optional ByVal sTargetUnit As String = "") As Boolean
		Dim cBase As Decimal
		If Not gbConvertToBaseUnit(oClientInfo, cQuantity, sUnit, lProductID, cBase) Then
			cResult = 0
			Return False
		End If
		Return gbConvertToTargetUnit(oClientInfo, cBase, sTargetUnit, lProductID, cResult)
	End Function

	''' <summary>
	''' Factor between sUnit and sTargetUnit (empty: the base unit): with bMultiply True a quantity
	''' in sUnit times cConversion is the quantity in sTargetUnit, with False it is divided by it.
	''' </summary>
	Public Shared Function gbGetUnitConversion(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductID As Integer, ByRef cConversion As Decimal, ByRef bMultiply As Boolean, ByVal sUnit As String, Optional ByVal sTargetUnit As String = "", Optional ByVal sBaseUnit As String = "") As Boolean
		Dim cFrom, cTo As Decimal
		cConversion = 0
		bMultiply = True
		If Not gbConvertToBaseUnit(oClientInfo, 1, sUnit, lProductID, cFrom) Then Return False
		If Not gbConvertToBaseUnit(oClientInfo, 1, sTargetUnit, lProductID, cTo) Then Return False
		If cFrom >= cTo Then
			cConversion = cFrom / cTo
		Else
			cConversion = cTo / cFrom
			bMultiply = False
		End If
		Return True
	End Function

	''' <summary>The quantity formatted with the decimals of sUnit (empty: the base unit).</summary>
	Public Shared Function gsFormatUnit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductID As Integer, ByVal sUnit As String, ByVal cQuantity As Decimal) As String
		Dim sBaseUnit As String = ""
		Dim cConversion As Decimal
		Dim nDecimals As Integer
		mbGetUnit(oClientInfo, lProductID, sUnit, sBaseUnit, cConversion, nDecimals)
		Return Sys.Tools.DataTypeFunctions.gsFormatNumber(cQuantity, nDecimals)
	End Function

End Class
