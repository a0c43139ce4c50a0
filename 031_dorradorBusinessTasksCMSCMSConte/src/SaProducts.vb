' Renders two CMS content types as HTML tables: a hierarchical group menu and a paged grid of
' images. Each gsGetContent reads its settings row by ContentID and switches
' oCMSInfo.lCurrentFormatID to the configured format while it renders. On success it puts the
' previous format back, and it wraps any failure in a wfAppException. The group menu takes the
' selected group from a page status value. It builds a LIKE filter over the dotted tree path
' column that fetches the children of every ancestor between a base group and the selected group,
' and indents each row with separator cells. The image list reads one page of documents, with the
' page number again held in a status value, and writes page links that set that status.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.FrontendApp.CMS.ASPCMS


''' <summary>
''' Erzeugt die Group Menu Sites
''' </summary>
Public Class GroupMenuPage
    Implements wfICMSContentTypes.ICMSContentTypeClass

    ''' <summary>
    ''' Reads the tdCMSGroupMenu row for lContentID and hands its settings to
    ''' gsGetProductHierarchie. If no row exists, every setting keeps its default (0 or ""). The
    ''' selected group comes from the page status lStatusID. When that status has no value yet,
    ''' sBaseGroupID is used, so the first view opens at the base group.
    ''' </summary>
    Public Function gsGetContent(ByVal oInfo As Object, _
                                ByVal lContentID As Integer) As String _
                                Implements wfICMSContentTypes.ICMSContentTypeClass.gsGetContent
        Dim lDesignID As Integer
        Dim lTargetSiteGroupID As Integer
        Dim lTargetSiteID As Integer
        Dim lFormatID As Integer
        Dim lStatusID As Integer
        Dim sParamHierarchieGroup As String = ""
        Dim sParamAddClause As String
        Dim sBaseGroupID As String = ""
        Dim lSeperatorLayoutID As Integer
        Dim lOldFormatID As Integer
        Dim sSeperatorLayout As String
        Dim sOldStatusValue As String

        Try
            Dim oCMSInfo As ASPCMSInfo = DirectCast(oInfo, ASPCMSInfo)
            Dim oFString As New FastString

            ' Attribute auslesen
            Dim oRs As Recordset = grsGetDBRecordset(oCMSInfo.oClientInfo, _
                                                          "*", _
                                                          "tdCMSGroupMenu", _
                                                          "ContentID=" & lContentID, _
                                                          "", _
                                                          "", _
                                                          wfEnumDataSources.wfDataSourceData)

            If Not oRs.EOF Then
                sParamHierarchieGroup = oRs.Fields("EntityGroup").sValue
                lTargetSiteID = oRs.Fields("TargetSiteID").lValue
                lTargetSiteGroupID = oRs.Fields("TargetSiteGroupID").lValue
                lDesignID = oRs.Fields("LayoutID").lValue
                lFormatID = oRs.Fields("FormatID").lValue
                sParamAddClause = oRs.Fields("AddClause").sValue
                lStatusID = oRs.Fields("StatusID").lValue
                sBaseGroupID = oRs.Fields("BaseGroupID").sValue
                lSeperatorLayoutID = oRs.Fields("SeperatorLayoutID").lValue
            End If

            ' The configured format becomes current so that the designs and links rendered below
            ' use it; the previous format is put back after the menu has been built.
            lOldFormatID = oCMSInfo.lCurrentFormatID
            oCMSInfo.lCurrentFormatID = lFormatID

            ' When a separator layout is configured, its design is fetched and mGetTRInfo strips
            ' its outer "<TR...>" and last "</TR>" in place. What remains is cell markup, which
            ' gsGetProductHierarchie repeats as indent cells; the stripped tags in sTRStart and
            ' sTREND are not used. Without a separator layout, an empty cell serves as the indent.
            If lSeperatorLayoutID <> 0 Then
                sSeperatorLayout = oCMSInfo.oDesign.sGetDesign(oCMSInfo, lSeperatorLayoutID, oCMSInfo.lCurrentFormatID, True)

                Dim sTRStart As String = ""
                Dim sTREND As String = ""
                mGetTRInfo(sSeperatorLayout, sTRStart, sTREND)

            Else
                sSeperatorLayout = "<TD></TD>"
            End If

            sOldStatusValue = ASPCMSFunctions.gsStatusGetValue(oCMSInfo, lStatusID)
            If sOldStatusValue = "" Then sOldStatusValue = sBaseGroupID

            oFString.bAppend( _
                gsGetProductHierarchie( _
                    oCMSInfo, sOldStatusValue, _
                    sParamHierarchieGroup, _
                    lDesignID, _
                    sBaseGroupID, _
                    lTargetSiteID, _
                    lTargetSiteGroupID, _
                    lStatusID, _
                    sSeperatorLayout _
                    ) _
                )

            oCMSInfo.lCurrentFormatID = lOldFormatID
            gsGetContent = oFString.sString

        Catch ex As Exception
            gsGetContent = ""
            Throw New wfAppException("Fehler bei Content GroupMenu:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds the URL prefix for uploaded files from the web page root, "/CustomUpload/", the
    ''' current database name (sCurrentDatabase called with False) passed through gsEncryptString,
    ''' and a trailing slash.
    ''' </summary>
    Private Shared Function msGetPathPrefix(ByRef oInfo As ASPCMSInfo) As String
        Dim sPath As String = oInfo.oClientInfo.oClientProperties.sCurrentDatabase(False)

        sPath = gsEncryptString(sPath)
        msGetPathPrefix = oInfo.wfCacheWebPageRoot & "/CustomUpload/" & sPath & "/"
    End Function

    ''' <summary>
    ''' Splits a row layout into its opening row tag, its inner cells and its closing row tag, all
    ''' through ByRef arguments. sTRStart gets everything up to and including the first "&gt;" after
    ''' the first "&lt;TR", and sLayout keeps only the text after it. The last "&lt;/TR&gt;" goes to
    ''' sTREnd and is cut out of sLayout. Example: "&lt;TR
    ''' class=a&gt;&lt;TD&gt;x&lt;/TD&gt;&lt;/TR&gt;" gives sTRStart "&lt;TR class=a&gt;", sLayout
    ''' "&lt;TD&gt;x&lt;/TD&gt;" and sTREnd "&lt;/TR&gt;". When a tag is not found, the matching
    ''' output keeps whatever value the caller passed in.
    ''' </summary>
    Private Shared Sub mGetTRInfo(ByRef sLayout As String, ByRef sTRStart As String, ByRef sTREnd As String)
        Dim lStartPos As Integer
        Dim sTRDelete As String

        lStartPos = InStr(1, sLayout, "<TR", True)
        If lStartPos > 0 Then
            lStartPos = InStr(lStartPos, sLayout, ">", True)
            sTRStart = Left(sLayout, lStartPos)
        End If

        ' When no "<TR" was found, lStartPos is 0, so Mid from position 1 leaves sLayout
        ' unchanged.
        sLayout = Mid(sLayout, lStartPos + 1)

        lStartPos = InStr(1, sLayout, "</TR>", True)

        ' Each pass advances to the next "</TR>", so the loop stops on the last one; any earlier
        ' closing row tags stay in sLayout.
        Do While InStr(lStartPos + 1, sLayout, "</TR>", True) > 0
            lStartPos = InStr(lStartPos + 1, sLayout, "</TR>", True)
        Loop

        If lStartPos > 0 Then
            sTREnd = Mid(sLayout, lStartPos, 5)
            sTRDelete = Mid(sLayout, lStartPos + 5)

            ' Text after the removed tag is kept, so markup that follows the last row end
            ' survives.
            sLayout = Left(sLayout, lStartPos - 1) & sTRDelete
        End If

    End Sub

    ''' <summary>
    ''' Returns an HTML table listing entries of the tree entity sTreeEntity around the group
    ''' sParamGroupID. Rows are read from the entity's table and ordered by their tree path. Each
    ''' row is rendered with layout lLayoutID, indented by one separator cell per level below the
    ''' base group, and linked to a target site or group. Before each row is rendered, the property
    ''' "FormMode_" plus the layout's site type class is set to mark the row as the selected group,
    ''' an ancestor, or neither.
    ''' </summary>
    Public Shared Function gsGetProductHierarchie(ByRef oInfo As ASPCMSInfo, _
                                            ByVal sParamGroupID As String, _
                                            ByVal sTreeEntity As String, _
                                            ByVal lLayoutID As Integer, _
                                            ByVal sBaseGroupID As String, _
                                            ByVal lTargetSiteID As Integer, _
                                            ByVal lTargetSiteGroupID As Integer, _
                                            ByVal lStatusID As Integer, _
                                            ByVal sSeperatorLayoutID As String _
                                            ) As String

        ' In SQL LIKE each "_" matches exactly one character, so a path followed by this pattern
        ' matches entries one level below it whose level code has four characters.
        Const CSNEXTLEVEL As String = "____."

        Dim oFS As New FastString
        Dim oRs As Recordset
        Dim oTreeRs As Recordset
        Dim sActualParent As String = ""
        Dim sTemp As String
        Dim sBaseParent As String = ""
        Dim iActLevel As Integer
        Dim iDiffLevelBase As Integer
        Dim iDiffLevelActGroup As Integer

        Dim sWhere As String
        Dim sConstGroupWhere As String
        Dim sGroupWhere As String
        Dim sOrderByTable As String
        Dim sDBIndexField As String
        Dim iDBIndexFieldType As Integer
        Dim sActGroupID As String
        Dim sActGroupLevel() As String
        Dim sBaseGroupLevel() As String
        Dim sHierarchieGroup As String = ""
        Dim iDoLevel As Integer
        Dim sParentsWhere As String = ""
        Dim sTR As String = ""
        Dim sTD As String
        Dim sTREND As String = ""
        Dim iCounter As Integer
        Dim sLowerLevel As String
        Dim iDoTDLevels As Integer
        Dim sTDLevel As String
        Dim sSQL As String
        Dim sLevelIndexFieldId As String
        Dim sLevelDescriptionField As String
        Dim sVariableName As String
        Dim lGroupID As Integer
        Dim lSiteID As Integer
        Dim iTypeClassID As Integer
        Dim sDesign As String

        ' The site type class of the row layout becomes part of the FormMode_ property name set
        ' for each row below.
        iTypeClassID = glGetDBValue(oInfo.oClientInfo, _
                                  "SiteTypeClassID", _
                                  "tdCMSLayouts inner join tdCMSSiteTypes on tdCMSLayouts.SiteTypeID = tdCMSSiteTypes.SiteTypeID", _
                                  "LayoutID = " & lLayoutID, _
                                  0, _
                                  wfEnumDataSources.wfDataSourceData)


        ' The entity definition, read from the system data source, names the data table
        ' (DBTableName) and its key (DBIndexField). It gives the key type (0 for text, 1 for
        ' numeric), the column holding the tree path (GroupTreeField), and the short and long
        ' description columns. Only the first matching row is used.
        oTreeRs = grsGetDBRecordset(oInfo.oClientInfo, "*", "tsEntities", _
                                    "EntityName=" & gsStr2Sql(sTreeEntity), _
                                    "", "", wfEnumDataSources.wfDataSourceSystem)

        sLevelIndexFieldId = oTreeRs.Fields("ExternalIndexField").sValue
        sGroupWhere = oTreeRs.Fields("GroupTreeField").sValue
        sOrderByTable = oTreeRs.Fields("DBTableName").sValue
        sDBIndexField = oTreeRs.Fields("DBIndexField").sValue
        iDBIndexFieldType = oTreeRs.Fields("DBIndexFieldType").lValue
        sLevelDescriptionField = oTreeRs.Fields("DescriptionField").sValue

        sActGroupID = sParamGroupID
        ' Template for a single LIKE condition on the path column; $1$ receives a path pattern.
        sConstGroupWhere = " " & sGroupWhere & " like '$1$' "
        ' Without a group, only top-level entries match, and iActLevel and iDiffLevelBase stay 0.
        If sActGroupID = "" Then
            ' Wenn keine GroupID in der Tabelle parametriert ist, so wird nur ein Basis Layouteintrag erzeugt
            sWhere = " (" & sGroupWhere & " like '____.')"
        Else
            ' $1$ later receives the ancestor conditions (or nothing), and $2$ receives the
            ' children pattern of the selected group.
            sWhere = " ($1$ " & sGroupWhere & " like '$2$')"
            ' Text keys (type 0) are quoted; numeric keys (type 1) are converted with Val and
            ' CLng. Any other type leaves sHierarchieGroup empty, so the pattern becomes "____."
            ' and top-level entries match.
            Select Case iDBIndexFieldType
                Case 0
                    sHierarchieGroup = gsGetDBValue(oInfo.oClientInfo, sGroupWhere, sOrderByTable, sDBIndexField & "=" & gsStr2Sql(sActGroupID), "", wfEnumDataSources.wfDataSourceData)
                Case 1
                    sHierarchieGroup = gsGetDBValue(oInfo.oClientInfo, sGroupWhere, sOrderByTable, sDBIndexField & "=" & CStr(CLng(Val(sActGroupID))), "", wfEnumDataSources.wfDataSourceData)
            End Select
            ' sActualParent keeps the selected group's own path for the per-row selection test,
            ' while sHierarchieGroup becomes the pattern for its children.
            sActualParent = sHierarchieGroup
            sHierarchieGroup = sHierarchieGroup & CSNEXTLEVEL

            sWhere = Replace(sWhere, "$2$", sHierarchieGroup, True)
        End If

        ' The base group's path is looked up the same way; its depth decides where indentation
        ' starts.
        If sActGroupID <> "" Then
            Select Case iDBIndexFieldType
                Case 0
                    sBaseParent = gsGetDBValue(oInfo.oClientInfo, sGroupWhere, sOrderByTable, sDBIndexField & "=" & gsStr2Sql(sBaseGroupID), "", wfEnumDataSources.wfDataSourceData)
                Case 1
                    sBaseParent = gsGetDBValue(oInfo.oClientInfo, sGroupWhere, sOrderByTable, sDBIndexField & "=" & CStr(CLng(Val(sBaseGroupID))), "", wfEnumDataSources.wfDataSourceData)
            End Select


            sActGroupLevel = Split(sActualParent, ".")
            sBaseGroupLevel = Split(sBaseParent, ".")

            ' A path such as "A001.B002." splits into three elements, one of them a trailing empty
            ' string, so UBound gives its depth, 2. For base "A001." and selected
            ' "A001.B002.C003.", iActLevel is 1 and iDiffLevelBase is 3 + 1 - 1 = 3.
            iActLevel = UBound(sBaseGroupLevel)
            iDiffLevelBase = UBound(sActGroupLevel) + 1 - iActLevel

            ' Adds one children condition per level from the base down to the selected group, so
            ' the menu expands every ancestor along the way. For the example above, iDoLevel runs
            ' from 0 to 2 and produces "A001.____.", "A001.B002.____." and "A001.B002.C003.____.";
            ' the last one repeats the $2$ pattern. If the base lies deeper than the selected
            ' group, the loop does not run and only the children are listed.
            For iDoLevel = UBound(sBaseGroupLevel) - 1 To UBound(sActGroupLevel) - 1
                sLowerLevel = ""
                If sParentsWhere <> "" Then
                    sParentsWhere = sParentsWhere & " or "
                End If
                For iCounter = 0 To iDoLevel
                    If sLowerLevel <> "" Then
                        sLowerLevel = sLowerLevel & "."
                    End If
                    sLowerLevel = sLowerLevel & sActGroupLevel(iCounter)
                Next
                sLowerLevel = sLowerLevel & ".____."
                sParentsWhere = sParentsWhere & Replace(sConstGroupWhere, "$1$", sLowerLevel, True)
            Next

            ' " OR " is inserted only when ancestor conditions exist, so the $2$ condition joins
            ' them without a dangling operator.
            If sParentsWhere = "" Then
                sWhere = Replace(sWhere, "$1$", sParentsWhere, True)
            Else
                sWhere = Replace(sWhere, "$1$", sParentsWhere & " OR ", True)
            End If

        End If

        ' Ordering by the path string puts each entry after its ancestors, because a parent's path
        ' is a shorter prefix of its children's paths.
        sSQL = "select * " & _
                    " from " & _
                    sOrderByTable & _
                    " Where " & _
                    sWhere & _
                    " order by " & _
                    sGroupWhere

        oRs = grsGetDBRecordsetDirect(oInfo.oClientInfo, sSQL)

        ' The table carries the format that the caller made current.
        oFS.bAppend("<TABLE  BORDER=0 CELLSPACING=0 CELLPADDING=0 width=""100%"" " & oInfo.oFormat.sGetFormat(oInfo, oInfo.lCurrentFormatID) & ">" & vbCrLf)

        Do While Not oRs.EOF
            sVariableName = "FormMode_" & iTypeClassID

            ' The row's own path is split to get its depth; this reuses sActGroupLevel, whose
            ' earlier content is no longer needed.
            sActGroupLevel = Split(oRs.Fields(sGroupWhere).sValue, ".")

            iDiffLevelActGroup = UBound(sActGroupLevel) - iActLevel

            ' FormMode_ is 2 for the selected group itself and 1 for a row whose path is a prefix
            ' of the selected path, that is, an ancestor. Every other row gets 0. It is set before
            ' the design is fetched and filled, so those calls find it in oInfo.oCMSInfos. With no
            ' selected group, sActualParent is empty and every row gets 0.
            If oRs.Fields(sGroupWhere).sValue = sActualParent Then
                oInfo.oCMSInfos.Prop(sVariableName) = 2
            ElseIf oRs.Fields(sGroupWhere).sValue = Left(sActualParent, Len(oRs.Fields(sGroupWhere).sValue)) Then
                oInfo.oCMSInfos.Prop(sVariableName) = 1
            Else
                oInfo.oCMSInfos.Prop(sVariableName) = 0
            End If

            ' The layout is fetched again for every row, then split so that its row tags wrap both
            ' the indent cells and the layout's own cells.
            sDesign = oInfo.oDesign.sGetDesign(oInfo, lLayoutID, oInfo.lCurrentFormatID, False)
            Call mGetTRInfo(sDesign, sTR, sTREND)

            ' With no configured target, site group entries link to their own group with site 0,
            ' and other entities link to the current site and group. A configured target site or
            ' group is used for every row.
            If lTargetSiteID = 0 And lTargetSiteGroupID = 0 Then
                If sTreeEntity = "CMSSiteGroups" Then
                    lSiteID = 0
                    lGroupID = oRs.Fields(sDBIndexField).lValue
                Else
                    lSiteID = oInfo.lCurrentSiteID
                    lGroupID = oInfo.lCurrentGroupID
                End If
            Else
                lSiteID = lTargetSiteID
                lGroupID = lTargetSiteGroupID
            End If

            ' The status holds this row's key only while its links are built, so those links can
            ' carry it, and gsGetContent reads that status as the selected group on the next
            ' request. Clearing it afterwards keeps it out of later links.
            If lStatusID <> 0 Then
                ASPCMSFunctions.gStatusLinkSet(oInfo, lStatusID, oRs.Fields(sDBIndexField).sValue)
            End If

            ' Site group descriptions are translated into the user's language within the group
            ' translation category before being linked. Other entities link the raw column values
            ' and then pass the design through oInfo.oSite.sReplaceContent.
            If sTreeEntity = "CMSSiteGroups" Then
                sTemp = gsTranslateUserLanguage(oInfo.oClientInfo, oRs.Fields(sLevelIndexFieldId).sValue, oInfo.sLanguage, ASPCMSFunctions.gsTranslationCategory(oInfo, ASPCMSInfo.wfEnumTranslationCategory.WFANYGROUPS, lGroupID.ToString()))

                sDesign = Replace(sDesign, "$SiteGroupDesc$", ASPCMSFunctions.gsGetLink(oInfo, sTemp, lSiteID, lGroupID, oInfo.lCurrentFormatID), True)

                sTemp = gsTranslateUserLanguage(oInfo.oClientInfo, oRs.Fields(sLevelDescriptionField).sValue, oInfo.sLanguage, ASPCMSFunctions.gsTranslationCategory(oInfo, ASPCMSInfo.wfEnumTranslationCategory.WFANYGROUPS, lGroupID.ToString()))

                sDesign = Replace(sDesign, "$SiteGroupDescLong$", ASPCMSFunctions.gsGetLink(oInfo, sTemp, lSiteID, lGroupID, oInfo.lCurrentFormatID), True)
            Else
                sDesign = Replace(sDesign, "$SiteGroupDesc$", ASPCMSFunctions.gsGetLink(oInfo, oRs.Fields(sLevelIndexFieldId).sValue, lSiteID, lGroupID, oInfo.lCurrentFormatID), True)

                sDesign = Replace(sDesign, "$SiteGroupDescLong$", ASPCMSFunctions.gsGetLink(oInfo, oRs.Fields(sLevelDescriptionField).sValue, lSiteID, lGroupID, oInfo.lCurrentFormatID), True)
                sDesign = oInfo.oSite.sReplaceContent(oInfo, sDesign, lSiteID, lGroupID)
            End If

            If lStatusID <> 0 Then
                ASPCMSFunctions.gStatusLinkClear(oInfo)
            End If

            oFS.bAppend(sTR & vbCrLf)

            ' One separator cell is written for each level between the base and this row.
            For iDoTDLevels = 1 To iDiffLevelActGroup
                sTDLevel = "<TD COLSPAN=""1"" "
                sTD = Replace(sSeperatorLayoutID, "<TD", sTDLevel, True)
                oFS.bAppend(sTD & vbCrLf)
            Next

            ' With iDiffLevelBase 3, a row at depth 2 gets one separator and colspan 3, and a row
            ' at depth 4 gets three separators and colspan 1, so each of these rows spans four
            ' columns. Every "<TD" in the layout receives this colspan.
            sTDLevel = "<TD COLSPAN=""" & CType(iDiffLevelBase - iDiffLevelActGroup + 1, String) & """ "
            sDesign = Replace(sDesign, "<TD", sTDLevel, True)

            oFS.bAppend(sDesign & vbCrLf)
            oFS.bAppend(sTREND & vbCrLf)
            oRs.MoveNext()
        Loop
        oFS.bAppend("</TABLE>")

        gsGetProductHierarchie = oFS.sString

    End Function


End Class

''' <summary>
''' Erzeugt die Image List Site
''' </summary>
Public Class ImageListPage
    Implements wfICMSContentTypes.ICMSContentTypeClass

    ''' <summary>
    ''' Renders one page of documents as an image grid of ListRows by ListCols cells, each image
    ''' optionally linked to an additional document. Page links follow the grid when a page status
    ''' is configured. Only documents with ShowasHTML set are listed, further filtered and ordered
    ''' by an attribute when AttributeName is set.
    ''' </summary>
    Public Function gsGetContent(ByVal oInfo As Object, _
                                 ByVal lContentID As Integer) As String _
                                 Implements wfICMSContentTypes.ICMSContentTypeClass.gsGetContent

        Dim iCols As Integer
        Dim iRows As Integer
        Dim iStart As Integer
        Dim iFormatID As Integer
        Dim iLastFormatID As Integer
        Dim sOrderClause As String = ""
        Dim sFromClause As String
        Dim sFormat As String
        Dim iLoopCol As Integer
        Dim iLoopRow As Integer
        Dim iCountAll As Integer
        Dim iUBound As Integer
        Dim iStatusID As Integer
        Dim sAttributeName As String = ""
        Dim sRecordCount As String
        Dim sImageTag As String = ""
        Dim sAdditionalField As String


        Try
            Dim oCMSInfo As ASPCMSInfo = DirectCast(oInfo, ASPCMSInfo)
            Dim oFastStr As New FastString
            Dim oAttributeListRS As Recordset
            Dim oDocListRS As Recordset

            oAttributeListRS = grsGetDBRecordset(oCMSInfo.oClientInfo, _
                                                 "*", _
                                                 "tdCMSImageList", _
                                                 "ContentID=" & lContentID, _
                                                 "", _
                                                 "", _
                                                 wfEnumDataSources.wfDataSourceData)

            ' Without a settings row, iCols becomes 1 and iRows stays 0, so no image rows are
            ' written. Errors while reading the fields are ignored and leave the defaults in
            ' place.
            Try
                If Not oAttributeListRS.EOF Then
                    iCols = oAttributeListRS.Item("ListCols").lValue
                    iRows = oAttributeListRS.Item("ListRows").lValue
                    iStatusID = oAttributeListRS.Item("PageStatusID").lValue
                    sAttributeName = oAttributeListRS.Item("AttributeName").sValue
                    sImageTag = oAttributeListRS.Item("ImageTag").sValue
                    iFormatID = oAttributeListRS.Item("FormatID").lValue
                Else
                    iCols = 1
                End If
            Catch ex As Exception
                'Keine Option parametriert
            End Try

            ' The configured format becomes current for the links built below, and the previous
            ' one is restored before returning.
            iLastFormatID = oCMSInfo.lCurrentFormatID
            oCMSInfo.lCurrentFormatID = iFormatID

            sFormat = oCMSInfo.oFormat.sGetFormat(oCMSInfo, iFormatID)

            ' The page size is rows times columns. If either is 0, -1 is passed as the page size
            ' and the pager shows a single page.
            If iCols > 0 And iRows > 0 Then
                iUBound = iRows * iCols
            Else
                iUBound = -1
            End If

            ' The status holds the page number written by the page links at the end; without a
            ' status, page 1 is read.
            If iStatusID > 0 Then
                iStart = ASPCMSFunctions.glStatusGetValue(oCMSInfo, iStatusID)
            Else
                iStart = 1
            End If

            sAdditionalField = "DocumentPath,DocumentIDAdd"
            sFromClause = " tdDocuments"
            sFromClause = sFromClause & " inner join tsDocumentTypes on tsDocumentTypes.DocumentTypeID = tdDocuments.Documenttype "

            ' The attribute join and filter are added only when an attribute is named. In that
            ' case only documents whose Attr_ column is set and non-zero are counted and shown.
            If sAttributeName <> "" Then
                sFromClause = sFromClause & " left join tdAttributeValues on tdAttributeValues.RecordID = tdDocuments.DocumentID  and EntityID=6000"
            End If

            sRecordCount = " ShowasHTML = -1"
            If sAttributeName <> "" Then
                sRecordCount = sRecordCount & " AND not " & "Attr_" & sAttributeName & " is null "
                sRecordCount = sRecordCount & " AND " & "Attr_" & sAttributeName & " <> 0 "
                sOrderClause = " Attr_" & sAttributeName & ", DocumentID"
            End If

            ' The count uses the same from clause and filter as the page query, so the number of
            ' page links matches the documents that can be paged through.
            iCountAll = glGetDBCount(oCMSInfo.oClientInfo, _
                                    sFromClause, _
                                    sRecordCount, _
                                    "*", _
                                    wfEnumDataSources.wfDataSourceData)

            oDocListRS = grsGetDBRecordsetPage(oCMSInfo.oClientInfo, _
                                   iStart, _
                                   iUBound, _
                                   sAdditionalField, _
                                   sFromClause, _
                                   sRecordCount, _
                                   "", _
                                   sOrderClause, _
                                   wfEnumDataSources.wfDataSourceData)

            oFastStr.bAppend("<TABLE BORDER=0 CELLSPACING=2 CELLPADDING=2 " & sFormat & " height=100% width=100% >")
            ' When the records run out, the inner loop exits, and the current row still gets its
            ' "</TR>". Setting iLoopRow to iRows makes the outer Next end the loop, so no empty
            ' rows follow.
            For iLoopRow = 1 To iRows
                oFastStr.bAppend("<TR " & sFormat & " align=top>")
                For iLoopCol = 1 To iCols
                    If oDocListRS.EOF Then
                        iLoopCol = iCols
                        iLoopRow = iRows
                        Exit For
                    End If
                    oFastStr.bAppend("<TD " & sFormat & " align=top >")
                    ' A non-zero DocumentIDAdd wraps the image in a link that opens in a new
                    ' window and points to that document's path, looked up by a separate query.
                    ' The link path uses sCurrentDatabase(True) without gsEncryptString, while the
                    ' image source uses msGetPathPrefix.
                    If oDocListRS.Item("DocumentIDAdd").lValue <> 0 Then
                        Dim sLink As String
                        Dim sLinkAddProperty As String
                        sLinkAddProperty = " Target=""_blank"" "
                        sLink = " HREF=""" & _
                                oCMSInfo.wfCacheWebPageRoot & _
                                "/customupload/" & _
                                oCMSInfo.oClientInfo.oClientProperties.sCurrentDatabase(True) & _
                                "/" & _
                                gsGetDBValue(oCMSInfo.oClientInfo, "DocumentPath", "tdDocuments", "DocumentID=" & _
                                                                 CStr(oDocListRS.Item("DocumentIDAdd").lValue), "", wfEnumDataSources.wfDataSourceData) & _
                                                                 """"

                        oFastStr.bAppend("<A " & sLink & sLinkAddProperty & ">")
                        oFastStr.bAppend("<IMG SRC=""")
                        oFastStr.bAppend(msGetPathPrefix(oCMSInfo) & oDocListRS.Item("DocumentPath").sValue)
                        oFastStr.bAppend("""" & " ALT=""")
                        oFastStr.bAppend("""" & " BORDER=""0"" ")
                        oFastStr.bAppend(" " & sImageTag & " ")
                        oFastStr.bAppend(">")
                        oFastStr.bAppend("</IMG>")
                        oFastStr.bAppend("</A>" & vbCrLf)
                    Else
                        oFastStr.bAppend("<IMG SRC=""")
                        oFastStr.bAppend(msGetPathPrefix(oCMSInfo) & oDocListRS.Item("DocumentPath").sValue)
                        oFastStr.bAppend("""" & " ALT=""")
                        oFastStr.bAppend("""" & " BORDER=""0"" ")
                        oFastStr.bAppend(" " & sImageTag & " ")
                        oFastStr.bAppend(">")
                        oFastStr.bAppend("</IMG>")
                    End If

                    oFastStr.bAppend("</TD>")
                    If Not oDocListRS.EOF Then
                        oDocListRS.MoveNext()
                    End If
                Next iLoopCol
                oFastStr.bAppend("</TR>")
            Next iLoopRow
            'Pagingdisplay
            oFastStr.bAppend("<TR " & sFormat & " height=100%>")
            ' A filler row of full height spans all iCols columns below the grid.
            oFastStr.bAppend("<TD  " & sFormat & " colspan=" & iCols & ">")
            oFastStr.bAppend("</TD>")
            oFastStr.bAppend("</TR>")

            ' The page count rounds up: 25 documents in a 3 by 3 grid give (25 - 1) \ 9 + 1 = 3
            ' links. With 0 documents, (0 - 1) \ 9 is 0, so one link remains. Each link sets the
            ' status to its page number only while gsGetLink runs, so following it makes the next
            ' request read that number into iStart.
            If iStatusID <> 0 Then
                oFastStr.bAppend("<TR " & sFormat & " >")
                oFastStr.bAppend("<TD  " & sFormat & " colspan=" & iCols & ">")
                oFastStr.bAppend("Seite &nbsp;")
                Dim iPageLoop As Integer
                For iPageLoop = 1 To If(iUBound > 0, (iCountAll - 1) \ iUBound + 1, 1)
                    ASPCMSFunctions.gStatusLinkSet(oCMSInfo, iStatusID, CStr(iPageLoop))
                    oFastStr.bAppend(ASPCMSFunctions.gsGetLink(oCMSInfo, _
                                                                "<" & CStr(iPageLoop) & ">", _
                                                                oCMSInfo.lCurrentSiteID, _
                                                                oCMSInfo.lCurrentGroupID, _
                                                                oCMSInfo.lCurrentFormatID) & "&nbsp;" _
                                    )
                    ASPCMSFunctions.gStatusLinkClear(oCMSInfo)
                Next iPageLoop
                oFastStr.bAppend("</TD>")
            End If

            oFastStr.bAppend("</TABLE>")
            oCMSInfo.lCurrentFormatID = iLastFormatID
            gsGetContent = oFastStr.sString

        Catch ex As Exception
            gsGetContent = ""
            Throw New wfAppException("Fehler bei Content ImageList:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds the same prefix as in GroupMenuPage: web page root, "/CustomUpload/", the encrypted
    ''' database name and a slash; each document's DocumentPath is appended to it for the image
    ''' source.
    ''' </summary>
    Private Shared Function msGetPathPrefix(ByRef oInfo As ASPCMSInfo) As String
        Dim sPath As String = oInfo.oClientInfo.oClientProperties.sCurrentDatabase(False)

        sPath = gsEncryptString(sPath)
        msGetPathPrefix = oInfo.wfCacheWebPageRoot & "/CustomUpload/" & sPath & "/"
    End Function

End Class
