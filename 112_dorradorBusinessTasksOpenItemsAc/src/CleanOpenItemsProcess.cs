/*
 * Runs a server process that clears marked open items, where sParams "Debt" selects debtors and
 * any other value selects creditors. The host is expected to call open, then the item list, then
 * the per-item step for each listed ID, then close. The counter under "CleanOpenItems_Count" is
 * reset on open, set from the item list and read on close to build the summary message. Items come
 * from the main table joined to the current user's tsTempGeneral marks. Each mark's ID1 flag asks
 * for a difference invoice, and its Value1 holds a maximum difference; closing deletes those
 * marks.
 */
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using System.Text;

namespace dorrador.BusinessTasks.OpenItems.Accounting
{
    public class CleanOpenItemsProcess : IServerProcess
    {
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            ClientValues.gbSetClientValue(oClientInfo, "CleanOpenItems_Count", 0);
            return true;
        }

        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            FastRecordset frsOpenItems = DataMethods.gfrsGetFastRecordset(oClientInfo, "OpenItemID", msGetTables(oClientInfo, sParams), msGetClause(), "", "", wfEnumDataSources.wfDataSourceData);
            if (!frsOpenItems.EOF)
            {
                // The stored count is the number of listed items, which is what the close step
                // later reports.
                ClientValues.gbSetClientValue(oClientInfo, "CleanOpenItems_Count", frsOpenItems.RecordCount);
                StringBuilder sb = new StringBuilder();
                while (!frsOpenItems.EOF)
                {
                    sb.Append(";");
                    sb.Append(frsOpenItems[0].lValue);
                    frsOpenItems.MoveNext();
                }
                // Drops the leading separator, e.g. IDs 3 and 8 build ";3;8" and yield "3;8". With
                // no rows, sItemList keeps the value it was passed with.
                sItemList = sb.Remove(0, 1).ToString();
            }
            return true;
        }

        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            int lOpenItemID = DataTypeFunctions.glCInt(sItemID);
            // The values are read from this item's mark only.
            string sClauseCleanOpenItem = msGetClause().gsClauseAnd("m.OpenItemID=@OpenItemID");
            QueryParams oItemParams = new QueryParams("OpenItemID", lOpenItemID);
            string sTables = msGetTables(oClientInfo, sParams);
            bool bCreateDiffInvoice = DataMethods.gbGetDBValuePQ(oClientInfo, "t.ID1", sTables, sClauseCleanOpenItem, oItemParams, false, wfEnumDataSources.wfDataSourceData);
            decimal rMaxDifference = 0.0M;
            // When the flag is set, the difference stays zero, so the accounting call receives 0
            // rather than Value1.
            if (!bCreateDiffInvoice)
            {
                rMaxDifference = DataMethods.gcGetDBValuePQ(oClientInfo, "t.Value1", sTables, sClauseCleanOpenItem, oItemParams, 0.0m, wfEnumDataSources.wfDataSourceData);
            }
            // If the item no longer meets the clause, both reads return their defaults (false and
            // 0), and the item is skipped without any accounting call.
            if (bCreateDiffInvoice || rMaxDifference != decimal.Zero)
            {
                if (sParams == "Debt")
                {
                    OIDebtAccounting.gbCleanOpenItem(oClientInfo, lOpenItemID, rMaxDifference);
                }
                else
                {
                    OICredAccounting.gbCleanOpenItem(oClientInfo, lOpenItemID, rMaxDifference);
                }
            }
            return true;
        }

        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            int processedItems = ClientValues.glGetClientValue(oClientInfo, "CleanOpenItems_Count", 0);
            string info = Dictionary.gsTranslate(oClientInfo, "Prozess abgeschlossen") + "." + StringFunctions.vbCrLf();
            // Chooses the none, singular or plural wording, e.g. a count of 4 gives "4 offene
            // Posten wurden verarbeitet." after translation.
            if (processedItems == 0)
            {
                info = info + Dictionary.gsTranslate(oClientInfo, "Kein offener Posten wurde verarbeitet") + ".";
            }
            else if (processedItems == 1)
            {
                info = info + Dictionary.gsTranslate(oClientInfo, "Ein offener Posten wurde verarbeitet") + ".";
            }
            else
            {
                info = info + processedItems.ToString() + " " + Dictionary.gsTranslate(oClientInfo, "offene Posten wurden verarbeitet") + ".";
            }
            // The message is handed back as a client value under "CleanOpenItemsInfo" rather than
            // through the return value.
            ClientValues.gbSetClientValue(oClientInfo, "CleanOpenItemsInfo", info);
            QueryParams oParams = new QueryParams("User", oClientInfo.oClientProperties.sCurrentUser);
            oParams.AddParamString("Type", "OpenItemClean" + sParams);
            // Deletes with the same type and user that msGetTables joins on, so this user's marks
            // for this process type are removed.
            DataMethods2.glDBDeletePQ(oClientInfo, "tsTempGeneral", "TempType=@Type AND UserInitials=@User", oParams);
            return true;
        }

        private string msGetTables(ClientInfo oClientInfo, string sType)
        {
            string sTables;
            if (sType == "Debt")
            {
                sTables = "tdOpenItemsDebtMain m";
            }
            else
            {
                sTables = "tdOpenItemsCredMain m";
            }
            // Restricts rows to marks of this process type and the current user; both values pass
            // through gs2Sql before being placed in the join text.
            sTables = sTables + " INNER JOIN tsTempGeneral t ON m.OpenItemID=t.MainID AND t.TempType=" + ("OpenItemClean" + sType).gs2Sql() + " AND t.UserInitials=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql();
            return sTables;
        }

        private string msGetClause()
        {
            // Keeps items that are not completed or still carry a balance, and whose mark either
            // sets the flag or gives a non-zero difference.
            return "(m.Completed=0 OR SumInvoiced<>(SumPayed+SumCashDiscount)) AND (t.ID1<>0 OR t.Value1<>0)";
        }
    }
}
