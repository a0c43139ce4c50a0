' Builds the HTML for a CMS menu content element. It lists the direct children of a site-group
' tree, or of another configured entity tree, and optionally the sites of the current or a fixed
' group, rendering each entry through its own layout. gsGetContent drives the whole run. While
' each entry's placeholders are replaced, it temporarily rewrites the shared ASPCMSInfo state
' (current group, site, tree, format and status properties) and then restores the saved values.
' mGetTRInfo splits row tags off horizontal layouts so all entries share one table row,
' moReplaceDataView builds the data view used for non-site-group trees, and mbAddModeInfo appends
' an edit icon in edit modes; four Collection fields cache lookups per instance so repeated calls
' skip the database.
Option Strict On
Option Explicit On
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.Sys.DataViews
Imports System.Web.UI
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFunctions
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSInfo
Imports dorrador.BusinessTasks.CMS.CMSPermissions.Permission
Imports System.Web


''' <summary>
''' Implements the CMS content-type interface; the cache collections below belong to the instance,
''' so anything stored under a key is reused by later calls on the same instance.
''' </summary>
Public Class MenuPage

    Implements wfICMSContentTypes.ICMSContentTypeClass

    '##ModelId=3AB650020004
    Private moLinkInt As LinkPage
    ''' <summary>
    ''' Creates the LinkPage on first access and returns that same instance on every later access.
    ''' </summary>
    Public ReadOnly Property moLink() As LinkPage
        '##ModelId=3AB6500202F8
        Get
            If moLinkInt Is Nothing Then moLinkInt = New LinkPage()
            Return moLinkInt
        End Get
    End Property
    ''' <summary>
    ''' Caches the tdCMSMenu recordset per content, keyed "ID" followed by the content ID, e.g.
    ''' "ID42".
    ''' </summary>
    Private mcolCacheData As New Collection
    ''' <summary>
    ''' Caches the resolved tree string under a key made of absolute group, the portal's current
    ''' group tree and the entity tree name, so the same menu seen from a different current tree
    ''' gets its own entry.
    ''' </summary>
    Private mcolCacheGroupTree As New Collection
    ''' <summary>
    ''' Caches the group ID resolved together with the tree in mcolCacheGroupTree, under the same
    ''' composed key; both are written in the same step.
    ''' </summary>
    Private mcolCacheGroupID As New Collection
    ''' <summary>
    ''' Caches the site list of a group, keyed "ID" followed by the group ID whose sites are listed.
    ''' </summary>
    Private mcolCacheSiteGroupData As New Collection
    '##ModelId=3AB650030063
    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements wfICMSContentTypes.ICMSContentTypeClass.gsGetContent
        '********************************************************************************
        '*   Function:   gsGetContent()
        '*   Purpose:    Menue usw. 
        '*   Date:       2/99, 4/99, 7/99
        '*   Remark:     -	Immer vertikal zu generieren; Layout kann jedoch horizontal 
        '*                  generieren, giltz für gesamt-Menu und Folge-Menu; ev. auch Trennlayout
        '*   History:
        '*   
        '********************************************************************************
        Dim oPortalInfo As ASPCMSInfo
        Dim oDataView As DataView
        Dim oFastStr As FastString
        Dim oRS As Recordset
        Dim oFieldsRS As Recordset
        Dim lSaveCurrentGroupID As Integer
        Dim lSaveCurrentSiteID As Integer
        Dim lGroupLayoutID As Integer
        Dim lSiteLayoutID As Integer
        Dim lMenuFormatID As Integer
        Dim lSaveCurrentFormatID As Integer
        Dim bShowGroups As Boolean
        Dim bShowSites As Boolean
        Dim bCheckRights As Boolean
        Dim sSiteGroupTree As String = ""
        Dim bSuccess As Boolean
        Dim lGroupID As Integer
        Dim lAbsoluteGroup As Integer
        Dim lSiteTypeClassID As Integer
        Dim bHorizontal As Boolean
        Dim lAbsoluteStatus As Integer
        Dim lDelimiterLayoutID As Integer
        Dim sRetValue As String = ""
        Dim bShowInMenu As Boolean
        Dim sShowInMenu As String
        Dim sAddField As String
        Dim sLayout As String
        Dim sExternalIDField As String = ""
        Dim sTable As String = ""
        Dim sTreeField As String = ""
        Dim lDBID As Integer
        Dim sDBIndexField As String = ""
        Dim sDescField As String = ""
        Dim lTargetSiteID As Integer
        Dim lTargetSiteGroupID As Integer
        Dim bMenuLinkSet As Boolean
        Dim bGroupFound As Boolean
        Dim bSiteShown As Boolean
        Dim TRMenuStartLayout As String = ""
        Dim TRMenuEndLayout As String = ""
        Dim sStatus As String = ""
        Dim lTargetStatus As Integer
        Dim sKeyOrderField As String = ""
        Dim sTempSiteGroupTree As String
        Dim sTempTree As String
        Dim lTempFormatID As Integer
        Dim sDesignDelimiter As String = ""
        Dim sSubTree As String
        Dim sDescMain As String
        Dim sStatusCopy As String
        Dim sTempResult As String
        Dim lSearchID As Integer
        Dim lTempTRID_Start As Integer
        Dim bItemAppended As Boolean
        ' Settings come from tdCMSMenu and the tree columns from tsEntities; group entries and
        ' then site entries are appended to one table, and any exception is rethrown as
        ' wfAppException carrying the content ID.
        Try
            oPortalInfo = CType(oInfo, ASPCMSInfo)
            ' Original-Site festhalten
            lSaveCurrentGroupID = oPortalInfo.lCurrentGroupID
            lSaveCurrentSiteID = oPortalInfo.lCurrentSiteID
            oFastStr = New FastString()
            ' Daten lesen

            Try
                ' Menu aus Cache holen
                oRS = CType(mcolCacheData.Item("ID" & lContentID), Recordset)
            Catch objException As Exception
                ' Menu aus DB holen
                oRS = grsGetDBRecordset(oPortalInfo.oClientInfo, "*", "tdCMSMenu", "ContentID=" & lContentID, "", "", wfEnumDataSources.wfDataSourceData)
                mcolCacheData.Add(oRS, "ID" & lContentID, -1, -1)
            End Try


            ' Without a menu row every setting keeps its default (zero or False), so neither
            ' groups nor sites are rendered and only the empty table is returned.
            If Not oRS.EOF Then
                lGroupLayoutID = oRS.Fields("GroupLayoutID").lValue
                lSiteLayoutID = oRS.Fields("SiteLayoutID").lValue
                lMenuFormatID = oRS.Fields("FormatID").lValue
                bShowGroups = oRS.Fields("ShowGroups").bValue
                bShowSites = oRS.Fields("ShowSites").bValue
                lAbsoluteGroup = oRS.Fields("AbsoluteGroup").lValue
                bHorizontal = oRS.Fields("Horizontal").bValue
                lAbsoluteStatus = oRS.Fields("AbsoluteGroupStatus").lValue
                lTargetStatus = oRS.Fields("TargetStatus").lValue
                sSiteGroupTree = oRS.Fields("BaseEntityTree").sValue
                ' An empty BaseEntityTree means the standard site-group tree; any other name
                ' selects an entity whose table and columns are read from tsEntities below.
                If sSiteGroupTree = "" Then sSiteGroupTree = "CMSSiteGroups"

                lTargetSiteID = oRS.Fields("TargetSiteID").lValue
                lTargetSiteGroupID = oRS.Fields("TargetSiteGroupID").lValue
                lDelimiterLayoutID = oRS.Fields("DelimiterLayoutID").lValue
            End If

            ' Format
            lSaveCurrentFormatID = oPortalInfo.lCurrentFormatID
            ' The menu's own format becomes the current format while rendering; the previous one
            ' was saved just above and is put back at the end.
            If lMenuFormatID <> 0 Then oPortalInfo.lCurrentFormatID = lMenuFormatID

            ' Link target rules: with neither site nor group configured, links point to the
            ' current site and group; a configured site wins and clears the group. Example:
            ' TargetSiteID=0 and TargetSiteGroupID=7 keeps group 7; TargetSiteID=12 forces the
            ' group to 0.
            If lTargetSiteID = 0 Then
                If lTargetSiteGroupID = 0 Then
                    lTargetSiteID = oPortalInfo.lCurrentSiteID
                    lTargetSiteGroupID = oPortalInfo.lCurrentGroupID
                End If
            Else
                lTargetSiteGroupID = 0
            End If

            ' Rubrikstruktur holen
            oFieldsRS = grsGetDBRecordset(oPortalInfo.oClientInfo, "*", "tsEntities", "EntityName=" & gsStr2Sql(sSiteGroupTree), "", "", wfEnumDataSources.wfDataSourceData)
            ' The entity definition supplies the table, tree column, index column, external ID
            ' column and description column; every later query on the tree is built from these
            ' names.
            sTable = oFieldsRS("DBTableName").sValue
            sTreeField = oFieldsRS("GroupTreeField").sValue
            sDBIndexField = oFieldsRS("DBIndexField").sValue
            sExternalIDField = oFieldsRS("ExternalIndexField").sValue
            sDescField = oFieldsRS("DescriptionField").sValue
            ' Only the site-group table has a CheckRights column; for other trees a constant 0 is
            ' selected under that name, so the permission check is skipped for their rows.
            sKeyOrderField = IIf(sSiteGroupTree = "CMSSiteGroups", "CheckRights", "0 as CheckRights")

            ' A nonzero AbsoluteGroupStatus replaces the configured absolute group with a value
            ' from the request status: for site groups the status value is the group ID itself,
            ' for other trees the stored temporary tree string is looked up to get its index
            ' value.
            If lAbsoluteStatus <> 0 Then
                ' absolute Gruppe aus Status generieren
                If sSiteGroupTree = "CMSSiteGroups" Then
                    ' lAbsoluteGroup=SiteGroupID
                    sTempTree = oPortalInfo.oCMSInfos.sProp("Status_" & lAbsoluteStatus, "")
                    If sTempTree <> "" Then
                        ' An empty status value leaves the configured AbsoluteGroup unchanged.
                        lAbsoluteGroup = glCInt(sTempTree)
                    End If
                Else
                    ' lAbsoluteGroup=Kennzahl
                    sTempSiteGroupTree = oPortalInfo.oCMSInfos.sProp("temp_Tree_" & sSiteGroupTree, "")
                    lAbsoluteGroup = glGetDBValue(oPortalInfo.oClientInfo, sDBIndexField, sTable, sTreeField & " = " & gsStr2Sql(sTempSiteGroupTree), 0, wfEnumDataSources.wfDataSourceData)
                End If
            End If

            Try
                '**************************************************************************************** 
                ' Cache? (nur Baum)
                sTempSiteGroupTree = CStr(mcolCacheGroupTree.Item("ID" & lAbsoluteGroup & "_" & oPortalInfo.sGroupTree & "_" & sSiteGroupTree))
                lGroupID = CInt(mcolCacheGroupID.Item("ID" & lAbsoluteGroup & "_" & oPortalInfo.sGroupTree & "_" & sSiteGroupTree))
            Catch exit2 As Exception
                ' Rubrik /  Rubrikbaum ermitteln, abhängig von lAbsoluteGroup
                If lAbsoluteGroup <> 0 Then
                    sTempSiteGroupTree = gsGetDBValue(oPortalInfo.oClientInfo, sTreeField, sTable, sDBIndexField & " = " & lAbsoluteGroup, "", wfEnumDataSources.wfDataSourceData)
                    lGroupID = lAbsoluteGroup
                Else
                    If sSiteGroupTree = "CMSSiteGroups" Then
                        sTempSiteGroupTree = oPortalInfo.sGroupTree
                    Else
                        sTempSiteGroupTree = oPortalInfo.oCMSInfos.sProp("temp_Tree_" & sSiteGroupTree, "")
                    End If
                    lGroupID = glGetDBValue(oPortalInfo.oClientInfo, sDBIndexField, sTable, sTreeField & " = " & gsStr2Sql(sTempSiteGroupTree), 0, wfEnumDataSources.wfDataSourceData)
                End If

                ' Cachen
                mcolCacheGroupID.Add(lGroupID, "ID" & lAbsoluteGroup & "_" & oPortalInfo.sGroupTree & "_" & sSiteGroupTree, -1, -1)
                mcolCacheGroupTree.Add(sTempSiteGroupTree, "ID" & lAbsoluteGroup & "_" & oPortalInfo.sGroupTree & "_" & sSiteGroupTree, -1, -1)
            End Try
            '**************************************************************************************** 

            ' Kein Tree gefunden -> root
            If sTempSiteGroupTree.Length = 0 Then sTempSiteGroupTree = "XXXX"
            ' TRID für Starttag ermitteln 
            If lDelimiterLayoutID <> 0 Then
                ' The delimiter layout is rendered once and passed through mGetTRInfo so its row
                ' tags are stripped before it is placed between entries.
                sDesignDelimiter = oPortalInfo.oDesign.sGetDesign(oPortalInfo, lDelimiterLayoutID, oPortalInfo.lCurrentFormatID, bHorizontal)
                mGetTRInfo(sDesignDelimiter, "", "", String.Empty, String.Empty)
            End If

            ' The whole menu is always one table whose attributes come from the menu format; for
            ' horizontal menus a $TRMenuStart$ marker follows, replaced at the end by the row
            ' start tag taken from the last layout processed.
            oFastStr.bAppend("<TABLE CELLSPACING=""0"" CELLPADDING=""0"" width=100% " & oPortalInfo.oFormat.sGetFormat(oPortalInfo, lMenuFormatID) & " >")

            ' Starttag hinzufügen
            If bHorizontal Then oFastStr.bAppend("$TRMenuStart$")

            ' Hauptmenü = Rubrikmenü
            If bShowGroups Then

                ' The site-type class of the group layout keys the FormMode_ property, which tells
                ' the layout whether an entry is the current one (2), an ancestor of it (1) or
                ' neither (0).
                lSiteTypeClassID = glGetDBValue(oPortalInfo.oClientInfo, "SiteTypeClassID", "tdCMSLayouts inner join tdCMSSiteTypes on tdCMSLayouts.SiteTypeID = tdCMSSiteTypes.SiteTypeID", "LayoutID = " & lGroupLayoutID, 0, wfEnumDataSources.wfDataSourceData)

                ' Site groups filter on their ShowInMenu column (-1 means shown); other trees
                ' select a constant '-1' so every row passes the ShowInMenu test in the loop.
                If sSiteGroupTree = "CMSSiteGroups" Then
                    sShowInMenu = " AND ShowInMenu = -1"
                    sAddField = ",ShowInMenu"
                Else
                    ' andere Trees besitzen kein ShowInMenu-Feld
                    sShowInMenu = ""
                    sAddField = ",'-1' as ShowInMenu"
                End If

                ' Each underscore in SQL LIKE matches exactly one character, so the pattern
                ' selects direct children only: parent "0001." matches "0001.0002." but not
                ' "0001.0002.0003.". Rows come ordered by the tree column.
                oRS = grsGetDBRecordset(oPortalInfo.oClientInfo, sDBIndexField & "," & sExternalIDField & "," & sTreeField & "," & sKeyOrderField & "," & sDescField & sAddField, sTable, sTreeField & " like " & gsStr2Sql(sTempSiteGroupTree & "____.") & sShowInMenu, "", sTreeField, wfEnumDataSources.wfDataSourceData)

                ' A row is rendered only if ShowInMenu is set and, when CheckRights is on,
                ' gbCheckPermission grants the read right with code 5200; rejected rows just
                ' advance the cursor.
                Do While Not oRS.EOF

                    bCheckRights = oRS.Fields("CheckRights").bValue
                    bShowInMenu = oRS.Fields("ShowInMenu").bValue

                    If bShowInMenu Then

                        bSuccess = True

                        If bCheckRights Then
                            If Not gbCheckPermission(oPortalInfo, oRS.Fields("SiteGroupID").lValue, 5200, wfEmumCMSRights.wfCMSRightRead) Then
                                bSuccess = False
                            End If
                        End If

                    Else
                        bSuccess = False
                    End If

                    If bSuccess Then

                        bGroupFound = True

                        ' Keeps this row's index value so the append step below can compare it
                        ' with the next row's.
                        lDBID = oRS.Fields(sDBIndexField).lValue

                        ' Akt. Status neu setzen
                        If sSiteGroupTree = "CMSSiteGroups" Then
                            ' FormMode by comparing trees: with original tree "0001.0003.", row
                            ' "0001.0003." gives 2, row "0001." (a prefix) gives 1, and a sibling
                            ' such as "0002." gives 0.
                            If oRS.Fields(sTreeField).sValue = oPortalInfo.sGroupTreeOrig Then
                                oPortalInfo.oCMSInfos.Prop("FormMode_" & lSiteTypeClassID) = 2
                            ElseIf oRS.Fields(sTreeField).sValue = Left(oPortalInfo.sGroupTreeOrig, Len(oRS.Fields(sTreeField).sValue)) Then
                                oPortalInfo.oCMSInfos.Prop("FormMode_" & lSiteTypeClassID) = 1
                            Else
                                oPortalInfo.oCMSInfos.Prop("FormMode_" & lSiteTypeClassID) = 0
                            End If

                            ' Status hier auswerten? Status = '_' ?
                            If lTargetStatus <> 0 Then
                                sStatus = gsStatusGetValue(oPortalInfo, lTargetStatus)
                                If oRS.Fields(sTreeField).sValue = Left(oPortalInfo.sGroupTree, Len(oRS.Fields(sTreeField).sValue)) Then
                                    gbStatusSetValue(oPortalInfo, lTargetStatus, oRS.Fields(sDBIndexField).sValue)
                                    sStatus = oRS.Fields(sDBIndexField).sValue
                                End If
                            End If

                            ' The current tree is saved in sSubTree and replaced by the parent
                            ' tree while the entry renders; it is restored from sSubTree once the
                            ' entry is done.
                            sSubTree = oPortalInfo.sGroupTree
                            oPortalInfo.sGroupTree = sTempSiteGroupTree

                        Else
                            ' sonst Kennzahl
                            If oRS.Fields(sTreeField).sValue = gsStatusGetTreeValue(oPortalInfo, sSiteGroupTree) Then
                                oPortalInfo.oCMSInfos.Prop("FormMode_" & lSiteTypeClassID) = 2
                            ElseIf oRS.Fields(sTreeField).sValue = Left(gsStatusGetTreeValue(oPortalInfo, sSiteGroupTree), Len(oRS.Fields(sTreeField).sValue)) Then
                                oPortalInfo.oCMSInfos.Prop("FormMode_" & lSiteTypeClassID) = 1
                            Else
                                oPortalInfo.oCMSInfos.Prop("FormMode_" & lSiteTypeClassID) = 0
                            End If

                            ' Status hier auswerten? Status = '_' ?
                            If lTargetStatus <> 0 Then
                                ' For other trees only the temporary status (temp_Status_) is
                                ' updated when the row lies on the current status tree path; the
                                ' persistent status is left alone.
                                sStatus = gsStatusGetValue(oPortalInfo, glCInt(lTargetStatus), True, True)
                                If oRS.Fields(sTreeField).sValue = Left(gsStatusGetTreeValue(oPortalInfo, sSiteGroupTree), Len(oRS.Fields(sTreeField).sValue)) Then
                                    oPortalInfo.oCMSInfos.Prop("temp_Status_" & lTargetStatus) = oRS.Fields(sDBIndexField).sValue
                                End If
                            End If

                            ' Subtree löschen für temp. Status
                            sSubTree = oRS.Fields(sTreeField).sValue
                        End If

                        ' lTempFormatID remembers the menu format so lMenuFormatID can be reset to
                        ' it after the entry.
                        lTempFormatID = lMenuFormatID
                        ' Each entry gets a fresh copy of the group layout; for horizontal menus
                        ' mGetTRInfo strips its row tags, and the tags from the last entry are the
                        ' ones used for the whole menu.
                        sLayout = oPortalInfo.oDesign.sGetDesign(oPortalInfo, lGroupLayoutID, lMenuFormatID, bHorizontal)

                        ' TRID lesen
                        If bHorizontal = True Then mGetTRInfo(sLayout, TRMenuStartLayout, TRMenuEndLayout, oPortalInfo.oFormat.sGetFormat(oPortalInfo, lTempFormatID), oPortalInfo.oFormat.sGetFormat(oPortalInfo, lMenuFormatID))


                        ' Status löschen (Absolute Rubrik)
                        If lTargetStatus <> 0 Then
                            ' gStatusLinkSet makes the links built next carry this row's index as
                            ' the status value; bMenuLinkSet makes sure gStatusLinkClear runs once
                            ' the description link exists.
                            gStatusLinkSet(oPortalInfo, lTargetStatus, oRS.Fields(sDBIndexField).sValue)
                            bMenuLinkSet = True
                        End If

                        ' For site groups the row becomes the current group with no current site
                        ' and its tree becomes the current tree, so sReplaceContent fills
                        ' placeholders as if that group were being displayed.
                        If sSiteGroupTree = "CMSSiteGroups" Then
                            oPortalInfo.lCurrentGroupID = oRS.Fields("SiteGroupID").lValue
                            ' Restliche Platzhalter der SiteGroup ersetzen (SiteDesc wird ersetzt mit Rubrikname-Link)
                            oPortalInfo.lCurrentSiteID = 0
                            oPortalInfo.sGroupTree = oRS.Fields("SiteGroupTree").sValue

                            sLayout = oPortalInfo.oSite.sReplaceContent(oPortalInfo, sLayout, 0, oRS.Fields("SiteGroupID").lValue)

                            ' Description ersetzen

                            sDescMain = oRS.Fields(sExternalIDField).sValue
                            ' The description uses the external ID column, translated for the
                            ' portal language and linked to the group itself (site 0, this group).
                            sDescMain = gsTranslatePortal(oPortalInfo, sDescMain, oRS.Fields(sDBIndexField).lValue, wfEnumTranslationCategory.wfCMSSiteGroups)
                            sDescMain = gsGetLink(oPortalInfo, sDescMain, 0, oRS.Fields(sDBIndexField).lValue, lMenuFormatID)

                            sLayout = Replace(sLayout, "$SiteGroupDesc$", sDescMain, True)

                            If lTargetStatus <> 0 Then
                                If bMenuLinkSet Then
                                    ' (Absolute Rubrik)
                                    gStatusLinkClear(oPortalInfo)
                                    bMenuLinkSet = False
                                End If
                            End If

                            ' Kopie des original Status-Wertes
                            sStatusCopy = ""

                            ' The persistent status is set to this row only while nested menus and
                            ' content render, then restored from sStatusCopy so the next row
                            ' starts from the original value.
                            If lTargetStatus <> 0 Then
                                sStatusCopy = oPortalInfo.oCMSInfos.sProp("Status_" & lTargetStatus, "")
                                gbStatusSetValue(oPortalInfo, lTargetStatus, oRS.Fields(sDBIndexField).sValue)
                            End If

                            ' Menü ersetzen
                            sLayout = oPortalInfo.oSite.sReplaceMenu(oPortalInfo, sLayout)

                            ' Content (ev. mehrere) ersetzen (Menu: max. Tiefe=? (1 vermutlich))
                            sLayout = oPortalInfo.oSite.sReplaceContent(oPortalInfo, sLayout, 0, oRS.Fields("SiteGroupID").lValue)

                            ' Original-Status-Wert zurücksetzen
                            If lTargetStatus <> 0 Then
                                gbStatusSetValue(oPortalInfo, lTargetStatus, sStatusCopy)
                            End If

                            ' Original-WerteszK
                            oPortalInfo.lCurrentGroupID = lSaveCurrentGroupID
                            ' Restores group and site from the values saved at the start and the
                            ' tree from sSubTree, undoing every change made for this entry.
                            oPortalInfo.lCurrentSiteID = lSaveCurrentSiteID
                            oPortalInfo.sGroupTree = sSubTree

                        Else
                            ' Restliche Platzhalter ersetzen (temp.Status)

                            ' Content (ev. mehrere) ersetzen (Menu: max. Tiefe=? (1 vermutlich))
                            sLayout = oPortalInfo.oSite.sReplaceContent(oPortalInfo, sLayout, oPortalInfo.lCurrentSiteID, oPortalInfo.lCurrentGroupID)
                            ' Other trees: content is filled with the current site and group, then
                            ' the status tree points at this row so data views and nested menus
                            ' resolve against it until gStatusTreeClear.
                            gStatusTreeSet(oPortalInfo, sSiteGroupTree, oRS.Fields(sTreeField).sValue)

                            ' Produktekatalog: feld CatalogDesc anstatt CatalogDescDomain verwenden
                            ' => da andernfalls im entsprechenden Bereich .Net
                            ' die Funktion gsTranslatePortal aufgerufen wird
                            If sSiteGroupTree = "ProductCatalogs" And Not oPortalInfo.sLanguage = oPortalInfo.sLanguageInternal Then
                                ' For product catalogs in a non-internal language the text is read
                                ' from tdProductCatalogDesc for that language, with the external
                                ' ID value as the default; it fills both the short and the long
                                ' placeholder.
                                sDescMain = gsGetDBValue(oPortalInfo.oClientInfo, "CatalogDesc", "tdProductCatalogDesc", "CatalogID= " & oRS.Fields(sDBIndexField).lValue & " and Language=" & gsStr2Sql(oPortalInfo.sLanguage), oRS.Fields(sExternalIDField).sValue, wfEnumDataSources.wfDataSourceData)
                                sLayout = Replace(sLayout, "$SiteGroupDesc$", gsGetLink(oPortalInfo, sDescMain, lTargetSiteID, lTargetSiteGroupID, lMenuFormatID), True)
                                sLayout = Replace(sLayout, "$SiteGroupDescLong$", gsGetLink(oPortalInfo, sDescMain, lTargetSiteID, lTargetSiteGroupID, lMenuFormatID), True)
                            Else
                                ' Otherwise the short placeholder gets the external ID and the
                                ' long one the description column, both linked to the configured
                                ' target site or group.
                                sLayout = Replace(sLayout, "$SiteGroupDesc$", gsGetLink(oPortalInfo, oRS.Fields(sExternalIDField).sValue, lTargetSiteID, lTargetSiteGroupID, lMenuFormatID), True)
                                sLayout = Replace(sLayout, "$SiteGroupDescLong$", gsGetLink(oPortalInfo, oRS.Fields(sDescField).sValue, lTargetSiteID, lTargetSiteGroupID, lMenuFormatID), True)
                            End If

                            If lTargetStatus <> 0 Then
                                ' temp_Status_ is set to this row so moReplaceDataView can filter
                                ' on it; it is emptied again after the data view is filled.
                                oPortalInfo.oCMSInfos.Prop("temp_Status_" & lTargetStatus) = oRS.Fields(sDBIndexField).sValue
                            End If


                            oDataView = Nothing

                            ' DataView platzhalter ersetzen
                            oDataView = moReplaceDataView(oPortalInfo, lGroupLayoutID)

                            ' moReplaceDataView returns Nothing when the layout has no data view
                            ' or reading its settings failed; the layout is then left unchanged.
                            If Not oDataView Is Nothing Then
                                sLayout = oPortalInfo.oDataView.sReplaceContent(oPortalInfo, sLayout, oDataView, lTargetSiteID, lTargetSiteGroupID, "", "")
                            End If

                            gStatusTreeClear(oPortalInfo)

                            If lTargetStatus <> 0 Then
                                If bMenuLinkSet Then
                                    ' (Absolute Rubrik)
                                    gStatusLinkClear(oPortalInfo)
                                End If

                                bMenuLinkSet = False
                                oPortalInfo.oCMSInfos.Prop("temp_Status_" & lTargetStatus) = ""

                            End If

                            ' Stores this row's tree as the entity's temporary tree before nested
                            ' menus are replaced, so they render relative to this entry.
                            oPortalInfo.oCMSInfos.Prop("temp_Tree_" & sSiteGroupTree) = sSubTree

                            ' Menü ersetzen
                            sLayout = oPortalInfo.oSite.sReplaceMenu(oPortalInfo, sLayout)

                        End If

                        ' Parameter $Param$ ersetzen (okt/nov 05)
                        sLayout = Replace(sLayout, "$Param$", oRS.Fields(sDBIndexField).sValue, True)
                        ' Writes back the status value captured for this row; the final cleanup
                        ' removes this same temp_Status_ key.
                        oPortalInfo.oCMSInfos.Prop("temp_Status_" & lTargetStatus) = sStatus
                        lMenuFormatID = lTempFormatID

                        ' The cursor moves before appending so the next row's index can be
                        ' compared; an entry is emitted only when the next row has a different
                        ' index or the end is reached, so consecutive rows with the same index
                        ' yield one entry, the last one rendered.
                        oRS.MoveNext()

                        If Not oRS.EOF Then
                            ' vereinfacht: wenn Kennzahl anders, oder Entry war nicht OK -> Zeilenumbruch
                            If lDBID <> oRS.Fields(sDBIndexField).lValue Then
                                ' Delimiter ausgeben
                                If bItemAppended Then oFastStr.bAppend(sDesignDelimiter)
                                ' bItemAppended puts the delimiter before every emitted entry
                                ' except the first.
                                oFastStr.bAppend(sLayout)
                                bItemAppended = True
                            End If

                        Else    ' muss appended werden, damit RS.MoveNext nochmals ausgeführt wird
                            ' The last row is always emitted, with a delimiter if an earlier entry
                            ' was emitted.
                            If bItemAppended Then oFastStr.bAppend(sDesignDelimiter)
                            oFastStr.bAppend(sLayout)
                            bItemAppended = True
                        End If

                    Else
                        oRS.MoveNext()
                    End If

                Loop

            End If  'If Not Rubrikebene

            ' Sites are listed only when the resolved group is the current group or an absolute
            ' group is configured.
            If bShowSites Then

                ' Target-Parameter wurden hier nicht ausgewertet; dh eine param. Rubrik oder Kennzahl würde nicht wirken (auch nicht bei Master-/Subrubiken!) (20.4.2005)
                If lGroupID = oPortalInfo.lCurrentGroupID Or lAbsoluteGroup <> 0 Then

                    ' erben von Site-Layout ?
                    lSiteTypeClassID = glGetDBValue(oPortalInfo.oClientInfo, "SiteTypeClassID", "tdCMSLayouts inner join tdCMSSiteTypes on tdCMSLayouts.SiteTypeID = tdCMSSiteTypes.SiteTypeID", "LayoutID = " & lSiteLayoutID, 0, wfEnumDataSources.wfDataSourceData)

                    ' The absolute group takes precedence over the resolved group as the source of
                    ' the site list.
                    If lAbsoluteGroup <> 0 Then
                        ' falls vorhanden, die absolute Gruppe verwenden
                        lSearchID = lAbsoluteGroup
                    Else
                        lSearchID = lGroupID
                    End If

                    ' Neues Hauptmenü = Site-Menu erzeugen
                    Try
                        ' Sites aus Cache holen
                        oRS = CType(mcolCacheSiteGroupData.Item("ID" & lSearchID), Recordset)
                    Catch exit1 As Exception
                        ' Sites aus DB holen
                        oRS = grsGetDBRecordset(oPortalInfo.oClientInfo, "tdCMSSiteGroupSites.SiteID,SiteDesc,CheckRights", "tdCMSSiteGroupSites inner join tdCMSSites on tdCMSSiteGroupSites.SiteID = tdCMSSites.SiteID", "tdCMSSiteGroupSites.SiteGroupID=" & lSearchID & " AND ShowInMenu=-1", "", "KeyOrder,SiteDesc", wfEnumDataSources.wfDataSourceData)
                        ' Only sites with ShowInMenu=-1 are read, ordered by KeyOrder and then
                        ' SiteDesc; the recordset is cached per group ID.
                        mcolCacheSiteGroupData.Add(oRS, "ID" & lSearchID, -1, -1)
                    End Try

                    ' Saves the menu format so every site entry starts from the same format.
                    lTempTRID_Start = lMenuFormatID
                    ' A cached recordset was left at EOF by the previous call, so the cursor is
                    ' rewound before looping.
                    oRS.MoveFirst()

                    Do Until oRS.EOF
                        ' Each site restarts from the saved format; FormMode becomes 2 for the
                        ' site equal to the portal's lSiteID and 0 for all others.
                        lMenuFormatID = lTempTRID_Start

                        ' Aktuellen FormModeStatus behandeln
                        If oRS.Fields("SiteID").lValue = oPortalInfo.lSiteID Then
                            oPortalInfo.oCMSInfos.Prop("FormMode_" & lSiteTypeClassID) = 2
                        Else
                            oPortalInfo.oCMSInfos.Prop("FormMode_" & lSiteTypeClassID) = 0
                        End If

                        ' The site layout is rendered per entry and, for horizontal menus,
                        ' stripped of row tags just like group entries.
                        sLayout = oPortalInfo.oDesign.sGetDesign(oPortalInfo, lSiteLayoutID, lMenuFormatID, bHorizontal)

                        ' TRID nach design-aufruf lesen
                        If bHorizontal Then mGetTRInfo(sLayout, TRMenuStartLayout, TRMenuEndLayout, oPortalInfo.oFormat.sGetFormat(oPortalInfo, lTempTRID_Start), oPortalInfo.oFormat.sGetFormat(oPortalInfo, lMenuFormatID))
                        bCheckRights = oRS.Fields("CheckRights").bValue
                        bSuccess = True

                        If bCheckRights Then
                            ' Sites with CheckRights need the read right (code 5100); rejected
                            ' sites produce no output.
                            If Not gbCheckPermission(oPortalInfo, oRS.Fields("SiteID").lValue, 5100, wfEmumCMSRights.wfCMSRightRead) Then
                                bSuccess = False
                            End If
                        End If

                        If bSuccess Then
                            ' bSiteShown lets the edit icon appear only when at least one site was
                            ' emitted.
                            bSiteShown = True

                            ' neuen Layouteintrag auf alten setzen
                            sTempResult = sLayout

                            oPortalInfo.lCurrentGroupID = oPortalInfo.lCurrentGroupID
                            ' The site becomes current only for sReplaceContent; both current IDs
                            ' are then reset to the values saved at the start.
                            oPortalInfo.lCurrentSiteID = oRS.Fields("SiteID").lValue

                            ' Content von Site aufbauen
                            sTempResult = oPortalInfo.oSite.sReplaceContent(oPortalInfo, sTempResult, oRS.Fields("SiteID").lValue, oPortalInfo.lCurrentGroupID)

                            oPortalInfo.lCurrentGroupID = lSaveCurrentGroupID
                            oPortalInfo.lCurrentSiteID = lSaveCurrentSiteID

                            sDescMain = oRS.Fields("SiteDesc").sValue
                            sDescMain = gsTranslatePortal(oPortalInfo, sDescMain, oRS.Fields("SiteID").lValue, wfEnumTranslationCategory.wfCMSSites)
                            ' The site description is translated and linked to the site itself
                            ' with group 0; $Param$ receives the site ID.
                            sDescMain = gsGetLink(oPortalInfo, sDescMain, oRS.Fields("SiteID").lValue, 0, lMenuFormatID)
                            sTempResult = Replace(sTempResult, "$SiteDesc$", sDescMain, True)
                            sTempResult = Replace(sTempResult, "$Param$", oRS.Fields("SiteID").sValue, True)
                            ' Unlike the group loop, each permitted site is appended right away,
                            ' with no delimiter and no comparison to the next row.
                            oRS.MoveNext()

                            ' Ergebnis Appendieren
                            oFastStr.bAppend(sTempResult)
                        Else
                            oRS.MoveNext()
                        End If

                    Loop

                End If ' lGroupID= oPortalInfo...

            End If

            ' Endtag hinzufügen
            If bHorizontal Then oFastStr.bAppend("$TRMenuEnd$")

            ' The closing tag ends the single menu table; for horizontal menus the start and end
            ' markers are then replaced with the tags kept by mGetTRInfo, or with empty strings if
            ' no layout was processed.
            oFastStr.bAppend("</TABLE>")
            sRetValue = oFastStr.sString

            ' Starttag und Endtag ersetzen
            If bHorizontal Then
                sRetValue = Replace(sRetValue, "$TRMenuStart$", TRMenuStartLayout, True)
                sRetValue = Replace(sRetValue, "$TRMenuEnd$", TRMenuEndLayout, True)
            End If

            ' Edit Icon
            If bShowSites And bSiteShown Then Call mbAddModeInfo(oPortalInfo, sRetValue, lGroupID, True)

            ' Restores group, site and format saved at the start and removes the temporary status
            ' so following content does not inherit it.
            oPortalInfo.lCurrentGroupID = lSaveCurrentGroupID
            oPortalInfo.lCurrentSiteID = lSaveCurrentSiteID
            oPortalInfo.lCurrentFormatID = lSaveCurrentFormatID
            ' Status Temp. Status löschen f. Folgerubriken
            oPortalInfo.oCMSInfos.gbRemoveProperty("temp_Status_" & CStr(lTargetStatus))
            gsGetContent = sRetValue

        Catch exold As Exception
            gsGetContent = ""
            ' On failure no partial HTML is returned; the caller gets a wfAppException naming the
            ' content ID plus the inner message.
            Throw New wfAppException("Fehler bei Content Menu (" & lContentID & "):" & exold.Message)
        End Try

    End Function


    '##ModelId=3AB65003033C
    Private Function mbAddModeInfo(ByVal oInfo As ASPCMSInfo, ByRef sHTML As String, ByVal lGroupID As Integer, ByVal bSites As Boolean) As Boolean
        '********************************************************************************
        '*   Function:   mbAddModeInfo()
        '*   Purpose:    fügt das EditModeinfo icon ein
        '*   Created:    6.1.02
        '*   Date:       
        '*   Remark:     
        '*   History:
        '*   
        '********************************************************************************
        Dim sRetValue As String = ""
        ' Appends an edit icon that opens the site-management wizard; returns False without
        ' changes when no login client ID is stored, and True otherwise, even when the mode adds
        ' nothing.
        Dim sStyle As String = ""
        Dim sOnclick As String = ""
        Dim bGotClientInfo As Boolean

        bGotClientInfo = (oInfo.oCMSInfos.sProp("Login_ClientID", "") <> "")

        If Not bGotClientInfo Then
            Return False
        End If

        ' Only modes 1 and 3 add the icon.
        If oInfo.lMode = 1 Or oInfo.lMode = 3 Then

            ' read only
            If oInfo.oCMSInfos.lProp("TEMP_EditMode", 0) = 0 Then
                ' Einmalig einbauen
                ' Javascript
                gbAddScriptInclude(oInfo, "/IE50/js/wfWindow.js")

                ' The script include and the msClientID and msWebPageRoot variables are emitted
                ' only while TEMP_EditMode is 0; setting it to -1 keeps later menus from adding
                ' them again.
                oInfo.sASPInclude = oInfo.sASPInclude & "<SCRIPT LANGUAGE=""JavaScript""> "
                oInfo.sASPInclude = oInfo.sASPInclude & "var msClientID='" & oInfo.oCMSInfos.sProp("Login_ClientID", "") & "';"
                oInfo.sASPInclude = oInfo.sASPInclude & "var msWebPageRoot='" & oInfo.wfCacheWebPageRoot & "';"
                oInfo.sASPInclude = oInfo.sASPInclude & "</SCRIPT>"

                oInfo.oCMSInfos.Prop("TEMP_EditMode") = -1
            End If

            ' Sonst wird die Rubrik geoeffnet
            If bSites Then lGroupID = lGroupID * -1

            ' For site menus the group ID was negated just before, e.g. 15 becomes -15, and is
            ' passed as MasterID so the wizard does not open the group itself.
            sOnclick = " Onclick=""gsCallModalWindow('" & _
                        oInfo.wfCacheWebPageRoot & _
                            "/IE50/system/wizards/MainWizard.aspx?ClientID=" & oInfo.oCMSInfos.sProp("Login_ClientID", "") & _
                            "&WizardName=CMSSiteManagement&NonModal=-1&MasterID=" & lGroupID & "','SiteManagement','',true); "" "

            ' Wizard im Modeless Window öffnen
            ' Default Format verwenden
            sStyle = oInfo.oFormat.sGetFormat(oInfo, oInfo.lCurrentFormatID)
            ' The icon markup goes after the menu's closing table tag and reaches the caller
            ' through the ByRef sHTML.
            sRetValue = sHTML
            sRetValue = sRetValue & "<IMG Src=""" & "CMSEdit.gif" & """ " & sOnclick & ">"
            sHTML = sRetValue
        End If

        Return True

    End Function


    ''' <summary>
    ''' Takes the opening row tag (from the first "&lt;TR" to the next "&gt;") and the last
    ''' "&lt;/TR&gt;" out of sLayout, returns them through sTRStart and sTREnd and writes the
    ''' shortened layout back through the ByRef parameter.
    ''' </summary>
    Private Sub mGetTRInfo(ByRef sLayout As String, ByRef sTRStart As String, ByRef sTREnd As String, ByVal sNewFormat As String, ByVal sOldFormat As String)
        Dim idx As Integer
        Dim sTemp As String

        idx = InStr(0, sLayout, "<TR", True)

        If idx > 0 Then
            ' The start tag runs through the first ">" after "<TR", so its attributes are kept in
            ' sTRStart.
            idx = InStr(idx, sLayout, ">", True)
            sTRStart = Left(sLayout, idx)
        End If

        ' Drops everything up to and including the start tag from the layout.
        sLayout = Mid(sLayout, idx + 1)

        idx = InStr(0, sLayout, "</TR>", True)

        ' Walks forward through each further "</TR>"; with three rows idx ends on the third one,
        ' so only the last closing tag is removed.
        While InStr(idx + 1, sLayout, "</TR>", True) > 0
            idx = InStr(idx + 1, sLayout, "</TR>", True)
        End While

        ' Cuts the five-character closing tag out and joins the text before and after it.
        If idx > 0 Then
            sTREnd = Mid(sLayout, idx, 5)

            sTemp = Mid(sLayout, idx + 5)
            sLayout = Left(sLayout, idx - 1) & sTemp
        End If

        ' When the two format strings differ, the old format text inside the start tag is swapped
        ' for the new one; identical formats leave the tag unchanged.
        If sNewFormat <> sOldFormat Then sTRStart = Replace(sTRStart, sOldFormat, sNewFormat, True)
    End Sub
    ''' <summary>
    ''' Builds the DataView for a layout from its data view settings, filling reference filters from
    ''' status values; returns Nothing when the layout has no data view or anything fails.
    ''' </summary>
    Private Function moReplaceDataView(ByVal oCMSInfo As ASPCMSInfo, ByVal lSiteLayoutID As Integer) As DataView
        Dim sDataViewText As String = ""
        Dim lDataView As Integer
        Dim sTargetIDField As String = ""
        Dim sWFIni As String = ""
        Dim sTargetID2Field As String = ""
        Dim sReferenceEntityID_OWN As String = ""
        Dim lTargetStatus As Integer
        Dim sReferenceEntityID_OWN2 As String = ""
        Dim lReferenceStatus As Integer
        Dim sReferenceDefaultValue2 As String = ""
        Dim lReferenceStatus2 As Integer
        Dim sTempWhere2 As String = ""
        Dim sTempWhere As String = ""
        Dim sTempWhere_OR As String = ""
        Dim sTempWhere_Param As String = ""
        Dim sTempSort As String = ""
        Dim lSortStatus As Integer
        Dim sSortStatic As String = ""
        Dim lSortStaticStatus As Integer
        Dim lNullExtraStatus As Integer
        Dim lParamStatus As Integer
        Dim lHistStatus As Integer
        Dim sSearchHistoryName As String = ""
        Dim sSetReadRecordHistoryName As String = ""
        Dim sExtraFields As String = ""
        Dim sNullField As String = ""
        Dim sType As String = ""
        Dim sParam As String = ""
        Dim sFreeClause As String = ""
        Dim oDataView As DataView

        ' The field text and data view ID come from the layout; an ID of 0 means no data view and
        ' skips all further work.
        sDataViewText = oCMSInfo.oDesign.sGetDataViewFields(oCMSInfo, lSiteLayoutID)
        lDataView = oCMSInfo.oDesign.lGetDataViewID(oCMSInfo, lSiteLayoutID)

        If lDataView <> 0 Then
            Try
                sTargetIDField = oCMSInfo.oDesign.sGetTargetField(oCMSInfo, lSiteLayoutID)
                lTargetStatus = oCMSInfo.oDesign.lGetTargetStatus(oCMSInfo, lSiteLayoutID)
                sReferenceEntityID_OWN = oCMSInfo.oDesign.sGetReferenceField(oCMSInfo, lSiteLayoutID)
                lReferenceStatus = oCMSInfo.oDesign.lGetReferenceStatus(oCMSInfo, lSiteLayoutID)
                sWFIni = oCMSInfo.oDesign.sGetReferenceDefault(oCMSInfo, lSiteLayoutID)
                sReferenceEntityID_OWN2 = oCMSInfo.oDesign.sGetReferenceField2(oCMSInfo, lSiteLayoutID)
                lReferenceStatus2 = oCMSInfo.oDesign.lGetReferenceStatus2(oCMSInfo, lSiteLayoutID)
                sReferenceDefaultValue2 = oCMSInfo.oDesign.sGetReferenceDefault2(oCMSInfo, lSiteLayoutID)
                lSortStatus = oCMSInfo.oDesign.lGetSortStatus(oCMSInfo, lSiteLayoutID)
                lSortStaticStatus = oCMSInfo.oDesign.lGetSortDynamicValuesStatus(oCMSInfo, lSiteLayoutID)
                sExtraFields = oCMSInfo.oDesign.sGetNullReferenceField(oCMSInfo, lSiteLayoutID)
                lNullExtraStatus = oCMSInfo.oDesign.sGetNullReferenceStatus(oCMSInfo, lSiteLayoutID)
                sType = oCMSInfo.oDesign.sGetNullReferenceType(oCMSInfo, lSiteLayoutID)
                sParam = oCMSInfo.oDesign.sGetEventParameter(oCMSInfo, lSiteLayoutID)
                lParamStatus = oCMSInfo.oDesign.lGetEventParameterStatus(oCMSInfo, lSiteLayoutID)
                sFreeClause = oCMSInfo.oDesign.sGetFreeClause(oCMSInfo, lSiteLayoutID)
                lHistStatus = oCMSInfo.oDesign.lGetEntitySearchHistoryStatus(oCMSInfo, lSiteLayoutID)
                sSearchHistoryName = oCMSInfo.oDesign.sGetEntitySearchHistory(oCMSInfo, lSiteLayoutID)
                sSetReadRecordHistoryName = oCMSInfo.oDesign.sGetEntitySetReadRecordHistory(oCMSInfo, lSiteLayoutID)

                ' The first reference value comes from the status in order: gsStatusGetValue with
                ' both extra flags, then the stored Status_ property, then the layout's default
                ' value.
                If sReferenceEntityID_OWN <> "" And sReferenceEntityID_OWN <> "0" Then
                    sTempWhere = gsStatusGetValue(oCMSInfo, glCInt(lReferenceStatus), True, True)
                    If sTempWhere = "" Then
                        sTempWhere = oCMSInfo.oCMSInfos.sProp("Status_" & lReferenceStatus, "")
                        ' wenn kein Status eingesetzt ist => Ini ausgeben
                        If sTempWhere = "" Then sTempWhere = sWFIni
                    End If
                End If

                sTempWhere2 = sReferenceEntityID_OWN
                sTempWhere_Param = sTempWhere

                ' Referenz-Feld2
                If sReferenceEntityID_OWN2 <> "" And sReferenceEntityID_OWN2 <> "0" Then
                    ' The second reference value is resolved the same way, falling back to its own
                    ' default.
                    sTempWhere_OR = gsStatusGetValue(oCMSInfo, glCInt(lReferenceStatus2), True, True)
                    If sTempWhere_OR = "" Then
                        sTempWhere_OR = oCMSInfo.oCMSInfos.sProp("Status_" & lReferenceStatus2, "")
                        ' wenn kein Status eingesetzt ist => Ini ausgeben
                        If sTempWhere_OR = "" Then sTempWhere_OR = sReferenceDefaultValue2
                    End If
                End If


                ' verknüpfen
                If sTempWhere2 <> "" And sReferenceEntityID_OWN2 <> "" Then
                    sTempWhere2 = sTempWhere2 & ";"
                    sTempWhere_Param = sTempWhere_Param & ";"
                End If

                sTempWhere2 = sTempWhere2 & sReferenceEntityID_OWN2
                sTempWhere_Param = sTempWhere_Param & sTempWhere_OR

                ' Sort and static sort values come from their statuses only when a status is
                ' configured; otherwise they stay empty.
                If lSortStatus <> 0 Then sTempSort = gsStatusGetValue(oCMSInfo, lSortStatus)

                If lSortStaticStatus <> 0 Then sSortStatic = gsStatusGetValue(oCMSInfo, lSortStaticStatus)

                ' The null-reference field value is read first with the plain status call and, if
                ' empty, again with both extra flags.
                If lNullExtraStatus <> 0 Then
                    sNullField = gsStatusGetValue(oCMSInfo, lNullExtraStatus)
                    If sNullField = "" Then sNullField = gsStatusGetValue(oCMSInfo, glCInt(lNullExtraStatus), True, True)
                End If

                ' The target field is appended last; e.g. "CustID" plus target "OrderID" gives
                ' "CustID;OrderID", and with no reference fields the target alone is used.
                sTempWhere2 = IIf(sTempWhere2 = "", sTargetIDField, IIf(sTargetIDField = "", sTempWhere2, sTempWhere2 & ";" & sTargetIDField))
                sTempWhere2 = IIf(sTempWhere2 = "", sTargetID2Field, IIf(sTargetID2Field = "", sTempWhere2, sTempWhere2 & ";" & sTargetID2Field))

                ' All collected settings go to goDataView in one call; the data view ID is passed
                ' as text.
                oDataView = oCMSInfo.oDataView.goDataView(oCMSInfo, CStr(lDataView), sDataViewText, sTempWhere2, sTempWhere_Param, sTempSort, sSortStatic, sType, sExtraFields, sNullField, 0, 0, sParam, lParamStatus, sFreeClause, lHistStatus, sSearchHistoryName, sSetReadRecordHistoryName)
                moReplaceDataView = oDataView
            Catch exold As Exception
                ' Any failure while reading settings or building the view yields Nothing, which
                ' the caller treats as "no data view".
                moReplaceDataView = Nothing
            End Try
        Else
            moReplaceDataView = Nothing
        End If
    End Function


End Class
