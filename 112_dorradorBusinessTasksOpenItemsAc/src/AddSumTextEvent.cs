/*
 * Adds a total of the outstanding amounts to the after-event text for a selection of open items.
 * OnAfter reads the selected IDs and the entity from the event's dynamic object and picks the
 * creditor or debtor main table. It sums invoiced minus paid minus cash discount over the selected
 * rows, together with their currency unit. The translated, currency-formatted total is written
 * back into the same object as "AddSumText", while OnBefore and OnInfo do nothing.
 */
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using System.Text;

namespace dorrador.BusinessTasks.OpenItems.Accounting
{
    public class AddSumTextEvent : ISysEvents2
    {
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            DynamicObject oAfterParams = (DynamicObject)oParam;
            string[] sSelection = (string[])oAfterParams.get_oProp("Selection", null);
            if (sSelection.Length > 0)
            {
                string sEntity = oAfterParams.get_sProp("Entity", "");
                string sTable = null;
                // Only these two entities map to a table; any other entity leaves sTable null, and
                // no text is added.
                switch (sEntity)
                {
                    case "OpenItemsCred":
                        sTable = "tdOpenItemsCredMain";
                        break;
                    case "OpenItemsDebt":
                        sTable = "tdOpenItemsDebtMain";
                        break;
                }
                if (!string.IsNullOrEmpty(sTable))
                {
                    const string sFields = "SUM(SumInvoiced-SumPayed-SumCashDiscount),CurrUnit";
                    StringBuilder sbClause = new StringBuilder("OpenItemID IN (");
                    foreach (string id in sSelection)
                    {
                        // Each ID passes through glCInt, so only integers are written into the
                        // clause text.
                        int iOpenItemID = DataTypeFunctions.glCInt(id);
                        sbClause.Append(iOpenItemID);
                        sbClause.Append(",");
                    }
                    // Turns the trailing comma into the closing bracket, e.g. a selection of "5"
                    // and "7" gives "OpenItemID IN (5,7)". The Length > 0 check above guarantees
                    // there is a comma to replace.
                    sbClause.Replace(",", ")", sbClause.Length - 1, 1);
                    const string sSort = "CurrUnit";
                    try
                    {
                        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTable, sbClause.ToString(), sSort, "", wfEnumDataSources.wfDataSourceData);
                        // The text is set only when exactly one record comes back; column 0 holds
                        // the sum and column 1 the currency unit, which is used for both the
                        // formatting and the sign.
                        if (rs.RecordCount == 1)
                        {
                            string sString = rs[1].sValue;
                            oAfterParams.set_Prop("AddSumText", "; " + Dictionary.gsTranslate(oClientInfo, "Summe") + ": " + Currencies.gsCurrFormat(oClientInfo, rs[0].cValue, sString, -1) + " " + Currencies.gsGetCurrSign(oClientInfo, sString));
                        }
                    }
                    catch (System.Exception exc)
                    {
                        // Query failures are logged, and the event carries on without the sum
                        // text.
                        oClientInfo.LogSysEvent(exc.ToString());
                    }
                }
            }
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }
    }
}
