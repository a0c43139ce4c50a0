Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.CMS.ASPCMS

' 023 business search over a search definition: site 30810 (site type 30810) searches the display
' field of user data view 30801 (definition 30801); a hit leads to the product's page 30004 with the
' product in status -8, as the definition's status row names it.
Public Class CMSBusinessSearchDefinitionTests

    Private Shared Function grsSearch(ByVal sText As String) As Recordset
        Dim oInfo = CMSTests.goCMSInfo()
        oInfo.colFormParameter.Add(New ASPCMSParameter("FormSiteTypeClass29", {"30810"}), "FormSiteTypeClass29")
        oInfo.colFormParameter.Add(New ASPCMSParameter("DataView_AllFields", {sText}), "DataView_AllFields")
        ASPCMSMain.gsGetPage(oInfo, 30810, 1)
        Return DataMethods.grsGetDBRecordsetPQ(oInfo.oClientInfo, "Description1,Category,URL", "tdCMSBusinessSearchResults", "ClientID=@ID AND SiteTypeID=30810", New QueryParams("ID", oInfo.oClientInfo.sClientID))
    End Function

    <Fact>
    Public Sub DefinitionSearchFindsTheMatchingRowsAndLinksEachToItsPageWithItsStatus()
        Dim rs = grsSearch("Tell")
        Assert.Equal("<b>Tell</b>er", rs("Description1").sValue)
        Assert.Equal("Artikel", rs("Category").sValue)
        Assert.EndsWith("&SiteID=30004&GroupID=1&S_8=3000002", rs("URL").sValue)
        rs.MoveNext()
        Assert.True(rs.EOF)

        ' A status row that names no source for its value stops the definition's search: no hit is kept.
        Dim oClientInfo = CMSTests.goCMSInfo().oClientInfo
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSBusinessSearchDefinitionStatus SET StatusField=NULL WHERE DefinitionID=30801")
        Try
            Assert.True(grsSearch("Tell").EOF)
        Finally
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSBusinessSearchDefinitionStatus SET StatusField='PK_CMS30Products' WHERE DefinitionID=30801")
        End Try
    End Sub
End Class
