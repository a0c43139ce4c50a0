' Renders one CMS list content entry as an HTML table: the entry's settings row selects layouts
' and formats, and the records come either from a data view (when the list layout defines one) or
' from the visible sites of a site group. The data-view path pulls its filter, sort, reference and
' null-reference values from status values and CMS properties before querying. gsGetContent then
' renders a header, an optional empty-result layout, one block per record and a footer, and writes
' paging properties back into oCMSInfos. msReplaceContent expands $Content:N$ tokens through
' mlGetContentID and msGetTreeClause, and mGetTRInfo, mAddRowContents and mUnsignSignedTR rework
' TR tags for horizontal and multi-column layouts. Throughout, the shared ASPCMSInfo's current
' format, site, group and data view are switched for each sub-render and then restored.
Option Strict Off
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFunctions
Imports dorrador.BusinessTasks.CMS.CMSPermissions.Permission
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSInfo

''' <summary>
''' Content type renderer for list entries. The recordset caches and the content ID cache live as
''' long as the instance, so they are reused across calls on the same object.
''' </summary>
Public Class ListPage
    Implements ICMSContentTypeClass

    ''' <summary>
    ''' Backing field for moLink, created on first access.
    ''' </summary>
    Private moLinkInt As LinkPage

    ''' <summary>
    ''' Group-site recordsets keyed "ID&lt;AbsoluteGroup&gt;_&lt;GroupID&gt;". A hit is rewound with
    ''' MoveFirst before reuse.
    ''' </summary>
    Private mcolCacheData As Sys.Tools.Collection = New Sys.Tools.Collection
    ''' <summary>
    ''' Group ID used for the edit icon, stored under the same key as mcolCacheData so both are read
    ''' together.
    ''' </summary>
    Private mcolCacheModeGroupID As Sys.Tools.Collection = New Sys.Tools.Collection

    ''' <summary>
    ''' Looked up by mlGetContentID with key
    ''' "ID_&lt;ContentTypeID&gt;_&lt;SiteID&gt;_&lt;GroupID&gt;". A missing key throws and falls
    ''' through to the database lookup.
    ''' </summary>
    Private mcolCacheContentID As Sys.Tools.Collection = New Sys.Tools.Collection

    ' gibt HTML des Contents zurück
    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements ICMSContentTypeClass.gsGetContent
    ' Any failure inside is rethrown as a wfAppException that carries the content ID.
    Try
        Dim oFS As New Sys.Tools.FastString
        Dim lFormatID As Integer
        Dim sSiteSHTML As String
        Dim sSitesSHTML As String
        Dim bHorizontal As Boolean
        Dim bNoHeader As Boolean
        Dim rs As Sys.Data.Recordset
        Dim sTitle As String
        Dim bCheckRights As Boolean
        Dim bShowSite As Boolean
        Dim lDataViewID As Integer
        Dim sFields As String
        Dim lTargetStatusID As Integer
        Dim lTargetStatus2ID As Integer
        Dim sTargetStatus As String
        Dim sTargetStatus2 As String
        Dim sTargetField As String
        Dim sTargetField2 As String
        Dim sTemp As String
        Dim sHTML As String
        Dim lOrderStatus As Integer
        Dim lOrderStatus2 As Integer
        Dim sSourceStateValue As String
        Dim sSourceStateValue2 As String
        Dim sSourceStateField As String
        Dim sSourceStateField2 As String
        Dim sSitesSourceStateValue As String
        Dim sSitesSourceStateField As String
        Dim sNullReferenceField As String
        Dim sNullReferenceValue As String
        Dim sNullReferenceFieldType As String
        Dim lNullReferenceStatus As Integer
        Dim lSortStatusID As Integer
        Dim sEventParameter As String
        Dim lEventParameterStatus As Integer
        Dim sFreeClause As String
        Dim lEntitySearchStatus As Integer
        Dim sEntitySearchHistoryEntity As String
        Dim sEntitySetRecordEntity As String

        Dim sInsertDetailSiteClause As String
        Dim sInsertDetailStatusClause As String
        Dim sGroupsTree As String
        Dim lCheckStatus As Integer
        Dim sSortFields As String
        Dim lRowCount As Integer

        Dim lCurrentPage As Integer
        Dim lPageSize As Integer

        Dim oInfoInt As ASPCMSInfo
        Dim oDataview As Sys.DataViews.DataView
        Dim lRecCount As Integer
        Dim lStartIndex As Integer
        Dim lEndIndex As Integer
        Dim lHeaderFormatID As Integer
        Dim lFooterFormatID As Integer
        Dim lListArea_EmptyFormatID As Integer
        Dim lListArea_EmptyLayoutID As Integer
        Dim sFooterTemplate As String
        Dim sHeaderTemplate As String
        Dim sListAreaEmptyTemplate As String
        Dim lHeaderLayoutID As Integer
        Dim lFooterLayoutID As Integer
        Dim sTR_StartTemp As String = ""
        Dim sTR_EndTemp As String
        Dim lOriginalSiteTypeID As Integer
        Dim lGroupsAlternateFormatID As Integer
        Dim lSitesAlternateFormatID As Integer
        Dim lSitesAlternateFormatID_NoDetail As Integer
        Dim sSiteAlternateLayout As String = ""
        Dim bAlternateLayout As Boolean
        Dim lGroupDelimiterLayoutID As Integer
        Dim sGroupTRDelimitStart As String
        Dim bContentIsSet As Boolean
        Dim lSiteTypeClassID As Integer
        Dim lColumnCount As Integer
        Dim lColumn As Integer
        Dim lCurrentAlternativeID As Integer
        Dim lAlternativeID As Integer
        Dim lAlternateModeID As Integer
        Dim lListLayoutID As Integer
        Dim lListFormatID As Integer
        Dim lListFormatID_NoDetail As Integer
        Dim lDetailSite As Integer
        Dim lDetailSiteGroup As Integer
        Dim lDetailStatus As Integer
        Dim lAbsoluteGroupID As Integer
        Dim lSiteID_old As Integer
        Dim lGroupID_old As Integer
        Dim arr() As String
        Dim sSortList As String

        lRowCount = 0
        oDataview = Nothing
        sTargetField = ""
        sTargetField2 = ""

        sTargetStatus = ""
        sSourceStateField = ""
        sTargetStatus2 = ""
        sSourceStateField2 = ""
        sInsertDetailSiteClause = ""
        sInsertDetailStatusClause = ""
        sSourceStateValue = ""
        sSourceStateValue2 = ""
        sHeaderTemplate = ""
        sFooterTemplate = ""
        sListAreaEmptyTemplate = ""
        bNoHeader = False
        sSortFields = ""
        sTemp = ""
        sNullReferenceValue = ""
        sNullReferenceField = ""
        sNullReferenceFieldType = ""
        ' -1 means no record count is known. A cached data view count replaces it later and then
        ' switches off the paging window checks in the row loop.
        lRecCount = -1
        ' Starts True so the first toggle in the row loop turns it False, which gives the first
        ' row the main format.
        bAlternateLayout = True
        sGroupTRDelimitStart = ""
        sTR_EndTemp = ""
        sTR_StartTemp = ""
        sSitesSourceStateField = ""
        sSitesSourceStateValue = ""
        sFreeClause = ""
        lColumnCount = 0
        lColumn = 1
        bContentIsSet = False

        oInfoInt = oInfo

        ' Contents abfragen
        rs = grsGetDBRecordset(oInfoInt.oClientInfo, "*", "tdCMSListEntry", "ContentID=" & lContentID, "", "", wfEnumDataSources.wfDataSourceData)

        'Listensicht
        If rs.EOF Then
            gsGetContent = ""
            Exit Function
        End If

        ' The site type on entry is kept because the paging properties written at the end are
        ' keyed by it.
        lOriginalSiteTypeID = oInfoInt.lCurrentSiteTypeID
        oInfoInt.lCurrentSiteID = oInfoInt.lSiteID
        oInfoInt.lCurrentGroupID = oInfoInt.lGroupID

        ' Paging state comes from per-site-type properties and defaults to page 1. A page size of
        ' 0 means not set here.
        lCurrentPage = oInfoInt.oCMSInfos.lProp("List_Page_" & oInfoInt.lCurrentSiteTypeID, 1)
        lPageSize = oInfoInt.oCMSInfos.lProp("List_PageSize_" & oInfoInt.lCurrentSiteTypeID, 0)
        If lPageSize = 0 Then
            ' Falls back to ShowRecords of the list's site type. Both 0 and a missing row become
            ' -1, which means show all records.
            lPageSize = glGetDBValue(oInfoInt.oClientInfo, "ShowRecords", "tdCMSLists", "SiteTypeID=" & oInfoInt.lCurrentSiteTypeID, -1, wfEnumDataSources.wfDataSourceData)
            If lPageSize = 0 Then lPageSize = -1
        End If

        ' Example: page 3 with size 10 gives start index 21 and end index 30. Unpaged lists use
        ' start 1 and end -1.
        If lPageSize = -1 Then
            lStartIndex = 1
            lEndIndex = -1
        Else
            lStartIndex = ((lCurrentPage - 1) * lPageSize) + 1
            lEndIndex = lCurrentPage * lPageSize
        End If

        lListLayoutID = rs.Fields("SiteLayoutID").lValue
        lListFormatID = rs.Fields("FormatID").lValue
        lDetailSite = rs.Fields("DetailSite").lValue
        lDetailSiteGroup = rs.Fields("DetailSiteGroup").lValue
        lDetailStatus = rs.Fields("DetailStatus").lValue
        lAbsoluteGroupID = rs.Fields("AbsoluteGroup").lValue
        lHeaderLayoutID = rs.Fields("HeaderLayoutID").lValue
        lFooterLayoutID = rs.Fields("FooterLayoutID").lValue
        lHeaderFormatID = rs.Fields("HeaderFormatID").lValue
        lFooterFormatID = rs.Fields("FooterFormatID").lValue
        lSitesAlternateFormatID = rs.Fields("AlternateFormatID").lValue
        bHorizontal = rs.Item("Horizontal").bValue
        lGroupDelimiterLayoutID = rs.Fields("DelimiterLayoutID").lValue
        lListArea_EmptyLayoutID = rs.Fields("EmptyLayoutID").lValue
        lListArea_EmptyFormatID = rs.Fields("EmptyFormatID").lValue
        bNoHeader = rs.Fields("NoHeader").bValue
        lColumnCount = rs.Fields("ColumnCount").lValue


        ' Resolves an alternate layout for the list layout, keeping the original layout ID as the
        ' default.
        lListLayoutID = oInfoInt.oDesign.mlGetAlternateLayoutID(oInfoInt, lListLayoutID, lListLayoutID)

        'SiteTypeClassID für die Layouts bestimmen
        lSiteTypeClassID = glGetDBValue(oInfoInt.oClientInfo, "SiteTypeClassID", "tdCMSLayouts inner join tdCMSSiteTypes on tdCMSLayouts.SiteTypeID = tdCMSSiteTypes.SiteTypeID", "LayoutID = " & lCurrentAlternativeID, 0, wfEnumDataSources.wfDataSourceData)


        'Begin der List Area TRs
        oFS.bAppend("<TABLE CELLSPACING=""0"" CELLPADDING=""0"" width=100% " & oInfoInt.oFormat.sGetFormat(oInfoInt, lListFormatID) & " >")

        'Start TR
        If bHorizontal Then oFS.bAppend("$TRListStart$")


        ' Listendaten abrufen
        If lAbsoluteGroupID <> 0 Then
            ' An absolute group overrides the current group tree.
            sGroupsTree = gsGetDBValue(oInfoInt.oClientInfo, "SiteGroupTree", "tdCMSSiteGroups", "SiteGroupID=" & lAbsoluteGroupID, "", wfEnumDataSources.wfDataSourceData)
        Else
            sGroupsTree = oInfoInt.sGroupTree
        End If

        ' The layout decides which branch runs: a nonzero data view ID renders data records, and
        ' zero renders group sites.
        sFields = oInfoInt.oDesign.sGetDataViewFields(oInfoInt, lListLayoutID)
        lDataViewID = oInfoInt.oDesign.lGetDataViewID(oInfoInt, lListLayoutID)

        If lDataViewID <> 0 Then

            ' Suche, Sortierung, Referenz und Zielfeld abfragen
            sTargetField = oInfoInt.oDesign.sGetTargetField(oInfoInt, lListLayoutID)
            lTargetStatusID = oInfoInt.oDesign.lGetTargetStatus(oInfoInt, lListLayoutID)
            sSourceStateField = oInfoInt.oDesign.sGetReferenceField(oInfoInt, lListLayoutID)
            lOrderStatus = oInfoInt.oDesign.lGetReferenceStatus(oInfoInt, lListLayoutID)
            sTargetStatus = oInfoInt.oDesign.sGetReferenceDefault(oInfoInt, lListLayoutID)
            sSourceStateField2 = oInfoInt.oDesign.sGetReferenceField2(oInfoInt, lListLayoutID)
            lOrderStatus2 = oInfoInt.oDesign.lGetReferenceStatus2(oInfoInt, lListLayoutID)
            sTargetStatus2 = oInfoInt.oDesign.sGetReferenceDefault2(oInfoInt, lListLayoutID)
            lSortStatusID = oInfoInt.oDesign.lGetSortStatus(oInfoInt, lListLayoutID)
            lCheckStatus = oInfoInt.oDesign.lGetSortDynamicValuesStatus(oInfoInt, lListLayoutID)
            sNullReferenceField = oInfoInt.oDesign.sGetNullReferenceField(oInfoInt, lListLayoutID)
            lNullReferenceStatus = oInfoInt.oDesign.sGetNullReferenceStatus(oInfoInt, lListLayoutID)
            sNullReferenceFieldType = oInfoInt.oDesign.sGetNullReferenceType(oInfoInt, lListLayoutID)
            sInsertDetailSiteClause = oInfoInt.oDesign.sGetDirectEntity(oInfoInt, lListLayoutID)
            sInsertDetailStatusClause = oInfoInt.oDesign.sGetDirectEntityField(oInfoInt, lListLayoutID)
            sEventParameter = oInfoInt.oDesign.sGetEventParameter(oInfoInt, lListLayoutID)
            lEventParameterStatus = oInfoInt.oDesign.lGetEventParameterStatus(oInfoInt, lListLayoutID)
            sFreeClause = oInfoInt.oDesign.sGetFreeClause(oInfoInt, lListLayoutID)
            lEntitySearchStatus = oInfoInt.oDesign.lGetEntitySearchHistoryStatus(oInfoInt, lListLayoutID)
            sEntitySearchHistoryEntity = oInfoInt.oDesign.sGetEntitySearchHistory(oInfoInt, lListLayoutID)
            sEntitySetRecordEntity = oInfoInt.oDesign.sGetEntitySetReadRecordHistory(oInfoInt, lListLayoutID)
            sTargetField2 = oInfoInt.oDesign.sGetTargetField2(oInfoInt, lListLayoutID)
            lTargetStatus2ID = oInfoInt.oDesign.lGetTargetStatus2(oInfoInt, lListLayoutID)

            ' An empty reference field or "0" means no reference filter. Otherwise the value is
            ' taken from the status, then from property Status_<n>, then from the layout's
            ' reference default.
            If sSourceStateField <> "" And sSourceStateField <> "0" Then
                sSourceStateValue = gsStatusGetValue(oInfoInt, glCInt(lOrderStatus), True, True)
                If sSourceStateValue = "" Then
                    sSourceStateValue = oInfoInt.oCMSInfos.sProp("Status_" & lOrderStatus, "")
                    If sSourceStateValue = "" Then
                        sSourceStateValue = sTargetStatus
                    End If
                End If
            End If

            ' The data view takes field and value lists joined by ";".
            sSitesSourceStateField = sSourceStateField
            sSitesSourceStateValue = sSourceStateValue

            If sSourceStateField2 <> "" And sSourceStateField2 <> "0" Then
                sSourceStateValue2 = gsStatusGetValue(oInfoInt, glCInt(lOrderStatus2), True, True)
                If sSourceStateValue2 = "" Then
                    sSourceStateValue2 = oInfoInt.oCMSInfos.sProp("Status_" & lOrderStatus2, "")
                    If sSourceStateValue2 = "" Then
                        sSourceStateValue2 = sTargetStatus2
                    End If
                End If
            End If

            ' Example: fields "A" and "B" with values "1" and "2" become "A;B" and "1;2". If the
            ' first field is empty, no separator is added.
            If sSitesSourceStateField <> "" And sSourceStateField2 <> "" Then
                sSitesSourceStateField = sSitesSourceStateField & ";"
                sSitesSourceStateValue = sSitesSourceStateValue & ";"
            End If
            sSitesSourceStateField = sSitesSourceStateField & sSourceStateField2
            sSitesSourceStateValue = sSitesSourceStateValue & sSourceStateValue2


            ' Sorttext abfragen
            If lSortStatusID <> 0 Then sSortFields = gsStatusGetValue(oInfoInt, lSortStatusID)

            ' Without a sort status, status -12 can carry "fields,layoutID". It is moved into
            ' property SortList_<layout> only when it splits into exactly two parts and the layout
            ' matches, and then the status is cleared.
            If sSortFields.Length = 0 Then
                sSortList = gsStatusGetValue(oInfoInt, -12)

                arr = Split(sSortList, ",")
                If sSortList.Length > 0 And arr.Length = 2 Then
                    ' Example: "Name,42" on layout 42 stores "Name" as SortList_42. A sort string
                    ' that contains another comma splits into more than two parts and is left
                    ' alone.
                    If arr(1) = gsCStr(lListLayoutID) Then
                        oInfoInt.oCMSInfos.Prop("SortList_" & lListLayoutID) = arr(0)
                        gbStatusSetValue(oInfoInt, -12, String.Empty)
                    End If
                End If

                ' The stored sort for this layout also applies on later requests once status -12
                ' has been cleared.
                sSortFields = oInfoInt.oCMSInfos.sProp("SortList_" & lListLayoutID, "")
            End If
            ' The dynamic-values status feeds sTemp, which is passed to the data view as its check
            ' argument.
            If lCheckStatus <> 0 Then sTemp = gsStatusGetValue(oInfoInt, lCheckStatus)
            ' The null-reference value is read plainly first. If that is empty, it is read again
            ' through the variant call with both flags set.
            If lNullReferenceStatus <> 0 Then
                sNullReferenceValue = gsStatusGetValue(oInfoInt, lNullReferenceStatus)
                If sNullReferenceValue = "" Then sNullReferenceValue = gsStatusGetValue(oInfoInt, glCInt(lNullReferenceStatus), True, True)
            End If
            ' Appends the target fields to the field list only. Example: "A;B" with target field
            ' "T" becomes "A;B;T", and the value list is not extended.
            sSitesSourceStateField = IIf(sSitesSourceStateField = "", sTargetField, IIf(sTargetField = "", sSitesSourceStateField, sSitesSourceStateField & ";" & sTargetField))
            sSitesSourceStateField = IIf(sSitesSourceStateField = "", sTargetField2, IIf(sTargetField2 = "", sSitesSourceStateField, sSitesSourceStateField & ";" & sTargetField2))

            'DataViewObject nicht cachen
            oDataview = oInfoInt.oDataView.goDataView(oInfoInt, lDataViewID, sFields, sSitesSourceStateField, sSitesSourceStateValue, sSortFields, sTemp, sNullReferenceFieldType, sNullReferenceField, sNullReferenceValue, lCurrentPage, lPageSize, sEventParameter, lEventParameterStatus, sFreeClause, lEntitySearchStatus, sEntitySearchHistoryEntity, sEntitySetRecordEntity)
            rs = oDataview.rsData
            ' The record count is read from the session cache under the data view ID, or -1 if
            ' none is stored.
            lRecCount = oInfoInt.oClientInfo.oSessionCache.glGetValue("DataView", lDataViewID, "RecordCount", -1)
        Else
            Try
                ' Cache lookup. A missing key throws, and the Catch branch then queries the
                ' database and fills both collections.
                rs = mcolCacheData("ID" & lAbsoluteGroupID & "_" & oInfoInt.lGroupID)
                rs.MoveFirst()
                lGroupsAlternateFormatID = mcolCacheModeGroupID("ID" & lAbsoluteGroupID & "_" & oInfoInt.lGroupID)
            Catch ex As Exception
                If lAbsoluteGroupID <> 0 Then
                    ' Only sites with ShowInMenu=-1 are listed, ordered by KeyOrder and then
                    ' SiteDesc. The edit-icon group is the absolute group itself.
                    rs = grsGetDBRecordset(oInfoInt.oClientInfo, "tdCMSSiteGroupSites.SiteID,SiteDesc,CheckRights", "tdCMSSiteGroupSites inner join tdCMSSites on tdCMSSiteGroupSites.SiteID = tdCMSSites.SiteID", "tdCMSSiteGroupSites.SiteGroupID=" & lAbsoluteGroupID & " AND ShowInMenu=-1", "", "KeyOrder,SiteDesc", wfEnumDataSources.wfDataSourceData)
                    lGroupsAlternateFormatID = lAbsoluteGroupID
                Else
                    rs = grsGetDBRecordset(oInfoInt.oClientInfo, "tdCMSSiteGroupSites.SiteID,SiteDesc,CheckRights", "tdCMSSiteGroupSites inner join tdCMSSites on tdCMSSiteGroupSites.SiteID = tdCMSSites.SiteID", "tdCMSSiteGroupSites.SiteGroupID=" & oInfoInt.lGroupID & " AND ShowInMenu=-1", "", "KeyOrder,SiteDesc", wfEnumDataSources.wfDataSourceData)
                    ' Without an absolute group, the edit-icon group is found by matching the
                    ' group tree.
                    lGroupsAlternateFormatID = glGetDBValue(oInfoInt.oClientInfo, "SiteGroupID", "tdCMSSiteGroups", "SiteGroupTree=" & gsStr2Sql(sGroupsTree), 0, wfEnumDataSources.wfDataSourceData)
                End If
                mcolCacheData.Add(rs, "ID" & lAbsoluteGroupID & "_" & oInfoInt.lGroupID, -1, -1)
                mcolCacheModeGroupID.Add(lGroupsAlternateFormatID, "ID" & lAbsoluteGroupID & "_" & oInfoInt.lGroupID, -1, -1)

            End Try
        End If

        ' The header is skipped only when NoHeader is set and there are no records.
        If bNoHeader = False Or rs.EOF = False Then

            'Header TRs rendern
            If lHeaderLayoutID <> 0 Then
                ' The current format is swapped to the header format for the token expansion and
                ' restored afterwards, so later renders keep the caller's format.
                lFormatID = oInfoInt.lCurrentFormatID
                sHeaderTemplate = oInfoInt.oDesign.sGetDesign(oInfoInt, lHeaderLayoutID, lHeaderFormatID)
                oInfoInt.lCurrentFormatID = lHeaderFormatID

                sHeaderTemplate = msReplaceContent(oInfoInt, sHeaderTemplate, oInfoInt.lCurrentSiteID, oInfoInt.lCurrentGroupID)
                sHeaderTemplate = gsClearPermission(oInfoInt, 2, sHeaderTemplate, True, True, True)

                oInfoInt.lCurrentFormatID = lFormatID
                oFS.bAppend(sHeaderTemplate)
            End If

        End If

        'No Result Layout
        If lListArea_EmptyLayoutID <> 0 And rs.EOF Then
            lFormatID = oInfoInt.lCurrentFormatID
            sListAreaEmptyTemplate = oInfoInt.oDesign.sGetDesign(oInfoInt, lListArea_EmptyLayoutID, lListArea_EmptyFormatID)
            oInfoInt.lCurrentFormatID = lListArea_EmptyFormatID
            sListAreaEmptyTemplate = msReplaceContent(oInfoInt, sListAreaEmptyTemplate, oInfoInt.lCurrentSiteID, oInfoInt.lCurrentGroupID)
            sListAreaEmptyTemplate = gsClearPermission(oInfoInt, 2, sListAreaEmptyTemplate, True, True, True)

            oInfoInt.lCurrentFormatID = lFormatID

            oFS.bAppend(sListAreaEmptyTemplate)

        End If

        ' Saves the caller's format before rows change it. It is restored after the loop.
        lFormatID = oInfoInt.lCurrentFormatID
        If lListFormatID <> 0 Then oInfoInt.lCurrentFormatID = lListFormatID
        'TR Delimiter
        If lGroupDelimiterLayoutID <> 0 Then
            ' mGetTRInfo removes the delimiter's own outer TR tags. The captured start and end are
            ' passed as literals and are discarded.
            sGroupTRDelimitStart = oInfoInt.oDesign.sGetDesign(oInfoInt, lGroupDelimiterLayoutID, oInfoInt.lCurrentFormatID, bHorizontal)
            Call mGetTRInfo(sGroupTRDelimitStart, "", "")
        End If

        'Detaillierung Layout
        lListFormatID_NoDetail = lListFormatID
        lSitesAlternateFormatID_NoDetail = lSitesAlternateFormatID


        Do While Not rs.EOF

            lListFormatID = lListFormatID_NoDetail
            lSitesAlternateFormatID = lSitesAlternateFormatID_NoDetail


            ' A record is rendered when it falls inside the page window, when paging is off, or
            ' when a record count was cached. In the cached case every row returned is rendered.
            If (lRowCount + 1 >= lStartIndex And lRowCount + 1 <= lEndIndex) Or lPageSize = -1 Or lPageSize = 0 Or lRecCount <> -1 Then

                If lDataViewID <> 0 Then

                    If lRowCount >= lStartIndex - 1 And lRowCount <= lEndIndex - 1 Or lPageSize = -1 Or lRecCount <> -1 Then

                        If lTargetStatusID <> 0 Then
                            ' Field names with dots are looked up with underscores, e.g.
                            ' "Orders.ID" as column "Orders_ID". The row value is exposed as
                            ' temp_Status_<id> while the row renders.
                            oInfoInt.oCMSInfos.Prop("temp_Status_" & lTargetStatusID) = rs.Fields(Replace(sTargetField, ".", "_", True)).Value

                            ' A missing second target field is ignored.
                            Try
                                oInfoInt.oCMSInfos.Prop("temp_Status_" & lTargetStatus2ID) = rs.Fields(Replace(sTargetField2, ".", "_", True)).Value
                            Catch ex As Exception

                            End Try

                            lSiteTypeClassID = glGetDBValue(oInfoInt.oClientInfo, "SiteTypeClassID", "tdCMSLayouts inner join tdCMSSiteTypes on tdCMSLayouts.SiteTypeID = tdCMSSiteTypes.SiteTypeID", "LayoutID = " & lListLayoutID, 0, wfEnumDataSources.wfDataSourceData)

                            ' FormMode_<class> is 2 when the current status value equals this
                            ' row's target value, and 0 otherwise.
                            If gsStatusGetValue(oInfoInt, lTargetStatusID) = rs.Fields(Replace(sTargetField, ".", "_", True)).sValue Then
                                oInfoInt.oCMSInfos.Prop("FormMode_" & lSiteTypeClassID) = 2
                            Else
                                oInfoInt.oCMSInfos.Prop("FormMode_" & lSiteTypeClassID) = 0
                            End If
                        End If

                        ' AlternativeFormatID prüfen
                        lAlternativeID = glGetAlternativeModeID(oInfoInt, lListFormatID, wfEnumAlternativeMode.wfAlternativeModeFormat, True, True)
                        If lAlternativeID <> 0 Then lListFormatID = lAlternativeID

                        sSiteSHTML = oInfoInt.oDesign.sGetDesign(oInfoInt, lListLayoutID, lListFormatID, bHorizontal, True)
                        If bHorizontal Then Call mGetTRInfo(sSiteSHTML, sTR_StartTemp, sTR_EndTemp)

                        '   Alternate Layout
                        If lSitesAlternateFormatID <> 0 Then
                            lAlternateModeID = glGetAlternativeModeID(oInfoInt, lSitesAlternateFormatID, wfEnumAlternativeMode.wfAlternativeModeFormat, True, True)
                            If lAlternateModeID <> 0 Then lSitesAlternateFormatID = lAlternateModeID

                            sSiteAlternateLayout = oInfoInt.oDesign.sGetDesign(oInfoInt, lListLayoutID, lSitesAlternateFormatID, False, True)
                            bAlternateLayout = Not bAlternateLayout
                        Else
                            bAlternateLayout = False
                        End If

                        If bAlternateLayout Then
                            oInfoInt.lCurrentFormatID = lSitesAlternateFormatID
                            sSitesSHTML = sSiteAlternateLayout
                        Else
                            oInfoInt.lCurrentFormatID = lListFormatID
                            sSitesSHTML = sSiteSHTML
                        End If

                        ' Links the target status, or the detail status when no detail site or
                        ' group is set, to this row's key. bContentIsSet makes sure the link is
                        ' cleared after the row.
                        If lTargetStatusID <> 0 And sTargetField <> "" Then
                            gStatusLinkSet(oInfoInt, lTargetStatusID, rs.Fields(Replace(sTargetField, ".", "_", True)).sValue)
                            bContentIsSet = True
                        ElseIf lDetailSite = 0 And lDetailSiteGroup = 0 And lTargetStatusID = 0 And sTargetField <> "" Then

                            gStatusLinkSet(oInfoInt, lDetailStatus, rs.Fields(Replace(sTargetField, ".", "_", True)).sValue)
                            bContentIsSet = True
                        End If




                        ' The data view is exposed as current only during content expansion and is
                        ' reset to Nothing afterwards.
                        oInfoInt.oCurrentDataView = oDataview

                        sSitesSHTML = msReplaceContent(oInfoInt, sSitesSHTML, oInfoInt.lCurrentSiteID, oInfoInt.lCurrentGroupID)

                        oInfoInt.oCurrentDataView = Nothing

                        lSiteID_old = oInfoInt.lCurrentSiteID
                        lGroupID_old = oInfoInt.lCurrentGroupID

                        ' The data view replacement runs with the detail site and group as
                        ' current, so its generated links point there. Both values are restored
                        ' right after it.
                        If lDetailSite <> 0 Or lDetailSiteGroup <> 0 Then
                            oInfoInt.lCurrentSiteID = lDetailSite
                            oInfoInt.lCurrentGroupID = lDetailSiteGroup
                        End If

                        sSitesSHTML = oInfoInt.oDataView.sReplaceContent(oInfoInt, sSitesSHTML, oDataview, oInfoInt.lCurrentSiteID, oInfoInt.lCurrentGroupID, sInsertDetailSiteClause, sInsertDetailStatusClause)
                        oInfoInt.lCurrentSiteID = lSiteID_old
                        oInfoInt.lCurrentGroupID = lGroupID_old

                        oInfoInt.oCurrentDataView = oDataview
                        ' This second pass expands any $Content:N$ tokens still present after the
                        ' data view replacement.
                        sSitesSHTML = msReplaceContent(oInfoInt, sSitesSHTML, oInfoInt.lCurrentSiteID, oInfoInt.lCurrentGroupID)
                        oInfoInt.oCurrentDataView = Nothing


                        sSitesSHTML = gsClearPermission(oInfoInt, 2, sSitesSHTML, True, True, True)

                        ' Clears the status link and the temporary row properties, so nothing from
                        ' this row carries over to the next.
                        If bContentIsSet Then gStatusLinkClear(oInfoInt)
                        bContentIsSet = False
                        If lTargetStatusID <> 0 Then
                            oInfoInt.oCMSInfos.gbRemoveProperty("temp_Status_" & lTargetStatusID)
                            oInfoInt.oCMSInfos.gbRemoveProperty("temp_Status_" & lTargetStatus2ID)
                        Else
                            oInfoInt.oCMSInfos.gbRemoveProperty("temp_Status_" & lDetailStatus)
                        End If


                        ' Multi-column layouts: from column 2 onward the row's TR contents are
                        ' merged into the signed TR already in the buffer. mAddRowContents empties
                        ' sSitesSHTML, so nothing more is appended for that row.
                        If lColumnCount > 1 Then
                            If lColumn > 1 Then
                                ' Add Column Contents
                                Call mAddRowContents(sSitesSHTML, oFS)
                            End If
                        End If

                        ' Example with 3 columns: rows 1–3 fill one TR. After row 3 the column
                        ' counter resets to 1 and the wfTR signs are stripped, so row 4 opens a
                        ' new TR.
                        lColumn += 1
                        If lColumnCount > 1 And lColumn > lColumnCount Then
                            lColumn = 1
                            Call mUnsignSignedTR(oFS)
                        End If


                        oFS.bAppend(sSitesSHTML)

                    End If
                Else

                    ' Sites flagged CheckRights are shown only if read permission on object 5100
                    ' is granted for that site.
                    bCheckRights = rs.Fields("CheckRights").bValue
                    bShowSite = True
                    If bCheckRights Then
                        If Not gbCheckPermission(oInfoInt, rs.Fields("SiteID").lValue, 5100, wfEmumCMSRights.wfRightRead) Then bShowSite = False
                    End If
                    If bShowSite Then

                        lAlternativeID = glGetAlternativeModeID(oInfoInt, lListFormatID, wfEnumAlternativeMode.wfAlternativeModeFormat, True, True)
                        If lAlternativeID <> 0 Then lListFormatID = lAlternativeID

                        sSiteSHTML = oInfoInt.oDesign.sGetDesign(oInfoInt, lListLayoutID, lListFormatID, bHorizontal)
                        If bHorizontal Then Call mGetTRInfo(sSiteSHTML, sTR_StartTemp, sTR_EndTemp)

                        ' Alternate Layout
                        If lSitesAlternateFormatID <> 0 Then
                            lAlternateModeID = glGetAlternativeModeID(oInfoInt, lSitesAlternateFormatID, wfEnumAlternativeMode.wfAlternativeModeFormat, True, True)
                            If lAlternateModeID <> 0 Then lSitesAlternateFormatID = lAlternateModeID

                            sSiteAlternateLayout = oInfoInt.oDesign.sGetDesign(oInfoInt, lListLayoutID, lSitesAlternateFormatID)
                            bAlternateLayout = Not bAlternateLayout
                        Else
                            bAlternateLayout = False
                        End If

                        If bAlternateLayout Then
                            oInfoInt.lCurrentFormatID = lSitesAlternateFormatID
                            sSitesSHTML = sSiteAlternateLayout
                        Else
                            oInfoInt.lCurrentFormatID = lListFormatID
                            sSitesSHTML = sSiteSHTML
                        End If

                        ' Site rows expand content tokens for the site with group 0, so
                        ' mlGetContentID searches the site and then its main group's ancestors.
                        sSitesSHTML = msReplaceContent(oInfoInt, sSitesSHTML, rs.Fields("SiteID").lValue, 0)

                        sTitle = rs.Fields("SiteDesc").sValue
                        ' The description is translated and wrapped in a link. It replaces
                        ' $SiteDesc$, and $Param$ receives the site ID.
                        sTitle = gsTranslatePortal(oInfoInt, sTitle, rs.Fields("SiteID").lValue, ASPCMSInfo.wfEnumTranslationCategory.wfTranslationSite)
                        sTitle = gsGetLink(oInfoInt, sTitle, rs.Fields("SiteID").lValue, 0, lListFormatID)
                        sSitesSHTML = Replace(sSitesSHTML, "$SiteDesc$", sTitle, True)
                        sSitesSHTML = Replace(sSitesSHTML, "$Param$", rs.Fields("SiteID").sValue, True)

                        oFS.bAppend(sSitesSHTML)

                    End If
                End If
            End If

            ' Rows are counted only when paging is active, so unpaged lists leave lRowCount at 0.
            If lEndIndex > 0 Then lRowCount += 1
            rs.MoveNext()
            ' The delimiter follows every record, including skipped ones, except after the last
            ' record of a single-column list.
            If Not (lColumnCount = 1 AndAlso rs.EOF) Then oFS.bAppend(sGroupTRDelimitStart)

        Loop


        'vorsichtig das Hauptformat wieder herstellen....
        oInfoInt.lCurrentFormatID = lFormatID


        'Footer Layout
        If lFooterLayoutID <> 0 Then
            lFormatID = oInfoInt.lCurrentFormatID

            sFooterTemplate = oInfoInt.oDesign.sGetDesign(oInfoInt, lFooterLayoutID, lFooterFormatID)

            oInfoInt.lCurrentFormatID = lFooterFormatID
            sFooterTemplate = msReplaceContent(oInfoInt, sFooterTemplate, oInfoInt.lCurrentSiteID, oInfoInt.lCurrentGroupID)

            'Events next layer
            sFooterTemplate = oInfoInt.oDesign.sReplaceClassActions(oInfoInt, lFooterLayoutID, sFooterTemplate, oInfoInt.oDesign.lGetSiteType(oInfoInt, lFooterLayoutID), True)

            sFooterTemplate = gsClearPermission(oInfoInt, 2, sFooterTemplate, True, True, True)
            oFS.bAppend(sFooterTemplate)

            oInfoInt.lCurrentFormatID = lFormatID
        End If

        If bHorizontal Then oFS.bAppend("$TRListEnd$")


        oFS.bAppend("</TABLE>")

        ' Publishes the paging state under the site type seen on entry, for use by other content
        ' on the page.
        oInfoInt.oCMSInfos.Prop("List_Page_" & lOriginalSiteTypeID) = lCurrentPage
        oInfoInt.oCMSInfos.Prop("List_PageCount_" & lOriginalSiteTypeID) = lRecCount
        oInfoInt.oCMSInfos.Prop("List_ShowRecords" & lOriginalSiteTypeID) = lPageSize

        ' A cached record count replaces the rows counted in the loop.
        If lRecCount <> -1 Then lRowCount = lRecCount

        If lRowCount = 0 Or lPageSize = -1 Then
            oInfoInt.oCMSInfos.Prop("List_Pages_" & lOriginalSiteTypeID) = 1
        Else
            ' Example: 25 rows with page size 10 gives 2.5, which is rounded up to 3 pages.
            oInfoInt.oCMSInfos.Prop("List_Pages_" & lOriginalSiteTypeID) = gcRound(CDec(lRowCount / lPageSize), 0, wfEnumRoundMode.wfRoundModeUp)
        End If

        sHTML = oFS.sString

        ' Each row overwrites the captured TR start and end, so the values from the last rendered
        ' row wrap the whole list.
        If bHorizontal Then
            sHTML = Replace(sHTML, "$TRListStart$", sTR_StartTemp, True)
            sHTML = Replace(sHTML, "$TRListEnd$", sTR_EndTemp, True)
        End If

        ' The edit icon is appended only when a group ID is known, which happens only on the
        ' group-sites path.
        If lGroupsAlternateFormatID <> 0 Then Call mbAddModeInfo(oInfoInt, sHTML, lGroupsAlternateFormatID, True)

        gsGetContent = sHTML

    Catch ex As Exception
        gsGetContent = ""
        Throw New Sys.Tools.wfAppException("Fehler bei Content List (" & lContentID & "):" & ex.Message)
    End Try
    End Function

    ' Ersetzt alle $Content:7$ – Aufrufe in einem HTML
    Private Function msReplaceContent(ByVal oInfo As ASPCMSInfo, ByVal sHTML As String, ByVal lSiteID As Integer, ByVal lGroupID As Integer) As String
        Dim lPos As Integer
        Dim lLastEndPos As Integer
        Dim lContentTypeID As Integer
        Dim lContentID As Integer
        Dim sContent As String
        Dim bExit As Boolean
        Dim sReturn As String

        sReturn = sHTML

        lPos = 1
        Do Until bExit
            ' Each search starts after the previous token's closing "$". The loop ends when no
            ' "$Content:" or closing "$" remains.
            lLastEndPos = InStr(lPos, sHTML, "$Content:", True)
            If lLastEndPos > 0 Then
                lPos = InStr(lLastEndPos + 1, sHTML, "$", True)
                If lPos > 0 Then
                    ' The text after "$Content:" is converted with glCInt. A result of 0 leaves
                    ' the token as it is.
                    lContentTypeID = glCInt(Mid(sHTML, lLastEndPos + Len("$Content:"), lPos - lLastEndPos - Len("$")))

                    If lContentTypeID <> 0 Then
                        lContentID = mlGetContentID(oInfo, lContentTypeID, lSiteID, lGroupID)
                        If lContentID <> 0 Then
                            ' Rendering goes back through the shared content dispatcher, so the
                            ' inserted HTML can come from any content type.
                            sContent = oInfo.oContent.sGetContent(oInfo, lContentID, lContentTypeID)
                            sReturn = Replace(sReturn, "$Content:" & lContentTypeID & "$", sContent, True)
                        End If
                        lPos = lPos + 1
                    End If
                Else
                    bExit = True
                End If
            Else
                bExit = True
            End If
        Loop

        msReplaceContent = sReturn

    End Function

    'Gibt die ContentID für den aktuellen Site- und Groupscope
    Private Function mlGetContentID(ByVal oInfo As ASPCMSInfo, ByVal lContentTypeID As Integer, ByVal lSiteID As Integer, ByVal lGroupID As Integer) As Integer
        Dim rs As Sys.Data.Recordset
        Dim lContentID As Integer
        Dim sTree As String

        Try
            lContentID = mcolCacheContentID("ID_" & lContentTypeID & "_" & lSiteID & "_" & lGroupID)
        Catch ex As Exception
            If lSiteID <> 0 Then
                ' Direct assignments are checked first: site contents when a site is given,
                ' otherwise group contents.
                lContentID = glGetDBValue(oInfo.oClientInfo, "ContentID", "tdCMSSiteContents", "SiteID=" & lSiteID & " AND ContentTypeID=" & lContentTypeID, 0, wfEnumDataSources.wfDataSourceData)
            Else
                lContentID = glGetDBValue(oInfo.oClientInfo, "ContentID", "tdCMSSiteGroupContents", "SiteGroupID=" & lGroupID & " AND ContentTypeID=" & lContentTypeID, 0, wfEnumDataSources.wfDataSourceData)
            End If

            If lContentID = 0 Then
                sTree = msGetTreeClause(oInfo, lSiteID, lGroupID)
                ' Ancestor groups are ordered by tree descending, so the deepest matching ancestor
                ' comes first, and the loop keeps the first nonzero ID.
                rs = grsGetDBRecordset(oInfo.oClientInfo, "ContentID", "tdCMSSitegroups inner join tdCMSSiteGroupContents on tdCMSSitegroups.sitegroupID = tdCMSSiteGroupContents.sitegroupID", sTree & " AND ContentTypeID=" & lContentTypeID, "", "sitegrouptree desc", wfEnumDataSources.wfDataSourceData)
                Do While rs.EOF = False And lContentID = 0
                    lContentID = rs.Fields("ContentID").lValue
                    rs.MoveNext()
                Loop
            End If
        End Try

        mlGetContentID = lContentID
    End Function

    ''' <summary>
    ''' Builds an OR clause over all ancestor trees of the group, or of the site's main group when
    ''' the group ID is 0.
    ''' </summary>
    Private Function msGetTreeClause(ByVal oInfo As ASPCMSInfo, ByVal lSiteID As String, ByVal lGroupID As Integer) As String
        Dim arrTree() As String
        Dim lPos As Integer

        Dim sQuery As String
        Dim sTempGroupTree As String
        Dim sTree As String

        'Tree bestimmen
        If lGroupID = 0 Then
            sTree = gsGetDBValue(oInfo.oClientInfo, "SiteGroupTree", "tdCMSSites inner join tdCMSSiteGroups on tdCMSSites.MainSiteGroupID = tdCMSSiteGroups.SiteGroupID ", "SiteID=" & lSiteID, "", wfEnumDataSources.wfDataSourceData)
        Else
            sTree = gsGetDBValue(oInfo.oClientInfo, "SiteGroupTree", "tdCMSSiteGroups ", "SiteGroupID=" & lGroupID, "", wfEnumDataSources.wfDataSourceData)
        End If

        ' Example: a tree "1.4.9." splits into "1", "4", "9" and "", giving prefixes "1.", "1.4."
        ' and "1.4.9.", each quoted with gsStr2Sql and joined by "or".
        arrTree = Split(sTree, ".")
        sQuery = ""
        sTempGroupTree = ""
        For lPos = 0 To UBound(arrTree) - 1
            sTempGroupTree = sTempGroupTree & arrTree(lPos) & "."
            If sQuery <> "" Then
                sQuery = sQuery & " or "
            End If
            sQuery = sQuery & " sitegrouptree = " & gsStr2Sql(sTempGroupTree)
        Next
        ' An empty tree yields "(1=1)", which matches every group.
        If sQuery = "" Then
            sQuery = "1=1"
        End If
        msGetTreeClause = "(" & sQuery & ")"
    End Function

    ''' <summary>
    ''' Appends an edit icon to sHTML that opens the site management wizard. It returns False
    ''' without a logged-in client ID and True otherwise, even when the mode adds nothing.
    ''' </summary>
    Private Function mbAddModeInfo(ByVal oInfo As ASPCMSInfo, ByRef sHTML As String, ByVal lGroupID As Integer, ByVal bSites As Boolean) As Boolean
        Dim sFormat As String
        Dim sClickCode As String
        Dim sURL As String
        Dim sHTMLTEMP As String = ""

        ' The client ID property serves as the login check for edit mode.
        If oInfo.oCMSInfos.sProp("Login_ClientID", "") = "" Then Return False


        ' The icon appears only in modes 1 and 3.
        If oInfo.lMode = 1 Or oInfo.lMode = 3 Then

            ' The TEMP_EditMode flag makes the script include and the client variables be emitted
            ' once, not once per list.
            If oInfo.oCMSInfos.lProp("TEMP_EditMode", 0) = 0 Then
                gbAddScriptInclude(oInfo, "/IE50/js/wfWindow.js")
                oInfo.sASPInclude = oInfo.sASPInclude & "<SCRIPT LANGUAGE=""JavaScript""> "
                oInfo.sASPInclude = oInfo.sASPInclude & "var msClientID='" & oInfo.oCMSInfos.sProp("Login_ClientID", "") & "';"
                oInfo.sASPInclude = oInfo.sASPInclude & "var msWebPageRoot='" & oInfo.wfCacheWebPageRoot & "';"
                oInfo.sASPInclude = oInfo.sASPInclude & "</SCRIPT>"
                oInfo.oCMSInfos.Prop("TEMP_EditMode") = -1
            End If

            ' For site lists the group ID is negated before it is passed as MasterID to the
            ' wizard.
            If bSites Then lGroupID = lGroupID * -1

            sURL = oInfo.wfCacheWebPageRoot & "/IE50/system/wizards/MainWizard.aspx?ClientID=" & oInfo.oCMSInfos.sProp("Login_ClientID", "") & "&WizardName=CMSSiteManagement&NonModal=-1&MasterID=" & lGroupID
            sClickCode = " Onclick=""gsCallModalWindow('" & sURL & "','SiteManagement','',true); "" "

            sFormat = oInfo.oFormat.sGetFormat(oInfo, oInfo.lCurrentFormatID)
            sHTMLTEMP = sHTMLTEMP & sHTML
            sHTMLTEMP = sHTMLTEMP & "<IMG Src=""CMSEdit.gif"" " & sClickCode & ">"

            sHTML = sHTMLTEMP
        End If

        Return True
    End Function

    ''' <summary>
    ''' Strips the outer TR from a layout: the text up to and including the first "&lt;TR...&gt;"
    ''' goes into sTRStart, and the last "&lt;/TR&gt;" goes into sTREnd. wfTR signs in between are
    ''' removed.
    ''' </summary>
    Private Sub mGetTRInfo(ByRef sLayout As String, ByRef sTRStart As String, ByRef sTREnd As String)

        Dim lTRStart As Integer
        Dim sTR As String

        ' Without a "<TR", lTRStart stays 0, the whole layout is kept and sTRStart is left
        ' unchanged.
        lTRStart = InStr(0, sLayout, "<TR", True)
        If lTRStart > 0 Then
            lTRStart = InStr(lTRStart, sLayout, ">", True)
            sTRStart = Left(sLayout, lTRStart)

        End If

        ' Signs are stripped before the closing tag is searched, so "</TR wfTR5 >" becomes "</TR>"
        ' and can be found.
        sLayout = Mid(sLayout, lTRStart + 1)
        If sLayout.Length > 0 Then
            Dim fs As New Sys.Tools.FastString
            fs.bAppend(sLayout)
            mUnsignSignedTR(fs)
            sLayout = fs.sString
            fs.bClear()
        End If


        lTRStart = InStr(0, sLayout, "</TR>", True)

        ' Moves to the last "</TR>" so that inner rows stay intact.
        Do While InStr(lTRStart + 1, sLayout, "</TR>", True) > 0

            lTRStart = InStr(lTRStart + 1, sLayout, "</TR>", True)
        Loop

        If lTRStart > 0 Then
            sTREnd = Mid(sLayout, lTRStart, 5)
            sTR = Mid(sLayout, lTRStart + 5)

            sLayout = Left(sLayout, lTRStart - 1) & sTR
        End If

    End Sub

    ''' <summary>
    ''' Moves each signed TR's inner HTML from the row layout into the output buffer, just before
    ''' the matching "&lt;/TR &lt;sign&gt; &gt;". Afterwards sLayout is emptied, so the caller
    ''' appends nothing for this row.
    ''' </summary>
    Private Sub mAddRowContents(ByRef sLayout As String, ByRef oHTML As Sys.Tools.FastString)
        Dim lValueStart As Integer = 0
        Dim lValueEnd As Integer = 0
        Dim lStartTamplate As Integer = -1
        Dim sContents As String
        Dim sSign As String = String.Empty
        sContents = String.Empty

        Do Until lStartTamplate = 0

            ' The sign is the token after "<TR " up to the next space, e.g. "wfTR5". Its contents
            ' run from the end of the opening tag to "</TR wfTR5 >".
            lStartTamplate = InStr(lStartTamplate, sLayout, "<TR wfTR", True)
            If lStartTamplate > 0 Then
                lStartTamplate = lStartTamplate + 4
                lValueEnd = InStr(lStartTamplate, sLayout, " ", True)
                sSign = Mid(sLayout, lStartTamplate, lValueEnd - lStartTamplate)
                lValueStart = InStr(lStartTamplate, sLayout, ">", True) + 1
                lValueEnd = InStr(lValueStart, sLayout, "</TR " & sSign & " >", True)
                sContents = Mid(sLayout, lValueStart, lValueEnd - lValueStart)
                oHTML.bReplace("</TR " & sSign & " >", sContents & "</TR " & sSign & " >")
                ' Removing the sign from the layout stops the same TR from being found again. The
                ' search then restarts at -1 for the next signed TR.
                sLayout = Replace(sLayout, sSign, String.Empty, True)
                lStartTamplate = -1

            End If


            sSign = String.Empty
            sContents = String.Empty

        Loop

        sLayout = String.Empty

    End Sub

    ''' <summary>
    ''' Removes every wfTR sign from the buffer, together with the space before it and the space
    ''' after it. Example: "&lt;TR wfTR5 &gt;" becomes "&lt;TR&gt;" and "&lt;/TR wfTR5 &gt;" becomes
    ''' "&lt;/TR&gt;".
    ''' </summary>
    Private Sub mUnsignSignedTR(ByRef oHTML As Sys.Tools.FastString)
        Dim lValue As Integer = 0
        Dim lStartTamplate As Integer = -1
        Dim sSign As String = String.Empty

        Do Until lStartTamplate = 0
            ' Each pass rescans the whole buffer. The loop stops once no "wfTR" is left.
            lStartTamplate = InStr(-1, oHTML.sString, "wfTR", True)
            If lStartTamplate > 0 Then
                lValue = InStr(lStartTamplate, oHTML.sString, " ", True)
                sSign = Mid(oHTML.sString, lStartTamplate - 1, lValue - lStartTamplate + 2)
                oHTML.bReplace(sSign, String.Empty)
            End If
        Loop
    End Sub

    'generischer Link-Member
    Public ReadOnly Property moLink() As LinkPage
        Get
            ' Lazily creates the link helper on first use.
            If moLinkInt Is Nothing Then moLinkInt = New LinkPage
            Return moLinkInt
        End Get
    End Property

    ' generische Terminate-Methode
    Private Sub Class_Terminate_Renamed()
        moLinkInt = Nothing
    End Sub

End Class
