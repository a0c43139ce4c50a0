' Brings a product's rows in tdProductUnits into line with the OLD and NEW DlgParams snapshots of
' a unit dialog held in one XML document, and converts weights between kilograms and other units.
' gbUpdate first walks every old row through mbProcessEntry, which updates changed units or
' deletes removed ones, and then inserts new units through mbInsertProductUnit. Any rejected entry
' adds a translated message to oClientInfo.oErrors and returns False at once, and the database
' changes already made in that call stay in place here. WeightUnits handles kg, g, mg and t with
' fixed factors and reads any other unit from tdWeightUnits.
Option Strict Off
Option Explicit On


Public Class UpdateUnits
	
	''' <summary>
	''' Rows run from R0 to R9, so each snapshot needs all ten cboUnit_R nodes, or the .text reads
	''' on them raise NullReferenceException.
	''' </summary>
	Private Const nMax As Short = 9
	
	Public Shared Function gbUpdate(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductID As Integer, ByVal oXML As Sys.Xml.XmlDocument) As Boolean
		Dim oUnitNode As Sys.Xml.XmlNode
		Dim oParamNodeNew, oParamNodeOld As Sys.Xml.XmlNode
		Dim nRow As Short
		Dim bFound As Boolean
		
		'Get the Params Nodes from the XML
		oParamNodeOld = oXML.documentElement.selectSingleNode("//OLD/DlgParams")
		' Both OLD and NEW DlgParams nodes must exist, because every later lookup runs against
		' them.
		oParamNodeNew = oXML.documentElement.selectSingleNode("//NEW/DlgParams")
		
		'Check Deleted Entries
		For nRow = 0 To nMax
			oUnitNode = oParamNodeOld.selectSingleNode("cboUnit_R" & nRow)
			If oUnitNode.text <> "" Then
				' Empty unit cells are skipped, and the conversion and decimals come from the same
				' row number as the unit.
				If Not mbProcessEntry(oClientInfo, oUnitNode.text, Sys.Tools.DataTypeFunctions.gcCCur(oParamNodeOld.selectSingleNode("txtUnitConversion_R" & nRow).text), Sys.Tools.DataTypeFunctions.glCInt(oParamNodeOld.selectSingleNode("cboUnitDecimals_R" & nRow).text), lProductID, oParamNodeNew) Then
					Return False
				End If
			End If
		Next 
		
		'Check Inserted Entries
		For nRow = 0 To nMax
			oUnitNode = oParamNodeNew.selectSingleNode("cboUnit_R" & nRow)
			If oUnitNode.text <> "" Then
				' Units already in the old snapshot were handled by the first loop, so only names
				' absent from it are inserted.
				If Not mbExistsOld(oClientInfo, oUnitNode.text, oParamNodeOld) Then
					If Not mbInsertProductUnit(oClientInfo, oUnitNode.text, Sys.Tools.DataTypeFunctions.gcCCur(oParamNodeNew.selectSingleNode("txtUnitConversion_R" & nRow).text), Sys.Tools.DataTypeFunctions.glCInt(oParamNodeNew.selectSingleNode("cboUnitDecimals_R" & nRow).text), lProductID) Then
						Return False
					End If
				End If
			End If
		Next 
		
		Return True
		
	End Function
	
	''' <summary>
	''' Searches the new rows for sUnit. The first match is an update, and no match means the user
	''' removed the unit, which leads to the delete path below.
	''' </summary>
	Private Shared Function mbProcessEntry(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sUnit As String, ByVal cConversion As Decimal, ByVal nDecimal As Integer, ByVal lProductID As Integer, ByVal oNodeNew As Sys.Xml.XmlNode) As Boolean
		Dim cConversionNew As Decimal
		Dim nDecimalNew As Integer
		Dim nRow As Short
		Dim nUnitNewProcess As Sys.Xml.XmlNode
		Dim sCriteria, sChanges, sMeldung As String
		Dim bFound As Boolean
		
		'Check if Entry has been changed
		For nRow = 0 To nMax
			nUnitNewProcess = oNodeNew.selectSingleNode("cboUnit_R" & nRow)
			If nUnitNewProcess.text = sUnit Then
				cConversionNew = Sys.Tools.DataTypeFunctions.gcCCur(oNodeNew.selectSingleNode("txtUnitConversion_R" & nRow).text)
				nDecimalNew = Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.selectSingleNode("cboUnitDecimals_R" & nRow).text)
				
				'Check conversion factor
				If cConversionNew = 0 Then
					sMeldung = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen gültige Umrechnungsfaktor für die Mengeneinheit '$1' an ")
					oClientInfo.oErrors.bAdd(Sys.Tools.StringFunctions.Replace(sMeldung, "$1", sUnit, True))
					Return False
				End If
				
				' For example, old factor 1000 with 2 decimals and new factor 1000 with 3 decimals
				' writes UnitDecimals=3, UnitConversion=1000.
				If cConversionNew <> cConversion Or nDecimalNew <> nDecimal Then
					sChanges = "UnitDecimals=" & nDecimalNew
					sChanges = sChanges & ", UnitConversion=" & Sys.Tools.DataTypeFunctions.Str(cConversionNew)
					
					sCriteria = "ProductID=" & lProductID
					sCriteria = sCriteria & " AND Unit=" & Sys.Data.Extensions.gs2Sql(sUnit)
					' If the update does not hit exactly one row, for example because the row is
					' missing, it falls back to an insert, which also succeeds when a row already
					' exists.
					If Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdProductUnits", sChanges, sCriteria) <> 1 Then
						If Not mbInsertProductUnit(oClientInfo, sUnit, cConversionNew, nDecimalNew, lProductID) Then
							Return False
						End If
					End If
				End If
				Return True
			End If
		Next 
		
		' A unit cannot be deleted while tdComponentPos rows of type 2 for this product use it,
		' either as ComponentPosUnit or, in the second check, as BaseUnit.
		sCriteria = "ComponentPosTypeID=2 AND ReferenceKeyID=" & lProductID & " AND ComponentPosUnit=" & Sys.Data.DataTools.gsStr2Sql(sUnit)
		bFound = Sys.Data.DataMethods.gbDBExists(oClientInfo, "ComponentPosID", "tdComponentPos", sCriteria, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
		If bFound Then
			sMeldung = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Mengeneinheit '$1' wird bei Stücklistenbestandteilen verwendet und kann daher nicht gelöscht werden.")
			oClientInfo.oErrors.bAdd(Sys.Tools.StringFunctions.Replace(sMeldung, "$1", sUnit, True))
			Return False
		Else
			sCriteria = "ComponentPosTypeID=2 AND ReferenceKeyID=" & lProductID & " AND BaseUnit=" & Sys.Data.DataTools.gsStr2Sql(sUnit)
			bFound = Sys.Data.DataMethods.gbDBExists(oClientInfo, "ComponentPosID", "tdComponentPos", sCriteria, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
			If bFound Then
				sMeldung = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Mengeneinheit '$1' wird bei Stücklistenbestandteilen verwendet und kann daher nicht gelöscht werden.")
				oClientInfo.oErrors.bAdd(Sys.Tools.StringFunctions.Replace(sMeldung, "$1", sUnit, True))
				Return False
			Else
				' The delete count is not checked, so the entry reports success whatever the
				' delete affects.
				Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductUnits", "ProductID=" & lProductID & " AND Unit = " & Sys.Data.DataTools.gsStr2Sql(sUnit))
				Return True
			End If
		End If
		
	End Function
	
	Private Shared Function mbExistsOld(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sUnit As String, ByVal oNodeOld As Sys.Xml.XmlNode) As Boolean
		Dim nRow As Short
		Dim nUnitOldProcess As Sys.Xml.XmlNode
		
		For nRow = 0 To nMax
			nUnitOldProcess = oNodeOld.selectSingleNode("cboUnit_R" & nRow)
			' Exact text comparison, so the same unit written in different text counts as a new
			' unit.
			If nUnitOldProcess.text = sUnit Then
				Return True
			End If
		Next 
		Return False
	End Function
	
	''' <summary>
	''' An existing row counts as success and keeps its stored factor and decimals. Otherwise it
	''' requires a nonzero factor and builds the INSERT by replacing $1$ to $4$ placeholders, and it
	''' succeeds only when exactly one row is inserted.
	''' </summary>
	Private Shared Function mbInsertProductUnit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sUnit As String, ByVal cConversion As Decimal, ByVal nDecimals As Integer, ByVal lProductID As Integer) As Boolean
		Dim SQL, sMeldung As String
		Dim bFound As Boolean
		
		SQL = "ProductID=" & lProductID & " AND Unit=" & Sys.Data.DataTools.gsStr2Sql(sUnit)
		bFound = Sys.Data.DataMethods.gbDBExists(oClientInfo, "Unit", "tdProductUnits", SQL, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
		If bFound Then Return True
		
		If cConversion = 0 Then
			sMeldung = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen gültige Umrechnungsfaktor für die Mengeneinheit '$1' an ")
			oClientInfo.oErrors.bAdd(Sys.Tools.StringFunctions.Replace(sMeldung, "$1", sUnit, True))
			Return False
		End If
		
		SQL = "Insert tdProductUnits(ProductID,Unit,UnitConversion,UnitDecimals) Values($1$,$2$,$3$,$4$)"
		' lProductID and nDecimals go in as numbers and become text through implicit conversion,
		' allowed by Option Strict Off.
		SQL = Sys.Tools.StringFunctions.Replace(SQL, "$1$", lProductID, True)
		
		SQL = Sys.Tools.StringFunctions.Replace(SQL, "$2$", Sys.Data.DataTools.gsStr2Sql(sUnit), True)
		SQL = Sys.Tools.StringFunctions.Replace(SQL, "$3$", Sys.Tools.DataTypeFunctions.Str(cConversion), True)
		SQL = Sys.Tools.StringFunctions.Replace(SQL, "$4$", nDecimals, True)
		If Sys.Data.DataMethods2.glDBExecute(oClientInfo, SQL) <> 1 Then Return False
		
		Return True
	End Function
	
End Class


Public Class WeightUnits
	
	''' <summary>
	''' A zero weight or empty unit returns 0. The unit is lowercased, so "KG" is handled like "kg".
	''' For example, 2500 g gives 2.5 and 2 t gives 2000.
	''' </summary>
	Public Shared Function gcConvertToKg(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal cWeight As Decimal, ByVal sUnit As String) As Decimal
		Dim cWeightNew As Decimal
		Dim nDelta As Integer
		Dim Weightunits As Sys.Data.Recordset
		
		If cWeight = 0 Or sUnit = "" Then
			gcConvertToKg = 0
			Exit Function
		End If
		
		sUnit = Sys.Tools.StringFunctions.LCase(sUnit)
		
           Select Case sUnit
               Case "kg"
                   Return cWeight
               Case "g"
                   Return cWeight / 1000
               Case "mg"
                   Return cWeight / 1000000
               Case "t"
                   Return cWeight * 1000
               Case Else
                   Weightunits = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWeightUnits", "UnitName=" & Sys.Data.DataTools.gsStr2Sql(sUnit), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                   ' An unknown unit also returns 0, so callers cannot tell it apart from a zero
                   ' weight.
                   If Weightunits.EOF Then
                       gcConvertToKg = 0
                       Exit Function
                   End If
                   ' UnitCoefficient minus 3 is a power of ten applied before UnitConversion. For
                   ' example, coefficient 5 and conversion 2 turn 1.5 into 1.5 × 100 × 2 = 300 kg,
                   ' and coefficient 0 gives a factor of 0.001.
                   nDelta = Weightunits.Item("UnitCoefficient").lValue - 3
                   If nDelta <> 0 Then
                       ' 10 ^ nDelta is a Double, so gcCCur turns it into the Decimal factor.
                       cWeightNew = cWeight * Sys.Tools.DataTypeFunctions.gcCCur(10 ^ nDelta)
                   Else
                       cWeightNew = cWeight
                   End If
                   cWeightNew = cWeightNew * Weightunits.Item("UnitConversion").cValue
                   Return cWeightNew
           End Select

	End Function
	
	''' <summary>
	''' The inverse of gcConvertToKg. It divides where that function multiplies, so 2.5 kg in g
	''' gives 2500, and 300 kg with coefficient 5 and conversion 2 gives 300 / 100 / 2 = 1.5.
	''' </summary>
	Public Shared Function gcConvertKgToUnit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal cKgWeight As Decimal, ByVal sUnit As String) As Decimal
		Dim cWeightNew As Decimal
		Dim nDelta As Integer
		Dim Weightunits As Sys.Data.Recordset
		
		If cKgWeight = 0 Or sUnit = "" Then
			gcConvertKgToUnit = 0
			Exit Function
		End If
		
		sUnit = Sys.Tools.StringFunctions.LCase(sUnit)
		
		
		Select Case sUnit
			Case "kg"
				Return cKgWeight
			Case "g"
				Return cKgWeight * 1000
			Case "mg"
				Return cKgWeight * 1000000
			Case "t"
				Return cKgWeight / 1000
			Case Else
				Weightunits = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWeightUnits", "UnitName=" & Sys.Data.DataTools.gsStr2Sql(sUnit), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
				If Weightunits.EOF Then
					gcConvertKgToUnit = 0
					Exit Function
				End If
				nDelta = Weightunits.Item("UnitCoefficient").lValue - 3
				If nDelta <> 0 Then
					cWeightNew = cKgWeight / Sys.Tools.DataTypeFunctions.gcCCur(10 ^ nDelta)
				Else
					cWeightNew = cKgWeight
				End If
				' A stored UnitConversion of 0 makes this Decimal division raise
				' DivideByZeroException.
				cWeightNew = cWeightNew / Weightunits.Item("UnitConversion").cValue
				Return cWeightNew
		End Select
		
	End Function
	
End Class
