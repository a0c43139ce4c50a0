' Saves and loads one site type's configuration as a single table row keyed by SiteTypeID, with
' three XML fragments kept in memo fields. gbUpdate rebuilds the row from the Params node and then
' writes the SearchDefinitions, Contents and Pages fragments. gsGetConfig reads the row back and
' splices those fragments into the record XML, so the two methods share one XML shape.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.DataViews
Imports dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin

#Region "Site Type Config"
Public Class ConfigBusinessSearch
	Implements ICMSSiteTypeConfig

	Const wfMySiteTypeClassID As Short = 29
	Const wfMySiteTypeTable As String = "tdCMSSiteTypeBusinessSearch"


	Function gbUpdate(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oXML As Sys.Xml.XmlDocument) As Boolean Implements ICMSSiteTypeConfig.gbUpdate
		Dim lSiteTypeID As Integer = glCInt(oXML.selectSingleNode("//*/SiteTypeID").Text)
		Dim oSourceNode As Sys.Xml.XmlNode = oXML.selectSingleNode("//*/Params")
		' Deleting before inserting turns the update into a full replace of the row; the memo
		' writes below run only if this insert reports success.
		Call DataMethods2.glDBDelete(oClientInfo, wfMySiteTypeTable, "SiteTypeID=" & lSiteTypeID)
		Dim bResult As Boolean = DataTools.gbInsertFromXML(oClientInfo, wfMySiteTypeTable, oSourceNode, "", "")

		Dim sNode As String
		If bResult Then
			If Not oXML.selectSingleNode("//*/SearchDefinitions") Is Nothing Then
				sNode = oXML.selectSingleNode("//*/SearchDefinitions").xml
				bResult = DataMethods2.gbUpdateMemo(oClientInfo, wfMySiteTypeTable, "SearchDefinitions", sNode, "SiteTypeID=" & lSiteTypeID)
			End If

			If Not oXML.selectSingleNode("//*/Contents") Is Nothing Then
				sNode = oXML.selectSingleNode("//*/Contents").xml
				' Combining with the earlier result keeps any failure sticky; for example, False
				' from SearchDefinitions and True here give False.
				bResult = DataMethods2.gbUpdateMemo(oClientInfo, wfMySiteTypeTable, "Contents", sNode, "SiteTypeID=" & lSiteTypeID) And bResult
			End If

			If Not oXML.selectSingleNode("//*/Pages") Is Nothing Then
				sNode = oXML.selectSingleNode("//*/Pages").xml
				bResult = DataMethods2.gbUpdateMemo(oClientInfo, wfMySiteTypeTable, "Pages", sNode, "SiteTypeID=" & lSiteTypeID) And bResult
			End If
		End If

		Return bResult
	End Function

	Function gsGetConfig(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lSiteTypeID As Integer) As String Implements ICMSSiteTypeConfig.gsGetConfig
		Try
			Dim oRs As Recordset
			Dim sResult As String
			Dim sSearchDefinitions As String = String.Empty
			Dim sContents As String = String.Empty
			Dim sPages As String = String.Empty

			' ID 0 returns an empty template with all three nodes present and skips the database.
			If lSiteTypeID = 0 Then
				sResult = "<RECORD>"
				sResult &= "<SiteTypeID>" & lSiteTypeID & "</SiteTypeID>"
				sResult &= "<SearchDefinitions>" & "</SearchDefinitions>"
				sResult &= "<Contents>" & "</Contents>"
				sResult &= "<Pages>" & "</Pages>"
				sResult &= "</RECORD>"
			Else
				oRs = DataMethods.grsGetDBRecordset(oClientInfo, "*", wfMySiteTypeTable, "SiteTypeID=" & lSiteTypeID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)

				If Not oRs.EOF Then
					sSearchDefinitions = oRs.Fields("SearchDefinitions").sValue
					' The memo fields are dropped so gsRecord2Xml does not write them as escaped
					' text; they are appended later as raw XML.
					oRs.Fields.Remove("SearchDefinitions")

					sContents = oRs.Fields("Contents").sValue
					oRs.Fields.Remove("Contents")

					sPages = oRs.Fields("Pages").sValue
					oRs.Fields.Remove("Pages")
				End If
				' in jedem Fall einfügen, aber nur bei Bedarf initialisieren
				If sSearchDefinitions.Length = 0 Then sSearchDefinitions = "<SearchDefinitions></SearchDefinitions>"
				' Missing or empty values become empty elements, so the result always carries all
				' three nodes.
				If sContents.Length = 0 Then sContents = "<Contents></Contents>"
				If sPages.Length = 0 Then sPages = "<Pages></Pages>"

				sResult = DataTools.gsRecord2Xml(oRs)


				' zusammenbauen aller Nodes
				sResult = Replace(sResult, "</RECORD>", sSearchDefinitions & "</RECORD>")
				' Each Replace inserts just before the closing tag, so the output order is
				' SearchDefinitions, Contents, Pages.
				sResult = Replace(sResult, "</RECORD>", sContents & "</RECORD>")

				sResult = Replace(sResult, "</RECORD>", sPages & "</RECORD>")

			End If

			Return (sResult)

		Catch ex As Exception
			' Any exception is logged and turned into an empty string, which callers must treat as
			' failure.
			oClientInfo.LogSysEvent("Unerwarteter Fehler in wfCMSAddInBusinessSearch.ConfigBusinessSearch.gsGetConfig ... " & ex.Message)
			Return ("")
		End Try
	End Function
End Class
#End Region
