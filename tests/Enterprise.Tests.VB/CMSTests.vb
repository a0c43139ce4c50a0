Imports System.Data
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.DataConnection
Imports dorrador.FrontendApp.CMS.ASPCMS

' The CMS page engine (011 aspcms) on the database that db/setup.sh prepares: a page built from
' its site, layout and content rows, each content rendered by the class its content type names
' (030), from the session that db/schema.sql holds as a successful login leaves it.
Public Class CMSTests

    ''' <summary>
    ''' Every test here runs on this one client session, whose logged-in state the schema seeds.
    ''' </summary>
    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"

    ''' <summary>
    ''' Each call returns a fresh info object on a goSession session. The visitor language can vary
    ''' while the internal language stays DE, which the English fallback test relies on.
    ''' </summary>
    Friend Shared Function goCMSInfo(Optional ByVal sLanguage As String = "DE") As ASPCMSInfo
        Return New ASPCMSInfo With {.oClientInfo = goSession(sClientID), .sLanguage = sLanguage, .sLanguageInternal = "DE"}
    End Function

    <Fact>
    Public Sub PageRendersItsContentsByTheirContentTypeClasses()
        ' Renders site 1 in group 1 in English.
        Dim sHTML = ASPCMSMain.gsGetPage(goCMSInfo("EN"), 1, 1)
        ' The English text is empty, so the German one is shown; the image takes its group's size.
        Assert.Equal("<FORM METHOD=""POST"" ACTION=""$WebPageRoot$/CMS/CMS.aspx?ClientID=$ClientID$&SiteID=1&GroupID=1""><DIV class=""cms""><DIV>Willkommen</DIV><IMG SRC=""$WebPageRoot$/CMS/Files/logo.png"" ALT=""Logo"" height=""40"" width=""120""", sHTML.Substring(0, sHTML.IndexOf(" height=""40"" width=""120""") + 24))
    End Sub

    <Fact>
    Public Sub BreadcrumbsOf031LeadFromTheTopGroupToThePage()
        Dim sHTML = ASPCMSMain.gsGetPage(goCMSInfo(), 2, 2)
        ' Line breaks are stripped so the pattern can run over the whole page. The anchors ^ and $
        ' allow nothing in the form but the breadcrumb table: Start, Produkte and Neuheiten joined
        ' by &gt;.
        Assert.Matches("^<FORM [^>]*><TABLE .*<TR>\s*<TD><A [^>]*GroupID=1[^>]*>Start</A></TD><TD>&gt;</TD><TD><A [^>]*GroupID=2[^>]*>Produkte</A></TD><TD>&gt;</TD><TD><A [^>]*SiteID=2&GroupID=2[^>]*>Neuheiten</A></TD>\s*</TR>\s*</TABLE></FORM>$", sHTML.Replace(vbCr, "").Replace(vbLf, ""))
    End Sub

    ' A delimiter layout gives the delimiter cell, with or without a row around it (a layout without
    ' </TR> failed the whole content).
    <Fact>
    Public Sub BreadcrumbsTakeTheDelimiterOfTheirDelimiterLayout()
        Dim oInfo = goCMSInfo()
        ' The same delimiter cell is expected from a design wrapped in a row and from a bare cell.
        For Each sDesign In {"<TR><TD>/</TD></TR>", "<TD>/</TD>"}
            DataMethods2.glDBExecute(oInfo.oClientInfo, "DELETE FROM tdCMSLayouts WHERE LayoutID=3101")
            ' The design is put straight into the SQL text; neither value holds a quote.
            DataMethods2.glDBExecute(oInfo.oClientInfo, "INSERT INTO tdCMSLayouts (LayoutID, LayoutName, Design) VALUES (3101, 'Trenner', '" & sDesign & "')")
            ' The breadcrumbs of content 3 are pointed at layout 3101, and site 2 must then show
            ' "/" between its links.
            DataMethods2.glDBExecute(oInfo.oClientInfo, "UPDATE tdCMSBreadCrumbs SET DelimiterLayoutID=3101 WHERE ContentID=3")
            Try
                Assert.Matches("Start</A></TD><TD>/</TD><TD><A [^>]*>Produkte</A></TD><TD>/</TD><TD><A ", ASPCMSMain.gsGetPage(goCMSInfo(), 2, 2))
            Finally
                ' Resetting to 0 and deleting the layout on each pass gives the other breadcrumb
                ' tests their &gt; delimiter back.
                DataMethods2.glDBExecute(oInfo.oClientInfo, "UPDATE tdCMSBreadCrumbs SET DelimiterLayoutID=0 WHERE ContentID=3")
                DataMethods2.glDBExecute(oInfo.oClientInfo, "DELETE FROM tdCMSLayouts WHERE LayoutID=3101")
            End Try
        Next
    End Sub

    <Fact>
    Public Sub CRMEventAddInOfTheSiteTypeSignsTheVisitorUpAndGoesOnToItsTargetSite()
        Dim oInfo = goCMSInfo()
        ' All participants are cleared so that the count below sees only this sign-up.
        DataMethods2.glDBExecute(oInfo.oClientInfo, "DELETE FROM tdCRMEventParticipants")
        ' AccountType 1000 with AccountID 12401 acts as a logged-in address. With no contact
        ' checked, the participant row is expected with contact 0.
        oInfo.oCMSInfos.Prop("AccountType") = 1000
        oInfo.oCMSInfos.Prop("AccountID") = 12401
        For Each asField In {({"cmdAddCRMEvent", "Anmelden"}), ({"FormSiteTypeClass32", "2"}), ({"txtEventID", "1"})}
            oInfo.colFormParameter.Add(New ASPCMSParameter(asField(0), {asField(1)}), asField(0))
        Next
        ' Site 3 takes the post, and the returned page must hold the Neuheiten link of the target
        ' site.
        Dim sHTML = ASPCMSMain.gsGetPage(oInfo, 3, 1)
        Assert.Equal(1, DataMethods.glGetDBCount(oInfo.oClientInfo, "tdCRMEventParticipants", "CRMEventID=1 AND CRMAddressID=12401 AND CRMContactID=0"))
        Assert.Contains(">Neuheiten</A>", sHTML)
    End Sub

    <Fact>
    Public Sub CRMEventAddInSignsUpOnlyTheContactsOfTheVisitorsOwnAddress()
        Dim oInfo = goCMSInfo()
        DataMethods2.glDBExecute(oInfo.oClientInfo, "DELETE FROM tdCRMEventParticipants")
        DataMethods2.glDBExecute(oInfo.oClientInfo, "DELETE FROM tdContacts WHERE ContactID IN (1240101, 1240201)")
        ' Contact 1240101 belongs to the visitor's address 12401, and contact 1240201 to address
        ' 12402; both are checked in the form.
        DataMethods2.glDBExecute(oInfo.oClientInfo, "INSERT INTO tdContacts (ContactID, AddressID) VALUES (1240101, 12401), (1240201, 12402)")
        Try
            oInfo.oCMSInfos.Prop("AccountType") = 1000
            oInfo.oCMSInfos.Prop("AccountID") = 12401
            For Each asField In {({"cmdAddCRMEvent", "Anmelden"}), ({"FormSiteTypeClass32", "2"}), ({"txtEventID", "1"}), ({"chkContact1240101", "on"}), ({"chkContact1240201", "on"})}
                oInfo.colFormParameter.Add(New ASPCMSParameter(asField(0), {asField(1)}), asField(0))
            Next
            ASPCMSMain.gsGetPage(oInfo, 3, 1)
            Assert.Equal(1, DataMethods.glGetDBCount(oInfo.oClientInfo, "tdCRMEventParticipants", "CRMEventID=1 AND CRMAddressID=12401 AND CRMContactID=1240101"))
            ' A contact of another address is not the visitor's to sign up.
            Assert.Equal(0, DataMethods.glGetDBCount(oInfo.oClientInfo, "tdCRMEventParticipants", "CRMContactID=1240201"))
        Finally
            DataMethods2.glDBExecute(oInfo.oClientInfo, "DELETE FROM tdContacts WHERE ContactID IN (1240101, 1240201)")
        End Try
    End Sub

    <Fact>
    Public Sub NewsletterAddInSubscribesAndUnsubscribesTheVisitor()
        Dim oInfo = goCMSInfo()
        ' All receivers are cleared so that a count of 1 means exactly this subscription.
        DataMethods2.glDBExecute(oInfo.oClientInfo, "DELETE FROM tdNewsletterReceivers")
        oInfo.oCMSInfos.Prop("AccountType") = 1000
        oInfo.oCMSInfos.Prop("AccountID") = 12401
        oInfo.colFormParameter.Add(New ASPCMSParameter("cmdAddNewsletter", {"OK"}), "cmdAddNewsletter")
        ASPCMSMain.gsGetPage(oInfo, 4, 1)
        ' Without a chosen newsletter the visitor gets every one open to the CMS.
        Assert.Equal("1", DataMethods.gsGetDBValue(oInfo.oClientInfo, "NewsletterID", "tdNewsletterReceivers", "AddressID=12401"))
        Assert.Equal(1, DataMethods.glGetDBCount(oInfo.oClientInfo, "tdNewsletterReceivers"))

        ' A fresh info object is used so the subscribe command is not posted again along with the
        ' unsubscribe.
        oInfo = goCMSInfo()
        oInfo.oCMSInfos.Prop("AccountType") = 1000
        oInfo.oCMSInfos.Prop("AccountID") = 12401
        oInfo.colFormParameter.Add(New ASPCMSParameter("cmdDeleteNewsletter", {"OK"}), "cmdDeleteNewsletter")
        ' cboNewsletter names newsletter 1 as the one to drop.
        oInfo.colFormParameter.Add(New ASPCMSParameter("cboNewsletter", {"1"}), "cboNewsletter")
        ASPCMSMain.gsGetPage(oInfo, 4, 1)
        Assert.Equal(0, DataMethods.glGetDBCount(oInfo.oClientInfo, "tdNewsletterReceivers"))
    End Sub

    <Fact>
    Public Sub BusinessSearchAddInListsTheSitesThatMatchThePostedText()
        Dim oInfo = goCMSInfo()
        ' This render posts no form fields; it only serves to read the hidden class field.
        Dim sForm = ASPCMSMain.gsGetPage(oInfo, 5, 1)
        ' The page's form names the layout of its site type class, which the search reads back.
        Assert.Contains("<INPUT TYPE=""HIDDEN"" NAME=""FormSiteTypeClass29"" VALUE=""3"">", sForm)

        oInfo = goCMSInfo()
        oInfo.colFormParameter.Add(New ASPCMSParameter("FormSiteTypeClass29", {"3"}), "FormSiteTypeClass29")
        oInfo.colFormParameter.Add(New ASPCMSParameter("DataView_AllFields", {"heit"}), "DataView_AllFields")
        ASPCMSMain.gsGetPage(oInfo, 5, 1)
        ' Results are stored per client and site type, so the query filters on this client's ID
        ' and site type 4.
        Dim rs = DataMethods.grsGetDBRecordsetPQ(oInfo.oClientInfo, "Description1,URL", "tdCMSBusinessSearchResults", "ClientID=@ID AND SiteTypeID=4", New QueryParams("ID", oInfo.oClientInfo.sClientID))
        Assert.False(rs.EOF)
        ' The posted text "heit" is bolded inside the site description Neuheiten.
        Assert.Equal("Neu<b>heit</b>en", rs("Description1").sValue)
        Assert.EndsWith("ClientID=" & oInfo.oClientInfo.sClientID & "&SiteID=2&GroupID=2", rs("URL").sValue)
        ' Exactly one result row may match.
        rs.MoveNext()
        Assert.True(rs.EOF)
    End Sub

    ' A page item may leave out its SearchClause: the sites are searched as with an empty one.
    <Fact>
    Public Sub BusinessSearchTakesAPageItemWithoutSearchClause()
        Dim oInfo = goCMSInfo()
        oInfo.colFormParameter.Add(New ASPCMSParameter("FormSiteTypeClass29", {"3"}), "FormSiteTypeClass29")
        oInfo.colFormParameter.Add(New ASPCMSParameter("DataView_AllFields", {"heit"}), "DataView_AllFields")
        ' Earlier results are deleted first, so the assert cannot read rows left by the other
        ' search test.
        DataMethods2.glDBExecutePQ(oInfo.oClientInfo, "DELETE FROM tdCMSBusinessSearchResults WHERE ClientID=@ID AND SiteTypeID=4", New QueryParams("ID", oInfo.oClientInfo.sClientID))
        ' The Pages XML of site type 4 is replaced by one with no SearchClause element. Finally
        ' writes back the version with an empty SearchClause.
        DataMethods2.glDBExecute(oInfo.oClientInfo, "UPDATE tdCMSSiteTypeBusinessSearch SET Pages='<Pages><Item><Search>-1</Search><RecordType>Sites</RecordType><OrderIndex>1</OrderIndex></Item></Pages>' WHERE SiteTypeID=4")
        Try
            ASPCMSMain.gsGetPage(oInfo, 5, 1)
        Finally
            DataMethods2.glDBExecute(oInfo.oClientInfo, "UPDATE tdCMSSiteTypeBusinessSearch SET Pages='<Pages><Item><Search>-1</Search><RecordType>Sites</RecordType><OrderIndex>1</OrderIndex><SearchClause></SearchClause></Item></Pages>' WHERE SiteTypeID=4")
        End Try
        ' The results are read after the setting is restored; they were stored during the render.
        Dim rs = DataMethods.grsGetDBRecordsetPQ(oInfo.oClientInfo, "Description1", "tdCMSBusinessSearchResults", "ClientID=@ID AND SiteTypeID=4", New QueryParams("ID", oInfo.oClientInfo.sClientID))
        Assert.False(rs.EOF)
        Assert.Equal("Neu<b>heit</b>en", rs("Description1").sValue)
    End Sub

    ''' <summary>
    ''' Posts the contact form to site 6 with class field 19 set to 4 and the save command. Only the
    ''' name varies; the e-mail and message are fixed.
    ''' </summary>
    Private Shared Function goPostDynamicForm(ByVal sName As String) As ASPCMSInfo
        Dim oInfo = goCMSInfo()
        For Each asField In {({"FormSiteTypeClass19", "4"}), ({"cmdSaveRecord", "OK"}), ({"DynForm_Name", sName}), ({"DynForm_EMail", "anna@example.org"}), ({"DynForm_Message", "Bitte anrufen"})}
            oInfo.colFormParameter.Add(New ASPCMSParameter(asField(0), {asField(1)}), asField(0))
        Next
        ASPCMSMain.gsGetPage(oInfo, 6, 1)
        Return oInfo
    End Function

    <Fact>
    Public Sub DynamicFormAddInSavesTheSubmittedFormIntoItsTable()
        ' The table is emptied so the first row read back is this post's.
        DataMethods2.glDBExecute(goSession(sClientID), "DELETE FROM tdCMSContactRequests")
        goPostDynamicForm("Anna Muster")
        Dim rs = DataMethods.grsGetDBRecordset(goSession(sClientID), "Name,EMail,Message", "tdCMSContactRequests")
        Assert.False(rs.EOF)
        Assert.Equal("Anna Muster", rs("Name").sValue)
        Assert.Equal("Bitte anrufen", rs("Message").sValue)
    End Sub

    <Fact>
    Public Sub DynamicFormWithoutAMandatoryFieldSavesNothingAndNamesTheField()
        ' Rows with an empty name are removed before counting, so an empty name must leave the
        ' count unchanged and put "Name" into DynForm_ErrorText.
        DataMethods2.glDBExecute(goSession(sClientID), "DELETE FROM tdCMSContactRequests WHERE Name IS NULL OR Name=''")
        Dim lBefore = DataMethods.glGetDBCount(goSession(sClientID), "tdCMSContactRequests")
        Dim oInfo = goPostDynamicForm("")
        Assert.Equal("Name", oInfo.oCMSInfos.sProp("DynForm_ErrorText", ""))
        Assert.Equal(lBefore, DataMethods.glGetDBCount(goSession(sClientID), "tdCMSContactRequests"))
    End Sub

    <Fact>
    Public Sub SiteTypeBecomesADesignerMemberTypeAndItsDeleteEventRemovesIt()
        Dim oClientInfo = goSession(sClientID)
        ' For site type 4, bAdd must create designer member type 1004 with DesignType 1, described
        ' "Suche".
        Assert.True(dorrador.FrontendApp.CMS.ASPCMSTools.CMSSiteType.bAdd(oClientInfo, 4))
        Assert.Equal("Suche", DataMethods.gsGetDBValue(oClientInfo, "MemberTypeDesc", "tdPrintFormsMemberTypes", "MemberTypeID=1004 AND DesignType=1"))
        ' The actions of every class (0) and of the search class (29).
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdPrintFormsActions", "MemberTypeID=1004 AND DesignType=1"))

        ' Raising the before-delete event of CMSSiteTypes for key 4 must succeed and remove the
        ' member type together with its actions.
        Assert.True(dorrador.Sys.Main.SysEvents.gbRaiseBeforeEvent(oClientInfo, "CMSSiteTypes", "Delete", "4"))
        Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdPrintFormsMemberTypes", "MemberTypeID=1004"))
        Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdPrintFormsActions", "MemberTypeID=1004"))
    End Sub

    <Fact>
    Public Sub UnknownSiteIsAnError()
        ' Site 999 does not exist, and gsGetPage must throw wfAppException rather than return a
        ' page.
        Assert.Throws(Of dorrador.Sys.Tools.wfAppException)(Function() ASPCMSMain.gsGetPage(goCMSInfo(), 999, 1))
    End Sub

    <Fact>
    Public Sub ContentOfAnObjectWithRightsNeedsTheVisitorsGroup()
        Dim oInfo = goCMSInfo()
        ' Object 424242 gets a rights row for object type 5100 and group Kunden. Object 1 must
        ' stay open to a visitor without groups.
        Dim oParams As New QueryParams("ID", 424242)
        DataMethods2.glDBExecutePQ(oInfo.oClientInfo, "INSERT INTO tdCMSUserRights (ObjectType,ObjectID,PermissionGroup,Rights) VALUES (5100,@ID,'Kunden',1)", oParams)
        Try
            Assert.True(ASPCMSFunctions.gbCheckPermission(oInfo, 1))
            Assert.False(ASPCMSFunctions.gbCheckPermission(oInfo, 424242))
            ' Once the visitor's permission groups name Kunden, the check on 424242 passes.
            oInfo.oCMSInfos.Prop("AccountPermissionGroups") = "Kunden"
            Assert.True(ASPCMSFunctions.gbCheckPermission(oInfo, 424242))
        Finally
            DataMethods2.glDBExecutePQ(oInfo.oClientInfo, "DELETE FROM tdCMSUserRights WHERE ObjectID=@ID", oParams)
        End Try
    End Sub
End Class
