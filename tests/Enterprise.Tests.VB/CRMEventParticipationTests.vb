Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.CMS.ASPCMS

' 028's registration page (site 28) of a site type that names a CRM event enters each
' new prospect as a participant who took part (tdCRMEventParticipants.Participated -1).
Public Class CRMEventParticipationTests

    <Fact>
    Public Sub RegistrationOfTheEventsSiteEntersTheVisitorAsParticipant()
        Dim oClientInfo = goSession("wf00000000-0000-0000-0000-000000000001")
        ' Participants and prospects are deleted before the addresses, since both find their rows
        ' through the address names.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdCRMEventParticipants WHERE CRMAddressID IN (SELECT AddressID FROM tdAddresses WHERE Name1 LIKE 'Messe 42%')")
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdProspects WHERE AddressID IN (SELECT AddressID FROM tdAddresses WHERE Name1 LIKE 'Messe 42%')")
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdAddresses WHERE Name1 LIKE 'Messe 42%'")
        ' Linking site type 28 to CRM event 1 makes registrations enter participants; Finally sets
        ' the link back to 0.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSSiteTypeCreateProspects SET CRMEventID=1 WHERE SiteTypeID=28")
        Try
            ' Two registrations with their own names and e-mails, each on a fresh info object,
            ' must give two participant rows.
            For Each sName In {"Messe 42 Eins", "Messe 42 Zwei"}
                Dim oInfo = CMSTests.goCMSInfo()
                For Each asField In {({"FormSiteTypeClass4", "28"}), ({"cmdSaveProspect", "OK"}), ({"txtProspectName1", sName}), ({"txtProspectEMail", "info@" & sName.Replace(" ", "") & ".example"}), ({"txtCity", "Basel"})}
                    oInfo.colFormParameter.Add(New ASPCMSParameter(asField(0), {asField(1)}), asField(0))
                Next
                ASPCMSMain.gsGetPage(oInfo, 28, 1)
            Next
        Finally
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCMSSiteTypeCreateProspects SET CRMEventID=0 WHERE SiteTypeID=28")
        End Try
        ' The count is taken after the link is reset, since it only reads rows already written.
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdCRMEventParticipants", "CRMEventID=1 AND Participated=-1 AND CRMAddressID IN (SELECT AddressID FROM tdAddresses WHERE Name1 LIKE 'Messe 42%')"))
    End Sub
End Class
