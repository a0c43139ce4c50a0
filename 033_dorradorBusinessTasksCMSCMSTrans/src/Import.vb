' Replaces the current database's CMS configuration with a named template read from the
' application's Template\CMS folder. bExecute clears the tables the template supplies and reloads
' them from export.xml. It then rebuilds print-form sections and data views, moving their new IDs
' into the CMS rows that point at them. Last, it resets dependent settings and copies the
' template's images through mCopyImages. Any import failure logs the table or ID and returns False
' at once, with no later step run.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.DataViews
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Main.GeneralProperties
Imports dorrador.Sys.Main.SysEvents
Imports dorrador.Sys.Data.ClientValues
Imports dorrador.Sys.FileObjects
Imports dorrador.Sys.FileObjects.FileSystem
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.DataViews.DataViewTools
Imports dorrador.BusinessTasks.PrintServices.Section
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.BusinessTasks.CMS.CMSTools
Imports dorrador.BusinessTasks.CMS.CMSBaseUpdates

Public Class Import
	''' <summary>
	''' Returns True only when every step finishes; each early exit sets False after logging the
	''' error.
	''' </summary>
	Public Function bExecute(ByVal oClientInfo As ClientInfo) As Boolean
		Dim bPrintForm As Boolean
		Dim bDataView As Boolean
		Dim bInfoPrint As Boolean
		Dim sSQL As String
		Dim rsLoop As FastRecordset
		Dim iTransferMode As Integer
		Dim iDesignerID_New As Integer
		Dim iDesignerID_Old As Integer
		Dim iDataView_Old As Integer
		Dim iDataView_New As Integer
		Dim oXMLDoc As XmlDocument
		Dim oSectionDoc As XmlDocument
		Dim oCMSNode As XmlNode
		Dim oNode As XmlNode
		Dim rsSiteType As Recordset
		Dim sTemplateName As String
		Dim sTemplateInsert As String
		Dim iUseSearchEngine As Integer
		Dim objFormat As New dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFormat
		Dim oConvert As New dorrador.BusinessTasks.CMS.CMSBaseUpdates.AutoUpdate
		Dim oSites As New dorrador.BusinessTasks.CMS.CMSBaseUpdates.Sites
		Dim oSiteGroups As New dorrador.BusinessTasks.CMS.CMSBaseUpdates.SiteGroups
		Dim sCondition As String

		sTemplateName = gsGetClientValue(oClientInfo, "WizardConfiguration_TemplateName")
		iTransferMode = glGetClientValue(oClientInfo, "WizardConfiguration_TransferMode")

		' $1$ is replaced by the quoted table name and $2$ by the template's RecordID, resetting
		' the stored maximum record ID per table.
		sTemplateInsert = "INSERT INTO tsRecordIDs(TableName,MaxRecordID) VALUES($1$,$2$)"

		oXMLDoc = New XmlDocument
		' If export.xml is missing or cannot be parsed, nothing has been deleted yet when the
		' function returns.
		If Not oXMLDoc.Load(oClientInfo.sAppPath & "\Template\CMS\" & sTemplateName & "\export.xml") Then
			bExecute = False
			oClientInfo.LogSysEvent("Fehler CMS Import - " & oXMLDoc.parseError.reason)
			Exit Function
		End If

		oCMSNode = oXMLDoc.selectSingleNode("//CMSConfiguration")

		' Removes only the members of design type 1 print forms, which the Print nodes below
		' import again.
		sSQL = "DELETE tdPrintFormMembers FROM tdPrintFormMembers INNER JOIN tdPrintFormsMemberTypes " & _
				"   ON tdPrintFormMembers.MemberTypeID = tdPrintFormsMemberTypes.MemberTypeID " & _
				"WHERE DesignType=1"
		glDBExecute(oClientInfo, sSQL)

		' Clears every table that tsCMSTransfer lists with NoImportDelete=0, so the inserts below
		' do not collide with old rows.
		rsLoop = gfrsGetFastRecordset(oClientInfo, "CMSTable", "tsCMSTransfer", "NoImportDelete=0")
		Do While Not rsLoop.EOF
			glDBDelete(oClientInfo, rsLoop(0).sValue)
			rsLoop.MoveNext()
		Loop
		rsLoop.Close()

		' XML order matters: a tdCMSLayouts node must come before the Print nodes, because Print
		' handling looks up layouts by the negated DesignerID set there.
		For Each oNode In oCMSNode.childNodes
			bPrintForm = (Left(oNode.nodeName, 5) = "Print")
			bDataView = (Left(oNode.nodeName, 8) = "DATAVIEW")
			bInfoPrint = (oNode.nodeName = "InfoPrint")

			' Any node not named Print…, DATAVIEW… or InfoPrint is taken as a table name whose
			' RECORDSET child holds the rows to insert.
			If Not bPrintForm And Not bDataView And Not bInfoPrint Then
				If Not gbInsertFromXML(oClientInfo, oNode.nodeName, oNode.selectSingleNode("RECORDSET"), "", "") Then
					bExecute = False
					oClientInfo.LogSysEvent("Fehler CMS Import - Tabelle:" & oNode.nodeName)
					oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Fehler beim Import: ") & oNode.nodeName)
					Exit Function
				End If

				iDesignerID_Old = glCInt(oNode.selectSingleNode("RecordID").text)

				' A RecordID of 0 leaves the table's tsRecordIDs entry as it is.
				If iDesignerID_Old <> 0 Then
					glDBDelete(oClientInfo, "tsRecordIDs", "TableName = " & gsStr2Sql(oNode.nodeName))
					sSQL = Replace(sTemplateInsert, "$1$", gsStr2Sql(oNode.nodeName))
					sSQL = Replace(sSQL, "$2$", iDesignerID_Old)
					glDBExecute(oClientInfo, sSQL)
				End If

				' Negating DesignerID marks layouts whose print form has not been re-created yet
				' and keeps old IDs apart from new ones.
				If oNode.nodeName = "tdCMSLayouts" Then
					glDBUpdate(oClientInfo, oNode.nodeName, "DesignerID=-DesignerID")
				End If
			End If

			If bPrintForm Then
				' For "Print12", Mid from position 6 gives 12, so the layout row searched for has
				' DesignerID=-12.
				iDesignerID_Old = glCInt(Mid(oNode.nodeName, 6))

				rsSiteType = grsGetDBRecordset(oClientInfo, "DesignerID,SiteTypeDesc ,s.SiteTypeID", "tdcmsLayouts as l inner Join tdCMSSiteTypes as s on l.SiteTypeID = s.SiteTypeID", "DesignerID=-" & iDesignerID_Old)

				If Not rsSiteType.EOF Then
					' The section code is 1000 plus the site type ID, e.g. SiteTypeID 3 gives
					' "1000" + 3 = "1003".
					iDesignerID_New = glCreateNewSection(oClientInfo, rsSiteType("SiteTypeDesc").sValue, CStr(1000 + rsSiteType("SiteTypeID").lValue))

					oSectionDoc = New XmlDocument
					oSectionDoc.loadXML(oNode.selectSingleNode("wfSectionPage").xml)
					If Not gbSectionImport(oClientInfo, iDesignerID_New, oSectionDoc) Then
						bExecute = False
						oClientInfo.LogSysEvent("Fehler CMS Import - Design_alt:" & iDesignerID_Old & " Neu:" & iDesignerID_New)
						rsSiteType.Close()
						Exit Function
					End If

					' The positive new ID replaces the negative marker, so this layout is skipped
					' by the final reset to 0.
					glDBUpdate(oClientInfo, "tdCMSLayouts", "DesignerID=" & iDesignerID_New, "DesignerID=-" & iDesignerID_Old)
				End If
				rsSiteType.Close()
			End If

			' Each of the three design type 1 tables is emptied and then refilled from its own
			' RECORDSET child of the InfoPrint node.
			If bInfoPrint Then
				glDBDelete(oClientInfo, "tdPrintFormsMemberTypes", "DesignType=1")
				If Not gbInsertFromXML(oClientInfo, "tdPrintFormsMemberTypes", oNode.selectSingleNode("tdPrintFormsMemberTypes/RECORDSET")) Then
					bExecute = False
					oClientInfo.LogSysEvent("Fehler CMS Import - Tabelle:tdPrintFormsMemberTypes")
					Exit Function
				End If

				glDBDelete(oClientInfo, "tdPrintFormsActions", "DesignType=1")
				If Not gbInsertFromXML(oClientInfo, "tdPrintFormsActions", oNode.selectSingleNode("tdPrintFormsActions/RECORDSET")) Then
					bExecute = False
					oClientInfo.LogSysEvent("Fehler CMS Import - Tabelle:tdPrintFormsActions")
					Exit Function
				End If

				glDBDelete(oClientInfo, "tdPrintFormsActionGroups", "DesignType=1")
				If Not gbInsertFromXML(oClientInfo, "tdPrintFormsActionGroups", oNode.selectSingleNode("tdPrintFormsActionGroups/RECORDSET")) Then
					bExecute = False
					oClientInfo.LogSysEvent("Fehler CMS Import - Tabelle:tdPrintFormsActionGroups")
					Exit Function
				End If
			End If

			' Data views are imported only when transfer mode is not 1.
			If iTransferMode <> 1 Then
				If bDataView Then
					iDataView_Old = glCInt(Mid(oNode.nodeName, 9))

					iDataView_New = glGetNextRecordID(oClientInfo, "tsUserDataViews")

					If Not gbImportDataView(oClientInfo, iDataView_New, oNode.xml) Then
						bExecute = False
						oClientInfo.LogSysEvent("Fehler CMS Import - DataView_alt:" & iDataView_Old & " Neu:" & iDataView_New)
						Exit Function
					End If

					' The new ID is stored negated so a later data view cannot remap it again. For
					' example, old 3 to new 7 is stored as -7, and a later old 7 to new 9 then
					' matches only rows that still hold 7.
					glDBUpdate(oClientInfo, "tdCMSDataViews", "DataView=-" & iDataView_New, "DataView=" & iDataView_Old)
					glDBUpdate(oClientInfo, "tdCMSBusinessSearchDefinitions", "UserDataViewID=-" & iDataView_New, "UserDataViewID=" & iDataView_Old)
				End If
			End If
		Next

		' Makes the negated data view IDs from the loop positive again.
		glDBUpdate(oClientInfo, "tdCMSDataViews", "DataView=-DataView", "DataView<0")
		glDBUpdate(oClientInfo, "tdCMSBusinessSearchDefinitions", "UserDataViewID=-UserDataViewID", "UserDataViewID<0")

		' Resets the index-1 counter for tdprintformsactions to the highest design type 1 ActionID
		' just imported.
		glDBDelete(oClientInfo, "tsRecordIndexIDs", "TableName='tdprintformsactions' and Tableindex=1")
		sSQL = "INSERT INTO tsRecordIndexIDs(TableName,TableIndex,MaxRecordID) VALUES('tdprintformsactions',1,$1$)"
		sSQL = Replace(sSQL, "$1$", glGetDBValue(oClientInfo, "max(ActionID)", "tdprintformsactions", "designtype=1"))
		glDBExecute(oClientInfo, sSQL)

		' Records which template is now installed for CMS 1.
		glDBDelete(oClientInfo, "tdCMSGeneralProperties", "PropertyName='CMSTemplate' and CMSID=1")
		sSQL = "INSERT INTO tdCMSGeneralProperties(CMSID,PropertyName,PropertyValue) VALUES(1,'CMSTemplate',$1$)"
		sSQL = Replace(sSQL, "$1$", gsStr2Sql(sTemplateName))
		glDBExecute(oClientInfo, sSQL)

		' Settings, mappings and transfer-template state tied to the former configuration are
		' cleared.
		gbSetGeneralProperty(oClientInfo, "InfoViewCMSGroupID", "", 0, 0)
		glDBDelete(oClientInfo, "tsUserPreferences", "Preference='WorkplaceInfoLayout'")
		glDBDelete(oClientInfo, "tdCMSTransferMapping", "1=1")

		glDBUpdate(oClientInfo, "tdCMSTransferTemplates", "VersionID=0,ImportDate=NULL,TargetSiteGroupID=NULL")

		' After pages with a nonzero PageType are deleted, the three deletes below remove user,
		' group and setting rows whose PageName no longer has a page.
		glDBUpdate(oClientInfo, "tdWorkplacePages", "CMSGroupID=0")
		glDBDelete(oClientInfo, "tdWorkplacePages", "PageType<>0")
		glDBDelete(oClientInfo, "tdWorkplacePageUsers", "NOT EXISTS(SELECT tdWorkplacePages.PageName FROM tdWorkplacePages WHERE tdWorkplacePages.PageName=tdWorkplacePageUsers.PageName)")
		glDBDelete(oClientInfo, "tdWorkplacePageUserGroups", "NOT EXISTS(SELECT tdWorkplacePages.PageName FROM tdWorkplacePages WHERE tdWorkplacePages.PageName=tdWorkplacePageUserGroups.PageName)")
		glDBDelete(oClientInfo, "tdWorkplaceUserSettings", "NOT EXISTS(SELECT tdWorkplacePages.PageName FROM tdWorkplacePages WHERE tdWorkplacePages.PageName=tdWorkplaceUserSettings.PageName)")

		' Layouts still negative had no matching Print node, so they are unlinked by setting
		' DesignerID to 0.
		glDBUpdate(oClientInfo, "tdCMSLayouts", "DesignerID=0", "DesignerID<0")

		' The flag is set to '-1' before the content conversion runs.
		sSQL = "Update tdGeneralProperties set PropertyValue='-1' where PropertyName='UpdateCMSContentConvert'"
		glDBExecute(oClientInfo, sSQL)
		oConvert.gConvertContent(oClientInfo)

		' A value of -1 means the search engine is on, so site and site group entries are written;
		' otherwise this database's direct pages are removed.
		iUseSearchEngine = (glGetDBValue(oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName='UseSearchEngine'"))
		If iUseSearchEngine = -1 Then
			oSites.gbSetSiteEntry(oClientInfo)
			oSiteGroups.gbSetSiteGroupEntry(oClientInfo)
		Else
			sCondition = "tdCMSDirectPage.DatabaseName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False))
			' Info values are deleted first because their delete joins on tdCMSDirectPage, which
			' is emptied next.
			glDBDelete(oClientInfo, "tdCMSDirectPageInfoValues FROM tdCMSDirectPageInfoValues INNER JOIN tdCMSDirectPage ON tdCMSDirectPage.PageName=tdCMSDirectPageInfoValues.PageName AND tdCMSDirectPage.DatabaseName=tdCMSDirectPageInfoValues.DatabaseName", sCondition, PublicEnums.wfEnumDataSources.wfDataSourceSystem)

			glDBDelete(oClientInfo, "tdCMSDirectPage", "DatabaseName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)), PublicEnums.wfEnumDataSources.wfDataSourceSystem)
		End If

		mCopyImages(oClientInfo, sTemplateName)

		objFormat.bSaveFormatFile(oClientInfo)

		gbResetChanges(oClientInfo)
		gbResetBlocked(oClientInfo)

		gbRaiseBeforeEvent(oClientInfo, "Workplace", "WorkplaceStart")

		Return True
	End Function

	''' <summary>
	''' Copies the template's image files flat into the Webshop folder of the current database under
	''' the document path, overwriting files of the same name.
	''' </summary>
	Private Sub mCopyImages(ByVal oClientInfo As ClientInfo, ByVal sTarget As String)
		Dim sSource As String
		Dim sTargetFile As String
		Dim sPath As String
		Dim sDatabasePath As String
		Dim oFolder As Folder
		Dim oFile As File

		sPath = oClientInfo.sDocPath & "\" & gsEncryptString(oClientInfo.oClientProperties.sCurrentDatabase(False)) & "\Webshop\"
		' A failed folder creation is only logged, and the copy is still tried.
		If Not gbCreateFolder(sPath) Then
			oClientInfo.LogSysEvent("Fehler bei gbCreateFolder (" & sPath & ")")
		End If

		sPath = oClientInfo.sAppPath & "\Template\CMS\" & sTarget & "\Images\"

		oFolder = GetFolder(sPath)

		sDatabasePath = gsEncryptString(oClientInfo.oClientProperties.sCurrentDatabase(False))

		' A template with no Images folder copies nothing; subfolders of Images are not copied.
		If Not oFolder Is Nothing Then
			For Each oFile In oFolder.Files
				sTargetFile = oClientInfo.sDocPath & "\" & sDatabasePath & "\Webshop\" & oFile.Name
				sSource = sPath & oFile.Name

				CopyFile(sSource, sTargetFile, True)
			Next
		End If
	End Sub
End Class
