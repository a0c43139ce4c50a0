Imports System.IO
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.BusinessTasks.CMS.CMSTransfer

' 033 full template import (Import.bExecute), as the CMS configuration wizard starts it (client
' values WizardConfiguration_TemplateName/TransferMode): the shipped start template replaces the
' CMS's pages. The import runs inside a transaction that is rolled back, since it empties the CMS
' tables that other tests read.
Public Class CMSTemplateImportTests

    <Fact>
    Public Sub StartTemplateReplacesTheSitesAndAMissingTemplateChangesNothing()
        Dim oClientInfo = goSession("wf00000000-0000-0000-0000-000000000001")
        ' A unique temp folder serves as the application path, so the import looks for
        ' Template\CMS\<name> beneath it and parallel runs do not collide.
        Dim sRoot = Path.Combine(Path.GetTempPath(), "cti" & Guid.NewGuid().ToString("N"))
        Dim sTemplate = Path.Combine(sRoot, "Template", "CMS", "Start")
        Dim sShipped = AppContext.BaseDirectory
        ' Walks up from the test output folder until a parent holds web\Template, where the
        ' shipped templates lie.
        Do Until Directory.Exists(Path.Combine(sShipped, "web", "Template"))
            sShipped = Path.GetDirectoryName(sShipped.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        sShipped = Path.Combine(sShipped, "web", "Template", "CMS", "Start")
        ' Only export.xml and logo.gif are copied, in the same Images layout as the shipped
        ' template.
        Directory.CreateDirectory(Path.Combine(sTemplate, "Images"))
        File.Copy(Path.Combine(sShipped, "export.xml"), Path.Combine(sTemplate, "export.xml"))
        File.Copy(Path.Combine(sShipped, "Images", "logo.gif"), Path.Combine(sTemplate, "Images", "logo.gif"))
        oClientInfo.sAppPath = sRoot
        oClientInfo.sDocPath = Path.Combine(sRoot, "docs")
        ' TransferMode 1 is set once and applies to both import runs below.
        ClientValues.gbSetClientValue(oClientInfo, "WizardConfiguration_TransferMode", 1)

        ' A template without export.xml stops before anything is deleted.
        ClientValues.gbSetClientValue(oClientInfo, "WizardConfiguration_TemplateName", "Fehlt")
        ' "Fehlt" has no folder under sRoot, so bExecute returns False and site 331 must still
        ' exist.
        Assert.False(New Import().bExecute(oClientInfo))
        Assert.True(DataMethods.gbDBExists(oClientInfo, "SiteID", "tdCMSSites", "SiteID=331"))

        ClientValues.gbSetClientValue(oClientInfo, "WizardConfiguration_TemplateName", "Start")
        ' Each of the three data sources gets its own transaction. All three are rolled back in
        ' Finally, so the import's changes in them are undone.
        For Each nSource In {wfEnumDataSources.wfDataSourceData, wfEnumDataSources.wfDataSourceSystem, wfEnumDataSources.wfDataSourceGlobal}
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo, nSource)
        Next
        Try
            ' The row is deleted before the insert so that exactly one UseSearchEngine value, -1
            ' for CMS 1, is in place when the direct pages are checked below.
            DataMethods2.glDBDelete(oClientInfo, "tdCMSGeneralProperties", "PropertyName='UseSearchEngine'")
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCMSGeneralProperties(CMSID,PropertyName,PropertyValue) VALUES(1,'UseSearchEngine','-1')")

            Assert.True(New Import().bExecute(oClientInfo), oClientInfo.oErrors.sErrText())

            ' With ORDER BY inside STRING_AGG, the joined list does not depend on row order;
            ' exactly the template's two pages must remain.
            Assert.Equal("Kontakt,Startseite", DataMethods.gsGetDBValue(oClientInfo, "STRING_AGG(SiteDesc, ',' ORDER BY SiteDesc)", "tdCMSSites", ""))
            Assert.Equal("Start", DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName='CMSTemplate' AND CMSID=1"))
            ' New pages are numbered after the template's.
            Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "MaxRecordID", "tsRecordIDs", "TableName='tdCMSSites'"))
            ' The search engine finds each page and the group by its key.
            Dim sDatabase = DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False))
            Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "SiteID", "tdCMSDirectPage", "PageName='kontakt' AND DatabaseName=" & sDatabase))
            Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "SiteGroupID", "tdCMSDirectPage", "PageName='start' AND SiteID=0 AND DatabaseName=" & sDatabase))
            ' The logo must have been copied exactly once, anywhere below the session's document
            ' folder.
            Assert.Equal(1, Directory.GetFiles(oClientInfo.sDocPath, "logo.gif", SearchOption.AllDirectories).Length)
        Finally
            For Each nSource In {wfEnumDataSources.wfDataSourceData, wfEnumDataSources.wfDataSourceSystem, wfEnumDataSources.wfDataSourceGlobal}
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo, nSource)
            Next
            ' The temp folder is removed recursively after the rollback.
            Directory.Delete(sRoot, True)
        End Try
    End Sub
End Class
