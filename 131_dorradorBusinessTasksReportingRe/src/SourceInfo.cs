/*
 * Lists the open items proposed for reminders in one batch, grouped by reminder, with a total per
 * group. msGetTables and msGetClause supply the shared FROM and WHERE text, so the body, page
 * count and group footer work on the same joined rows. Those rows are source reminders of the
 * batch flagged CreateReminder = -1, with their position rows, open items, customer, address and
 * collection type. After each page is fetched, the body turns two numeric flags into display
 * markers.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.Reminders
{
    /// <summary>
    /// Has no fields; each call rebuilds its SQL text from sParams.
    /// </summary>
    public class SourceInfo : IRptInterface
    {
        public string gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // The caption is one fixed translated text, whatever sParams holds.
            return Dictionary.gsTranslate(oClientInfo, "Mahnvorschlag");
        }

        public string gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sCaption = "";

            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // Group title: reads customer number and address matchcode for the reminder whose
                // id is RptGroupValue parsed with glCInt, e.g. 1001 and ABC give "1001, ABC"; an
                // empty result leaves the title empty.
                Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "c.CustomerNumber, a.Matchcode",
                        msGetTables(oClientInfo, sParams), "r.ReminderID=" + DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue")), "", "",
                        Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (!rs.EOF)
                    sCaption = rs.get_Fields("CustomerNumber").sValue + ", " + rs.get_Fields("Matchcode").sValue;
                return sCaption;
            }
            else
                return "";
        }

        // Specifies the report Header
        public clsRptHeader goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // Column definition for header and details row
            // ID column(s) will be added automatically -> do not add id column here
            clsRptHeader oHeader = new clsRptHeader();
            // The twelve columns line up in order with the visible body fields CreateRem through
            // WaitSt; RptGroupValue, the Entity id and the hidden flag fields get no column here.
            oHeader.gAddItem("50", "Mahnen", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignCenter);
            oHeader.gAddItem("*", "OP-Nummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft);
            oHeader.gAddItem("60", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft);
            oHeader.gAddItem("60", "Inkassoart", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft);
            oHeader.gAddItem("60", "Fälligkeit", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft);
            oHeader.gAddItem("60", "Letzte M.", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft);
            oHeader.gAddItem("30", "MS", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft);
            oHeader.gAddItem("30", "Wkz.", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignLeft);
            oHeader.gAddItem("50", "Rechnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignRight);
            oHeader.gAddItem("50", "Zahlung", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignRight);
            oHeader.gAddItem("50", "Rest", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignRight);
            // The narrow "!" column shows the wait marker that grsGetRptBody writes into WaitSt.
            oHeader.gAddItem("10", "!", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignCenter);

            oHeader.gbTranslateDescriptions(oClientInfo);
            return oHeader;
        }

        public Recordset grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rs;
            int iPageRows = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // CreateRem and WaitSt are selected as empty placeholders and filled after the fetch
            // from the hidden flag fields. Amount also subtracts cash discount, e.g. 100 invoiced,
            // 40 paid and 2 discount give 58.
            string sFields = "rp.ReminderID as RptGroupValue, '' AS CreateRem, rp.CreateReminder AS hiddenCreateReminder," +
                    " o.OpenItemNr, o.OpenItemID AS EntityOpenItemsDebtMain,o.InitialDate, ct.CollectionTypeDesc, o.DueDate," +
                    "o.LastReminderDate, o.ReminderLevel, o.CurrUnit," +
                    "o.SumInvoiced, o.SumPayed, (o.SumInvoiced-o.SumPayed-o.SumCashDiscount) AS Amount," +
                    " '' AS WaitSt, o.WaitState AS hiddenWaitState";
            // Sorted by customer number, due date, item number and reminder id; RptGroupValue
            // carries the reminder id that serves as the group value.
            rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, iPageRows, sFields,
                    msGetTables(oClientInfo, sParams), msGetClause(oClientInfo, sParams), "",
                    "c.CustomerNumber,o.DueDate,o.OpenItemNr,r.ReminderID", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Walks every row of the fetched page: a non-zero hiddenCreateReminder shows "x", a
            // non-zero hiddenWaitState shows "!", and zero leaves the cell empty.
            while (!rs.EOF)
            {
                if (rs.get_Fields("hiddenCreateReminder").lValue == 0)
                    rs.get_Fields("CreateRem").Value = "";
                else
                    rs.get_Fields("CreateRem").Value = "x";
                if (rs.get_Fields("hiddenWaitState").lValue == 0)
                    rs.get_Fields("WaitSt").Value = "";
                else
                    rs.get_Fields("WaitSt").Value = "!";
                rs.MoveNext();
            }
            return rs;
        }

        public clsRptFooter goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        public int glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int iPageSize;
            int iEntries;
            string sSQL = "";
            iPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);


            // Counts the same joined rows as the body, one per open item position, under the same
            // clause.
            sSQL = "SELECT Count(*) AS Anzahl FROM " + msGetTables(oClientInfo, sParams);
            sSQL += " WHERE " + msGetClause(oClientInfo, sParams);
            Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            iEntries = rs.get_Fields("Anzahl").lValue;

            // Rounded-up page count, e.g. 21 rows at 20 per page give (20/20)+1 = 2, and 0 rows
            // give 0 pages.
            if (iEntries > 0)
                return ((iEntries - 1) / iPageSize) + 1;
            else
                return 0;
        }

        // Specifies the group footers rows
        // GroupHeader is inserted automatically before each group
        public clsRptFooter goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // Footer for one reminder group: vntGroupValue is the reminder id and is added to the
            // shared clause.
            clsRptFooter oFooter = new clsRptFooter();
            string sFields = "(r.SumInvoiced-r.SumPayed) AS Amount";
            string sTables = msGetTables(oClientInfo, sParams);
            string sClause = msGetClause(oClientInfo, sParams);
            sClause = sClause.gsClauseAnd("r.ReminderID=" + DataTypeFunctions.glCInt(vntGroupValue));
            // Reads one decimal from SumInvoiced minus SumPayed on the source reminder row, not
            // from the open items, passing 0 as the fourth argument.
            decimal cSum = DataMethods.gcGetDBValue(oClientInfo, sFields, sTables, sClause, 0,
                    Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Ten empty cells come first so that the total lands in the eleventh cell under the
            // Rest column, followed by one empty cell under "!", matching the twelve header
            // columns.
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignRight);
            oFooter.gAddItem(DataTypeFunctions.gsFormatNumber(cSum, 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfConAlignRight);

            return oFooter;
        }

        private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            // The batch filter compares r.BatchId with the integer value of txtReminderSourceID,
            // and only reminders flagged CreateReminder = -1 are kept.
            sClause = sClause.gsClauseAnd("r.BatchId = " + DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtReminderSourceID")));
            sClause = sClause.gsClauseAnd("r.CreateReminder = -1");
            return sClause;
        }

        private string msGetTables(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // All joins are inner, so an open item without a collection type, or a reminder
            // without a customer or address, drops out of the body, count and totals alike.
            string sFrom = "tdReminderSources r INNER JOIN tdReminderSourcesPos rp ON r.ReminderID = rp.ReminderID " +
                    " INNER JOIN tdOpenItemsDebtMain o ON rp.OpenItemID = o.OpenItemID " +
                    " INNER JOIN tdCustomers c ON c.CustomerID = r.CustomerID " +
                    " INNER JOIN tdAddresses a ON c.AddressID = a.AddressID " +
                    " INNER JOIN tdCollectionTypes ct ON o.CollectionType=ct.CollectionTypeID ";

            return sFrom;
        }
    }
}
