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
            Dim rs As Recordset
            Dim oAddIn As ICMSAddin
            Dim sHTML As String = ""

            rs = DataMethods.grsGetDBRecordsetPQ(oInfo.oClientInfo, "SiteTypeID,LayoutID,FormatID", "tdCMSSites", "SiteID=@ID", New QueryParams("ID", lSiteID))
            If rs.EOF Then Throw New wfAppException("Seite " & lSiteID & " ist nicht bekannt.")
            oInfo.lSiteID = lSiteID : oInfo.lCurrentSiteID = lSiteID
            oInfo.lGroupID = lGroupID : oInfo.lCurrentGroupID = lGroupID
            oInfo.lCurrentSiteTypeID = rs("SiteTypeID").lValue
            oInfo.lCurrentFormatID = rs("FormatID").lValue
            If oInfo.sLanguage = "" Then oInfo.sLanguage = oInfo.sLanguageInternal

            oAddIn = TryCast(goGetAddIn(oInfo, oInfo.lCurrentSiteTypeID), ICMSAddin)
            If Not oInfo.oSite.bInitSiteType(oInfo, lSiteID, oInfo.lCurrentSiteTypeID) Then Return ""
            If oAddIn IsNot Nothing AndAlso Not oAddIn.gbRunAction(oInfo, False) Then Return oInfo.sTransferHTML

            If rs("LayoutID").lValue <> 0 Then
                sHTML = oInfo.oSite.sReplaceContent(oInfo, oInfo.oDesign.sGetDesign(oInfo, rs("LayoutID").lValue, oInfo.lCurrentFormatID), lSiteID, lGroupID)
            Else
                Dim rsContents As Recordset = DataMethods.grsGetDBRecordsetPQ(oInfo.oClientInfo, "ContentID", "tdCMSSiteContents", "SiteID=@ID", New QueryParams("ID", lSiteID), "", "Position")
                Do While Not rsContents.EOF
                    sHTML &= oInfo.oContent.sGetContent(oInfo, rsContents("ContentID").lValue)
                    rsContents.MoveNext()
                Loop
            End If

            If oAddIn IsNot Nothing Then oAddIn.gbRunAction(oInfo, True)
            Return oInfo.sASPInclude & sHTML & oInfo.sTransferHTML
        End Function
    End Class

End Namespace
