Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.CMS.ASPCMS

' 028 prospect registration: a visitor registers on the registration page (site 28) and becomes
' an address with a prospect; without a mandatory field nothing is created.
Public Class CMSProspectsTests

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
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdProspects WHERE AddressID IN (SELECT AddressID FROM tdAddresses WHERE Name1='Neu Web AG')")
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdAddresses WHERE Name1='Neu Web AG'")
        goRegister("Neu Web AG", "info@neuweb.example")
        Dim lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdAddresses", "Name1='Neu Web AG' AND EMail='info@neuweb.example' AND City='Basel'")
        Assert.NotEqual(0, lAddressID)
        Assert.Equal("Web", DataMethods.gsGetDBValue(oClientInfo, "ProspectGroup", "tdProspects", "AddressID=" & lAddressID))
    End Sub

    <Fact>
    Public Sub RegistrationWithoutAMandatoryFieldCreatesNothing()
        Dim oClientInfo = goSession("wf00000000-0000-0000-0000-000000000001")
        Dim lBefore = DataMethods.glGetDBCount(oClientInfo, "tdAddresses")
        goRegister("Ohne Mail GmbH", "")
        Assert.Equal(lBefore, DataMethods.glGetDBCount(oClientInfo, "tdAddresses"))
    End Sub
End Class
