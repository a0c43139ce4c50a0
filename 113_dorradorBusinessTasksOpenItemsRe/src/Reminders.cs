/*
 * Runs dunning for open customer receivables by staging reminders, posting them and undoing them.
 * gsCheckReminderSettings validates the configured reminder conditions and their levels.
 * gbCreateBatchesAndSources filters open items by the dialog XML, groups them by customer and
 * currency, and writes a batch of staging rows (tdReminderSources headers, tdReminderSourcesPos
 * positions, tdReminderSourcesPosInterest interest rows) with fee, level and interest.
 * gbSaveReminders takes a BatchID produced that way and turns its staging rows into
 * tdReminderResults rows, raising item levels, setting customer dates and freezes, then deleting
 * the staging rows. gbUndoReminders works on those result rows, marking them state 2 and stepping
 * item levels back. Before and after events let other code rewrite clauses and queries or veto
 * steps.
 */
using System;
using dorrador.BusinessTasks.CRM.Marketing;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Base.Updates.General;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.OpenItems.Reminders
{
    /// <summary>
    /// Holds only static members, so nothing is kept between calls: every method reads and writes
    /// through the connection and properties carried by oClientInfo.
    /// </summary>
    public class Reminders
    {
        /// <summary>
        /// The literal 2 that gbUndoReminders writes into tdReminderResults.[State], and that its
        /// queries and those of the undo date lookup exclude, is the value of Recessed; a NULL
        /// state is read as 0 there.
        /// </summary>
        public enum State
        {
            Open = 0,
            Processed = 1,
            Recessed = 2
        }

        #region "Methods"
        #region "public Methods"

        /// <summary>
        /// Returns an empty string when the settings are usable, otherwise a translated message for
        /// the first problem found. Each condition with ReminderType above 0 must have level rows 1
        /// through MaxReminderLevel, and every level below the maximum must have a nonzero
        /// PaymentPeriod. Example: MaxReminderLevel 3 with rows for levels 1 and 3 only reports
        /// level 2 missing for that condition. A condition whose MaxReminderLevel is 0 or less
        /// skips the inner loop and passes.
        /// </summary>
        public static string gsCheckReminderSettings(ClientInfo oClientInfo)
        {
            string sErr = "";
            Recordset rsCond;
            Recordset rsLvl;
            int lLevels;
            int i;


            // Ordering by ConditionID makes the condition with the lowest ID the one reported when
            // several are broken.
            rsCond = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdReminderConditions", "ReminderType>0", "", "ConditionID",
                                                    Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Not even one active condition exists, which is reported as its own error.
            if (rsCond.EOF)
            {
                sErr = "Keine Mahnkonditionen vorhanden.";
                // The template is translated before $1 and $2 are replaced, so the dictionary is
                // looked up with the fixed text and not with the filled-in values.
                sErr = Dictionary.gsTranslate(oClientInfo, sErr);
                return sErr;
            }

            while (!rsCond.EOF)
            {
                lLevels = rsCond.get_Fields("MaxReminderLevel").lValue;
                // Levels are checked from the top down, so when several are missing the highest
                // missing level is the one reported.
                for ( i = lLevels; i >= 1; i--)
                {
                    // The condition's ID is concatenated as text into the filter together with the
                    // level number.
                    rsLvl = DataMethods.grsGetDBRecordset(oClientInfo, "PaymentPeriod", "tdReminderLevels", "ReminderCondition=" + rsCond.get_Fields("ConditionID").sValue +
                                                            " AND LevelNumber=" + i, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (rsLvl.EOF)
                    {
                        sErr = "Mahnstufe $1 für Mahnkondition '$2' fehlt.";
                        sErr = Dictionary.gsTranslate(oClientInfo, sErr);
                        sErr = StringFunctions.Replace(sErr, "$1", i, true);
                        sErr = StringFunctions.Replace(sErr, "$2", rsCond.get_Fields("ConditionDesc").sValue, true);
                        return sErr;
                    }

                    // The top level needs no payment period: gbCreateBatchesAndSources reads a
                    // level's PaymentPeriod only to decide escalation to the next level, and items
                    // already at MaxReminderLevel are never escalated.
                    if (i < rsCond.get_Fields("MaxReminderLevel").lValue)
                    {
                        // A period of zero counts as missing, since escalation would otherwise be
                        // allowed on the same day as the previous reminder.
                        if (rsLvl.get_Fields("PaymentPeriod").lValue == 0)
                        {
                            sErr = "Zahlungsfrist in Tagen bei Mahnstufe $1 für Mahnkondition '$2' fehlt.";
                            sErr = Dictionary.gsTranslate(oClientInfo, sErr);
                            sErr = StringFunctions.Replace(sErr, "$1", i, true);
                            sErr = StringFunctions.Replace(sErr, "$2", rsCond.get_Fields("ConditionDesc").sValue, true);
                            return sErr;
                        }
                    }
                }
                rsCond.MoveNext();
            }

            // Reached only when every active condition passed all level checks.
            return "";
        }

        #endregion

        #region "private Methods"
        /// <summary>
        /// Reads the dialog XML, selects due open items, and inside one transaction writes a new
        /// batch with one header per customer and currency plus a position row per item. Returns
        /// true when at least one staging row was written and the commit succeeded. Returns false
        /// for unparsable XML, a failed transaction start, a failed commit, or a run that produced
        /// no rows, in which case the empty batch row is deleted. Exceptions roll back and are
        /// rethrown after logging.
        /// </summary>
        public static bool gbCreateBatchesAndSources(ClientInfo oClientInfo, string sXmlDlg)
        {
            XmlDocument oXML = null;
            Recordset rsRS;
            Recordset rsRS2;
            string sSql;
            string sClause = "";
            string sTmp;
            string sNewValue;
            string sParentValue;
            // Language code used when the customer's first row yields an empty language.
            string sLanguage = "D";
            string sCurr = "";
            string sLocalCurr = "";
            System.DateTime dtDueDateTo;
            // MinValue means no interest date was entered, and the interest step later checks for
            // exactly that to skip all interest.
            System.DateTime dtInterestDateTo = System.DateTime.MinValue;
            // MinValue means no payment date was entered; then the escalation test payment date >=
            // last reminder + period cannot pass, so items already reminded are not raised.
            System.DateTime dtPaymentDate = System.DateTime.MinValue;
            // Stays 0 until the first result row is read, so a query without rows creates no
            // batch.
            int lBatchID = 0;
            // ID of the header of the group being built, 0 while the current group has no
            // qualifying row yet.
            int lReminderID = 0;
            int lContactID = 0;
            int lCustomer = 0;
            int lReminderCond = 0;
            int lMaxReminderLevel = 0;
            int lRemindUntilLevel = 0;
            // Highest next level among the group's included items; it becomes the header's level
            // and selects its fee.
            int lNewReminderLevel = 0;
            int lReminderType = 0;
            bool bInTransAction = false;
            // Decides the header's CreateReminder flag; it starts true only for ReminderType 1 and
            // is cleared when the balance is too small.
            bool bCreateReminder = false;
            bool bAllNegative;
            decimal cInvoiced = 0;
            decimal cPayed = 0;
            // Accumulates SumBalanceInternal of included items and is compared with the level's
            // MinReminderAmount.
            decimal cBalanceInternal = 0;
            decimal cFee;
            decimal cInterest = 0;
            decimal cPosInterest;
            int lInterestFromLevel = 0;
            decimal cInterestRate = default(decimal);
            bool bSourceCreated = false;
            bool bCreatePos;
            // True while no lower level bound is set, which lets the upper bound keep
            // never-reminded items whose ReminderLevel is NULL.
            bool bIsFirst = true;
            bool bAllDivisions = false;

            // Reminder condition chosen in the dialog; 0 accepts every condition.
            int lConditionParam = 0;


            try
            {
                oXML = new XmlDocument();
                // A parse failure is logged with the parser's reason and returns before any
                // transaction is opened.
                if (!oXML.loadXML(sXmlDlg))
                {
                    oClientInfo.LogSysEvent(StringFunctions.vbCrLf() + "OpenItemReminders/gbCreateBatchesAndSources: " + oXML.parseError.reason + StringFunctions.vbCrLf());
                    return false;
                }

                // Read ahead of the field loop because the flag shapes both the base WHERE below
                // and the collection type filter inside the loop.
                bAllNegative = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oXML.documentElement, "chkUseAllNegative", ""));
                // One row per open item, with its customer's direct condition joined, the language
                // falling back to the current client language, SumPayed including cash discount,
                // the internal balance, and the highest contact ID of the customer's address
                // flagged UseForReminders=-1. The condition join is a LEFT JOIN so customers
                // without a direct condition still appear and can take one from their group. The
                // text ends with WHERE so the filters can be appended.
                sSql = "SELECT tdOpenItemsDebtMain.OpenItemID, tdOpenItemsDebtMain.ReminderLevel, tdOpenItemsDebtMain.LastReminderDate," +
                " tdReminderConditions.ReminderType, tdReminderConditions.RemindUntilLevel, tdReminderConditions.MaxReminderLevel," +
                " tdReminderConditions.InterestFromLevel, tdReminderConditions.InterestRate, tdReminderConditions.CurrUnit AS RemindCondCurrUnit, tdOpenItemsDebtMain.CustomerID," +
                " tdOpenItemsDebtMain.CurrUnit, tdCustomers.ReminderCondition, tdCustomers.CustomerGroup, tdOpenItemsDebtMain.SumInvoiced," +
                " ISNULL(tdAddresses.Language, " + oClientInfo.oClientProperties.sCurrentLanguage.gs2Sql() + ") AS Language, tdOpenItemsDebtMain.SumPayed+tdOpenItemsDebtMain.SumCashDiscount AS SumPayed," +
                " tdOpenItemsDebtMain.SumInvoicedInternal-tdOpenItemsDebtMain.SumPayedInternal AS SumBalanceInternal," +
                " tdOpenItemsDebtMain.InitialDate, tdOpenItemsDebtMain.DueDate, (select max(co.ContactID) from tdContacts co WHERE (co.AddressID=tdCustomers.AddressID and UseForReminders=-1)) AS ContactID" +
                " FROM (((tdOpenItemsDebtMain LEFT JOIN tdCollectionTypes ON tdOpenItemsDebtMain.CollectionType=tdCollectionTypes.CollectionTypeID)" +
                " INNER JOIN tdCustomers ON tdOpenItemsDebtMain.CustomerID=tdCustomers.CustomerID) " +
                "INNER JOIN tdAddresses ON tdOpenItemsDebtMain.AddressID=tdAddresses.AddressID) " +
                "LEFT JOIN tdReminderConditions ON tdCustomers.ReminderCondition=tdReminderConditions.ConditionID WHERE ";
                // With the flag set, credit items (invoiced minus paid below zero) qualify even
                // when their collection type does not send reminders; items without a collection
                // type have a NULL SendReminder from the LEFT JOIN and pass only through that
                // credit branch.
                if (bAllNegative)
                    sSql += "(tdCollectionTypes.SendReminder=-1 OR SumInvoiced-SumPayed<0)";
                else
                    sSql += "tdCollectionTypes.SendReminder=-1";
                // Completed and waiting items are left out, as are items already in any batch's
                // staging positions, so an item can sit in at most one unsaved batch.
                sSql += " AND tdOpenItemsDebtMain.Completed=0 AND tdOpenItemsDebtMain.WaitState=0 AND tdOpenItemsDebtMain.OpenItemID NOT IN (SELECT OpenItemID FROM tdReminderSourcesPos)";

                // Each child element of the root is a dialog field matched by its name; unknown
                // names are ignored. Element order matters only for the reminder level bounds,
                // since the lower bound sets bIsFirst, which the upper bound reads.
                foreach (XmlNode xmlChild in oXML.documentElement.childNodes())
                {
                    sNewValue = xmlChild.text;

                    switch (xmlChild.nodeName)
                    {
                        case "txtDueDateTo":
                            {
                                if (sNewValue.bIsNotNullOrEmpty())
                                {
                                    // Text that is not a date falls back to the booking date
                                    // instead of dropping the filter.
                                    if ((DataTypeFunctions.gbDate(sNewValue)))
                                        dtDueDateTo = DataTypeFunctions.gdtCDate(sNewValue);
                                    else
                                        dtDueDateTo = oClientInfo.oClientProperties.dtBookingDate;

                                    // The due-date condition is appended to the clause. Credit
                                    // items pass whatever their due date.
                                    sClause += " AND ((DueDate<=" + DataTools.gsDate2Sql(dtDueDateTo) + " AND SumInvoiced-SumPayed>0) OR SumInvoiced-SumPayed<0)";
                                }
                                break;
                            }
                        // Only stores the date; a given date is what switches on interest
                        // calculation in the grouping loop.
                        case "txtInterestDateTo":
                            {
                                if (sNewValue.bIsNotNullOrEmpty())
                                {
                                    if ((DataTypeFunctions.gbDate(sNewValue)))
                                        dtInterestDateTo = DataTypeFunctions.gdtCDate(sNewValue);
                                    else
                                        dtInterestDateTo = oClientInfo.oClientProperties.dtBookingDate;
                                }
                                break;
                            }
                        // Used for the escalation test and stored on the batch row as
                        // IncomingPaymentsDate.
                        case "txtPaymentDateTo":
                            {
                                if (sNewValue.bIsNotNullOrEmpty())
                                {
                                    if ((DataTypeFunctions.gbDate(sNewValue)))
                                        dtPaymentDate = DataTypeFunctions.gdtCDate(sNewValue);
                                    else
                                        dtPaymentDate = oClientInfo.oClientProperties.dtBookingDate;
                                }
                                break;
                            }
                        case "txtCustomerFromExt":
                            {
                                // Both customer number bounds are inclusive and are compared
                                // against the quoted value.
                                if (sNewValue.bIsNotNullOrEmpty())
                                    sClause += " AND tdCustomers.CustomerNumber>=" + sNewValue.gs2Sql();
                                break;
                            }
                        case "txtCustomerToExt":
                            {
                                if (sNewValue.bIsNotNullOrEmpty())
                                    sClause += " AND tdCustomers.CustomerNumber<=" + sNewValue.gs2Sql();
                                break;
                            }
                        // Any non-empty chkSubGroups text turns on the subtree search; it is read
                        // from the raw XML string, so it does not depend on where it stands among
                        // the child elements.
                        case "cboCustomerGroup":
                            {
                                if (sNewValue.bIsNotNullOrEmpty())
                                {
                                    sParentValue = sNewValue;
                                    if (sParentValue.bIsNotNullOrEmpty())
                                    {
                                        if (XmlFunctions.gsGetXMLText(sXmlDlg, "chkSubGroups", "").bIsNullOrEmpty())
                                                sClause += " AND tdCustomers.CustomerGroup=" + sParentValue.gs2Sql();
                                        else
                                        {
                                            // The group's CustomerGroupTree path is used as a
                                            // prefix, so a path P matches every group whose path
                                            // starts with P, including the group itself; a group
                                            // without a path falls back to an exact name match.
                                            sTmp = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sParentValue.gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                                            if (sTmp.bIsNotNullOrEmpty())
                                                sClause += " AND (tdCustomers.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sTmp + "%").gs2Sql() + "))";
                                            else
                                                sClause += " AND tdCustomers.CustomerGroup=" + sParentValue.gs2Sql();
                                        }
                                    }
                                }
                                break;
                            }
                        case "cboCollectionType":
                            {
                                if (sNewValue.bIsNotNullOrEmpty())
                                {
                                    // With the all-negative flag, credit items pass whatever their
                                    // collection type, in line with the base WHERE.
                                    if (bAllNegative)
                                        sClause += " AND (tdOpenItemsDebtMain.CollectionType=" + DataTools.gsStr2Sql(sNewValue) + " OR  SumInvoiced-SumPayed<0)";
                                    else
                                        sClause += " AND tdOpenItemsDebtMain.CollectionType=" + DataTools.gsStr2Sql(sNewValue);
                                }
                                break;
                            }
                        case "chkAllDivisions":
                            {
                                // Any non-empty value other than "0" selects all divisions; this
                                // drops the division filter and stores division 0 on the batch.
                                if (sNewValue.bIsNotNullOrEmpty())
                                {
                                    if (sNewValue != "0")
                                        bAllDivisions = true;
                                }

                                break;
                            }
                        case "cboCountry":
                            {
                                if (sNewValue.bIsNotNullOrEmpty())
                                    sClause += " AND tdAddresses.Country=" + DataTools.gsStr2Sql(sNewValue);
                                break;
                            }
                        // Stored levels are the level before this run, so "from N" keeps items now
                        // at N-1 or above, those whose next reminder is at least level N. Example:
                        // from 3 adds ReminderLevel >= 2, while from 1 or 0 adds nothing and
                        // leaves bIsFirst true.
                        case "txtReminderLevelFrom":
                            {
                                if (sNewValue.bIsNotNullOrEmpty())
                                {
                                    int bValue = DataTypeFunctions.glCInt(sNewValue);
                                    bValue = bValue - 1;
                                    if (bValue <= 0)
                                    {
                                        bIsFirst = true;
                                    }
                                    else
                                    {
                                        bIsFirst = false;
                                        sClause = sClause.gsClauseAnd("tdOpenItemsDebtMain.ReminderLevel >= " + bValue);
                                    }
                                }
                                break;
                            }
                        // "To N" keeps items now below N, so their next level is at most N.
                        // Without a lower bound, NULL levels are added explicitly because NULL < N
                        // is not true in SQL. Example: to 2 keeps never-reminded items and items
                        // at level 1. If this element precedes the lower bound in the XML,
                        // bIsFirst still has its default of true.
                        case "txtReminderLevelTo":
                            {
                                if (sNewValue.bIsNotNullOrEmpty())
                                {
                                    int bValue = DataTypeFunctions.glCInt(sNewValue);
                                    if (bIsFirst)
                                        sClause = sClause.gsClauseAnd("(tdOpenItemsDebtMain.ReminderLevel < " + bValue + " OR tdOpenItemsDebtMain.ReminderLevel IS NULL )"); 
                                    else
                                        sClause = sClause.gsClauseAnd("tdOpenItemsDebtMain.ReminderLevel < " + bValue);
                                }
                            }
                            break;
                        // Applied row by row in the loop rather than in SQL, because a customer's
                        // effective condition may come from its customer group and is known only
                        // there.
                        case "cboReminderCondition":
                            {
                                if (sNewValue.bIsNotNullOrEmpty())
                                    lConditionParam = DataTypeFunctions.glCInt(sNewValue);
                                break;
                            }
                        case "cboPrintGroupID":
                            {
                                if (sNewValue.bIsNotNullOrEmpty())
                                    sClause += " AND tdCustomers.PrintGroupID=" + DataTypeFunctions.glCInt(sNewValue).ToString();
                                break;
                            }
                    }
                }

                // Without all divisions, only items of the client's current division are selected.
                if (!bAllDivisions)
                    sClause += " AND tdOpenItemsDebtMain.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr;
                // Appends the permission filter for Customers so only customers visible to the
                // user are dunned.
                sClause = DataTools.gsClauseAnd(sClause, EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers"));
                // Items with a NoReminderUntil date after the booking date are held back; NULL
                // means no hold.
                sClause = sClause.gsClauseAnd("(tdOpenItemsDebtMain.NoReminderUntil IS NULL OR tdOpenItemsDebtMain.NoReminderUntil<=" + oClientInfo.oClientProperties.dtBookingDate.gs2Sql() + ")");

                // Handlers of the CreateSourcesClause before event get the clause and the parsed
                // dialog XML and may return a changed clause; the event's return value is not
                // checked.
                var oXmlData = new DynamicObject();
                oXmlData.set_Prop("Clause", sClause);
                oXmlData.set_Prop("XmlDoc", oXML);
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Reminder", "CreateSourcesClause", "", oXmlData);
                sClause = oXmlData.get_sProp("Clause");

                // Sorting by customer and then currency is required: the loop detects a new group
                // only when either value changes from the previous row. Example: rows C1/EUR,
                // C1/EUR, C1/USD, C2/EUR form three groups and at most three headers.
                sSql = sSql + sClause + " ORDER BY tdOpenItemsDebtMain.CustomerID, tdOpenItemsDebtMain.CurrUnit";

                // The transaction starts only after the query is complete, so a failed start
                // writes nothing.
                if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo))
                    return false;
                bInTransAction = true;

                rsRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
                while (!rsRS.EOF)
                {

                    // Group boundary. On the first row lCustomer is 0 and sCurr empty, so this
                    // branch runs there too unless the row itself carries those values.
                    if (lCustomer != rsRS.get_Fields("CustomerID").lValue || sCurr != rsRS.get_Fields("CurrUnit").sValue)
                    {
                        // The batch row is created at the first boundary and reused for every
                        // later group.
                        if (lBatchID == 0)
                            lBatchID = mlCreateBatch(oClientInfo, ref dtPaymentDate, bAllDivisions);
                        // Closes the previous group. A header is written only when an included
                        // item gave a level above 0; otherwise the group's positions are deleted,
                        // since no item of it reached a reminder level.
                        if (lReminderID > 0)
                        {
                            if (lNewReminderLevel > 0)
                            {
                                // The level row for the group's new level supplies the fee and the
                                // minimum amount.
                                rsRS2 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT LevelID, ReminderFee, MinReminderAmount FROM tdReminderLevels WHERE ReminderCondition=" + lReminderCond + " AND LevelNumber=" + lNewReminderLevel);
                                if (!rsRS2.EOF)
                                {
                                    cFee = rsRS2.get_Fields("ReminderFee").cValue;
                                    // The fee is stored in the condition's currency and converted
                                    // into the group's currency at the booking date when they
                                    // differ.
                                    if (sCurr != sLocalCurr)
                                        cFee = Currencies.gcCurrConvert(oClientInfo, cFee, oClientInfo.oClientProperties.dtBookingDate, sLocalCurr, 0d, sCurr, 0d, true);
                                    // The header is still written, but with CreateReminder false,
                                    // when the included internal balance is zero or below the
                                    // level's minimum; gbSaveReminders then skips it.
                                    if (cBalanceInternal == 0 || cBalanceInternal < rsRS2.get_Fields("MinReminderAmount").cValue)
                                        bCreateReminder = false;
                                    // Credit items give negative interest, so the header total is
                                    // clamped at zero while each position keeps its own signed
                                    // interest.
                                    if (cInterest < 0)
                                        cInterest = 0;

                                    sSql = "INSERT INTO tdReminderSources (BatchID, ReminderID, CustomerID, CurrUnit, SumInvoiced," +
                                    " SumPayed, SumInterest, ReminderFee, ReminderLevel, ConditionID, MaxReminderLevel, Language, CreateReminder, ContactID)" +
                                    " VALUES (" + lBatchID + ", " + lReminderID + "," + lCustomer + ", " + sCurr.gs2Sql() + ", " + DataTypeFunctions.Str(cInvoiced) + ", " +
                                    DataTypeFunctions.Str(cPayed) + ", " + DataTypeFunctions.Str(cInterest) + ", " + DataTypeFunctions.Str(cFee) + ", " + lNewReminderLevel + ", " + lReminderCond + ", " + lMaxReminderLevel + ", " +
                                    sLanguage.gs2Sql() + ", " + DataTypeFunctions.glCInt(bCreateReminder) + "," + lContactID + ")";
                                    DataMethods2.glDBExecute(oClientInfo, sSql);
                                    bSourceCreated = true;
                                }
                            }
                            else
                                DataMethods2.glDBDelete(oClientInfo, "tdReminderSourcesPos", "ReminderID=" + lReminderID);
                        }

                        // Clearing the ID makes the next qualifying row allocate a fresh header ID
                        // for the new group.
                        lReminderID = 0;
                        // The condition is reloaded only for a new customer; a second currency of
                        // the same customer keeps the loaded condition.
                        if (lCustomer != rsRS.get_Fields("CustomerID").lValue)
                        {
                            lReminderType = 0;
                            // The new level is reset only on a customer change, so a second
                            // currency group of the same customer starts from the level reached by
                            // the first.
                            lNewReminderLevel = 0;

                            // No direct condition: the condition is taken from the customer group
                            // or its nearest ancestor group that has one.
                            if (rsRS.get_Fields("ReminderCondition").lValue == 0)
                            {
                                // A NULL group leaves lReminderType at 0, so every row of this
                                // customer is skipped.
                                if (DataTypeFunctions.IsDBNull(rsRS.get_Fields("CustomerGroup").Value))
                                    {}
                                else
                                {
                                    sTmp = rsRS.get_Fields("CustomerGroup").sValue;

                                    // Walks up the group tree: the current group's condition is
                                    // used if set; otherwise the parent is found through its tree
                                    // path. The walk stops when a condition is found, the path is
                                    // shorter than 10 characters, or no group has the parent path,
                                    // which leaves sTmp empty. The variable sSql serves only as
                                    // scratch space here and is rebuilt before it is used as SQL
                                    // again.
                                    while (sTmp.bIsNotNullOrEmpty())
                                    {
                                        lReminderCond = DataMethods.glGetDBValue(oClientInfo, "ReminderCondition", 
                                                            "tdCustomerGroups", "CustomerGroupName="
                                                            + sTmp.gs2Sql(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                                        if (lReminderCond > 0)
                                        {
                                            break;
                                        }
                                        
                                        sSql = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", 
                                                            "tdCustomerGroups", "CustomerGroupName=" + sTmp.gs2Sql(), 
                                                            "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                                        if (StringFunctions.Len(sSql) < 10)
                                        {
                                            break;
                                        }
                                            
                                        // Dropping the last 5 characters gives the parent's path.
                                        // Example: a 15-character path yields a 10-character
                                        // parent path; at that parent a path of 10 yields 5, and a
                                        // group with a 5-character path ends the walk.
                                        sSql = StringFunctions.Left(sSql, StringFunctions.Len(sSql) - 5);
                                        sTmp = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupName", "tdCustomerGroups", "CustomerGroupTree=" + sSql.gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                                    }

                                    // The found condition is used only if its ReminderType is
                                    // above 0; otherwise lReminderType stays 0 and the customer is
                                    // skipped.
                                    if (lReminderCond > 0)
                                    {
                                        rsRS2 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdReminderConditions WHERE ConditionID=" + lReminderCond);
                                        if (!rsRS2.EOF)
                                        {
                                            if (rsRS2.get_Fields("ReminderType").lValue > 0)
                                            {
                                                lReminderType = rsRS2.get_Fields("ReminderType").lValue;
                                                lMaxReminderLevel = rsRS2.get_Fields("MaxReminderLevel").lValue;
                                                lRemindUntilLevel = rsRS2.get_Fields("RemindUntilLevel").lValue;
                                                // The condition's own currency, used later to
                                                // convert the level fee into the group's currency.
                                                sLocalCurr = rsRS2.get_Fields("CurrUnit").sValue;
                                                lInterestFromLevel = rsRS2.get_Fields("InterestFromLevel").lValue;
                                                cInterestRate = rsRS2.get_Fields("InterestRate").cValue;
                                            }
                                        }
                                        rsRS2.Close();
                                    }
                                }
                            }
                            else
                            {
                                // Direct condition: its settings come from the joined columns of
                                // this row, so no extra query is needed.
                                if (rsRS.get_Fields("ReminderType").lValue > 0)
                                {
                                    lReminderCond = rsRS.get_Fields("ReminderCondition").lValue;
                                    lReminderType = rsRS.get_Fields("ReminderType").lValue;
                                    lMaxReminderLevel = rsRS.get_Fields("MaxReminderLevel").lValue;
                                    lRemindUntilLevel = rsRS.get_Fields("RemindUntilLevel").lValue;
                                    sLocalCurr = rsRS.get_Fields("RemindCondCurrUnit").sValue;
                                    lInterestFromLevel = rsRS.get_Fields("InterestFromLevel").lValue;
                                    cInterestRate = rsRS.get_Fields("InterestRate").cValue;
                                }
                            }

                            // Customer, contact and language are taken from the customer's first
                            // row and kept for all its groups.
                            lCustomer = rsRS.get_Fields("CustomerID").lValue;
                            lContactID = rsRS.get_Fields("ContactID").lValue;
                            sLanguage = rsRS.get_Fields("Language").sValue;
                            if (sLanguage.bIsNullOrEmpty())
                                sLanguage = "D";
                            // Only ReminderType 1 starts with CreateReminder true; other positive
                            // types are staged but written with the flag false.
                            bCreateReminder = (lReminderType == 1);
                        }

                        // Sums and interest restart for each customer and currency group.
                        cInvoiced = 0;
                        cPayed = 0;
                        cBalanceInternal = 0;
                        cInterest = 0;
                        // Reset for every group because the previous group may have cleared it for
                        // a low balance.
                        bCreateReminder = (lReminderType == 1);
                        sCurr = rsRS.get_Fields("CurrUnit").sValue;
                    }

                    // A condition chosen in the dialog that differs from the customer's zeroes the
                    // type, and since the type is reloaded only for a new customer, all further
                    // rows of this customer are skipped.
                    if (lConditionParam != 0 && lConditionParam != lReminderCond)
                        lReminderType = 0;

                    // Only rows with an active condition create positions; others leave no trace
                    // in the batch.
                    if (lReminderType > 0)
                    {
                        // The header ID is allocated on the group's first qualifying row, so
                        // groups without one never use an ID.
                        if (lReminderID == 0)
                            lReminderID = RecordID.glGetNextRecordID(oClientInfo, "tdReminderSources");

                        bCreatePos = false;
                        // Never-reminded items (NULL or 0) are always included. Only a positive
                        // internal balance raises the group level to at least 1, so credit items
                        // ride along without causing a reminder on their own.
                        if (DataTypeFunctions.IsDBNull(rsRS.get_Fields("ReminderLevel").Value) || rsRS.get_Fields("ReminderLevel").lValue == 0)
                        {
                            bCreatePos = true;
                            if (rsRS.get_Fields("SumBalanceInternal").cValue > 0 && lNewReminderLevel == 0)
                                lNewReminderLevel = 1;
                        }
                        else
                        {
                            // Already reminded: the item is included only when below both
                            // MaxReminderLevel and RemindUntilLevel and the payment date has
                            // reached LastReminderDate plus the current level's PaymentPeriod.
                            // Example: level 1, period 10, last reminder on day X: a payment date
                            // of X+10 or later includes the item and proposes level 2. Without a
                            // level row the item is not included.
                            rsRS2 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT PaymentPeriod FROM tdReminderLevels WHERE ReminderCondition=" + lReminderCond + " AND LevelNumber=" + rsRS.get_Fields("ReminderLevel").sValue);
                            if (!rsRS2.EOF)
                            {
                                if (rsRS.get_Fields("ReminderLevel").lValue < lMaxReminderLevel && rsRS.get_Fields("ReminderLevel").lValue < lRemindUntilLevel)
                                {
                                    if (dtPaymentDate >= DataTypeFunctions.DateAdd("d", rsRS2.get_Fields("PaymentPeriod").lValue, rsRS.get_Fields("LastReminderDate").dtValue))
                                    {
                                        bCreatePos = true;
                                        // The group level is the highest next level of its items.
                                        // Example: items at levels 0 and 2 give a group level of
                                        // 3.
                                        if (lNewReminderLevel < rsRS.get_Fields("ReminderLevel").lValue + 1)
                                            lNewReminderLevel = rsRS.get_Fields("ReminderLevel").lValue + 1;
                                        
                                    }
                                }
                            }
                            rsRS2.Close();
                        }


                        cPosInterest = 0;
                        // Interest is computed only with a positive rate, a positive starting
                        // level and a given interest date. The helper gets the item's next level
                        // (current + 1), and it writes its rows even when the item is not
                        // included.
                        if ((cInterestRate > 0 && lInterestFromLevel > 0) && dtInterestDateTo > System.DateTime.MinValue)
                        {
                            cPosInterest = mcCalcAndSavePosInterest(oClientInfo, lReminderID, rsRS.get_Fields("OpenItemID").lValue,
                                                dtInterestDateTo, rsRS.get_Fields("DueDate").dtValue,
                                                rsRS.get_Fields("ReminderLevel").lValue + 1, lInterestFromLevel, cInterestRate);
                            // Only the returned sum is rounded to the group currency; the
                            // per-sub-item rows saved by the helper keep unrounded values.
                            cPosInterest = Currencies.gcCurrRound(oClientInfo, cPosInterest, sCurr);
                        }
 
                        // Only included items add to the header totals; excluded ones are staged
                        // with CreateReminder false.
                        if (bCreatePos)
                        {
                            cInvoiced += rsRS.get_Fields("SumInvoiced").cValue;
                            cPayed += rsRS.get_Fields("SumPayed").cValue;
                            cBalanceInternal += rsRS.get_Fields("SumBalanceInternal").cValue;
                            cInterest += cPosInterest;
                        }

                        // Every qualifying item gets a position row, included or not. This also
                        // marks the item as staged, so the NOT IN filter of later runs skips it
                        // until the batch is saved.
                        sSql = "INSERT INTO tdReminderSourcesPos (ReminderID, OpenItemID, SumInterest, CreateReminder) VALUES (" +
                                    lReminderID + ", " + rsRS.get_Fields("OpenItemID").sValue + ", " + DataTypeFunctions.Str(cPosInterest) + ", " +
                                    DataTypeFunctions.glCInt(bCreatePos) + ")";
                        DataMethods2.glDBExecute(oClientInfo, sSql);
                        bSourceCreated = true;
                    }
                    rsRS.MoveNext();
                }

                // The last group never meets a boundary inside the loop, so it is closed here with
                // the same rules.
                if (lReminderID > 0)
                {
                    if (lNewReminderLevel > 0)
                    {
                        rsRS2 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT LevelID, ReminderFee, MinReminderAmount FROM tdReminderLevels WHERE ReminderCondition=" + lReminderCond + " AND LevelNumber=" + lNewReminderLevel);
                        if (!rsRS2.EOF)
                        {
                            cFee = rsRS2.get_Fields("ReminderFee").cValue;
                            if (sCurr  != sLocalCurr )
                                cFee = Currencies.gcCurrConvert(oClientInfo, cFee, oClientInfo.oClientProperties.dtBookingDate, sLocalCurr, 0d, sCurr, 0d, true);
                            if (cBalanceInternal == 0 || cBalanceInternal < rsRS2.get_Fields("MinReminderAmount").cValue)
                                bCreateReminder = false;
                            if (cInterest < 0)
                                cInterest = 0;

                            sSql = "INSERT INTO tdReminderSources (BatchID, ReminderID, CustomerID, CurrUnit, SumInvoiced," +
                                    " SumPayed, SumInterest, ReminderFee, ReminderLevel, ConditionID, MaxReminderLevel, Language, CreateReminder,ContactID)" +
                                    " VALUES (" + lBatchID + ", " + lReminderID + "," + lCustomer + ", " + sCurr.gs2Sql() + ", " + DataTypeFunctions.Str(cInvoiced) + ", " +
                                    DataTypeFunctions.Str(cPayed) + ", " + DataTypeFunctions.Str(cInterest) + ", " + DataTypeFunctions.Str(cFee) + ", " + lNewReminderLevel + ", " + lReminderCond + ", " + lMaxReminderLevel + ", " +
                                    sLanguage.gs2Sql() + ", " + DataTypeFunctions.glCInt(bCreateReminder) + "," + lContactID + ")";
                            DataMethods2.glDBExecute(oClientInfo, sSql);
                            bSourceCreated = true;
                        }
                    }
                    else
                        DataMethods2.glDBDelete(oClientInfo, "tdReminderSourcesPos", "ReminderID=" + lReminderID);
                }

                // When nothing was staged, the batch row is deleted after the commit, outside the
                // transaction; if the query returned no rows, lBatchID is still 0 here.
                if (oClientInfo.oDataConn.gbCommitTrans(oClientInfo))
                {
                    if (bSourceCreated)
                        return true;

                    DataMethods2.glDBDelete(oClientInfo, "tdReminderBatches", "BatchID=" + lBatchID);
                }
            }
            catch (Exception ex)
            {
                // The rollback runs only if the transaction was opened; the exception is rethrown
                // after logging.
                if (bInTransAction)
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                oClientInfo.LogSysEvent("Error in wfOpenItemReminders.gbCreateBatchesAndSources: " + ex.Message);
                throw ex;
            }
            // Reached on a failed commit or when no staging row was created.
            return false;
        }
        /// <summary>
        /// Rückgängig machen der angelegten Mahnungen 
        /// </summary>
        public static bool gbUndoReminders(ClientInfo oClientInfo, int lBatchId, int lReminder )
        {
            // Undoes posted results, either a whole batch when lReminder is 0 or only the one
            // reminder given. For each result position, the item's level is lowered by one and its
            // LastReminderDate reset to the latest due date among its other results that are not
            // in state 2. Each reminder is then set to state 2 and each customer's
            // LastReminderDate recomputed. Errors are added to oErrors and logged rather than
            // thrown, and the method returns false.
            try
            {
                if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo))
                {
                    // A failed transaction start is reported to the user as a save error.
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten"));
                    return false;
                }

                // m.ReminderLevel is the item's level now, from which one level is taken back.
                string sTable =  "p.ReminderId,p.OpenItemID,p.ReminderLevel,r.CustomerID,p.DueDate,m.ReminderLevel as LastReminderLevel,m.LastReminderDate";
                string sJoins = "tdReminderResults r INNER JOIN tdReminderResultsPos p ON r.ReminderID=p.ReminderID INNER JOIN tdOpenItemsDebtMain m ON m.OpenItemID=p.OpenItemID";
                // Results already in state 2 are skipped, so repeating the undo does not lower
                // levels again.
                string sClause = "ISNULL(r.[State],0)<>2";
                if ( lReminder == 0 )
                    sClause = sClause + " AND BatchID=" + lBatchId;
                else
                    sClause = sClause + " AND r.ReminderID=" + lReminder;

                

                // Ordering by ReminderID keeps each reminder's positions together, which the
                // change checks in the loop rely on.
                Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, sTable, sJoins, sClause, "", "r.ReminderID,r.CustomerID",Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                QueryParams p = new QueryParams();

                if ( !rs.EOF)
                {
                    int lReminderId;
                    int lOpenItemID;
                    int lLastreminderLevel;
                    int lCustomerID;

                    System.DateTime dtLastReminderDate;
                    // Seeded from the first row so that a reminder or customer is finished only
                    // when a later row differs.
                    var lCurReminder = rs.get_Item("ReminderId").lValue;
                    var lCust = rs.get_Item("CustomerID").lValue;
                    
                    while (!rs.EOF)
                    {
                        lOpenItemID = rs.get_Item("OpenItemID").lValue;
                        lReminderId = rs.get_Item("ReminderId").lValue;
                        lLastreminderLevel = rs.get_Item("LastReminderLevel").lValue;
                        lCustomerID = rs.get_Item("CustomerID").lValue;
                        // One level back, without going below 0. Example: level 2 becomes 1, and
                        // level 1 becomes 0, which is then passed as an empty string parameter
                        // instead of a number.
                        if (lLastreminderLevel > 0)
                            lLastreminderLevel -= 1;
                        // When no other result holds the item, the default DateTime is passed.
                        dtLastReminderDate = DataMethods.gdtGetDBValue(oClientInfo, "MAX(DueDate)", "tdReminderResults r INNER JOIN tdReminderResultsPos p ON r.ReminderID=p.ReminderID", "ISNULL(r.[State],0)<>2 AND p.OpenItemID=" + lOpenItemID + " AND p.ReminderID<>" + lReminderId, new System.DateTime(), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        
                        p.AddParamInt("OpenItemID",  lOpenItemID );
                        if ( lLastreminderLevel == 0 )
                            p.AddParamString("ReminderLevel", string.Empty);
                        else
                            p.AddParamInt("ReminderLevel", lLastreminderLevel);
                        p.AddParamDate("ReminderDate",dtLastReminderDate);

                        DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdOpenItemsDebtMain SET LastReminderDate=@ReminderDate,ReminderLevel=@ReminderLevel WHERE OpenItemID=@OpenItemID", p);

                        // A change of ReminderID means the previous reminder has all its positions
                        // processed, so it is set to state 2.
                        if ( lCurReminder != lReminderId )
                        {
                            DataMethods2.glDBExecute(oClientInfo,"UPDATE tdReminderResults SET [State]=2 WHERE ReminderID=" + lCurReminder );
                            lCurReminder = lReminderId;
                        }

                        // A change of customer recomputes the previous customer's LastReminderDate
                        // from its results that are not in state 2.
                        if ( lCust != lCustomerID )
                        {
                            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCustomers SET LastReminderDate=(SELECT MAX(p.DueDate) FROM tdReminderResults r INNER JOIN tdReminderResultsPos p ON r.ReminderID=p.ReminderID WHERE ISNULL(r.[State],0)<>2 AND r.CustomerID=tdCustomers.CustomerID) WHERE CustomerID=" + lCust);
                            lCust = lCustomerID;
                        }
                        rs.MoveNext();
                    }
                    // The last reminder and customer are never followed by a differing row, so
                    // they are finished here.
                    DataMethods2.glDBExecute(oClientInfo, "UPDATE tdReminderResults SET [State]=2 WHERE ReminderID=" + lCurReminder );
                    DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCustomers SET LastReminderDate=(SELECT MAX(p.DueDate) FROM tdReminderResults r INNER JOIN tdReminderResultsPos p ON r.ReminderID=p.ReminderID WHERE ISNULL(r.[State],0)<>2  AND r.CustomerID=tdCustomers.CustomerID) WHERE CustomerID=" + lCust);
                }

                // A failed commit is reported to the user as a save error.
                if (oClientInfo.oDataConn.gbCommitTrans(oClientInfo))
                    return true;
                else
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten"));
            }
            catch (Exception ex)
            {
                // The rollback is unconditional because the transaction is opened as the first
                // step of the try block; unlike the other methods, the exception is not rethrown.
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                oClientInfo.oErrors.bAdd(ex.Message);
                oClientInfo.LogSysEvent(ex.ToString());
            }
            return false;
        }
        /// <summary>
        /// Posts a staged batch inside one transaction: it raises item levels, sets customer dates
        /// and delivery freezes, stamps the batch, copies staging into results, recalculates and
        /// prunes results, deletes the staging rows and optionally logs sales contacts. Several SQL
        /// texts pass through before events that may replace them. Returns false when the
        /// transaction cannot start, when a SetDeliveryFreeze event vetoes, or when the commit
        /// fails; exceptions roll back and are rethrown.
        /// </summary>
        public static bool gbSaveReminders(ClientInfo oClientInfo, int lBatchID)
        {
            try
            {
                if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo))
                    return false;

                string sSql;


                // Items under an included header and position get the booking date and their next
                // level: NULL becomes 1; otherwise the level rises by one, capped at
                // MaxReminderLevel of the staging header. Example: level 3 with a maximum of 3
                // stays 3. Both the header and the item must still show a positive balance.
                sSql = "UPDATE tdOpenItemsDebtMain "
                    + " SET LastReminderDate=" + DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate)
                    + " , ReminderLevel=CASE WHEN tdOpenItemsDebtMain.ReminderLevel IS NULL "
                    + " THEN 1 "
                    + " ELSE "
                    + " CASE WHEN tdOpenItemsDebtMain.ReminderLevel+1>MaxReminderLevel "
                    + " THEN MaxReminderLevel "
                    + " ELSE tdOpenItemsDebtMain.ReminderLevel+1 "
                    + " END "
                    + " END "
                    + " FROM (tdOpenItemsDebtMain INNER JOIN tdReminderSourcesPos ON tdOpenItemsDebtMain.OpenItemID=tdReminderSourcesPos.OpenItemID) "
                    + " INNER JOIN tdReminderSources ON tdReminderSources.ReminderId=tdReminderSourcesPos.ReminderID "
                    + " WHERE tdReminderSources.CreateReminder=-1 AND tdReminderSourcesPos.CreateReminder=-1 AND (tdReminderSources.SumInvoiced-tdReminderSources.SumPayed)>0 AND (tdOpenItemsDebtMain.SumInvoiced-tdOpenItemsDebtMain.SumPayed)>0 "
                    + " AND tdReminderSources.BatchID=" + lBatchID;

                // The query may be replaced by a SaveReminers_UpdateOpenItems handler; the event's
                // return value is not checked.
                var oXmlData = new DynamicObject();
                oXmlData.set_Prop("Qry", sSql);
                oXmlData.set_Prop("BatchID", lBatchID);
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "OpenItemReminders", "SaveReminers_UpdateOpenItems", "", oXmlData);
                sSql = oXmlData.get_sProp("Qry");

                DataMethods2.glDBExecute(oClientInfo, sSql);

                
                // Customers with an included header and a positive balance get the booking date as
                // their last reminder date.
                sSql = "UPDATE tdCustomers "
                    + " SET LastReminderDate=" + DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate)
                    + " FROM tdCustomers "
                    + " INNER JOIN tdReminderSources ON tdCustomers.CustomerID=tdReminderSources.CustomerID "
                    + " WHERE tdReminderSources.CreateReminder=-1 AND (tdReminderSources.SumInvoiced-tdReminderSources.SumPayed)>0 "
                    + " AND tdReminderSources.BatchID=" + lBatchID;

                oXmlData = new DynamicObject();
                oXmlData.set_Prop("Qry", sSql);
                oXmlData.set_Prop("BatchID", lBatchID);
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "OpenItemReminders", "SaveReminers_UpdateCustomers", "", oXmlData);
                sSql = oXmlData.get_sProp("Qry");
                DataMethods2.glDBExecute(oClientInfo, sSql);


                oXmlData = new DynamicObject();
                oXmlData.set_Prop("BatchID", lBatchID);
                // A false result from the before event vetoes the whole save, undoing the updates
                // made so far.
                if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "OpenItemReminders", "SetDeliveryFreeze", "", oXmlData))
                {
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    return false;
                }

                // When change log 1100 is enabled, customers are frozen one at a time so each
                // change can be logged, and only customers not yet frozen are selected; otherwise
                // one set-based update freezes them all. Freezing applies only to headers whose
                // level has DeliveryFreeze=-1.
                if (ChangeLogMethods.gbChangeLogWithValues(oClientInfo, 1100))
                {
                    string sJoin = "tdCustomers c INNER JOIN tdReminderSources s ON c.CustomerID=s.CustomerID INNER JOIN tdReminderLevels l ON l.LevelNumber=s.ReminderLevel AND l.ReminderCondition=s.ConditionID";
                    string sWhere = "c.IsFreezed=0 AND s.CreateReminder=-1 AND (s.SumInvoiced-s.SumPayed)>0 AND l.DeliveryFreeze=-1 "
                    + " AND s.BatchID=" + lBatchID;
                    FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "c.CustomerID", sJoin, sWhere, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    while (!frs.EOF)
                    {
                        int lCustomerID = frs[0].lValue;
                        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCustomers SET IsFreezed=-1 WHERE CustomerID=" + lCustomerID);
                        ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "Customers", lCustomerID.ToString(), "", "IsFreezed", "", "-1");
                        frs.MoveNext();
                    }
                }
                else
                {
                    sSql = "UPDATE tdCustomers "
                        + " SET IsFreezed=-1 FROM tdCustomers "
                        + " INNER JOIN tdReminderSources ON tdCustomers.CustomerID=tdReminderSources.CustomerID "
                        + " INNER JOIN tdReminderLevels ON tdReminderLevels.LevelNumber=tdReminderSources.ReminderLevel AND tdReminderLevels.ReminderCondition=tdReminderSources.ConditionID "
                        + " WHERE tdReminderSources.CreateReminder=-1 AND (tdReminderSources.SumInvoiced-tdReminderSources.SumPayed)>0 AND tdReminderLevels.DeliveryFreeze=-1 "
                        + " AND tdReminderSources.BatchID=" + lBatchID;
                    DataMethods2.glDBExecute(oClientInfo, sSql);
                }


                // The after event gets the same object as the before event and can also veto and
                // roll back the whole save.
                if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "OpenItemReminders", "SetDeliveryFreeze", "", oXmlData))
                {
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    return false;
                }


                // The ProcessDate set here is what marks the batch as saved.
                sSql = "UPDATE tdReminderBatches SET ProcessDate=" + DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate)
                    + " WHERE BatchID=" + lBatchID;
                DataMethods2.glDBExecute(oClientInfo, sSql);

 
                 // One result header per included staging header. The inner join to
                 // tdReminderLevels supplies LevelId and drops any header without a matching level
                 // row.
                 sSql = "INSERT INTO tdReminderResults (BatchID, ReminderId, CustomerID, "
                    + " CurrUnit, SumInvoiced, SumPayed, SumInterest, ReminderFee, ReminderLevel, "
                    + " LevelId, ConditionID, Language, ContactID)"
                    + " SELECT tdReminderSources.BatchID, tdReminderSources.ReminderId, " 
                    + " tdReminderSources.CustomerID, tdReminderSources.CurrUnit, tdReminderSources.SumInvoiced, tdReminderSources.SumPayed, "
                    + " tdReminderSources.SumInterest, tdReminderSources.ReminderFee, tdReminderSources.ReminderLevel, tdReminderLevels.LevelId, "
                    + " tdReminderSources.ConditionID, tdReminderSources.Language, tdReminderSources.ContactID"
                    + " FROM tdReminderSources INNER JOIN tdReminderLevels ON (tdReminderSources.ReminderLevel=tdReminderLevels.LevelNumber "
                    + " AND tdReminderSources.ConditionID=tdReminderLevels.ReminderCondition)"
                    + " WHERE tdReminderSources.CreateReminder=-1 AND (tdReminderSources.SumInvoiced-tdReminderSources.SumPayed)>0 AND tdReminderSources.BatchID=" + lBatchID;
                oXmlData = new DynamicObject();
                oXmlData.set_Prop("Qry", sSql);
                oXmlData.set_Prop("BatchID", lBatchID);
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "OpenItemReminders", "SaveReminders", DataTypeFunctions.gsCStr(lBatchID), oXmlData);
                sSql = oXmlData.get_sProp("Qry");
                DataMethods2.glDBExecute(oClientInfo, sSql);


                // One result position per sub item of each included item. It runs after the level
                // update, so ISNULL(ReminderLevel,0) stores the raised level; running it first
                // would store the old one. Interest and interest days come from the staging
                // interest rows matched by reminder and sub item, and Payed includes cash
                // discount.
                sSql = "INSERT INTO tdReminderResultsPos (ReminderId, OpenItemID, OpenItemSubID, "
                    + " DueDate, ReminderLevel, Invoiced, Payed, InterestDays, Interest, DocumentDate, DocumentNr, OpenItemNr)"
                    + " SELECT tdReminderSources.ReminderId, tdReminderSourcesPos.OpenItemID, "
                    + " tdOpenItemsDebtSub.OpenItemSubID, tdOpenItemsDebtMain.DueDate, ISNULL(tdOpenItemsDebtMain.ReminderLevel,0), tdOpenItemsDebtSub.Invoiced, "
                    + " tdOpenItemsDebtSub.Payed + tdOpenItemsDebtSub.CashDiscount, "
                    + " (SELECT InterestDays FROM tdReminderSourcesPosInterest WHERE ReminderID=tdReminderSources.ReminderID AND OpenItemSubID=tdOpenItemsDebtSub.OpenItemSubID) AS InterestDays, "
                    + " (SELECT Interest FROM tdReminderSourcesPosInterest WHERE ReminderID=tdReminderSources.ReminderID AND OpenItemSubID=tdOpenItemsDebtSub.OpenItemSubID) AS Interest "
                    +",tdOpenItemsDebtSub.DocumentDate,tdOpenItemsDebtSub.DocumentNr "
                    +" ,tdOpenItemsDebtMain.OpenItemNr "
                    + " FROM tdOpenItemsDebtSub INNER JOIN ((tdReminderSources INNER JOIN tdReminderSourcesPos ON tdReminderSources.ReminderID=tdReminderSourcesPos.ReminderID) INNER JOIN tdOpenItemsDebtMain ON tdReminderSourcesPos.OpenItemID=tdOpenItemsDebtMain.OpenItemID) "
                    + " ON tdOpenItemsDebtSub.OpenItemID=tdReminderSourcesPos.OpenItemID"
                    + " WHERE tdReminderSources.CreateReminder=-1 AND tdReminderSourcesPos.CreateReminder=-1 AND (tdReminderSources.SumInvoiced-tdReminderSources.SumPayed)>0"
                    + " AND tdReminderSources.BatchID=" + lBatchID;

                oXmlData = new DynamicObject();
                oXmlData.set_Prop("Qry", sSql);
                oXmlData.set_Prop("BatchID", lBatchID);
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "OpenItemReminders", "SaveReminderPos", DataTypeFunctions.gsCStr(lBatchID), oXmlData);
                sSql = oXmlData.get_sProp("Qry");
                DataMethods2.glDBExecute(oClientInfo, sSql);



                // The header sums are recalculated from the stored positions and replace the
                // staged values; a header without positions gets 0 for both.
                sSql = "UPDATE tdReminderResults "
                    + " SET SumInvoiced = ISNULL((SELECT SUM(tdReminderResultsPos.Invoiced) "
                    + " FROM tdReminderResultsPos "
                    + " WHERE tdReminderResults.ReminderID=tdReminderResultsPos.ReminderID),0)  "
                    + " , SumPayed = ISNULL((SELECT SUM(tdReminderResultsPos.Payed) "
                    + " FROM tdReminderResultsPos "
                    + " WHERE tdReminderResults.ReminderID=tdReminderResultsPos.ReminderID),0) "
                    + " WHERE tdReminderResults.BatchID=" + lBatchID;
                DataMethods2.glDBExecute(oClientInfo, sSql);

                // Results whose payments cover the invoiced sum are dropped, including headers
                // with no positions, where 0 >= 0.
                sSql = "DELETE tdReminderResults "
                    + " WHERE SumPayed>=SumInvoiced "
                    + " AND BatchID=" + lBatchID;
                DataMethods2.glDBExecute(oClientInfo, sSql);

                // Positions left without a header are removed from every batch, not only this one.
                sSql = "DELETE FROM tdReminderResultsPos "
                    + " WHERE NOT EXISTS(SELECT * FROM tdReminderResults WHERE tdReminderResults.ReminderID=tdReminderResultsPos.ReminderID)";
                DataMethods2.glDBExecute(oClientInfo, sSql);

                // Positions of this batch with no invoiced amount, payment or interest are
                // removed.
                sSql = "DELETE FROM tdReminderResultsPos "
                    + " WHERE EXISTS(SELECT * FROM tdReminderResults r "
                    + " WHERE r.ReminderID=tdReminderResultsPos.ReminderID AND r.BatchID=" + lBatchID + ")"
                    + " AND tdReminderResultsPos.Invoiced=0 AND tdReminderResultsPos.Payed=0 AND ISNULL(tdReminderResultsPos.Interest,0)=0 ";
                DataMethods2.glDBExecute(oClientInfo, sSql);


                // Interest rows and positions are deleted before the headers because both deletes
                // find their rows through the join on tdReminderSources.BatchID, which would match
                // nothing once the headers are gone.
                sSql = "DELETE tdReminderSourcesPosInterest FROM tdReminderSourcesPosInterest INNER JOIN tdReminderSources ON tdReminderSourcesPosInterest.ReminderID=tdReminderSources.ReminderID WHERE tdReminderSources.BatchID=" + lBatchID;
                DataMethods2.glDBExecute(oClientInfo, sSql);

                // Removing the positions also frees these items for later reminder runs, which
                // exclude staged items.
                sSql = "DELETE tdReminderSourcesPos FROM tdReminderSourcesPos INNER JOIN tdReminderSources ON tdReminderSourcesPos.ReminderID=tdReminderSources.ReminderID WHERE tdReminderSources.BatchID=" + lBatchID;
                DataMethods2.glDBExecute(oClientInfo, sSql);

                sSql = "DELETE tdReminderSources WHERE BatchID=" + lBatchID;
                DataMethods2.glDBExecute(oClientInfo, sSql);


                // Sales contacts are created inside the same transaction, so a failure there rolls
                // back the whole save.
                if ( GeneralProperties.gbGetGeneralProperty(oClientInfo, "AccountingReminder_CheckContact") )
                    mCreateSalesContacts(oClientInfo, lBatchID);

                if (oClientInfo.oDataConn.gbCommitTrans(oClientInfo))
                    return true;
            }
            catch (Exception ex)
            {
                // The rollback runs before the error is logged and the exception rethrown.
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                oClientInfo.LogSysEvent("Error in wfOpenItemReminders.gbSaveReminders: " + ex.Message);
                throw ex;
            }
            return false;
        }


        /// <summary>
        /// Inserts a new batch row and returns its ID. The description is "user description -
        /// booking date - NNN", where NNN is this user's batch count for the booking date plus one,
        /// padded to three digits. Example: two batches already exist, so "003" is used. A
        /// CreateBatch before event may change the description and the division. The division is 0
        /// when all divisions are selected. dtPaymentDate is passed by ref but only read.
        /// </summary>
        private static int mlCreateBatch(ClientInfo oClientInfo, ref System.DateTime dtPaymentDate, bool bAllDivisions)
        {
            string sSql;
            string sDesc;
            string sCnt;
            string sUser;
            string sUserDesc;
            System.DateTime dtBookingDate;
            int lCount;
            int lBatchID;

            int lDivisionNr = 0;

            lBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdReminderBatches");
            sUser = oClientInfo.oClientProperties.sCurrentUser;
            sUserDesc = User.gsGetUserDesc(oClientInfo);
            dtBookingDate = oClientInfo.oClientProperties.dtBookingDate;
            // Counts only batches of this user with this booking date as creation date, so the
            // number restarts for each date.
            lCount = DataMethods.glGetDBCount(oClientInfo, "tdReminderBatches", "UserName = " + sUser.gs2Sql() + " AND CreationDate = " + DataTools.gsDate2Sql(dtBookingDate), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            sCnt = StringFunctions.Format(lCount + 1, "000");
            // ToShortDateString formats the date in the current culture.
            sDesc = sUserDesc + " - " + dtBookingDate.ToShortDateString() + " - " + sCnt;

            if (!bAllDivisions)
                lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
             
            var oDesc = new DynamicObject();
            oDesc.set_Prop("BatchDesc", sDesc);
            oDesc.set_Prop("DivisionNr", lDivisionNr);
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Reminders", "CreateBatch", "", oDesc);
            sDesc = oDesc.get_sProp("BatchDesc");
            lDivisionNr = oDesc.get_lProp("DivisionNr");


            sSql = "INSERT INTO tdReminderBatches (BatchID, UserName, CreationDate, BatchDesc, IncomingPaymentsDate, DivisionNr) VALUES ("
                + lBatchID + ", " + DataTools.gsStr2Sql(sUser) + ", " + DataTools.gsDate2Sql(dtBookingDate) + ", "
                + DataTools.gsStr2Sql(sDesc) + ", " + DataTools.gsDate2Sql(dtPaymentDate) + ", " + lDivisionNr + ")";
            DataMethods2.glDBExecute(oClientInfo, sSql);
            return lBatchID;
        }

        /// <summary>
        /// Loads the sub items of one open item and sums their balance. A positive balance whose
        /// next level is below InterestFromLevel returns 0 and saves nothing. Otherwise one row per
        /// sub item is written to tdReminderSourcesPosInterest and the signed total is returned.
        /// Items without sub items return 0. The rate is a yearly percentage over a 360-day year,
        /// hence the division by 36000 (360 × 100).
        /// </summary>
        private static decimal mcCalcAndSavePosInterest(ClientInfo oClientInfo, int lReminderID, int lOpenItemID, System.DateTime dtInterestDate, System.DateTime dtDueDate, int nReminderLevel, int nInterestFromLevel, decimal cInterestRate)
        {
            decimal mcCalcAndSavePosInterest = default(decimal);
            Recordset rsRS;
            string sSql;
            int lDays;
            decimal cSumSub;
            decimal cBaseSum;
            decimal cPosInterest = 0;

            

            var oQParam = new QueryParams("OpenItemID", lOpenItemID);
            rsRS = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "OpenItemSubID,DocumentDate,Invoiced,Payed,CashDiscount", "tdOpenItemsDebtSub",
                                                        "OpenItemID=@OpenItemID", oQParam, "", "OpenItemSubID", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!rsRS.EOF)
            {
                decimal cBalance = 0;

                while (!rsRS.EOF)
                {
                    cBalance = cBalance + (rsRS.get_Fields("Invoiced").cValue - rsRS.get_Fields("Payed").cValue - rsRS.get_Fields("CashDiscount").cValue);
                    rsRS.MoveNext();
                }

                // Example: next level 2 and InterestFromLevel 3 give no interest. Credit balances
                // do not return here, so their negative interest is computed at any level.
                if (cBalance > 0 && nInterestFromLevel > nReminderLevel)
                    return decimal.Zero;

                sSql = "INSERT INTO tdReminderSourcesPosInterest (ReminderID,OpenItemID,OpenItemSubID,InterestDays,Interest) VALUES " +
                        "(@ReminderID,@OpenItemID,@OpenItemSubID,@InterestDays,@Interest)";
                // The OpenItemID parameter from the constructor is reused by the insert;
                // ReminderID is the same for every row, so it is added once before the loop.
                oQParam.AddParamInt("ReminderID",lReminderID);
                // The sub items are read a second time, now to compute and save interest.
                rsRS.MoveFirst();
                while (!rsRS.EOF)
                {
                    // A paid sub item earns negative interest on payment plus cash discount from
                    // its document date, which lowers the total. Example: 400 paid, 15 days, rate
                    // 6 gives -15 × 400 × 6 / 36000 = -1.
                    if (rsRS.get_Fields("Payed").cValue != 0)
                    {
                        lDays = mlInterestDays(rsRS.get_Fields("DocumentDate").dtValue, dtInterestDate);
                        cBaseSum = rsRS.get_Fields("Payed").cValue + rsRS.get_Fields("CashDiscount").cValue;
                        cSumSub = -lDays * cBaseSum * cInterestRate / 36000;
                    }
                    else if (rsRS.get_Fields("Invoiced").cValue > 0)
                    {
                        lDays = mlInterestDays(dtDueDate, dtInterestDate);
                        cBaseSum = rsRS.get_Fields("Invoiced").cValue;
                        cSumSub = lDays * cBaseSum * cInterestRate / 36000;
                    }
                    else
                    {
                        lDays = mlInterestDays(rsRS.get_Fields("DocumentDate").dtValue, dtInterestDate);
                        cBaseSum = rsRS.get_Fields("Invoiced").cValue;
                        cSumSub = lDays * cBaseSum * cInterestRate / 36000;
                    }

                    oQParam.AddParamInt("OpenItemSubID",rsRS.get_Fields("OpenItemSubID").lValue);
                    oQParam.AddParamInt("InterestDays", lDays);
                    oQParam.AddParamCurr("Interest", cSumSub);

                    DataMethods2.glDBExecutePQ(oClientInfo, sSql, oQParam);
                    
                    cPosInterest = cPosInterest + cSumSub;
                    rsRS.MoveNext();
                }

            }
            mcCalcAndSavePosInterest = cPosInterest;
            return mcCalcAndSavePosInterest;
        }

        /// <summary>
        /// Counts interest days with every month as 30 days. A day 31 on either end is moved one
        /// day forward, to the 1st of the next month. Within the same month and year the plain day
        /// difference is returned. Otherwise the month difference is converted to 30 days each, and
        /// the days left after adding those months to the start are added. Example: a month
        /// difference of 2 and 5 remaining days give 2 × 30 + 5 = 65.
        /// </summary>
        private static int mlInterestDays(System.DateTime dtLwb, System.DateTime dtUpb)
        {
            if (DataTypeFunctions.Day(dtLwb) == 31)
                dtLwb = DataTypeFunctions.DateAdd("d", 1, dtLwb);
            if (DataTypeFunctions.Day(dtUpb) == 31)
                dtUpb = DataTypeFunctions.DateAdd("d", 1, dtUpb);
            if (DataTypeFunctions.Month(dtLwb) != DataTypeFunctions.Month(dtUpb) || DataTypeFunctions.Year(dtLwb) != DataTypeFunctions.Year(dtUpb))
            {
                int lMonthDiff = DataTypeFunctions.DateDiff("m", dtLwb, dtUpb);
                return DataTypeFunctions.DateDiff("d", DataTypeFunctions.DateAdd("m", lMonthDiff, dtLwb), dtUpb) + lMonthDiff * 30;
            }
            else
                return DataTypeFunctions.DateDiff("d", dtLwb, dtUpb);
        }

        /// <summary>
        /// Creates one sales contact per result of the batch, for the address of its customer. It
        /// passes the ReminderID as a reference text and "Reminders" as the source, and dates the
        /// contact with the current time. Type, topic, result and description come from general
        /// properties.
        /// </summary>
        private static void mCreateSalesContacts(ClientInfo oClientInfo, int lBatchID)
        {
            Recordset rs;
            string sContactDesc = "";
            int lContactType = 0;
            int lContactTopic = 0;
            int lContactResult = 0;

            sContactDesc = GeneralProperties.gsGetGeneralProperty(oClientInfo, "AccountingReminder_ContactDesc");
            lContactType = GeneralProperties.glGetGeneralProperty(oClientInfo, "AccountingReminder_ContactType");
            lContactTopic = GeneralProperties.glGetGeneralProperty(oClientInfo, "AccountingReminder_ContactTopic");
            lContactResult = GeneralProperties.glGetGeneralProperty(oClientInfo, "AccountingReminder_ContactResult");
            // An empty configured description falls back to a translated default text.
            if ( sContactDesc.bIsNullOrEmpty() )
                sContactDesc = Dictionary.gsTranslate(oClientInfo, "Mahnung");
            

            // Reads the result rows that remain after gbSaveReminders deleted the fully paid ones,
            // so only reminders actually kept get a contact.
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "c.AddressID, r.ReminderID", 
                                                "tdReminderResults r " +
                                                "INNER JOIN tdCustomers c ON r.CustomerID=c.CustomerID",
                                                "r.BatchID=" + lBatchID, "", "",
                                                Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rs.EOF)
            {

                Activities.glCreateSalesContact(oClientInfo, rs.get_Item (0).lValue, 
                                                lContactType, lContactTopic, sContactDesc,  lContactResult, System.DateTime.Now, 0, 
                                                rs.get_Item(1).sValue, "Reminders");
                rs.MoveNext();
            }


        }


        #endregion

        #endregion
    }
}
