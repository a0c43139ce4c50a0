Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.CMS.CMSTransfer

' 033 CMS transfer: site group 331 with its site is exported to the template folder and imported
' into site group 332; the site comes in under a new ID, the old-to-new IDs mapped.
Public Class CMSTransferTests

    <Fact>
    Public Sub SiteGroupIsExportedAndImportedIntoAnotherGroup()
        Dim oClientInfo = goSession("wf00000000-0000-0000-0000-000000000001")
        ' The template folder (Template\CMS\...) lies under the application path.
        oClientInfo.sAppPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "CMSTransferTests")
        ' The import copies the template's images under the session's document folder.
        oClientInfo.sDocPath = System.IO.Path.Combine(oClientInfo.sAppPath, "Documents")
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdCMSTransferMapping")
        ' The target group as the schema seeds it (an import merges the exported group into it).
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSSiteGroups SET SiteGroupDesc='Ziel', SiteGroupTree='1.332.' WHERE SiteGroupID=332")
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdCMSSites WHERE SiteDesc='Exportseite' AND SiteID<>331")
        ' With a search engine key the site gets a direct page, under its new ID.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSSites SET SearchEngineKey='exportseite' WHERE SiteID=331")

        ' The import deletes every user data view nothing refers to (DataViewTools.bDeleteUnused):
        ' the views other tests read are kept aside and put back afterwards.
        Dim asViewTables = {"tsUserDataViewClauses", "tsUserDataViewReferences", "tsUserDataViewTables", "tsUserDataViews"}
        For Each sTable In asViewTables
            DataMethods2.glDBExecute(oClientInfo, "DROP TABLE IF EXISTS tmpKept" & sTable)
            DataMethods2.glDBExecute(oClientInfo, "CREATE TABLE tmpKept" & sTable & " AS SELECT * FROM " & sTable)
        Next
        Try
            Assert.True(New ExportSiteGroup().bExecute(oClientInfo, 331, "Test331"), oClientInfo.oErrors.sErrText())
            Assert.True(New ImportSiteGroup().bExecute(oClientInfo, 332, "Test331"), oClientInfo.oErrors.sErrText())
        Finally
            For Each sTable In asViewTables
                DataMethods2.glDBExecute(oClientInfo, "INSERT INTO " & sTable & " SELECT * FROM tmpKept" & sTable & " WHERE UserDataViewID NOT IN (SELECT UserDataViewID FROM tsUserDataViews)")
                DataMethods2.glDBExecute(oClientInfo, "DROP TABLE tmpKept" & sTable)
            Next
        End Try
        Dim lDirectPageSiteID = DataMethods.glGetDBValue(oClientInfo, "SiteID", "tdCMSDirectPage", "PageName='exportseite'")
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdCMSDirectPage WHERE PageName='exportseite'")
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSSites SET SearchEngineKey=NULL WHERE SiteDesc='Exportseite'")

        Dim lNewSiteID = DataMethods.glGetDBValue(oClientInfo, "SiteID", "tdCMSSites", "SiteDesc='Exportseite' AND SiteID<>331")
        Assert.NotEqual(0, lNewSiteID)
        Assert.Equal(CStr(lNewSiteID), DataMethods.gsGetDBValue(oClientInfo, "TransferID", "tdCMSTransferMapping", "TableName='tdCMSSites' AND OrigID='331'"))
        Assert.Equal("332", DataMethods.gsGetDBValue(oClientInfo, "TransferID", "tdCMSTransferMapping", "TableName='tdCMSSiteGroups' AND OrigID='331'"))
        Assert.Equal(lNewSiteID, lDirectPageSiteID)
    End Sub
End Class
