Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.CMS.ASPCMS

' 030/031 list and menu contents by their class rows: site 30801 lists the products of catalog 3000
' (user data view 30801) under a sort heading, each row linking to the detail site 30004 (site 30805 one
' product a page); site 30802
' (group 30800, tree 3080.) holds a menu, a tree and a group menu of the site groups; site 30803 the
' products as an extended list, an image list, a map link and the list of its group's sites.
Public Class CMSListMenuContentsTests

    Private Shared Function gsPage(ByVal lSiteID As Integer, ByVal lGroupID As Integer, Optional ByVal sQuery As String = "") As String
        Dim oInfo = CMSTests.goCMSInfo()
        If sQuery <> "" Then oInfo.oRequest = New System.Web.HttpRequest("", "http://127.0.0.1/CMS/CMS.aspx", sQuery)
        Return ASPCMSMain.gsGetPage(oInfo, lSiteID, lGroupID).Replace(vbCr, "").Replace(vbLf, "")
    End Function

    <Fact>
    Public Sub ProductListIsSortedByItsHeadingAndLinksEachRowToItsDetail()
        Dim sHTML = gsPage(30801, 1)
        ' The heading asks for the other order; the rows follow the view's order, each with its product in status -8.
        Assert.Contains("SiteID=30801&GroupID=1&S_12=tdProducts.Name1+DESC%2c30802"" >Name</A>&nbsp;<IMG SRC=""$WebPageRoot$/CMS/Files/auf.gif""", sHTML)
        Assert.Matches("<TD>Tasse</TD><TD><A HREF = ""[^""]*SiteID=30004&GroupID=1&S_8=3000001""+ >Details</A></TD></TR><TR><TD>Teller</TD><TD><A [^>]*S_8=3000002""+ >Details</A></TD></TR></TABLE>", sHTML)
        Assert.Matches("<TD>Teller</TD>.*<TD>Tasse</TD>", gsPage(30801, 1, "S_12=tdProducts.Name1+DESC%2c30802"))
        ' Another catalog in the list's reference status holds none of them.
        Assert.DoesNotContain("<TD>", gsPage(30801, 1, "S_7=3001"))

        Dim oClientInfo = CMSTests.goCMSInfo().oClientInfo
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSLayouts SET DataViewID=30899 WHERE LayoutID=30802")
        Try
            Dim ex = Assert.ThrowsAny(Of Exception)(Function() gsPage(30801, 1))
            Assert.Contains("Fehler bei Content List (30801):Datensicht 30899 ist nicht bekannt.", ex.Message)
        Finally
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSLayouts SET DataViewID=30801 WHERE LayoutID=30802")
        End Try
    End Sub

    <Fact>
    Public Sub ListOfSite30805ShowsOneProductAPageAndItsNavigationPostsTheNextPage()
        Dim asParts = gsPage(30805, 1).Split("|"c)
        Assert.Contains("<TD>Tasse</TD>", asParts(0))
        Assert.DoesNotContain("Teller", asParts(0))
        Assert.Matches("<SELECT ID=""cboCurrentPage30801"" NAME=""cboCurrentPage30801"" onchange=""this.form.submit\(\);"" >\s*<OPTION  VALUE=""1"" SELECTED >1</OPTION>\s*<OPTION  VALUE=""2"">2</OPTION>", asParts(1))

        Dim oInfo = CMSTests.goCMSInfo()
        oInfo.colFormParameter.Add(New ASPCMSParameter("cboCurrentPage30801", {"2"}), "cboCurrentPage30801")
        asParts = ASPCMSMain.gsGetPage(oInfo, 30805, 1).Split("|"c)
        Assert.Contains("<TD>Teller</TD>", asParts(0))
        Assert.DoesNotContain("Tasse", asParts(0))
        Assert.Contains("<OPTION  VALUE=""2"" SELECTED >2</OPTION>", asParts(1))
    End Sub

    <Fact>
    Public Sub ListShowingAllRowsOffersOnePageInItsNavigation()
        Dim oClientInfo = CMSTests.goCMSInfo().oClientInfo
        ' ShowRecords 0: site type 30801 shows all its rows on one page.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSLists SET ShowRecords=0 WHERE SiteTypeID=30801")
        Try
            Dim asParts = gsPage(30805, 1).Split("|"c)
            Assert.Matches("<TD>Tasse</TD>.*<TD>Teller</TD>", asParts(0))
            Assert.Contains("<OPTION  VALUE=""1"" SELECTED >1</OPTION>", asParts(1))
        Finally
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSLists SET ShowRecords=1 WHERE SiteTypeID=30801")
        End Try
    End Sub

    <Fact>
    Public Sub MenuPutsADelimiterLayoutWithoutTableRowBetweenItsGroups()
        Dim oClientInfo = CMSTests.goCMSInfo().oClientInfo
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSMenu SET DelimiterLayoutID=30141 WHERE ContentID=30804")
        Try
            Dim sMenu = gsPage(30802, 30800).Split("|"c)(0)
            Assert.Matches(">Tassen</A></TD></TR><P>Versand mit Post</P><TR><TD><A [^>]*GroupID=30802"" >Teller</A></TD></TR><TR><TD>- ", sMenu)
        Finally
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSMenu SET DelimiterLayoutID=0 WHERE ContentID=30804")
        End Try
    End Sub

    <Fact>
    Public Sub MenuShowsTheVisibleSubgroupsAndSitesAndAGroupLinkOpensTheGroupsFirstSite()
        Dim sMenu = gsPage(30802, 30800).Split("|"c)(0)
        Assert.Matches("<TR><TD><A [^>]*SiteID=0&GroupID=30801"" >Tassen</A></TD></TR><TR><TD><A [^>]*GroupID=30802"" >Teller</A></TD></TR>" &
                       "<TR><TD>- <A [^>]*SiteID=30802&GroupID=0"" >Geschirr</A></TD></TR><TR><TD>- <A [^>]*SiteID=30803&GroupID=0"" >Angebote</A></TD></TR></TABLE>$", sMenu)
        ' Group 30801's page is its first site, whose menu now lists that group's subgroup.
        Assert.Contains("GroupID=30804"" >Becher</A>", gsPage(0, 30801).Split("|"c)(0))

        Dim oClientInfo = CMSTests.goCMSInfo().oClientInfo
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSMenu SET BaseEntityTree='CMS30Fehlt' WHERE ContentID=30804")
        Try
            Assert.Contains("Fehler bei Content Menu (30804)", Assert.ThrowsAny(Of Exception)(Function() gsPage(30802, 30800)).Message)
        Finally
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSMenu SET BaseEntityTree=NULL WHERE ContentID=30804")
        End Try
    End Sub

    <Fact>
    Public Sub TreeShowsTheGroupsAndOpensANodeItsLinkNames()
        Dim sTree = gsPage(30802, 30800).Split("|"c)(1)
        Assert.Matches("wfNodeID=""30801"" [^>]*wfExpandable=""-1"" [^>]*><TD [^>]*><A [^>]*&S30805=%24_%2430801%24_%24"" ><IMG id=""30801""[^<]*</IMG></A></TD><TD [^>]*>Tassen und Becher</TD>", sTree)
        Assert.Contains(">Intern</TD>", sTree)
        Assert.DoesNotContain("wfExpanded", sTree)
        ' Opened, the node shows its subgroup, and its link closes it again.
        sTree = gsPage(30802, 30800, "S30805=%24_%2430801%24_%24").Split("|"c)(1)
        Assert.Matches("wfNodeID=""30801"" [^>]*wfExpanded=""-1""[^>]*><TD [^>]*><A [^>]*&S30805="" >.*wfNodeID=""30804""  wfNodeParentID=""30801""", sTree)
    End Sub

    <Fact>
    Public Sub GroupMenuIndentsTheSubgroupsOfTheChosenGroup()
        Dim sMenu = gsPage(30802, 30800).Split("|"c)(2)
        Assert.Matches("<TR><TD COLSPAN=""1"" ></TD><TD COLSPAN=""1"" ><A [^>]*GroupID=30801&S30806=30801"" >Tassen</A></TD></TR>", sMenu)
        Assert.DoesNotContain("Becher", sMenu)
        sMenu = gsPage(30802, 30800, "S30806=30801").Split("|"c)(2)
        Assert.Matches(">Tassen</A></TD></TR><TR><TD COLSPAN=""1"" ></TD><TD COLSPAN=""1"" ></TD><TD COLSPAN=""1"" ><A [^>]*S30806=30804"" >Becher</A></TD></TR><TR>.*>Teller</A>", sMenu)

        Dim oClientInfo = CMSTests.goCMSInfo().oClientInfo
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSGroupMenu SET EntityGroup='CMS30Fehlt' WHERE ContentID=30806")
        Try
            Assert.Contains("Fehler bei Content GroupMenu:", Assert.ThrowsAny(Of Exception)(Function() gsPage(30802, 30800)).Message)
        Finally
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSGroupMenu SET EntityGroup='CMSSiteGroups' WHERE ContentID=30806")
        End Try
    End Sub

    ' A separator layout without a row around it still indents the subgroups.
    <Fact>
    Public Sub GroupMenuTakesASeparatorLayoutWithoutARow()
        Dim oClientInfo = CMSTests.goCMSInfo().oClientInfo
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSGroupMenu SET SeperatorLayoutID=30012 WHERE ContentID=30806")
        Try
            Assert.Contains(">Becher</A>", gsPage(30802, 30800, "S30806=30801").Split("|"c)(2))
        Finally
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSGroupMenu SET SeperatorLayoutID=0 WHERE ContentID=30806")
        End Try
    End Sub

    <Fact>
    Public Sub ExtendedListImagesPageByPageMapLinkAndTheListOfTheGroupsSites()
        Dim asContents = gsPage(30803, 30800).Split("|"c)
        ' The extended list's rows take the link content placed on the site's group.
        Assert.Matches("<TR><TD>Tasse</TD><TD><A [^>]*SiteID=30004&GroupID=1&S_8=3000001""+ >Details</A></TD></TR><TR><TD>Teller</TD><TD><A [^>]*S_8=3000002""+ >Details</A></TD></TR></TABLE>$", asContents(0))
        ' One image a page, by the attribute's order; the first links to the document it names.
        Assert.Matches("<A  HREF=""[^""]*/cms30\\teller.pdf""+ Target=""_blank"" ><IMG SRC=""[^""]*/cms30\\teller.gif"".*S30808=1"" ><1></A>&nbsp;<A [^>]*S30808=2"" ><2></A>", asContents(1))
        Assert.DoesNotContain("tasse", asContents(1))
        Assert.Contains("/cms30\tasse.gif", gsPage(30803, 30800, "S30808=2").Split("|"c)(1))
        Assert.Contains("<a href=""http://link2.map24.com/?street0=Hafen%20Str%205&zip0=20457&city0=Hamburg&state0=&country0=de&name0=Lager%20Nord&", asContents(2))
        ' Without a data view the list shows the group's sites that the menu shows.
        Assert.Matches("^<TABLE [^>]*><TR><TD><A [^>]*SiteID=30802&GroupID=0"" >Geschirr</A></TD></TR><TR><TD><A [^>]*SiteID=30803&GroupID=0"" >Angebote</A></TD></TR></TABLE></DIV></FORM>$", asContents(3))
    End Sub

    ' The map link's address is encoded for its URL, and the name shown as text.
    <Fact>
    Public Sub MapLinkEncodesTheSignsOfItsAddress()
        Dim oClientInfo = CMSTests.goCMSInfo().oClientInfo
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSLinkRoutes SET Name='Lager Nord & Co' WHERE ContentID=30809")
        Try
            Dim sMapLink = gsPage(30803, 30800).Split("|"c)(2)
            Assert.Contains("&name0=Lager%20Nord%20%26%20Co&lid=", sMapLink)
            Assert.Contains(">Lager Nord &amp; Co</a>", sMapLink)
        Finally
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSLinkRoutes SET Name='Lager Nord' WHERE ContentID=30809")
        End Try
    End Sub
End Class
