''' <summary>
''' Renders the clickable header link for one sortable column of a list layout. The content's row in
''' tdCMSListSort is copied into a dynamic replacement object. Its "DataView.Column" sort value is
''' resolved to a "Table.Column" expression through tsDataViewTables. That expression is compared
''' with the sort held in the CMS info under "SortList_&lt;LayoutID&gt;", which is seeded from the
''' layout's data view OrderField when it is empty. The comparison picks the format, the arrow image
''' and the sort the link will request. That sort is passed to gsGetLink through status link -12,
''' which is cleared once the link is built, and mbGetContentImages supplies the three possible
''' images.
''' </summary>
Public Class ListSortPage
    Implements CMS.CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass

    ''' <summary>
    ''' Returns an empty string when the content has no tdCMSListSort row; otherwise returns an
    ''' anchor followed by the sort link and an optional arrow image.
    ''' </summary>
    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements wfICMSContentTypes.ICMSContentTypeClass.gsGetContent
        ' Modul: ContentListSort
        ' -----------------------
        '
        ' Content-Typ für Listensortierung

		'Variablendefinitionen 
		Dim oCMSInfo As FrontendApp.CMS.ASPCMS.ASPCMSInfo
		Dim oReplacements As Sys.Tools.DynamicObject
		Dim sScriptInclude As String
		Dim sScript As String

		Dim sReturnLink As String
		Dim oLinkText As New Sys.Tools.FastString

		oCMSInfo = CType(oInfo, FrontendApp.CMS.ASPCMS.ASPCMSInfo)

		oReplacements = New Sys.Tools.DynamicObject


		Dim oRs As Sys.Data.Recordset
		Dim sFormatDefault As String
		Dim sGroupName As String = String.Empty
		Dim sSortAscImage As String
		Dim sSortDescImage As String

		'Parameter aus der Datenbank laden
		oRs = Sys.Data.DataMethods.grsGetDBRecordset(oCMSInfo.oClientInfo, "*", "tdCMSListSort", "ContentID=" & Sys.Tools.DataTypeFunctions.gsCStr(lContentID), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)


		' The recordset is closed before leaving so the early return does not leave it open.
		If oRs.EOF Then
			oRs.Close()
			Return String.Empty
		End If

		sScriptInclude = oRs.Item("ScriptInclude").sValue

		sScript = oRs.Item("Script").sValue

        'Scripts evt einbinden
		If sScriptInclude <> "" Then
			FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gbAddScriptInclude(oCMSInfo, sScriptInclude)
		End If

		' This fills oReplacements from the current row, so it must run before oRs.Close;
		' LinkText, SortColumnValue, LayoutID and the format IDs are all read from it afterwards.
		If Not Sys.Data.DynamicObjectTools.gbInit(oReplacements, oRs) Then
			Throw New System.Exception()
		End If

		oRs.Close()

		sFormatDefault = String.Empty
		sSortAscImage = String.Empty
		sSortDescImage = String.Empty

		If Not mbGetContentImages(oCMSInfo, lContentID, sFormatDefault, sSortAscImage, sSortDescImage) Then
			Throw New System.Exception(String.Empty)
		End If

		' LinkText is replaced by its translation in the List category for this content, so the
		' anchor name and the link text use the translated value.
		oReplacements.Prop("LinkText") = FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsTranslatePortal(oCMSInfo, oReplacements.sProp("LinkText", ""), lContentID, FrontendApp.CMS.ASPCMS.ASPCMSInfo.wfEnumTranslationCategory.List)

        ' SortColumnValue must hold a dot: the part before it is a data view name mapped to a
        ' table through the system data source, and the part after it is appended. "Orders.Date"
        ' with Orders mapped to tOrders gives "tOrders.Date".
        Dim sTable As String = Sys.Data.DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "TableName", "tsDataViewTables", "DataViewName=" & Sys.Data.DataTools.gsStr2Sql(Sys.Tools.StringFunctions.Split(oReplacements.sProp("SortColumnValue", ""), ".")(0)), String.Empty, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem)
        sTable = sTable & "." & Sys.Tools.StringFunctions.Split(oReplacements.sProp("SortColumnValue", ""), ".")(1)

        ' The layout's sort is seeded only once per session state: the layout's data view is found
        ' through the shared SiteTypeID, and its OrderField becomes the starting sort. An empty
        ' OrderField stores nothing, so every column renders as unsorted.
        If oCMSInfo.oCMSInfos.sProp("SortList_" & oReplacements.sProp("LayoutID", ""), "").Length = 0 Then
			'Ausgangssortierung
			Dim sSortOrder As String = String.Empty
			Dim nDataview As Integer = Sys.Data.DataMethods.glGetDBValue(oCMSInfo.oClientInfo, "DataView", "tdCMSLayouts INNER JOIN tdCMSDataViews ON tdCMSLayouts.SiteTypeID=tdCMSDataViews.SiteTypeID", "tdCMSLayouts.LayoutID=" & oReplacements.sProp("LayoutID", ""), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
			sSortOrder = Sys.Data.DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "OrderField", "tsUserDataviews", "UserDataViewID=" & nDataview, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
			If sSortOrder.Length > 0 Then
				oCMSInfo.oCMSInfos.Prop("SortList_" & oReplacements.sProp("LayoutID", "")) = sSortOrder
			End If
		End If

        ' A prefix match on the stored sort, ending at a space, comma or the end, means this
        ' column is the active one. A stored "tOrders.Date DESC" matches "tOrders.Date".
        Dim sSortedList As String = oCMSInfo.oCMSInfos.sProp("SortList_" & oReplacements.sProp("LayoutID", ""), "")
        If Sys.Tools.StringFunctions.Left(sSortedList, sTable.Length) = sTable AndAlso (sSortedList.Length = sTable.Length OrElse sSortedList.Chars(sTable.Length) = " "c OrElse sSortedList.Chars(sTable.Length) = ","c) Then
            '#####################
            ' Sortiert
            If oReplacements.lProp("SortedFormatID", 0) <> 0 Then
                'Format für nach-unten Link
                oReplacements.Prop("FormatID") = oReplacements.lProp("SortedFormatID", 0)
            Else
                ' A SortedFormatID of 0 means none is configured, so the active column falls back
                ' to the unsorted format.
                oReplacements.Prop("FormatID") = oReplacements.lProp("UnsortedFormatID", 0)
            End If
            ' Welches Bild für das nach-unten Bild
            If Sys.Tools.StringFunctions.InStr(-1, oCMSInfo.oCMSInfos.sProp("SortList_" & oReplacements.sProp("LayoutID", ""), ""), " DESC", True) = 0 Then 'Sortierung gerade Aufsteigend
                'Link auf Absteigende Version
                sTable &= " DESC"
                ' A currently ascending column links to its descending sort and shows the
                ' ascending image. A stored "tOrders.Date" makes the link request "tOrders.Date
                ' DESC", while a stored "tOrders.Date DESC" leaves sTable bare so the link
                ' requests ascending.
                sGroupName = sSortAscImage
            Else
                'Link auf Aufsteigende Version
                sGroupName = sSortDescImage
            End If
		Else
			'##########################
			' Sortierbar
			oReplacements.Prop("FormatID") = oReplacements.lProp("UnsortedFormatID", 0)
			' A column that is not the active sort always links to its plain ascending sort and
			' shows the default image.
			sGroupName = sFormatDefault
		End If

		' gsGetLink reads status -12 while building the link, so the requested sort travels as
		' "sortexpr,LayoutID", for example "tOrders.Date DESC,7".
		FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gStatusLinkSet(oCMSInfo, -12, sTable & "," & oReplacements.sProp("LayoutID", ""))

		oLinkText.bAppend(FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsGetLink(oCMSInfo,
							oReplacements.sProp("LinkText", ""),
							oCMSInfo.lCurrentSiteID,
							oCMSInfo.lCurrentGroupID,
							oReplacements.lProp("FormatID", 0),
							False,
							sScript))


		' The image tag is added only when the chosen image is configured, and its path is
		' prefixed with the portal path.
		If sGroupName.Length > 0 Then
			oLinkText.bAppend("&nbsp;<IMG SRC=""")
			oLinkText.bAppend(FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsGetPathPrefix(oCMSInfo))
			oLinkText.bAppend(sGroupName)
			oLinkText.bAppend(""" BORDER=""0"">")
			oLinkText.bAppend("</IMG>")
		End If
		'Link zusammenstellen
		sReturnLink = "<a name=""" & oReplacements.sProp("LinkText", "") & """></a>" & Sys.Tools.StringFunctions.Replace(oLinkText.sString, """>" & Sys.Tools.StringFunctions.vbCrLf(), "#" & oReplacements.sProp("LinkText", "") & """>" & Sys.Tools.StringFunctions.vbCrLf(), True)

		' The status is cleared only after gsGetLink has used it, so later links on the page do
		' not carry this sort.
		FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gStatusLinkClear(oCMSInfo)

		' The result starts with a named anchor holding LinkText, and "#LinkText" is inserted into
		' the link wherever a quote and ">" precede a line break, so following the link brings the
		' page back to this header.
		Return sReturnLink

    End Function

	''' <summary>
	''' Reads three image names from tdCMSImages for this content in the display language: use type
	''' 0 fills the default image, 5 the ascending image and 6 the descending image.
	''' </summary>
	Private Function mbGetContentImages(ByVal oCMSInfo As FrontendApp.CMS.ASPCMS.ASPCMSInfo, ByVal lContentID As Integer, ByRef sDefaultImage As String, ByRef sSortAscImage As String, ByRef sSortDescImage As String) As Boolean
		Dim sWhere As String = " AND ContentID=" & lContentID & " AND ShowLanguage=" & Sys.Data.DataTools.gsStr2Sql(oCMSInfo.sLanguage)

		sDefaultImage = Sys.Data.DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", "UseType=0" & sWhere, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
		sSortAscImage = Sys.Data.DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", "UseType=5" & sWhere, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
		sSortDescImage = Sys.Data.DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", "UseType=6" & sWhere, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

		' When the internal language differs from the display language, each image still empty is
		' looked up again in the internal language; images already found are kept.
		If (oCMSInfo.sLanguageInternal <> oCMSInfo.sLanguage) Then
			sWhere = " AND ContentID=" & lContentID & " AND ShowLanguage=" & Sys.Data.DataTools.gsStr2Sql(oCMSInfo.sLanguageInternal)
			If (sDefaultImage.Length = 0) Then
				sDefaultImage = Sys.Data.DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", "UseType=0" & sWhere, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
			End If
			If (sSortAscImage.Length = 0) Then
				sSortAscImage = Sys.Data.DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", "UseType=5" & sWhere, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
			End If
			If (sSortDescImage.Length = 0) Then
				sSortDescImage = Sys.Data.DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", "UseType=6" & sWhere, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
			End If
		End If

		Return True
	End Function


End Class 
