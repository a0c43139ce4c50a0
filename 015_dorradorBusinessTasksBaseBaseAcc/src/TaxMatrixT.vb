' Rebuilds the tax matrix for either sales or non-sales entries from an XML document of elements
' named cboTax1_<product>_<partner> or cboTax2_<product>_<partner>. All rows for the chosen flag
' are deleted first. Then each element with a nonzero value writes the tax group (cboTax1) or the
' threshold group (cboTax2) of its product and partner pair. Everything runs in one transaction,
' which is rolled back if an exception occurs.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools

Public Class TaxMatrixT
	
	Public Shared Function gbUpdateTaxMatrix(ByVal oClientInfo As ClientInfo, _
									 ByVal bSales As Boolean, _
									 ByVal sXmlValues As String _
										) As Boolean
		
		Dim oXmlVals As XmlDocument
		Dim oXmlValNode As XmlNode
		Dim sInsertStmt As String
		Dim asFields() As String
		Dim lProduct As Integer
		Dim lBusinessPartner As Integer
		Dim lTaxGroup As Integer
		
		Try
			
			oXmlVals = New XmlDocument
			If Not oXmlVals.loadXML(sXmlValues) Then
				oClientInfo.LogSysEvent("TaxMatrixT: error parsing Values: " & oXmlVals.parseError.reason)
				Exit Try
			End If
			
			oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
			
			' Because the flag's rows are removed, a pair with no nonzero element ends up with no
			' row at all; CInt turns True into -1 and False into 0.
			glDBDelete(oClientInfo, "tdTaxMatrix", "SalesTax=" & CStr(CInt(bSales)))

			For Each oXmlValNode In oXmlVals.documentElement.childNodes
				' Elements with a zero or non-numeric value are skipped, leaving that column unset
				' for the pair.
				If Left(oXmlValNode.nodeName, 8) = "cboTax1_" And Val(oXmlValNode.text) <> 0.0 Then
					asFields = StringFunctions.Split(oXmlValNode.nodeName, "_")
					' The name parts convert implicitly to Integer, so a non-numeric product or
					' partner throws and rolls back the whole rebuild.
					lProduct = asFields(1)
					lBusinessPartner = asFields(2)
					lTaxGroup = glCInt(oXmlValNode.text)
					' After the delete, a row can exist here only if the other element for the
					' same pair came earlier in the document.
					If gbDBExists(oClientInfo, _
							"TaxProduct", "tdTaxMatrix", _
							" TaxProduct=" & CStr(lProduct) & _
							" AND TaxBusinessPartner=" & CStr(lBusinessPartner) & _
							" AND SalesTax=" & CStr(CInt(bSales))) Then
						
						glDBUpdate(oClientInfo, "tdTaxMatrix", "TaxGroup=" & CStr(lTaxGroup), " TaxProduct=" & CStr(lProduct) & " AND TaxBusinessPartner=" & CStr(lBusinessPartner) & " AND SalesTax=" & CStr(CInt(bSales)))
					Else
						' A new row gets the value in both columns, so a pair given only one
						' element carries it as both group and threshold.
						sInsertStmt = "INSERT INTO tdTaxMatrix(TaxProduct,TaxBusinessPartner,SalesTax,TaxGroup,TaxGroupThreshold) " & _
									"VALUES (" & lProduct & "," & lBusinessPartner & "," & CStr(CInt(bSales)) & "," & lTaxGroup & "," & lTaxGroup & ")"
						glDBExecute(oClientInfo, sInsertStmt)
					End If
				End If
				If Left(oXmlValNode.nodeName, 8) = "cboTax2_" And Val(oXmlValNode.text) <> 0.0 Then
					asFields = StringFunctions.Split(oXmlValNode.nodeName, "_")
					lProduct = asFields(1)
					lBusinessPartner = asFields(2)
					lTaxGroup = glCInt(oXmlValNode.text)
					If gbDBExists(oClientInfo, _
							"TaxProduct", "tdTaxMatrix", _
							" TaxProduct=" & CStr(lProduct) & _
							" AND TaxBusinessPartner=" & CStr(lBusinessPartner) & _
							" AND SalesTax=" & CStr(CInt(bSales))) Then
						
						' Only the threshold changes, which keeps the group set by an earlier
						' cboTax1 element.
						glDBUpdate(oClientInfo, "tdTaxMatrix", "TaxGroupThreshold=" & CStr(lTaxGroup), " TaxProduct=" & CStr(lProduct) & " AND TaxBusinessPartner=" & CStr(lBusinessPartner) & " AND SalesTax=" & CStr(CInt(bSales)))
					Else
						sInsertStmt = "INSERT INTO tdTaxMatrix(TaxProduct,TaxBusinessPartner,SalesTax,TaxGroup,TaxGroupThreshold) " & _
									"VALUES (" & lProduct & "," & lBusinessPartner & "," & CStr(CInt(bSales)) & "," & lTaxGroup & "," & lTaxGroup & ")"
						glDBExecute(oClientInfo, sInsertStmt)
					End If
				End If
			Next
			gbUpdateTaxMatrix = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
			
		Catch ex As Exception
			oClientInfo.LogSysEvent("Error in gbUpdateTaxMatrix: " & ex.Message)
			oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
			Throw (ex)
		End Try
		
	End Function
	
End Class
