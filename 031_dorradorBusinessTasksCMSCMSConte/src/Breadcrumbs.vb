' Renders a CMS breadcrumb trail as an HTML table for one content item, using the settings row
' that tdCMSBreadCrumbs holds for that content ID. gsGetContent walks the prefixes of the current
' site group tree and looks up each level in tdCMSSiteGroups. Each level is rendered as a linked
' cell through a layout, and a delimiter cell separates the levels; when a site is shown, its
' crumb comes last. The shared ASPCMSInfo is changed along the way (current format, group, site
' and a FormMode_ property) so that layout rendering and content replacement treat each level as
' current. mGetTRInfo strips row tags from rendered layouts so all cells end up in one table row.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFunctions

Public Class Breadcrumbs
    Implements wfICMSContentTypes.ICMSContentTypeClass

    ''' <summary>
    ''' oInfo must be an ASPCMSInfo; if the cast fails, the error comes back as a wfAppException.
    ''' </summary>
    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements wfICMSContentTypes.ICMSContentTypeClass.gsGetContent
        Dim oCMSInfo As ASPCMSInfo
        Dim sBreadCrumbs As New FastString
        Dim sBreadCrumbItems As New FastString
        Dim sRecordset As Recordset
        Dim sDelParentSGL As String = ""
        Dim sDelLinkSGL As String = ""
        Dim lDelimiterLayoutID As Integer
        Dim lFormatID As Integer
        Dim lLayoutID As Integer
        Dim lFormMode As Integer
        Dim sBreadCrumbItem As String = ""
        Dim sLinkCode As String = ""
        Dim sTRStart As String = ""
        Dim sTREnd As String = ""
        Dim sSGTree As String = ""
        Dim sSGTreeTemp As String = ""
        Dim lStartLevel As Integer = 0
        Dim sSQL As String = String.Empty
        Dim lDefaultFormatID As Integer
        Dim sStartSiteGroupTree As String = String.Empty
        Dim lCurrentGroupID As Integer
        Dim lCurrentSiteID As Integer
        Dim sDelimiter() As String

        Try
            oCMSInfo = DirectCast(oInfo, ASPCMSInfo)
            With oCMSInfo
                ' The loop overwrites the current group and site for each level, so the caller's
                ' values are kept here and restored after it.
                lCurrentGroupID = .lCurrentGroupID
                lCurrentSiteID = .lCurrentSiteID
                lDefaultFormatID = .lCurrentFormatID
                sSGTree = .sGroupTree
                sRecordset = DataMethods.grsGetDBRecordset(.oClientInfo, "*", "tdCMSBreadCrumbs", "ContentID=" & lContentID, "", "", wfEnumDataSources.wfDataSourceData)
                If Not sRecordset.EOF Then
                    sDelParentSGL = sRecordset("DelimiterString").sValue
                    lLayoutID = sRecordset("LayoutID").lValue
                    lDelimiterLayoutID = sRecordset("DelimiterLayoutID").lValue
                    lStartLevel = sRecordset("StartSiteGroupID").lValue
                    ' The start status is read only when no start site group is set, and the value
                    ' glStatusGetValue returns is then used as a site group ID.
                    If lStartLevel = 0 And sRecordset("StartStatusID").lValue <> 0 Then lStartLevel = glStatusGetValue(oCMSInfo, sRecordset("StartStatusID").lValue)
                    lFormatID = sRecordset("FormatID").lValue
                End If
                If lFormatID <> 0 Then .lCurrentFormatID = lFormatID
                ' This tree becomes a prefix filter, and only levels at or below the start group
                ' produce crumbs.
                If lStartLevel <> 0 Then sStartSiteGroupTree = DataMethods.gsGetDBValue(.oClientInfo, "SiteGroupTree", "tdCMSSiteGroups", "SiteGroupID=" & lStartLevel, "", wfEnumDataSources.wfDataSourceData)
                If lDelimiterLayoutID <> 0 Then
                    sDelLinkSGL = .oDesign.sGetDesign(oCMSInfo, lDelimiterLayoutID, .lCurrentFormatID, True)
                    ' The extracted row tags go into literals and are dropped, so the delimiter
                    ' keeps only its inner cells.
                    Call mGetTRInfo(sDelLinkSGL, "", "")
                End If
                If sDelLinkSGL = "" And sDelParentSGL <> "" Then sDelLinkSGL = "<TD>" & sDelParentSGL & "</TD>"
                sTRStart = "<TR>"
                sTREnd = "</TR>"
                ' This is the default cell when no layout is set; $SiteGroupDesc$ is later
                ' replaced by the level's link.
                sBreadCrumbItem = "<TD>$SiteGroupDesc$</TD>"
                ' Without a layout, lFormMode stays 0, so levels are not re-rendered and only the
                ' FormMode_0 property is touched.
                If lLayoutID > 0 Then lFormMode = DataMethods.glGetDBValue(.oClientInfo, "SiteTypeClassID", "tdCMSLayouts inner join tdCMSSiteTypes on tdCMSLayouts.SiteTypeID = tdCMSSiteTypes.SiteTypeID", "LayoutID = " & lLayoutID, 0, wfEnumDataSources.wfDataSourceData)
                ' For a tree like "1.5.9." the split yields "1","5","9","" and the loop stops
                ' before the trailing empty part, building the prefixes "1.", "1.5." and "1.5.9.".
                sDelimiter = Split(.sGroupTree, ".")
                For i As Integer = 0 To sDelimiter.Length - 2
                    ' Under Option Strict Off any nonzero ID counts as true; the format is set
                    ' again at the start of every level.
                    If lFormatID Then
                        .lCurrentFormatID = lFormatID
                    Else
                        .lCurrentFormatID = lDefaultFormatID
                    End If
                    sSGTreeTemp = sSGTreeTemp & sDelimiter(i) & "."
                    If Not String.IsNullOrEmpty(sStartSiteGroupTree) Then
                        ' With a start tree of "1.5.", the prefix "1." is skipped while "1.5." and
                        ' "1.5.9." are kept.
                        If Not (sSGTreeTemp.Length >= sStartSiteGroupTree.Length AndAlso Mid(sSGTreeTemp, 1, sStartSiteGroupTree.Length) = sStartSiteGroupTree) Then Continue For
                    End If
                    sSQL = "SiteGroupTree=" & gsStr2Sql(sSGTreeTemp)
                    If sRecordset.EOF Then Continue For
                    sRecordset = DataMethods.grsGetDBRecordset(.oClientInfo, "SiteGroupDesc,SitegroupID,SiteGroupTree", "tdCMSSiteGroups", sSQL, "", "", wfEnumDataSources.wfDataSourceData)
                    If Not lFormMode = 0 Then
                        ' Mode 2 marks the level equal to the current group when no site is
                        ' current, and every other level gets mode 1; the layout is then rendered
                        ' with that mode set.
                        If sRecordset.Fields("SiteGroupTree").sValue = sSGTree And lCurrentSiteID = 0 Then
                            .oCMSInfos.Prop("FormMode_" & lFormMode) = 2
                        Else
                            .oCMSInfos.Prop("FormMode_" & lFormMode) = 1
                        End If
                        sBreadCrumbItem = .oDesign.sGetDesign(oCMSInfo, lLayoutID, .lCurrentFormatID, True)
                        ' The row tags of the last rendered layout replace the default <TR></TR>
                        ' and wrap the whole trail.
                        Call mGetTRInfo(sBreadCrumbItem, sTRStart, sTREnd)
                    End If
                    sLinkCode = sBreadCrumbItem
                    If Not sRecordset.EOF Then
                        ' The site is cleared and the group set so that the link and content
                        ' replacement treat this level as the current group.
                        .lCurrentSiteID = 0
                        .lCurrentGroupID = sRecordset("SitegroupID").lValue
                        sLinkCode = Replace(sLinkCode, "$SiteGroupDesc$", gsGetLink(oCMSInfo, sRecordset("SitegroupDesc").sValue, 0, sRecordset("SitegroupID").lValue, .lCurrentFormatID), True)
                        sLinkCode = .oSite.sReplaceContent(oCMSInfo, sLinkCode, .lCurrentSiteID, .lCurrentGroupID)
                        sBreadCrumbItems.bAppend(sLinkCode)
                        ' A delimiter follows every level except the one equal to the full group
                        ' tree, so "1.5.9." gets none after it.
                        If sSGTreeTemp <> .sGroupTree Then sBreadCrumbItems.bAppend(sDelLinkSGL)
                    End If
                Next
                ' The caller's group and site are restored before the site crumb, whose lookup
                ' uses the restored current site ID.
                .lCurrentGroupID = lCurrentGroupID
                .lCurrentSiteID = lCurrentSiteID
                If .lSiteID <> 0 Then
                    If Not lFormatID = 0 Then
                        .lCurrentFormatID = lFormatID
                    Else
                        .lCurrentFormatID = lDefaultFormatID
                    End If
                    If lLayoutID > 0 Then
                        .oCMSInfos.Prop("FormMode_" & lFormMode) = 2
                        sBreadCrumbItem = .oDesign.sGetDesign(oCMSInfo, lLayoutID, .lCurrentFormatID, True)
                        Call mGetTRInfo(sBreadCrumbItem, sTRStart, sTREnd)
                    End If
                    sLinkCode = sBreadCrumbItem
                    ' A delimiter is added only when group crumbs come before the site crumb.
                    If sBreadCrumbItems.sString.Length > 0 Then sBreadCrumbItems.bAppend(sDelLinkSGL)
                    sRecordset = DataMethods.grsGetDBRecordset(.oClientInfo, "SiteDesc,SiteID,MainSiteGroupID", "tdCMSSites", "SiteID=" & .lCurrentSiteID, "", "", wfEnumDataSources.wfDataSourceData)
                    If Not sRecordset.EOF Then
                        sSGTreeTemp = DataMethods.gsGetDBValue(.oClientInfo, "SiteGroupTree", "tdCMSSiteGroups", "SiteGroupID=" & sRecordset("MainSiteGroupID").lValue, "", wfEnumDataSources.wfDataSourceData)
                        ' The site crumb appears only if the site's main group lies under the
                        ' start tree; an empty start tree has length 0 and lets every site
                        ' through.
                        If Not (sSGTreeTemp.Length < sStartSiteGroupTree.Length OrElse Mid(sSGTreeTemp, 1, sStartSiteGroupTree.Length) <> sStartSiteGroupTree) Then
                            sLinkCode = Replace(sLinkCode, "$SiteGroupDesc$", gsGetLink(oCMSInfo, sRecordset("SiteDesc").sValue, .lCurrentSiteID, .lCurrentGroupID, .lCurrentFormatID), True)
                            sLinkCode = .oSite.sReplaceContent(oCMSInfo, sLinkCode, .lCurrentSiteID, .lCurrentGroupID)
                            sBreadCrumbItems.bAppend(sLinkCode)
                        End If
                    End If
                End If
                If lFormatID Then
                    .lCurrentFormatID = lFormatID
                Else
                    .lCurrentFormatID = lDefaultFormatID
                End If
                ' The table takes its attributes from the configured format, or from the caller's
                ' format when none is set.
                sBreadCrumbs.bAppend("<TABLE  BORDER=0 CELLSPACING=0 CELLPADDING=0 " & .oFormat.sGetFormat(oCMSInfo, .lCurrentFormatID) & ">" & vbCrLf)
                sBreadCrumbs.bAppend(sTRStart & vbCrLf)
                sBreadCrumbs.bAppend(sBreadCrumbItems.sString)
                sBreadCrumbs.bAppend(sTREnd & vbCrLf)
                sBreadCrumbs.bAppend("</TABLE>")
                ' The form mode and format are reset so that content rendered afterwards does not
                ' inherit the breadcrumb's settings.
                .oCMSInfos.Prop("FormMode_" & lFormMode) = 0
                .lCurrentFormatID = lDefaultFormatID
            End With
            gsGetContent = sBreadCrumbs.sString
        Catch ex As Exception
            gsGetContent = ""
            ' Any failure is raised again with the original message appended, so the empty result
            ' assigned above never reaches the caller.
            Throw New wfAppException("Fehler bei Content BreadCrumbs:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Moves the layout's opening &lt;TR...&gt; tag and its last &lt;/TR&gt; into sTRStart and
    ''' sTREnd, leaving only the inner cells in sLayout. Callers that pass literals discard the
    ''' extracted tags. A tag the layout lacks leaves its argument unchanged.
    ''' </summary>
    Private Shared Sub mGetTRInfo(ByRef sLayout As String, ByRef sTRStart As String, ByRef sTREnd As String)
        Dim lPos As Integer
        Dim sTemp As String

        lPos = InStr(0, sLayout, "<TR", True)
        If lPos > 0 Then
            lPos = InStr(lPos, sLayout, ">", True)
            sTRStart = Left(sLayout, lPos)
        End If
        ' If there is no <TR, lPos is 0 and Mid from position 1 keeps the whole layout.
        sLayout = Mid(sLayout, lPos + 1)
        lPos = InStr(0, sLayout, "</TR>", True)
        ' This steps forward to the last "</TR>", so in "a</TR>b</TR>" only the second tag is
        ' removed and the first stays in the layout.
        While InStr(lPos + 1, sLayout, "</TR>", True) > 0
            lPos = InStr(lPos + 1, sLayout, "</TR>", True)
        End While
        If lPos > 0 Then
            sTREnd = Mid(sLayout, lPos, 5)
            sTemp = Mid(sLayout, lPos + 5)
            sLayout = Left(sLayout, lPos - 1) & sTemp
        End If
    End Sub

End Class
