' Replaces the per-country tax assignments of one product from an XML document of elements named
' cboTax_<country>. Existing rows for the product are deleted, and one row is inserted for each
' element with a nonzero value, all in one transaction. A zero product or unparsable XML returns
' False.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools

Public Class TaxProductsT
	
	Public Shared Function gbUpdateTaxProducts(ByVal oClientInfo As ClientInfo, _
										   ByVal lProduct As Integer, _
										   ByVal sXmlValues As String _
											) As Boolean
		
		Dim oXmlVals As XmlDocument
		Dim oXmlValNode As XmlNode
		Dim sInsertStmt As String
		
		Dim sEUCountry As String
		Try
			
			If lProduct = 0 Then Exit Try
			
			oXmlVals = New XmlDocument
			If Not oXmlVals.loadXML(sXmlValues) Then
				oClientInfo.LogSysEvent("TaxProductsT: error parsing Values: " & oXmlVals.parseError.reason)
				Exit Try
			End If
			
			oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
			
			' Because rows are deleted first, a country whose element is zero or absent loses its
			' tax entry.
			glDBDelete(oClientInfo, "tdProductTaxes", "ProductID=" & CStr(lProduct))
			
			For Each oXmlValNode In oXmlVals.documentElement.childNodes
				If Left(oXmlValNode.nodeName, 7) = "cboTax_" And Val(oXmlValNode.text) <> 0.0 Then
					' The country code is read from position 8, just past the seven-character
					' prefix.
					sEUCountry = StringFunctions.Mid(oXmlValNode.nodeName, 8)
					sInsertStmt = "INSERT INTO tdProductTaxes(EUCountry,ProductID,TaxID) " & _
									"VALUES (" & DataTools.gsStr2Sql(sEUCountry) & "," & lProduct & "," & CStr(glCInt(oXmlValNode.text)) & ")"
					glDBExecute(oClientInfo, sInsertStmt)
				End If
			Next
			gbUpdateTaxProducts = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
			
		Catch ex As Exception
			oClientInfo.LogSysEvent("Error in gbUpdateTaxGroups: " & ex.Message)
			oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
			Throw (ex)
		End Try
		
	End Function
	
End Class
