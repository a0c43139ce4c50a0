' Records which countries exceeded their threshold in a given year, from an XML document of
' elements named chkThreshold_<country>. The year's rows are deleted, and one row flagged -1 is
' inserted for each element with a nonzero value, inside one transaction. Years before 1950 and
' unparsable XML return False.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools

Public Class TaxThresholdsT
	
	Public Shared Function gbUpdateThresholds(ByVal oClientInfo As ClientInfo, _
									 ByVal lYear As Integer, _
									 ByVal sXmlValues As String _
										) As Boolean
		
		Dim oXmlVals As XmlDocument
		Dim oXmlValNode As XmlNode
		Dim sInsertStmt As String
		
		Dim sEUCountry As String
		Try
			
			If lYear < 1950 Then Exit Try
			
			oXmlVals = New XmlDocument
			If Not oXmlVals.loadXML(sXmlValues) Then
				oClientInfo.LogSysEvent("TaxThresholdsT: error parsing Values: " & oXmlVals.parseError.reason)
				Exit Try
			End If
			
			oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
			
			' Unchecked countries therefore end up with no row, not a row marked 0.
			glDBDelete(oClientInfo, "tdTaxEUThresholds", "TaxYear=" & CStr(lYear))
			
			For Each oXmlValNode In oXmlVals.documentElement.childNodes
				If Left(oXmlValNode.nodeName, 13) = "chkThreshold_" And Val(oXmlValNode.text) <> 0.0 Then
					' Position 14 is the first character after the 13-character prefix.
					sEUCountry = StringFunctions.Mid(oXmlValNode.nodeName, 14)
					sInsertStmt = "INSERT INTO tdTaxEUThresholds(EUCountry,TaxYear,ThresholdExeeded) " & _
									"VALUES (" & DataTools.gsStr2Sql(sEUCountry) & "," & lYear & ",-1)"
					glDBExecute(oClientInfo, sInsertStmt)
				End If
			Next
			gbUpdateThresholds = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
			
		Catch ex As Exception
			oClientInfo.LogSysEvent("Error in gbUpdateThresholds: " & ex.Message)
			oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
			Throw (ex)
		End Try
		
	End Function
	
End Class
