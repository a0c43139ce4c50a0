Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.CMS.ASPCMS

' 028 prospect registration: a visitor registers on the registration page (site 28) and becomes
' an address with a prospect; without a mandatory field nothing is created.
Public Class CMSProspectsTests

    ''' <summary>
    ''' Builds a fresh info object for each registration and adds to its existing form collection.
    ''' It posts the class field for site 28, the save command, the name, the e-mail and a fixed
    ''' city, Basel, and then renders site 28 in group 1.
    ''' </summary>
    Private Shared Function goRegister(ByVal sName As String, ByVal sEMail As String) As ASPCMSInfo
        Dim oInfo = CMSTests.goCMSInfo()
        For Each asField In {({"FormSiteTypeClass4", "28"}), ({"cmdSaveProspect", "OK"}), ({"txtProspectName1", sName}), ({"txtProspectEMail", sEMail}), ({"txtCity", "Basel"})}
            oInfo.colFormParameter.Add(New ASPCMSParameter(asField(0), {asField(1)}), asField(0))
        Next
        ASPCMSMain.gsGetPage(oInfo, 28, 1)
        Return oInfo
    End Function

    <Fact>
    Public Sub VisitorRegistersAndBecomesAProspect()
        Dim oClientInfo = goSession("wf00000000-0000-0000-0000-000000000001")
        ' Prospects are removed before their addresses because the subquery finds them through the
        ' address name. In the reverse order, the subquery would find nothing.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdProspects WHERE AddressID IN (SELECT AddressID FROM tdAddresses WHERE Name1='Neu Web AG')")
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdAddresses WHERE Name1='Neu Web AG'")
        goRegister("Neu Web AG", "info@neuweb.example")
        ' The address is looked up by all three posted values, so a row that only shares the name
        ' does not pass.
        Dim lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdAddresses", "Name1='Neu Web AG' AND EMail='info@neuweb.example' AND City='Basel'")
        Assert.NotEqual(0, lAddressID)
        ' ProspectGroup is not among the posted fields, so the value "Web" is set by the page
        ' itself.
        Assert.Equal("Web", DataMethods.gsGetDBValue(oClientInfo, "ProspectGroup", "tdProspects", "AddressID=" & lAddressID))
    End Sub

    <Fact>
    Public Sub RegistrationWithoutAMandatoryFieldCreatesNothing()
        Dim oClientInfo = goSession("wf00000000-0000-0000-0000-000000000001")
        ' The count covers the whole address table, so no other address may be inserted while this
        ' runs. The empty e-mail is the missing mandatory field.
        Dim lBefore = DataMethods.glGetDBCount(oClientInfo, "tdAddresses")
        goRegister("Ohne Mail GmbH", "")
        Assert.Equal(lBefore, DataMethods.glGetDBCount(oClientInfo, "tdAddresses"))
    End Sub

    ' The visitor takes over the stored address that the double check found (cmdUseDouble): his
    ' name becomes a contact of that address.
    <Fact>
    Public Sub VisitorTakingOverTheDoubleAddressBecomesItsContact()
        Dim oClientInfo = goSession("wf00000000-0000-0000-0000-000000000001")
        ' These deletes run before the inserts and again in Finally. A failed earlier run
        ' therefore leaves no address 2801, no double-check setting and no extra name fields
        ' behind.
        Dim asCleanUp = {"DELETE FROM tdContacts WHERE AddressID=2801", "DELETE FROM tdProspects WHERE AddressID=2801", "DELETE FROM tdAddresses WHERE AddressID=2801",
            "DELETE FROM tdGeneralProperties WHERE PropertyName='DoubleCheckPortalProspects'", "DELETE FROM tdCMSSiteTypeCreateProspectFields WHERE SiteTypeID=28 AND FieldName IN ('txtFirstName', 'txtLastName')"}
        ' The setup stores address 2801 under the name that is posted, switches
        ' DoubleCheckPortalProspects on with -1, and makes txtFirstName and txtLastName
        ' registration fields of site type 28.
        For Each sSQL In asCleanUp.Concat({"INSERT INTO tdAddresses (AddressID, Name1) VALUES (2801, 'Doppel Web AG')", "INSERT INTO tdGeneralProperties (PropertyName, PropertyValue) VALUES ('DoubleCheckPortalProspects', '-1')",
            "INSERT INTO tdCMSSiteTypeCreateProspectFields (SiteTypeID, FieldName) VALUES (28, 'txtFirstName'), (28, 'txtLastName')"})
            DataMethods2.glDBExecute(oClientInfo, sSQL)
        Next
        Try
            Dim oInfo = CMSTests.goCMSInfo()
            ' AddressDouble is set directly to 2801, the address that the cmdUseDouble post is to
            ' take over.
            oInfo.oCMSInfos.Prop("AddressDouble") = 2801
            For Each asField In {({"FormSiteTypeClass4", "28"}), ({"cmdUseDouble", "OK"}), ({"txtProspectName1", "Doppel Web AG"}), ({"txtProspectEMail", "info@doppel.example"}), ({"txtFirstName", "Eva"}), ({"txtLastName", "Doppel"})}
                oInfo.colFormParameter.Add(New ASPCMSParameter(asField(0), {asField(1)}), asField(0))
            Next
            ASPCMSMain.gsGetPage(oInfo, 28, 1)
            ' Only the new contact is checked, by its address and both posted names.
            Assert.True(DataMethods.gbDBExists(oClientInfo, "ContactID", "tdContacts", "AddressID=2801 AND FirstName='Eva' AND LastName='Doppel'"))
        Finally
            For Each sSQL In asCleanUp : DataMethods2.glDBExecute(oClientInfo, sSQL) : Next
        End Try
    End Sub

    ' A configured second street line (txtStreet2) leaves the street itself among the form's fields: it is stored.
    <Fact>
    Public Sub RegistrationWithASecondStreetFieldKeepsTheStreet()
        Dim oClientInfo = goSession("wf00000000-0000-0000-0000-000000000001")
        ' The prospect delete is kept in a variable because it runs before the test and again in
        ' Finally.
        Dim sProspects = "DELETE FROM tdProspects WHERE AddressID IN (SELECT AddressID FROM tdAddresses WHERE Name1='Zwei Zeilen AG')"
        DataMethods2.glDBExecute(oClientInfo, sProspects)
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdAddresses WHERE Name1='Zwei Zeilen AG'")
        ' This row makes txtStreet2 a registration field of site type 28, while the post itself
        ' sends only txtStreet.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCMSSiteTypeCreateProspectFields (SiteTypeID, FieldName) VALUES (28, 'txtStreet2')")
        Try
            Dim oInfo = CMSTests.goCMSInfo()
            For Each asField In {({"FormSiteTypeClass4", "28"}), ({"cmdSaveProspect", "OK"}), ({"txtProspectName1", "Zwei Zeilen AG"}), ({"txtProspectEMail", "info@zweizeilen.example"}), ({"txtStreet", "Hauptstr. 1"})}
                oInfo.colFormParameter.Add(New ASPCMSParameter(asField(0), {asField(1)}), asField(0))
            Next
            ASPCMSMain.gsGetPage(oInfo, 28, 1)
            Assert.Equal("Hauptstr. 1", DataMethods.gsGetDBValue(oClientInfo, "Street", "tdAddresses", "Name1='Zwei Zeilen AG'"))
        Finally
            ' Cleanup removes the configuration row, then the prospects, then the addresses they
            ' are found through.
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdCMSSiteTypeCreateProspectFields WHERE SiteTypeID=28 AND FieldName='txtStreet2'")
            DataMethods2.glDBExecute(oClientInfo, sProspects)
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdAddresses WHERE Name1='Zwei Zeilen AG'")
        End Try
    End Sub
End Class
