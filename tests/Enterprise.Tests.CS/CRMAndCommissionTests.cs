/*
 * Four test classes each drive one business path from the seeded session and check the rows it
 * leaves behind. The first is the payment check, which writes a paid share into a commission line.
 * The second turns a saved sales contact into an opportunity. The third is a serial-mail run that
 * records its activity but finds no recipients. The fourth passes a partner's sales contact
 * through the BusinessLink2 before-event. Each test first deletes everything under its fixed IDs
 * and then inserts its own rows, so a rerun starts from the same state. Server processes are
 * called in the order start, process items until the end flag is set, then close.
 */
using static TestSession;
using dorrador.BusinessTasks.CRM.Sales;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 046 Sales.OrderComm: the payment-rate check (tsServerProcesses 'CheckPayments') writes the paid
// share of a customer's invoice into the commission lines of the invoiced order.
public class CommissionTests
{
    /// <summary>
    /// The open item carries 1000 invoiced and 250 paid, so the expected share is 250 / 1000 = 25,
    /// which the last assertion reads from CustomerPaymentRate of commission 4601.
    /// </summary>
    [Fact]
    public void CheckPaymentsWritesThePaidShareIntoTheCommission()
    {
        var oClientInfo = goSession();
        // The lock row of CheckPayments is cleared along with the test rows, so a row left by an
        // earlier run of the process cannot change how this run starts.
        foreach (string s in new[] { "tdSalesOrderPosCommissions WHERE CommissionID=4601", "tdOpenItemsDebtSub WHERE OpenItemID=4601",
            "tdOpenItemsDebtMain WHERE OpenItemID=4601", "tdSalesOrders WHERE OrderID=4601", "tsClientSysLocks WHERE LockObjectID='CheckPayments'" })
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM " + s);
        // The order number R-4601 reappears as the DocumentNr of the open item's sub-row. Customer
        // 4601 is shared by the order and the open item, and the commission line points at order
        // 4601. These are the values that tie the payment to the commission in this test.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesOrders (OrderID, OrderNumber, CustomerID) VALUES (4601, 'R-4601', 4601)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesOrderPosCommissions (CommissionID, OrderID, OrderPosID, RepresentativeID) VALUES (4601, 4601, 1, 1)");
        // SumPayed on the main row and Payed on the sub-row both hold 250, so both levels of the
        // open item agree on the paid amount.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdOpenItemsDebtMain (OpenItemID, CustomerID, SumInvoiced, SumPayed) VALUES (4601, 4601, 1000, 250)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdOpenItemsDebtSub (OpenItemSubID, OpenItemID, DocumentNr, DocumentDate, Payed) VALUES (4601, 4601, 'R-4601', CURRENT_DATE, 250)");

        // lCount receives the item count from the start. bEnd and lItem are passed by reference to
        // every gbProcessItems call, and the loop below repeats until a call sets bEnd.
        int lCount = 0;
        bool bEnd = false;
        int lItem = 0;
        // The session's error text is the assertion message, so a failing start or step reports
        // the reason stored in oClientInfo.oErrors.
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "CheckPayments", "dorrador", ref lCount), oClientInfo.oErrors.sErrText());
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "CheckPayments", ref bEnd, ref lItem), oClientInfo.oErrors.sErrText());
        // The close comes only after the loop has seen bEnd. It is called with false here, while
        // the serial-mail test closes with true.
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "CheckPayments", false));
        Assert.Equal(25m, DataMethods.gcGetDBValue(oClientInfo, "CustomerPaymentRate", "tdSalesOrderPosCommissions", "CommissionID=4601"));
    }
}

// 105 CRM.Sales: a contact history entry is saved through SalesContact and an opportunity is
// opened from it with the highest rating.
public class CRMSalesTests
{
    /// <summary>
    /// SalesContact is used in the order gbNew, then set_Prop on oMember, then glSave. glSave
    /// returns the new ContactID, and the test treats only a positive value as success.
    /// </summary>
    [Fact]
    public void SavedContactOpensAnOpportunity()
    {
        var oClientInfo = goSession();
        var oContact = new SalesContact();
        Assert.True(oContact.gbNew(oClientInfo));
        // The description, date and address set here are the values later expected both on the
        // stored contact and on the opportunity created from it.
        oContact.oMember.set_Prop("ContactDesc", "Anruf 10501");
        oContact.oMember.set_Prop("ContactDate", new System.DateTime(2026, 3, 11));
        oContact.oMember.set_Prop("AddressID", 10501);
        int lContactID = oContact.glSave(oClientInfo);
        Assert.True(lContactID > 0, oClientInfo.oErrors.sErrText());
        Assert.Equal("Anruf 10501", DataMethods.gsGetDBValue(oClientInfo, "ContactDesc", "tdSalesContacts", "ContactID=" + lContactID));

        // The opportunity is created from the saved ContactID. The test expects its description
        // and AddressID to be taken from the contact, and SalesContactID to point back to the
        // contact.
        int lOpportunityID = OpportunityTools.glCreateOpportunityFromSalesContact(oClientInfo, lContactID, 0);
        Assert.True(lOpportunityID > 0, oClientInfo.oErrors.sErrText());
        string sClause = "OpportunityID=" + lOpportunityID;
        Assert.Equal("Anruf 10501", DataMethods.gsGetDBValue(oClientInfo, "OpportunityDesc", "tdSalesOpportunities", sClause));
        Assert.Equal(10501, DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdSalesOpportunities", sClause));
        Assert.Equal(lContactID, DataMethods.glGetDBValue(oClientInfo, "SalesContactID", "tdSalesOpportunities", sClause));
    }
}

// 104 CRM.Marketing: the serial mail (tsServerProcesses 'SendSerieMail') to a static target group
// of two addresses. Its start records the marketing activity with its mail; the addresses of a
// target group are only found with the licence edition CRM4, which the seeded session, as a login
// without such a licence leaves it, lacks, so the list of recipients stays empty.
public class CRMMarketingTests : System.IDisposable
{
    // The outgoing folder of the sender is not left for other senders.
    public void Dispose() => gRemoveMailFolders(goSession(), "MailFolderID=10401");

    /// <summary>
    /// No gbProcessItems loop runs here. The process is closed right after its start, and the
    /// assertions read what the start alone left in the client values and the activity tables.
    /// </summary>
    [Fact]
    public void SerialMailWithoutTheCRMEditionRecordsTheActivityButFindsNoAddress()
    {
        var oClientInfo = goSession();
        // The mail body and subject in the config below are keyed by element names built from this
        // language code, so the template matches whatever language the session has.
        string sLang = oClientInfo.oClientProperties.sCurrentLanguage;
        foreach (string s in new[] { "tdMarketingTargetGroups WHERE TargetGroupID=10401", "tdAddresses WHERE AddressID IN (10401,10402)",
            "tdMailFolderProperties WHERE MailFolderID=10401", "tdMailFolders WHERE MailFolderID=10401", "tsClientSysLocks WHERE LockObjectID='SendSerieMail'" })
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM " + s);
        // Both addresses have a mail address and registration state 1. The target group's
        // Selection filter lists them by ID as 10401 and 10402.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, Name1, EMail, NewsletterRegistrationState) VALUES " +
            "(10401, 'Erste 104', 'erste104@example.org', 1), (10402, 'Zweite 104', 'zweite104@example.org', 1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMarketingTargetGroups (TargetGroupID, TargetGroupDesc, TargetGroupFilter) VALUES " +
            "(10401, 'Statisch 104', '<CombinedFilter><Addresses><Selection>10401,10402</Selection></Addresses></CombinedFilter>')");
        // The outgoing folder 10401 gets the sender address as its EMail property, the same value
        // as txtMailTemplateFrom. Dispose removes this folder afterwards.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailFolders(MailFolderID,MailFolderName,MailFolderType,Owner) VALUES (10401,'F10401','mfOutgoing','ADM')");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 10401, "EMail", "serie104@example.org");
        // MailTemplateConfig holds the dialog's parameters for the run: the target group, the
        // activity and contact fields, the sender, the mail format and priority, and the body and
        // subject under the language element.
        ClientValues.gbSetClientValue(oClientInfo, "MailTemplateConfig", "<Params><txtMarketingTargetGroup>10401</txtMarketingTargetGroup>" +
            "<cboActivityType>EMail</cboActivityType><txtActivityDesc>Serie 104</txtActivityDesc><txtContactDesc>Seriemail 104</txtContactDesc>" +
            "<cboContactType>1</cboContactType><cboContactTopic>1</cboContactTopic><cboContactResult>1</cboContactResult>" +
            "<txtMailTemplateFrom>serie104@example.org</txtMailTemplateFrom><chkEMailFormat>0</chkEMailFormat><cboEMailPriority>1</cboEMailPriority>" +
            "<" + sLang + ">Hallo aus 104</" + sLang + "><MailTemplateSubject" + sLang + ">Angebot 104</MailTemplateSubject" + sLang + "><Param></Param></Params>");

        int lCount = 0;
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "SendSerieMail", "", ref lCount), oClientInfo.oErrors.sErrText());
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "SendSerieMail", true));
        // An empty ServerProcess_SendSerieMail_IDs value means no recipient was found. The
        // activity ID comes from the SendSerieMailProcess client value, and the activity row and
        // its mail row are then read under that ID.
        Assert.Equal("", ClientValues.gsGetClientValue(oClientInfo, "ServerProcess_SendSerieMail_IDs", ""));
        int lActivityID = ClientValues.glGetClientValue(oClientInfo, "SendSerieMailProcess", 0);
        Assert.Equal(10401, DataMethods.glGetDBValue(oClientInfo, "TargetGroupID", "tdMarketingActivities", "ActivityID=" + lActivityID));
        Assert.Equal("Angebot 104", DataMethods.gsGetDBValue(oClientInfo, "EMailTopic", "tdMarketingActivityEMails", "ActivityID=" + lActivityID));
        Assert.Equal("serie104@example.org", DataMethods.gsGetDBValue(oClientInfo, "EMailSender", "tdMarketingActivityEMails", "ActivityID=" + lActivityID));
    }
}

// 010 FrontendApp.AspBusinessLinks: a partner's sales contact, handed over as the business-link
// method TransferSalesContact (tsSysEvents BusinessLink2), is stored as a CRM contact of the
// address with the partner's IDs; the template of its columns is the one web/ie50 ships.
public class BusinessLinksTests
{
    [Fact]
    public void PartnerSalesContactTransferCreatesTheContact()
    {
        var oClientInfo = goSession();
        // sAppPath is set four folders above the test output folder, then into web, so that the
        // event handler finds the column template under that folder.
        oClientInfo.sAppPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web"));
        foreach (string s in new[] { "tdSalesContacts WHERE AddressID=10101", "tdPartners WHERE PartnerID=10101", "tdAddresses WHERE AddressID=10101" })
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM " + s);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, Matchcode) VALUES (10101, 'Kunde 010')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPartners (PartnerID, AddressID, PartnerNumber) VALUES (10101, 10101, 'P-010')");
        // Params holds one RECORD. Its ContactID 77 and AddressID 55 are the partner's own IDs,
        // and AddressERPID 10101 names our address. CallerNumber P-010 matches the PartnerNumber
        // of partner 10101.
        var oData = new DynamicObject();
        oData.set_Prop("Params", "<DlgParams><RecordSalesContact><RECORD><ContactID>77</ContactID><AddressID>55</AddressID><AddressERPID>10101</AddressERPID>" +
            "<ContactDate>2026-03-11</ContactDate><ContactDesc>Besuch beim Partner</ContactDesc></RECORD></RecordSalesContact></DlgParams>");
        oData.set_Prop("CallerNumber", "P-010");
        string sResult = "";

        // sResult carries the handler's message back by reference and serves as the failure text
        // of the assertion.
        Assert.True(SysEvents.gbRaiseBeforeEventObject(oClientInfo, "BusinessLink2", "TransferSalesContact", "", oData, ref sResult), sResult);
        // The partner's IDs are expected in their own columns: the partner's contact 77 in
        // SalesContactERPID and the partner's address 55 in AddressERPID, both stored on our
        // address 10101.
        string sClause = "AddressID=10101 AND SalesContactERPID=77 AND AddressERPID=55";
        Assert.Equal("Besuch beim Partner", DataMethods.gsGetDBValue(oClientInfo, "ContactDesc", "tdSalesContacts", sClause));
        Assert.Equal(new System.DateTime(2026, 3, 11), DataMethods.gdtGetDBValue(oClientInfo, "ContactDate", "tdSalesContacts", sClause));
    }
}
