' Renders a configurable CMS list as an HTML table. The records come either from a data view or
' from the menu-visible sites of a site group, and each record is wrapped in a row layout with
' optional header, footer, empty, delimiter and alternate layouts. gsGetContent drives everything:
' it loads the list's configuration row, works out paging, fetches the records and fills the
' layout for each one through msReplaceContent, which resolves $Content:n$ markers via
' mlGetContentID and msGetTreeClause. Horizontal and multi-column lists rely on mGetTRInfo,
' mAddRowContents and mUnsignSignedTR to move row tags and to merge cells marked with wfTR ids.
' The shared oInfo object is changed throughout (current site type, format, site, group and
' temporary status properties) and is put back after each step that needs a different value. The
' instance keeps keyed collections, so it holds state across calls.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.DataViews
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFunctions

''' <summary>
''' Content type handler reached through ICMSContentTypeClass. One instance can serve several list
''' contents, and its collections keep site-list recordsets between calls.
''' </summary>
Public Class ExtendedListPage
    Implements CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass
    ''' <summary>
    ''' Backing field for moLink, created on first access.
    ''' </summary>
    Private moLinkInt As LinkPage

    ''' <summary>
    ''' Site-list recordsets keyed "ID&lt;absolute group&gt;_&lt;current group&gt;". A reused entry
    ''' is rewound with MoveFirst, so one recordset serves repeated renders of the same group.
    ''' </summary>
    Private mcolCacheData As New Collection
    ''' <summary>
    ''' Mode group ID stored under the same key as mcolCacheData; both collections are filled
    ''' together in gsGetContent's catch path.
    ''' </summary>
    Private mcolCacheModeGroupID As New Collection
    ''' <summary>
    ''' Read by mlGetContentID under "ID_&lt;type&gt;_&lt;site&gt;_&lt;group&gt;". A missing key
    ''' throws, which sends the lookup to the database.
    ''' </summary>
    Private mcolCacheContentID As New Collection


    
    ''' <summary>
    ''' Builds the HTML for one list content and returns an empty string when tdCMSExtendedLists has
    ''' no row for lContentID. The steps run in a fixed order: configuration, paging, record source,
    ''' header, empty layout, rows with delimiters, footer, and finally paging values written back
    ''' to oCMSInfos under keys suffixed with the global layout's site type. Any failure is rethrown
    ''' as wfAppException with the content ID in its message.
    ''' </summary>
    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass.gsGetContent
        'Wird für jeden content aufgerufen -> lContentID zeigt auf content

        Dim lSaveLayoutID As Integer
        Dim bHorizontal As Boolean
        Dim rs As Recordset
        ' Starts True because it is flipped before each rendered row, so the first row gets the
        ' normal format and the second the alternate one.
        Dim bUseAlternate As Boolean = True
        Dim lShowRecords As Int32
        Dim oInfoI As FrontendApp.CMS.ASPCMS.ASPCMSInfo
        Dim oDataView As Sys.DataViews.DataView = Nothing


        Dim sCode As New FastString

        Dim lLayoutID As Int32
        Dim lFormatID As Int32
        Dim lDetailSiteGroup As Int32
        Dim lDetailSite As Int32
        Dim lDetailStatus As Int32
        Dim lAbsoluteGroup As Int32
        Dim lAlternateFormatID As Int32
        Dim lDelimiterLayoutID As Int32
        Dim lEmptyLayoutID As Int32
        Dim lEmptyFormatID As Int32
        Dim lNoHeader As Boolean = False
        Dim lHeaderLayoutID As Int32
        Dim lFooterLayoutID As Int32
        Dim lHeaderFormatID As Int32
        Dim lFooterFormatID As Int32
        Dim lGlobalLayoutID As Int32
        Dim lGlobalSiteTypeID As Int32
        Dim lEntitySearchHistory As Int32
        Dim sEntitySearchHistory As String
        Dim sEntityReadRecordHistory As String
        Dim sFreeClause As String = ""

        Dim lSaveSiteTypeID As Integer
        Dim lDataViewID As Int32

        Dim sSort As String = ""
        Dim lSortStatus As Int32
        Dim lSortDynamicValuesStatus As Int32
        Dim sSortDynamicValues As String = ""
        Dim sDataViewFields As String
        Dim lTargetStatus As Int32
        Dim sReferenceDefault As String = ""
        Dim sTargetField As String = ""
        Dim sReferenceField As String = ""
        Dim sReferenceDefault2 As String = ""
        Dim sReferenceField2 As String = ""
        Dim lReferenceStatus As Int32
        Dim lReferenceStatus2 As Int32
        Dim lNullReferenceStatus As Int32
        Dim sNullReferenceField As String = ""
        Dim sNullReferenceValue As String = ""
        Dim sNullReferenceType As String = ""
        Dim sDirectEntity As String = ""
        Dim sDirectEntityField As String = ""
        Dim lFirstShow As Int32
        Dim lLastShow As Int32
        Dim lEventParameterStatus As Int32
        Dim sEventParameter As String
        Dim sFreeClause1 As String = ""
        Dim sFreeClause2 As String = ""
        Dim sFreeClauseTrans As String = ""

        Dim sFormat As String
        Dim sFilter As String = ""
        Dim sDelimiter As String = ""

        Dim sSiteGroupTree As String
        ' -1 means the record count is unknown. Any other value switches off the page-window
        ' checks in the row loop and serves as the total for the page count.
        Dim lDataViewPageCount As Int32 = -1
        Dim lTargetStatus2 As Int32

        Dim sFormat1 As String = ""
        Dim sFormat2 As String = ""


        Dim sTRStart As String = ""
        Dim sTREnd As String = ""


        Dim oContentInfo As Recordset
        Dim bAsk As Boolean
        Dim bShow As Boolean
        Dim bLinkSet As Boolean = False


        Dim lShowPage As Int32
        Dim sTemp As String = ""
        Dim sEndTemp As String = ""
        Dim lCurrentFormatID As Int32
        Dim lOldGroupID As Int32
        Dim lOldSiteID As Int32
        Dim sHTML As String
        Dim lSiteTypeClassID As Int32
        ' Set only on the site-list path, so mbAddModeInfo's edit icon is never added to data view
        ' lists.
        Dim lModeGroupID As Int32 = 0
        Dim lCount As Int32 = 0
        Dim lColumnCount As Int32 = 0
        Dim lShowColumn As Int32
        ' 1-based position of the next record within a multi-column line. It is reset to 1 once a
        ' line holds ColumnCount records.
        Dim lCurrentColumn As Int32 = 1

        Dim lClassModesModeParamID As Int32

        Try
            oInfoI = oInfo



            'Daten holen
            oContentInfo = grsGetDBRecordset(oInfoI.oClientInfo, "*", "tdCMSExtendedLists", "ContentID=" & lContentID)
            If oContentInfo.EOF Then
                gsGetContent = ""
                Exit Function
            End If

            'InfoObjekt anpassen
            oInfoI.lCurrentSiteID = oInfoI.lSiteID
            ' Current site and group start as the page's own. Header, empty, row and footer
            ' rendering read them, and the row loop swaps them briefly for detail links.
            oInfoI.lCurrentGroupID = oInfoI.lGroupID

            lSaveLayoutID = oContentInfo.Fields("SiteLayoutID").lValue
            lFormatID = oContentInfo.Fields("FormatID").lValue
            lDetailSite = oContentInfo.Fields("DetailSite").lValue
            lDetailSiteGroup = oContentInfo.Fields("DetailSiteGroup").lValue
            lDetailStatus = oContentInfo.Fields("DetailStatus").lValue
            lAbsoluteGroup = oContentInfo.Fields("AbsoluteGroup").lValue
            lHeaderLayoutID = oContentInfo.Fields("HeaderLayoutID").lValue
            lFooterLayoutID = oContentInfo.Fields("FooterLayoutID").lValue
            lHeaderFormatID = oContentInfo.Fields("HeaderFormatID").lValue
            lFooterFormatID = oContentInfo.Fields("FooterFormatID").lValue
            lAlternateFormatID = oContentInfo.Fields("AlternateFormatID").lValue
            bHorizontal = oContentInfo.Item("Horizontal").bValue
            lDelimiterLayoutID = oContentInfo.Fields("DelimiterLayoutID").lValue
            lEmptyLayoutID = oContentInfo.Fields("EmptyLayoutID").lValue
            lEmptyFormatID = oContentInfo.Fields("EmptyFormatID").lValue
            lNoHeader = oContentInfo.Fields("NoHeader").bValue
            lColumnCount = oContentInfo.Fields("ColumnCount").lValue

            lGlobalLayoutID = oContentInfo.Fields("GlobalLayoutID").lValue
            ' Site type of the global layout. It replaces the current site type for the whole
            ' call, so paging properties and the class setup are looked up under that type.
            lGlobalSiteTypeID = glGetDBValue(oInfoI.oClientInfo, "SiteTypeID", "tdCMSLayouts", "LayoutID = " & lGlobalLayoutID)

            ' Saved so it can be written back before returning, and also when the data view query
            ' fails.
            lSaveSiteTypeID = oInfoI.lCurrentSiteTypeID
            oInfoI.lCurrentSiteTypeID = lGlobalSiteTypeID

            'Parameter
            lClassModesModeParamID = oInfoI.lCurrentSiteTypeID

            ' Vorhergehende Seite
            lShowPage = oInfoI.oCMSInfos.lProp("List_Page_" & oInfoI.lCurrentSiteTypeID, 1)

            'Anzahl anzuzeigende Seiten
            lShowRecords = oInfoI.oCMSInfos.lProp("List_PageSize_" & oInfoI.lCurrentSiteTypeID, 0)
            ' Page size comes first from List_PageSize_<site type>, then from
            ' tdCMSLists.ShowRecords (default -1). A 0 at either level becomes -1, which means
            ' every record is shown. The page number read above defaults to 1.
            If lShowRecords = 0 Then
                ' Von Klassensetup holen
                lShowRecords = glGetDBValue(oInfoI.oClientInfo, "ShowRecords", "tdCMSLists", "SiteTypeID=" & oInfoI.lCurrentSiteTypeID, -1)
                If lShowRecords = 0 Then
                    lShowRecords = -1
                End If
            End If

            ' Window of 1-based record numbers for the current page; for example, page 3 with 10
            ' per page gives records 21 to 30. With -1 the window is 1 to -1, and the loop relies
            ' on its lShowRecords = -1 test instead.
            If lShowRecords = -1 Then
                lFirstShow = 1
                lLastShow = -1
            Else
                lFirstShow = (lShowPage - 1) * lShowRecords + 1
                lLastShow = lShowPage * lShowRecords
            End If

            ' From here on lSaveLayoutID is the layout returned by mlGetAlternateLayoutID. It is
            ' used for the rows and for every data view setting read below.
            lSaveLayoutID = oInfoI.oDesign.mlGetAlternateLayoutID(oInfoI, lSaveLayoutID, lSaveLayoutID)

            lSiteTypeClassID = glGetDBValue(oInfoI.oClientInfo, "SiteTypeClassID", "tdCMSLayouts inner join tdCMSSiteTypes on tdCMSLayouts.SiteTypeID = tdCMSSiteTypes.SiteTypeID", "LayoutID = " & lLayoutID)

            'HTML aufbauen
            sCode.bAppend("<TABLE CELLSPACING=" & Chr(34) & "0" & Chr(34) & " CELLPADDING=" & Chr(34) & "0" & Chr(34) & " width=100% " & oInfoI.oFormat.sGetFormat(oInfoI, lFormatID) & " >")
            ' For horizontal lists, $TRListStart$ and the matching $TRListEnd$ are placeholders
            ' that are replaced at the end by the row tag pieces taken from the row layout.
            If bHorizontal Then
                sCode.bAppend("$TRListStart$")
            End If

            'Detailseite
            If lAbsoluteGroup <> 0 Then
                ' An absolute group replaces the page's group tree. The tree is only used later to
                ' find the mode group on the site-list path.
                sSiteGroupTree = gsGetDBValue(oInfoI.oClientInfo, "SiteGroupTree", "tdCMSSiteGroups", "SiteGroupID=" & lAbsoluteGroup)
            Else
                sSiteGroupTree = oInfoI.sGroupTree
            End If


            'translate field
            sDataViewFields = oInfoI.oDesign.sGetDataViewFields(oInfoI, lSaveLayoutID)

            ' dataview
            lDataViewID = oInfoI.oDesign.lGetDataViewID(oInfoI, lSaveLayoutID)
            ' A layout with a data view lists that view's records; without one, the list shows the
            ' sites of a site group.
            If lDataViewID <> 0 Then

                sTargetField = oInfoI.oDesign.sGetTargetField(oInfoI, lSaveLayoutID)
                lTargetStatus = oInfoI.oDesign.lGetTargetStatus(oInfoI, lSaveLayoutID)
                sReferenceField = oInfoI.oDesign.sGetReferenceField(oInfoI, lSaveLayoutID)
                lReferenceStatus = oInfoI.oDesign.lGetReferenceStatus(oInfoI, lSaveLayoutID)
                sReferenceDefault = oInfoI.oDesign.sGetReferenceDefault(oInfoI, lSaveLayoutID)
                sReferenceField2 = oInfoI.oDesign.sGetReferenceField2(oInfoI, lSaveLayoutID)
                lReferenceStatus2 = oInfoI.oDesign.lGetReferenceStatus2(oInfoI, lSaveLayoutID)
                sReferenceDefault2 = oInfoI.oDesign.sGetReferenceDefault2(oInfoI, lSaveLayoutID)
                lSortStatus = oInfoI.oDesign.lGetSortStatus(oInfoI, lSaveLayoutID)
                lSortDynamicValuesStatus = oInfoI.oDesign.lGetSortDynamicValuesStatus(oInfoI, lSaveLayoutID)
                sNullReferenceField = oInfoI.oDesign.sGetNullReferenceField(oInfoI, lSaveLayoutID)
                lNullReferenceStatus = oInfoI.oDesign.sGetNullReferenceStatus(oInfoI, lSaveLayoutID)
                sNullReferenceType = oInfoI.oDesign.sGetNullReferenceType(oInfoI, lSaveLayoutID)
                sDirectEntity = oInfoI.oDesign.sGetDirectEntity(oInfoI, lSaveLayoutID)
                sDirectEntityField = oInfoI.oDesign.sGetDirectEntityField(oInfoI, lSaveLayoutID)
                sEventParameter = oInfoI.oDesign.sGetEventParameter(oInfoI, lSaveLayoutID)
                lEventParameterStatus = oInfoI.oDesign.lGetEventParameterStatus(oInfoI, lSaveLayoutID)
                sFreeClause = oInfoI.oDesign.sGetFreeClause(oInfoI, lSaveLayoutID)
                lEntitySearchHistory = oInfoI.oDesign.lGetEntitySearchHistoryStatus(oInfoI, lSaveLayoutID)
                sEntitySearchHistory = oInfoI.oDesign.sGetEntitySearchHistory(oInfoI, lSaveLayoutID)
                sEntityReadRecordHistory = oInfoI.oDesign.sGetEntitySetReadRecordHistory(oInfoI, lSaveLayoutID)
                sFreeClauseTrans = oInfoI.oDesign.sGetTargetField2(oInfoI, lSaveLayoutID)
                lTargetStatus2 = oInfoI.oDesign.lGetTargetStatus2(oInfoI, lSaveLayoutID)


                ' Each reference value is resolved in order: the status value from
                ' gsStatusGetValue with the extra flag, then the CMS property Status_<n>, then the
                ' layout's default. A field of "" or "0" leaves the value unresolved.
                If sReferenceField <> "" And sReferenceField <> "0" Then
                    sFormat1 = gsStatusGetValue(oInfoI, glCInt(lReferenceStatus), True)
                    If sFormat1 = "" Then
                        sFormat1 = oInfoI.oCMSInfos.sProp("Status_" & lReferenceStatus, "")
                        If sFormat1 = "" Then
                            sFormat1 = sReferenceDefault
                        End If
                    End If
                End If
                ' sFreeClause1 collects field names and sFreeClause2 the matching values, each
                ' separated by ";". For example, fields A and B with values 5 and 7 give "A;B" and
                ' "5;7".
                sFreeClause1 = sReferenceField
                sFreeClause2 = sFormat1

                If sReferenceField2 <> "" And sReferenceField2 <> "0" Then
                    sFormat2 = gsStatusGetValue(oInfoI, glCInt(lReferenceStatus2), True)
                    If sFormat2 = "" Then
                        sFormat2 = oInfoI.oCMSInfos.sProp("Status_" & lReferenceStatus2, "")
                        If sFormat2 = "" Then
                            sFormat2 = sReferenceDefault2
                        End If
                    End If
                End If

                If sFreeClause1 <> "" And sReferenceField2 <> "" Then
                    sFreeClause1 = sFreeClause1 & ";"
                    sFreeClause2 = sFreeClause2 & ";"
                End If
                sFreeClause1 = sFreeClause1 & sReferenceField2
                sFreeClause2 = sFreeClause2 & sFormat2


                ' Sortierung
                If lSortStatus <> 0 Then
                    sSort = gsStatusGetValue(oInfoI, lSortStatus)
                End If
                ' Without a sort status, status -12 may hold a pending request "<sort>,<layout
                ' ID>". When it names this layout, it is moved into SortList_<layout> and cleared,
                ' so the sort stays with the layout on later calls. A request naming another
                ' layout is left in place.
                If sSort.Length = 0 Then
                    Dim sSortParam As String = gsStatusGetValue(oInfoI, -12)
                    Dim sArr As String() = Split(sSortParam, ",")
                    If sSortParam.Length > 0 And sArr.Length = 2 Then
                        If sArr(1) = gsCStr(lSaveLayoutID) Then
                            oInfoI.oCMSInfos.Prop("SortList_" & lSaveLayoutID) = sArr(0)
                            gbStatusSetValue(oInfoI, -12, String.Empty)
                        End If
                    End If
                    sSort = oInfoI.oCMSInfos.sProp("SortList_" & lSaveLayoutID, "")
                End If

                If lSortDynamicValuesStatus <> 0 Then
                    sSortDynamicValues = gsStatusGetValue(oInfoI, lSortDynamicValuesStatus)
                End If
                ' Null reference value comes from its status, falling back to the flagged status
                ' lookup when that is empty.
                If lNullReferenceStatus <> 0 Then
                    sNullReferenceValue = gsStatusGetValue(oInfoI, lNullReferenceStatus)
                    If sNullReferenceValue = "" Then
                        sNullReferenceValue = gsStatusGetValue(oInfoI, glCInt(lNullReferenceStatus), True)
                    End If
                End If

                ' The target field and the sGetTargetField2 field are appended to the field list
                ' only, with no values added to sFreeClause2. Each nested IIf avoids a leading or
                ' doubled ";".
                sFreeClause1 = IIf(sFreeClause1 = "", sTargetField, IIf(sTargetField = "", sFreeClause1, sFreeClause1 & ";" & sTargetField))
                sFreeClause1 = IIf(sFreeClause1 = "", sFreeClauseTrans, IIf(sFreeClauseTrans = "", sFreeClause1, sFreeClause1 & ";" & sFreeClauseTrans))

                Try
                    ' Page number and page size go into the data view call. The resulting view is
                    ' kept in oDataView for binding inside the row loop.
                    oDataView = oInfoI.oDataView.goDataView(oInfoI, lDataViewID, sDataViewFields, sFreeClause1, sFreeClause2, sSort, sSortDynamicValues, sNullReferenceType, sNullReferenceField, sNullReferenceValue, lShowPage, lShowRecords, sEventParameter, lEventParameterStatus, sFreeClause, lEntitySearchHistory, sEntitySearchHistory, sEntityReadRecordHistory)
                    rs = oDataView.rsData
                Catch
                    ' The site type is restored before rethrowing; the outer Catch then wraps the
                    ' error.
                    gsGetContent = ""
                    oInfoI.lCurrentSiteTypeID = lSaveSiteTypeID
                    Throw
                End Try

                lShowColumn = lShowRecords

                ' Record count held in the session cache for this data view, -1 if absent. When
                ' every record is shown, it also becomes the limit used for delimiters.
                lDataViewPageCount = oInfoI.oClientInfo.oSessionCache.glGetValue("DataView", lDataViewID, "RecordCount", -1)
                If lShowColumn = -1 Then lShowColumn = lDataViewPageCount

            Else

                ' Referenz
                Try
                    ' A missing key makes the Collection indexer throw, which sends control to the
                    ' Catch block to load and cache the sites. A hit is rewound so it can be read
                    ' again from the first record.
                    rs = mcolCacheData("ID" & lAbsoluteGroup & "_" & oInfoI.lGroupID)
                    rs.MoveFirst()
                    lModeGroupID = mcolCacheModeGroupID("ID" & lAbsoluteGroup & "_" & oInfoI.lGroupID)

                Catch
                    ' Only sites with ShowInMenu=-1 are listed, ordered by KeyOrder then
                    ' description. The mode group is the absolute group, or else the group whose
                    ' tree matches the page's tree.
                    If lAbsoluteGroup <> 0 Then
                        rs = grsGetDBRecordset(oInfoI.oClientInfo, "tdCMSSiteGroupSites.SiteID,SiteDesc,CheckRights", "tdCMSSiteGroupSites inner join tdCMSSites on tdCMSSiteGroupSites.SiteID = tdCMSSites.SiteID", "tdCMSSiteGroupSites.SiteGroupID=" & lAbsoluteGroup & " AND ShowInMenu=-1", , "KeyOrder,SiteDesc")
                        lModeGroupID = lAbsoluteGroup
                    Else
                        rs = grsGetDBRecordset(oInfoI.oClientInfo, "tdCMSSiteGroupSites.SiteID,SiteDesc,CheckRights", "tdCMSSiteGroupSites inner join tdCMSSites on tdCMSSiteGroupSites.SiteID = tdCMSSites.SiteID", "tdCMSSiteGroupSites.SiteGroupID=" & oInfoI.lGroupID & " AND ShowInMenu=-1", , "KeyOrder,SiteDesc")
                        lModeGroupID = glGetDBValue(oInfoI.oClientInfo, "SiteGroupID", "tdCMSSiteGroups", "SiteGroupTree=" & gsStr2Sql(sSiteGroupTree), 0)
                    End If
                    ' Cached under the key used above. lDataViewPageCount is set only on this
                    ' load, so a cache hit leaves it at -1.
                    mcolCacheData.Add(rs, "ID" & lAbsoluteGroup & "_" & oInfoI.lGroupID)
                    mcolCacheModeGroupID.Add(lModeGroupID, "ID" & lAbsoluteGroup & "_" & oInfoI.lGroupID)
                    lDataViewPageCount = rs.RecordCount
                End Try

                lShowColumn = lShowRecords
                If lShowColumn = -1 Then lShowColumn = lDataViewPageCount
            End If

            ' The header is suppressed only when NoHeader is set and there are no records.
            If Not lNoHeader Or Not rs.EOF Then
                If lHeaderLayoutID <> 0 Then
                    ' Format is switched to the header format so contents resolved by
                    ' msReplaceContent render with it, then switched back.
                    lCurrentFormatID = oInfoI.lCurrentFormatID ' temp frombegin safe
                    sTemp = oInfoI.oDesign.sGetDesign(oInfoI, lHeaderLayoutID, lHeaderFormatID)
                    oInfoI.lCurrentFormatID = lHeaderFormatID
                    sTemp = msReplaceContent(oInfoI, sTemp, oInfoI.lCurrentSiteID, oInfoI.lCurrentGroupID)
                    sTemp = gsClearPermission(oInfoI, 2, sTemp)
                    oInfoI.lCurrentFormatID = lCurrentFormatID  ' temp frombegin safe
                    sCode.bAppend(sTemp)
                End If
            End If

            ' The empty layout is rendered only when there are no records, with the same format
            ' swap as the header.
            If lEmptyLayoutID <> 0 Then
                If rs.EOF Then
                    lCurrentFormatID = oInfoI.lCurrentFormatID ' temp frombegin safe
                    sTemp = oInfoI.oDesign.sGetDesign(oInfoI, lEmptyLayoutID, lEmptyFormatID)
                    oInfoI.lCurrentFormatID = lEmptyFormatID
                    sTemp = msReplaceContent(oInfoI, sTemp, oInfoI.lCurrentSiteID, oInfoI.lCurrentGroupID)
                    sTemp = gsClearPermission(oInfoI, 2, sTemp)
                    oInfoI.lCurrentFormatID = lCurrentFormatID  ' temp frombegin safe
                    sCode.bAppend(sTemp)
                End If
            End If

            ' This saved format is restored after the loop, because the rows switch it for each
            ' record.
            lCurrentFormatID = oInfoI.lCurrentFormatID
            If lFormatID <> 0 Then
                oInfoI.lCurrentFormatID = lFormatID
            End If

            ' The delimiter is rendered with the horizontal flag, and mGetTRInfo strips its first
            ' <TR ...> and last </TR>. The tag pieces it captures go into throw-away arguments.
            If lDelimiterLayoutID <> 0 Then
                sDelimiter = oInfoI.oDesign.sGetDesign(oInfoI, lDelimiterLayoutID, oInfoI.lCurrentFormatID, bHorizontal)
                mGetTRInfo(sDelimiter, "", "")
            End If

            Do While Not rs.EOF

                ' A record is rendered when its 1-based number lies in the page window or all
                ' records are shown. When the data view's cached count is known, no window is
                ' applied here at all.
                If lFirstShow <= lCount + 1 And lLastShow >= lCount + 1 Or lShowRecords = -1 Or lShowRecords = 0 Or lDataViewPageCount <> -1 Then

                    If lDataViewID <> 0 Then


                        ' Same window test, written with the 0-based counter.
                        If (lCount >= lFirstShow - 1 And lCount <= lLastShow - 1) Or lShowRecords = -1 Or lDataViewPageCount <> -1 Then


                            ' Target setzen
                            If lTargetStatus <> 0 Then
                                Try
                                    ' Each row's target value is exposed as temp_Status_<status>
                                    ' while the row renders. Column names use "_" in place of ".",
                                    ' so "T.ID" is read as "T_ID". A missing column is ignored.
                                    oInfoI.oCMSInfos.Prop("temp_Status_" & lTargetStatus) = rs.Fields(Replace(sTargetField, ".", "_")).Value
                                Catch
                                End Try
                                Try
                                    oInfoI.oCMSInfos.Prop("temp_Status_" & lTargetStatus2) = rs.Fields(Replace(sFreeClauseTrans, ".", "_")).Value
                                Catch
                                End Try
                                ' Mode vorerst noch direkt gesetzt
                                lSiteTypeClassID = glGetDBValue(oInfoI.oClientInfo, "SiteTypeClassID", "tdCMSLayouts inner join tdCMSSiteTypes on tdCMSLayouts.SiteTypeID = tdCMSSiteTypes.SiteTypeID", "LayoutID = " & lSaveLayoutID)
                                ' FormMode_<site type class> becomes 2 for the row whose target
                                ' value equals the current status value, and 0 for every other
                                ' row.
                                If sTargetField <> "" Then
                                    If gsStatusGetValue(oInfoI, lTargetStatus) = rs.Fields(Replace(sTargetField, ".", "_")).sValue Then
                                        oInfoI.oCMSInfos.Prop("FormMode_" & lSiteTypeClassID) = 2
                                    Else
                                        oInfoI.oCMSInfos.Prop("FormMode_" & lSiteTypeClassID) = 0
                                    End If
                                End If
                            End If

                            ' Row layout. For horizontal lists, mGetTRInfo strips its outer row
                            ' tags and keeps them for the $TRList...$ placeholders; each call
                            ' overwrites the kept pieces.
                            sFormat = oInfoI.oDesign.sGetDesign(oInfoI, lSaveLayoutID, lFormatID, bHorizontal, True)
                            If bHorizontal Then
                                mGetTRInfo(sFormat, sTRStart, sTREnd)
                            End If

                            'Tabelle aufbauen
                            If lAlternateFormatID <> 0 Then
                                sFilter = oInfoI.oDesign.sGetDesign(oInfoI, lSaveLayoutID, lAlternateFormatID, False, True)
                                ' With AlternateFormatID set, the flag flips for each rendered
                                ' record: record 1 normal, record 2 alternate, record 3 normal.
                                bUseAlternate = Not bUseAlternate
                            Else
                                bUseAlternate = False
                            End If
                            If bUseAlternate Then
                                oInfoI.lCurrentFormatID = lAlternateFormatID
                                sTemp = sFilter
                            Else
                                oInfoI.lCurrentFormatID = lFormatID
                                sTemp = sFormat
                            End If

                            ' Link falls Target angegeben
                            If lTargetStatus <> 0 And sTargetField <> "" Then
                                ' The link status gets the row's target value. Without a target
                                ' status and without a detail site or group, the detail status
                                ' carries the link instead. bLinkSet makes sure the link is
                                ' cleared after rendering.
                                gStatusLinkSet(oInfoI, lTargetStatus, rs.Fields(Replace(sTargetField, ".", "_")).sValue)
                                bLinkSet = True
                            ElseIf lDetailSite = 0 And lDetailSiteGroup = 0 And lTargetStatus = 0 And sTargetField <> "" Then
                                gStatusLinkSet(oInfoI, lDetailStatus, rs.Fields(Replace(sTargetField, ".", "_")).sValue)
                                bLinkSet = True
                            End If

                            ' oCurrentDataView is set only around each msReplaceContent call and
                            ' cleared straight after, so rendering outside this row does not see
                            ' the row's view.
                            oInfoI.oCurrentDataView = oDataView

                            sTemp = msReplaceContent(oInfoI, sTemp, oInfoI.lCurrentSiteID, oInfoI.lCurrentGroupID)

                            oInfoI.oCurrentDataView = Nothing


                            'Detailverlinkung nach altem Interface (temp)
                            lOldSiteID = oInfoI.lCurrentSiteID
                            lOldGroupID = oInfoI.lCurrentGroupID
                            ' Binding uses the detail site and group when either is configured;
                            ' the page's values are restored right after.
                            If lDetailSite <> 0 Or lDetailSiteGroup <> 0 Then
                                oInfoI.lCurrentSiteID = lDetailSite
                                oInfoI.lCurrentGroupID = lDetailSiteGroup
                            End If

                            'BindData
                            sTemp = oInfoI.oDataView.sReplaceContent(oInfoI, sTemp, oDataView, oInfoI.lCurrentSiteID, oInfoI.lCurrentGroupID, sDirectEntity, sDirectEntityField, 1)

                            oInfoI.lCurrentSiteID = lOldSiteID
                            oInfoI.lCurrentGroupID = lOldGroupID


                            oInfoI.oCurrentDataView = oDataView

                            ' Second pass expands $Content:n$ markers that data binding inserted.
                            sTemp = msReplaceContent(oInfoI, sTemp, oInfoI.lCurrentSiteID, oInfoI.lCurrentGroupID)

                            oInfoI.oCurrentDataView = Nothing
                            sTemp = gsClearPermission(oInfoI, 2, sTemp)

                            If bLinkSet Then
                                gStatusLinkClear(oInfoI)
                            End If

                            bLinkSet = False

                            ' Temp Status löschen
                            If lTargetStatus <> 0 Then
                                ' Removing the per-row temp status keeps the next row and later
                                ' contents from seeing this row's values.
                                oInfoI.oCMSInfos.gbRemoveProperty("temp_Status_" & lTargetStatus)
                                oInfoI.oCMSInfos.gbRemoveProperty("temp_Status_" & lTargetStatus2)
                            Else
                                oInfoI.oCMSInfos.gbRemoveProperty("temp_Status_" & lDetailStatus)
                            End If


                            ' With ColumnCount 3, record 1 is appended normally, while records 2
                            ' and 3 go through mAddRowContents. That call merges their cells into
                            ' record 1's marked rows and empties sTemp, so nothing more is
                            ' appended for them.
                            If lColumnCount > 1 Then
                                If lCurrentColumn > 1 Then
                                    mAddRowContents(sTemp, sCode)

                                End If
                            End If

                            lCurrentColumn = lCurrentColumn + 1

                            ' After ColumnCount records, the wfTR markers are removed so the next
                            ' record starts new rows instead of merging.
                            If lColumnCount > 1 And lCurrentColumn > lColumnCount Then
                                lCurrentColumn = 1
                                mUnsignSignedTR(sCode)
                            End If

                            sCode.bAppend(sTemp)

                        End If

                    Else

                        ' Site-list record: when CheckRights is set, the site is skipped unless
                        ' gbCheckPermission allows it.
                        bAsk = rs.Fields("CheckRights").bValue
                        bShow = True

                        If bAsk Then
                            If Not gbCheckPermission(oInfoI, rs.Fields("SiteID").lValue) Then bShow = False
                        End If

                        If bShow Then
                            sFormat = oInfoI.oDesign.sGetDesign(oInfoI, lSaveLayoutID, lFormatID, bHorizontal)
                            If bHorizontal Then
                                mGetTRInfo(sFormat, sTRStart, sTREnd)
                            End If

                            'Tabelle aufbauen
                            If lAlternateFormatID <> 0 Then
                                sFilter = oInfoI.oDesign.sGetDesign(oInfoI, lSaveLayoutID, lAlternateFormatID)
                                bUseAlternate = Not bUseAlternate
                            Else
                                bUseAlternate = False
                            End If
                            If bUseAlternate Then
                                oInfoI.lCurrentFormatID = lAlternateFormatID
                                sTemp = sFilter
                            Else
                                oInfoI.lCurrentFormatID = lFormatID
                                sTemp = sFormat
                            End If

                            ' Contents in the row layout resolve against the listed site with
                            ' group 0, so mlGetContentID looks up site contents.
                            sTemp = msReplaceContent(oInfoI, sTemp, rs.Fields("SiteID").lValue, 0)

                            'href für detailinhalt
                            sEndTemp = rs.Fields("SiteDesc").sValue
                            ' $SiteDesc$ becomes a link built from the translated description;
                            ' $Param$ becomes the site ID.
                            sEndTemp = gsTranslatePortal(oInfoI, sEndTemp, rs.Fields("SiteID").lValue, FrontendApp.CMS.ASPCMS.ASPCMSInfo.wfEnumTranslationCategory.wfEnumTranslationLink)
                            sEndTemp = gsGetLink(oInfoI, sEndTemp, rs.Fields("SiteID").lValue, 0, lFormatID)

                            sTemp = Replace(sTemp, "$SiteDesc$", sEndTemp)
                            sTemp = Replace(sTemp, "$Param$", rs.Fields("SiteID").sValue)
                            sCode.bAppend(sTemp)
                        End If
                    End If

                End If
                ' lCount only advances when a page window exists; with all records shown it stays
                ' 0.
                If lLastShow > 0 Then lCount = lCount + 1
                rs.MoveNext()

                If Not rs.EOF Then
                    ' A delimiter goes between records while lCount + ColumnCount does not exceed
                    ' lShowColumn. It is appended whether or not the previous record was rendered.
                    If lCount + lColumnCount <= lShowColumn Then sCode.bAppend(sDelimiter)
                End If
            Loop

            ' Removes wfTR markers left over from an incomplete last line.
            mUnsignSignedTR(sCode)


            ' Back to the format that was current before the rows.
            oInfoI.lCurrentFormatID = lCurrentFormatID

            If lFooterLayoutID <> 0 Then
                lCurrentFormatID = oInfoI.lCurrentFormatID 'frombegin safe
                ' Footer is rendered with its own format, then gets content markers and class
                ' actions replaced.
                sEndTemp = oInfoI.oDesign.sGetDesign(oInfoI, lFooterLayoutID, lFooterFormatID)


                oInfoI.lCurrentFormatID = lFooterFormatID
                ' Positionspanel ersetzen 
                sEndTemp = msReplaceContent(oInfoI, sEndTemp, oInfoI.lCurrentSiteID, oInfoI.lCurrentGroupID)
                ' Modules ersetzen 
                sEndTemp = oInfoI.oDesign.sReplaceClassActions(oInfoI, lFooterLayoutID, sEndTemp, oInfoI.oDesign.lGetSiteType(oInfoI, lFooterLayoutID))


                sEndTemp = gsClearPermission(oInfoI, 2, sEndTemp)
                sCode.bAppend(sEndTemp)
                oInfoI.lCurrentFormatID = lCurrentFormatID  ' temp frombegin safe
            End If


            If bHorizontal Then sCode.bAppend("$TRListEnd$")

            sCode.bAppend("</TABLE>")

            ' Paging results are stored under the global layout's site type: page, record count,
            ' page size and page total.
            oInfoI.oCMSInfos.Prop("List_Page_" & lGlobalSiteTypeID) = lShowPage

            oInfoI.oCMSInfos.Prop("List_PageCount_" & lGlobalSiteTypeID) = lDataViewPageCount
            oInfoI.oCMSInfos.Prop("List_ShowRecords" & lGlobalSiteTypeID) = lShowRecords

            ' A known data view count replaces the loop counter, which only counts records read.
            If lDataViewPageCount <> -1 Then lCount = lDataViewPageCount

            If lCount = 0 Or lShowRecords = -1 Then
                oInfoI.oCMSInfos.Prop("List_Pages_" & lGlobalSiteTypeID) = 1
            Else
                ' Page count rounds up; 25 records at 10 per page give 2.5, rounded up to 3.
                oInfoI.oCMSInfos.Prop("List_Pages_" & lGlobalSiteTypeID) = gcRound(CDec(lCount / lShowRecords), 0, wfEnumRoundMode.wfRoundModeUp)
            End If

            'Returnstring aufbauen
            sHTML = sCode.sString

            If bHorizontal Then
                ' Replaced with the tags captured from the row layout. With no rows they were
                ' never captured, so the placeholders are removed.
                sHTML = Replace(sHTML, "$TRListStart$", sTRStart)
                sHTML = Replace(sHTML, "$TRListEnd$", sTREnd)
            End If


            ' Only site lists reach this, since only that path sets lModeGroupID.
            If lModeGroupID <> 0 Then
                'Addinfo
                mbAddModeInfo(oInfoI, sHTML, lModeGroupID, True)
            End If

            ' Restores the caller's site type before returning.
            oInfoI.lCurrentSiteTypeID = lSaveSiteTypeID

            Return sHTML

        Catch ex As Exception
            gsGetContent = ""
            Throw New wfAppException("Fehler bei Content List (" & lContentID & "):" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Replaces each $Content:&lt;type&gt;$ marker with the content configured for that type on the
    ''' given site or group. Markers are searched in the original sHTML while replacements build up
    ''' in the return value, so markers inside inserted content are not expanded by this call. A
    ''' marker whose type or content ID is 0 stays in the text.
    ''' </summary>
    Private Function msReplaceContent(ByVal oInfo As FrontendApp.CMS.ASPCMS.ASPCMSInfo, ByVal sHTML As String, ByVal lSiteID As Integer, ByVal lGroupID As Integer) As String
        'ersetzt in einem HTMLstring die content

        Dim lPos As Int32
        Dim lCount As Int32
        Dim lContentTypeID As Int32
        Dim lContentID As Int32
        Dim sContent As String
        Dim bStop As Boolean

        msReplaceContent = sHTML
        lCount = 1

        ' alle contents durchgehen
        Do While Not bStop
            ' lCount is the search start; after a marker it moves past that marker's closing "$".
            lPos = InStr(lCount, sHTML, "$Content:")
            If lPos > 0 Then
                'ende des positionsparameters
                lCount = InStr(lPos + 1, sHTML, "$")
                If lCount > 0 Then
                    ' The text after "$Content:" goes through glCInt to give the content type ID.
                    lContentTypeID = glCInt(Mid(sHTML, lPos + Len("$Content:"), lCount - lPos - Len("$")))
                    If lContentTypeID <> 0 Then
                        lContentID = mlGetContentID(oInfo, lContentTypeID, lSiteID, lGroupID)
                        If lContentID <> 0 Then
                            sContent = oInfo.oContent.sGetContent(oInfo, lContentID, lContentTypeID)
                            ' Replace hits every copy of the marker at once, so a repeated marker
                            ' needs only one lookup.
                            msReplaceContent = Replace(msReplaceContent, "$Content:" & lContentTypeID & "$", sContent)
                        End If
                        lCount = lCount + 1
                    End If
                Else
                    bStop = True
                End If
            Else
                bStop = True
            End If
        Loop
    End Function

    ''' <summary>
    ''' Content ID for a content type. It comes from mcolCacheContentID if the key exists, else from
    ''' the site's contents when lSiteID is nonzero, otherwise from the group's contents. When none
    ''' is found, the nearest ancestor group's content is used.
    ''' </summary>
    Private Function mlGetContentID(ByVal oInfo As FrontendApp.CMS.ASPCMS.ASPCMSInfo, ByVal lContentTypeID As Integer, ByVal lSiteID As Integer, ByVal lGroupID As Integer) As Integer
        Dim rs As Recordset
        Dim sTree As String

        Try
            mlGetContentID = mcolCacheContentID("ID_" & lContentTypeID & "_" & lSiteID & "_" & lGroupID)

        Catch
            If lSiteID <> 0 Then
                mlGetContentID = glGetDBValue(oInfo.oClientInfo, "ContentID", "tdCMSSiteContents", "SiteID=" & lSiteID & " AND ContentTypeID=" & lContentTypeID)
            Else
                mlGetContentID = glGetDBValue(oInfo.oClientInfo, "ContentID", "tdCMSSiteGroupContents", "SiteGroupID=" & lGroupID & " AND ContentTypeID=" & lContentTypeID)
            End If
            ' Get content from Parents
            If mlGetContentID = 0 Then
                sTree = msGetTreeClause(oInfo, lSiteID, lGroupID)
                ' Ancestors come from msGetTreeClause. A descending tree order puts deeper
                ' prefixes first, and the loop stops at the first nonzero ID.
                rs = grsGetDBRecordset(oInfo.oClientInfo, "ContentID", "tdCMSSitegroups inner join tdCMSSiteGroupContents on tdCMSSitegroups.sitegroupID = tdCMSSiteGroupContents.sitegroupID", sTree & " AND ContentTypeID=" & lContentTypeID, , "sitegrouptree desc")

                Do While Not rs.EOF And mlGetContentID = 0
                    mlGetContentID = rs.Fields("ContentID").lValue
                    rs.MoveNext()
                Loop

            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds an SQL OR condition that matches every prefix of the site's or group's tree at "."
    ''' boundaries. With lGroupID 0, the tree of the site's main group is used.
    ''' </summary>
    Private Function msGetTreeClause(ByVal oInfo As FrontendApp.CMS.ASPCMS.ASPCMSInfo, ByVal lSiteID As String, ByVal lGroupID As Integer) As String
        'gibt für eine Site und Sitegroup ein Treeclause

        Dim sGroupTree As String
        Dim sTree() As String
        Dim lPos As Int32
        Dim sClause As String
        Dim sSiteGroupTree As String


        If lGroupID = 0 Then
            sSiteGroupTree = gsGetDBValue(oInfo.oClientInfo, "SiteGroupTree", "tdCMSSites inner join tdCMSSiteGroups on tdCMSSites.MainSiteGroupID = tdCMSSiteGroups.SiteGroupID ", "SiteID=" & lSiteID)
        Else
            sSiteGroupTree = gsGetDBValue(oInfo.oClientInfo, "SiteGroupTree", "tdCMSSiteGroups ", "SiteGroupID=" & lGroupID)
        End If

        sTree = Split(sSiteGroupTree, ".")

        sClause = ""
        sGroupTree = ""

        ' Tree "1.5.9." splits into "1", "5", "9", "" and yields prefixes "1.", "1.5." and
        ' "1.5.9.". The last split element is skipped, so text after the final dot never forms a
        ' prefix.
        For lPos = 0 To UBound(sTree) - 1
            sGroupTree = sGroupTree & sTree(lPos) & "."
            If sClause <> "" Then
                sClause = sClause & " or "
            End If
            sClause = sClause & " sitegrouptree = " & gsStr2Sql(sGroupTree)
        Next

        ' An empty tree gives "(1=1)", which matches every group.
        If sClause = "" Then
            sClause = "1=1"
        End If

        Return "(" + sClause + ")"

    End Function

    ''' <summary>
    ''' Appends an edit icon that opens the site-management wizard for lGroupID. Without
    ''' Login_ClientID it returns False and changes nothing; otherwise it returns True, and the icon
    ''' is added only when lMode is 1 or 3.
    ''' </summary>
    Private Function mbAddModeInfo(ByVal oInfo As FrontendApp.CMS.ASPCMS.ASPCMSInfo, ByRef sHTML As String, ByVal lGroupID As Integer, Optional ByVal bSites As Boolean = False) As Boolean
        Dim sFormat As String
        Dim sTemp As String = ""
        Dim sAddInfo As String
        Dim sMainLink As String

        If oInfo.oCMSInfos.sProp("Login_ClientID") = "" Then
            mbAddModeInfo = False
            Exit Function
        End If

        If oInfo.lMode = 1 Or oInfo.lMode = 3 Then

            ' edit mode zurücksetzen
            If oInfo.oCMSInfos.lProp("TEMP_EditMode") = 0 Then

                ' The script include and the client ID and web root variables are added once;
                ' TEMP_EditMode = -1 stops later calls from adding them again.
                gbAddScriptInclude(oInfo, "/IE50/js/wfWindow.js")
                ' root
                oInfo.sASPInclude = oInfo.sASPInclude & "<SCRIPT LANGUAGE=""JavaScript""> "
                oInfo.sASPInclude = oInfo.sASPInclude & "var msClientID='" & oInfo.oCMSInfos.sProp("Login_ClientID") & "';"

                oInfo.sASPInclude = oInfo.sASPInclude & "var msWebPageRoot='" & oInfo.wfCacheWebPageRoot & "';"
                oInfo.sASPInclude = oInfo.sASPInclude & "</SCRIPT>"

                oInfo.oCMSInfos.Prop("TEMP_EditMode") = -1
            End If

            'vorne
            If bSites Then lGroupID = lGroupID * -1
            ' For site lists the group ID was negated just above, so it reaches the wizard as a
            ' negative MasterID.
            sMainLink = oInfo.wfCacheWebPageRoot & "/IE50/system/wizards/MainWizard.aspx?ClientID=" & _
            oInfo.oCMSInfos.sProp("Login_ClientID") & _
            "&WizardName=CMSSiteManagement&NonModal=-1&MasterID=" & _
            lGroupID

            sAddInfo = " Onclick=""gsCallModalWindow('" & sMainLink & "','SiteManagement','',true); "" "

            sFormat = oInfo.oFormat.sGetFormat(oInfo, oInfo.lCurrentFormatID)
            sTemp = sTemp + sHTML
            sTemp = sTemp + "<IMG Src=""CMSEdit.gif"" " & sAddInfo & ">"
            sHTML = sTemp
        End If
        mbAddModeInfo = True
    End Function
    ''' <summary>
    ''' Cuts the first &lt;TR ...&gt; opening tag and the last &lt;/TR&gt; out of a layout,
    ''' returning them in sTRStart and sTREnd and the rest in sLayout with wfTR markers removed. Tag
    ''' search ignores case. Example: "&lt;TR class=x&gt;&lt;TD&gt;a&lt;/TD&gt;&lt;/TR&gt;" leaves
    ''' "&lt;TD&gt;a&lt;/TD&gt;", with sTRStart "&lt;TR class=x&gt;" and sTREnd "&lt;/TR&gt;".
    ''' </summary>
    Private Sub mGetTRInfo(ByRef sLayout As String, ByRef sTRStart As String, ByRef sTREnd As String)
        Dim lPos As Int32
        Dim sTemp As String
        Dim oTemp As FastString

        lPos = InStr(0, sLayout, "<TR", CompareMethod.Text)
        If lPos > 0 Then
            lPos = InStr(lPos, sLayout, ">", CompareMethod.Text)
            sTRStart = Left(sLayout, lPos)
        End If

        ' When no <TR is found, lPos is 0 and the whole layout is kept.
        sLayout = Mid(sLayout, lPos + 1)

        If sLayout.Length > 0 Then
            oTemp = New FastString
            oTemp.bAppend(sLayout)
            mUnsignSignedTR(oTemp)
            sLayout = oTemp.sString
            oTemp.bClear()
        End If

        lPos = InStr(0, sLayout, "</TR>", CompareMethod.Text)
        ' Walks forward to the last </TR> in the layout.
        Do While (InStr(lPos + 1, sLayout, "</TR>", CompareMethod.Text) > 0)
            lPos = InStr(lPos + 1, sLayout, "</TR>", CompareMethod.Text)
        Loop
        If lPos > 0 Then
            sTREnd = Mid(sLayout, lPos, 5)
            sTemp = Mid(sLayout, lPos + 5)
            sLayout = Left(sLayout, lPos - 1) & sTemp
        End If
    End Sub

    ''' <summary>
    ''' Merges a record's rows into rows already in oHTML. For each "&lt;TR wfTR&lt;id&gt; ...&gt;"
    ''' in sLayout, it takes the text up to "&lt;/TR wfTR&lt;id&gt; &gt;" and inserts it before that
    ''' same closing tag in oHTML, so the cells join the existing line. sLayout is emptied at the
    ''' end, so the caller appends nothing for this record.
    ''' </summary>
    Private Sub mAddRowContents(ByRef sLayout As String, ByRef oHTML As FastString)
        Dim lPosStart As Int32
        Dim lPosEnd As Int32

        Dim lPos As Int32
        Dim sId As String
        Dim sContent As String

        lPosStart = 0
        lPosEnd = 0
        lPos = -1
        sId = String.Empty
        sContent = String.Empty

        Do While Not (lPos = 0)
            lPos = InStr(lPos, sLayout, "<TR wfTR", CompareMethod.Text)
            If lPos > 0 Then
                lPos += 4
                lPosEnd = InStr(lPos, sLayout, " ", CompareMethod.Text)
                sId = Mid(sLayout, lPos, lPosEnd - lPos)
                lPosStart = InStr(lPos, sLayout, ">", CompareMethod.Text) + 1

                lPosEnd = InStr(lPosStart, sLayout, "</TR " & sId & " >", CompareMethod.Text)
                sContent = Mid(sLayout, lPosStart, lPosEnd - lPosStart)

                oHTML.bReplace("</TR " & sId & " >", sContent & "</TR " & sId & " >")
                ' Removing the id from the layout stops the same tag from being found again; lPos
                ' = -1 restarts the search.
                sLayout = Replace(sLayout, sId, String.Empty)
                lPos = -1
            End If
            sId = String.Empty
            sContent = String.Empty
        Loop

        sLayout = String.Empty
    End Sub


    ''' <summary>
    ''' Removes every wfTR marker from oHTML, together with the space before it and the one after,
    ''' wherever it occurs; for example, "&lt;TR wfTR3 &gt;" and "&lt;/TR wfTR3 &gt;" become
    ''' "&lt;TR&gt;" and "&lt;/TR&gt;". Loops until no marker remains.
    ''' </summary>
    Private Sub mUnsignSignedTR(ByRef oHTML As FastString)
        Dim lPos As Int32
        Dim lTREnd As Int32
        Dim sId As String

        lTREnd = 0
        lPos = -1
        sId = String.Empty

        Do While Not (lPos = 0)
            lPos = InStr(-1, oHTML.sString, "wfTR", CompareMethod.Text)
            If lPos > 0 Then
                lTREnd = InStr(lPos, oHTML.sString, " ", CompareMethod.Text)
                sId = Mid(oHTML.sString, lPos - 1, lTREnd - lPos + 2)
                oHTML.bReplace(sId, String.Empty)
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Creates the LinkPage on first access and returns the same instance afterwards.
    ''' </summary>
    Public ReadOnly Property moLink() As LinkPage
        Get
            If moLinkInt Is Nothing Then moLinkInt = New LinkPage
            moLink = moLinkInt
        End Get
    End Property



    ''' <summary>
    ''' Drops the reference to the LinkPage instance.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        moLinkInt = Nothing
    End Sub
End Class
