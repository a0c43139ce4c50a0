Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin

Namespace Global.dorrador.FrontendApp.CMS.ASPCMS

    ''' <summary>
    ''' Builds a CMS page: the site (tdCMSSites) with its site type (tdCMSSiteTypes) and layout;
    ''' the site type's add-in (AssemblyName, ClassName) runs before and after the page is built;
    ''' the page is the layout's design with its [Content:ID] marks filled, or without a layout
    ''' the site's contents (tdCMSSiteContents) one after another.
    ''' </summary>
    Public Class ASPCMSMain

        ''' <summary>The add-in of a site type, Nothing when it has none.</summary>
        Public Shared Function goGetAddIn(ByVal oInfo As ASPCMSInfo, ByVal lSiteTypeID As Integer) As Object
            Dim rs As Recordset = DataMethods.grsGetDBRecordsetPQ(oInfo.oClientInfo, "AssemblyName,ClassName", "tdCMSSiteTypes", "SiteTypeID=@ID", New QueryParams("ID", lSiteTypeID))
            If rs.EOF OrElse rs("ClassName").sValue = "" Then Return Nothing
            Return BasicFunctions.CreateObject(rs("AssemblyName").sValue, rs("ClassName").sValue)
        End Function

        Public Shared Function gsGetPage(ByVal oInfo As ASPCMSInfo, ByVal lSiteID As Integer, ByVal lGroupID As Integer) As String
            If oInfo.oRequest IsNot Nothing AndAlso oInfo.colFormParameter.Count = 0 Then
                For Each sKey As String In oInfo.oRequest.Form.AllKeys
                    If sKey IsNot Nothing Then oInfo.colFormParameter.Add(New ASPCMSParameter(sKey, oInfo.oRequest.Form.GetValues(sKey)), sKey)
                Next
            End If
            ' The page a page navigation (031) posts for the lists of its site type (cboCurrentPage and the site type).
            For Each oParameter As ASPCMSParameter In oInfo.colFormParameter
                If oParameter.sKey.StartsWith("cboCurrentPage") AndAlso Integer.TryParse(oParameter.sKey.Substring(14), Nothing) Then oInfo.oCMSInfos.Prop("List_Page_" & oParameter.sKey.Substring(14)) = glCInt(oParameter.sFirstValue)
            Next
            ' The status values a link carries (gsGetLink: S and the status number, "_" for "-").
            If oInfo.oRequest IsNot Nothing Then
                For Each sKey As String In oInfo.oRequest.QueryString.AllKeys
                    If sKey IsNot Nothing AndAlso sKey.StartsWith("S") AndAlso Integer.TryParse(sKey.Substring(1).Replace("_", "-"), Nothing) Then ASPCMSFunctions.gbStatusSetValue(oInfo, CInt(sKey.Substring(1).Replace("_", "-")), oInfo.oRequest.QueryString(sKey))
                Next
            End If
            ' The visitor's customer and country that the login (026) keeps in CMSInfos and in the client's session cache,
            ' where the cart (032) reads them: the client info is made anew for each request, CMSInfos is kept.
            For Each sKey As String In {"Global_CustomerID", "Global_CountryID"}
                If oInfo.oCMSInfos.bPropExists(sKey) Then oInfo.oClientInfo.oSessionCache.gbSetValue("DataView", "Info", sKey, oInfo.oCMSInfos.vntProp(sKey))
            Next
            Return msBuildPage(oInfo, lSiteID, lGroupID, True)
        End Function

        ''' <summary>A site rendered on its own (e.g. as a mail body) within the current page, without the add-ins (bNoAddIns); oInfo's site and group stay as they were.</summary>
        Public Function gsGetCMSDirekt(ByVal oInfo As ASPCMSInfo, ByVal lSiteID As Integer, ByVal lGroupID As Integer, Optional ByVal bNoAddIns As Boolean = False) As String
            Dim lOldSite As Integer = oInfo.lSiteID, lOldGroup As Integer = oInfo.lGroupID, lOldType As Integer = oInfo.lCurrentSiteTypeID
            Dim lOldFormat As Integer = oInfo.lCurrentFormatID, sOldTree As String = oInfo.sGroupTree, sOldTransfer As String = oInfo.sTransferHTML
            oInfo.sTransferHTML = ""
            Try
                Return msBuildPage(oInfo, lSiteID, lGroupID, Not bNoAddIns)
            Finally
                oInfo.lSiteID = lOldSite : oInfo.lCurrentSiteID = lOldSite : oInfo.lGroupID = lOldGroup : oInfo.lCurrentGroupID = lOldGroup
                oInfo.lCurrentSiteTypeID = lOldType : oInfo.lCurrentFormatID = lOldFormat : oInfo.sGroupTree = sOldTree : oInfo.sTransferHTML = sOldTransfer
            End Try
        End Function

        Private Shared Function msBuildPage(ByVal oInfo As ASPCMSInfo, ByVal lSiteID As Integer, ByVal lGroupID As Integer, ByVal bRunAddIns As Boolean) As String
            Dim rs As Recordset
            Dim oAddIn As ICMSAddin
            Dim sHTML As String = ""

            ' A link to a site group (site 0, as the menus build them) shows the group's first site.
            If lSiteID = 0 Then
                rs = DataMethods.grsGetDBRecordsetPQ(oInfo.oClientInfo, "SiteID", "tdCMSSiteGroupSites", "SiteGroupID=@ID", New QueryParams("ID", lGroupID), "", "KeyOrder,SiteID")
                If Not rs.EOF Then lSiteID = rs("SiteID").lValue
            End If
            rs = DataMethods.grsGetDBRecordsetPQ(oInfo.oClientInfo, "SiteTypeID,LayoutID,FormatID", "tdCMSSites", "SiteID=@ID", New QueryParams("ID", lSiteID))
            If rs.EOF Then Throw New wfAppException("Seite " & lSiteID & " ist nicht bekannt.")
            oInfo.lSiteID = lSiteID : oInfo.lCurrentSiteID = lSiteID
            oInfo.lGroupID = lGroupID : oInfo.lCurrentGroupID = lGroupID
            oInfo.sGroupTree = DataMethods.gsGetDBValuePQ(oInfo.oClientInfo, "SiteGroupTree", "tdCMSSiteGroups", "SiteGroupID=@ID", New QueryParams("ID", lGroupID))
            oInfo.lCurrentSiteTypeID = rs("SiteTypeID").lValue
            oInfo.lCurrentFormatID = rs("FormatID").lValue
            If oInfo.sLanguage = "" Then oInfo.sLanguage = oInfo.sLanguageInternal

            ' The add-in acts on the page's posted form.
            If bRunAddIns AndAlso oInfo.colFormParameter.Count > 0 Then oAddIn = TryCast(goGetAddIn(oInfo, oInfo.lCurrentSiteTypeID), ICMSAddin)
            If Not oInfo.oSite.bInitSiteType(oInfo, lSiteID, oInfo.lCurrentSiteTypeID) Then Return ""
            ' An action that did not complete (False) leaves the page built as it is, without the after-run.
            If oAddIn IsNot Nothing AndAlso Not oAddIn.gbRunAction(oInfo, False) Then oAddIn = Nothing
            ' An add-in that names another site to go on with (its target site) has that site built.
            If oInfo.lSiteID <> lSiteID AndAlso oInfo.lSiteID <> 0 Then Return msBuildPage(oInfo, oInfo.lSiteID, oInfo.lGroupID, False)

            If rs("LayoutID").lValue <> 0 Then
                sHTML = oInfo.oSite.sReplaceContent(oInfo, oInfo.oDesign.sGetDesign(oInfo, rs("LayoutID").lValue, oInfo.lCurrentFormatID), lSiteID, lGroupID)
            Else
                Dim rsContents As Recordset = DataMethods.grsGetDBRecordsetPQ(oInfo.oClientInfo, "ContentID", "tdCMSSiteContents", "SiteID=@ID", New QueryParams("ID", lSiteID), "", "Position")
                Do While Not rsContents.EOF
                    sHTML &= oInfo.oContent.sGetContent(oInfo, rsContents("ContentID").lValue)
                    rsContents.MoveNext()
                Loop
            End If

            ' The form fields' permission marks: what is shown only read-only goes where the visitor may change the site.
            If ASPCMSFunctions.gbCheckPermission(oInfo, lSiteID, 5100, BusinessTasks.CMS.CMSPermissions.Permission.wfEmumCMSRights.wfInsert) Then sHTML = System.Text.RegularExpressions.Regex.Replace(sHTML, "<!--wfPermissionReadOnly:([^>]*)-->.*?<!--/wfPermissionReadOnly:\1-->", "", System.Text.RegularExpressions.RegexOptions.Singleline)
            sHTML = ASPCMSFunctions.gsClearPermission(oInfo, 2, sHTML)
            If oAddIn IsNot Nothing Then oAddIn.gbRunAction(oInfo, True)
            If Not oInfo.bNoFormTag Then
                ' The posted form names the layout of its site type class, which the add-ins read back.
                Dim lClassID As Integer = DataMethods.glGetDBValuePQ(oInfo.oClientInfo, "SiteTypeClassID", "tdCMSSiteTypes", "SiteTypeID=@ID", New QueryParams("ID", oInfo.lCurrentSiteTypeID))
                If lClassID <> 0 Then sHTML = "<INPUT TYPE=""HIDDEN"" NAME=""FormSiteTypeClass" & lClassID & """ VALUE=""" & rs("LayoutID").lValue & """>" & sHTML
                sHTML = "<FORM METHOD=""POST"" ACTION=""" & ASPCMSFunctions.gsActionCMS(oInfo, lSiteID, lGroupID, oInfo.bSSL) & """>" & sHTML & "</FORM>"
            End If
            Return oInfo.sASPInclude & sHTML & oInfo.sTransferHTML
        End Function
    End Class

End Namespace
