/*
 * Recomputes NextCancelDate for every active contract that is not cancelled. bGetItemList returns
 * their ContractIDs separated by semicolons. bProcessItem reads each contract's cancellation rule
 * and derives a date from today, from the contract end date or from the last day of the current
 * year, then writes it back. The remaining interface methods do nothing and return true.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Sales.Orders;

namespace dorrador.BusinessTasks.Sales.Contracts
{
    /// <summary>
    /// sets NextCancelDate field
    /// </summary>
    public class NextCancelDates : IServerProcess
    {
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            FastRecordset oFrs;
            FastString oItemList = new FastString();
            // bFirst turns true once the first ID has been appended, so a separator goes before
            // every later ID. IDs 3, 7 and 8 give "3;7;8".
            bool bFirst = false;

            oFrs = DataMethods.gfrsGetFastRecordset(oClientInfo, "ContractID", "tdSalesOrderContracts",
                "Active=-1 AND IsCanceled=0", "", "");
            while(!oFrs.EOF)
            {
                if(bFirst)
                    oItemList.bAppend(";");
                else
                    bFirst = true;
                oItemList.bAppend(oFrs[0].lValue);
                oFrs.MoveNext();
            }
            oFrs.Close();

            sItemList = oItemList.sString;
            return true;
        }

        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            Recordset oRst, oRst2;
            DateTime dtCancel = DateTime.MinValue;

            // If the contract or its cancellation rule is not found, the item returns without
            // updating anything.
            oRst = DataMethods.grsGetDBRecordset(oClientInfo, "CancelID,StartDate,EndDate", "tdSalesOrderContracts",
                "ContractID=" + sItemID.glCInt().ToString(), "", "");
            if(oRst.EOF) return true;
            oRst2 = DataMethods.grsGetDBRecordset(oClientInfo, "CancelType,CancelIntervalls,CancelRangeTyp", "tdSalesOrderContractCancel",
                "CancelID=" + oRst["CancelID"].lValue.ToString(), "", "");
            if(oRst2.EOF) return true;

            // fiexd date
            if(oRst2["CancelType"].lValue == (int)ContractCancelInfo.wfEnumCancelTypes.FixedDate)
            {
                // A fixed date counts forward from today. CancelRangeTyp 0 adds days, 1 weeks, 2
                // months, 3 three-month steps, 4 six-month steps and 5 years. For example,
                // interval 2 with type 1 gives today plus 14 days. A type outside 0 to 5 leaves
                // dtCancel at DateTime.MinValue.
                DateTime dt1 = System.DateTime.Today;
                // set date
                switch(oRst2["CancelRangeTyp"].lValue)
                {
                    case 0:
                        dtCancel = dt1.AddDays(oRst2["CancelIntervalls"].lValue);
                        break;
                    case 1:
                        dtCancel = dt1.AddDays(oRst2["CancelIntervalls"].lValue * 7);
                        break;
                    case 2:
                        dtCancel = dt1.AddMonths(oRst2["CancelIntervalls"].lValue);
                        break;
                    case 3:
                        dtCancel = dt1.AddMonths(oRst2["CancelIntervalls"].lValue * 3);
                        break;
                    case 4:
                        dtCancel = dt1.AddMonths(oRst2["CancelIntervalls"].lValue * 6);
                        break;
                    case 5:
                        dtCancel = dt1.AddYears(oRst2["CancelIntervalls"].lValue);
                        break;
                }
            }
            // end date
            else if (oRst2["CancelType"].lValue == (int)ContractCancelInfo.wfEnumCancelTypes.EndDate)
            {
                // Counts back from the contract end date. If that value is not a valid date,
                // dtCancel stays DateTime.MinValue, and that is what gets written.
                DateTime dt1 = oRst["EndDate"].dtValue;
                if(DataTypeFunctions.gbDate(dt1))
                {
                    // set date
                    switch(oRst2["CancelRangeTyp"].lValue)
                    {
                        case 0:
                            // The range types work as in the fixed date case but subtract. If the
                            // result lies before today, exactly one year is added, so a result two
                            // years back still stays in the past.
                            dtCancel = dt1.AddDays(-oRst2["CancelIntervalls"].lValue);
                            break;
                        case 1:
                            dtCancel = dt1.AddDays(-oRst2["CancelIntervalls"].lValue * 7);
                            break;
                        case 2:
                            dtCancel = dt1.AddMonths(-oRst2["CancelIntervalls"].lValue);
                            break;
                        case 3:
                            dtCancel = dt1.AddMonths(-oRst2["CancelIntervalls"].lValue * 3);
                            break;
                        case 4:
                            dtCancel = dt1.AddMonths(-oRst2["CancelIntervalls"].lValue * 6);
                            break;
                        case 5:
                            dtCancel = dt1.AddYears(-oRst2["CancelIntervalls"].lValue);
                            break;
                    }
                    // add year
                    if(dtCancel < System.DateTime.Today)
                        dtCancel = dtCancel.AddYears(1);
                }
            }
            // fixed period
            else if (oRst2["CancelType"].lValue == (int)ContractCancelInfo.wfEnumCancelTypes.FixedPeriod)
            {
                // Counts back from 31 December of the current year. For example, type 2 with
                // interval 3 gives AddMonths(-3), which is 30 September because AddMonths clamps
                // the day. If that date is already past, one year is added.
                DateTime dt1 = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(System.DateTime.Today), 12, 31);
                {
                    // set date
                    switch(oRst2["CancelRangeTyp"].lValue)
                    {
                        case 0:
                            dtCancel = dt1.AddDays(-oRst2["CancelIntervalls"].lValue);
                            break;
                        case 1:
                            dtCancel = dt1.AddDays(-oRst2["CancelIntervalls"].lValue * 7);
                            break;
                        case 2:
                            dtCancel = dt1.AddMonths(-oRst2["CancelIntervalls"].lValue);
                            break;
                        case 3:
                            dtCancel = dt1.AddMonths(-oRst2["CancelIntervalls"].lValue * 3);
                            break;
                        case 4:
                            dtCancel = dt1.AddMonths(-oRst2["CancelIntervalls"].lValue * 6);
                            break;
                        case 5:
                            dtCancel = dt1.AddYears(-oRst2["CancelIntervalls"].lValue);
                            break;
                    }
                    // add year
                    if(dtCancel < System.DateTime.Today)
                        dtCancel = dtCancel.AddYears(1);
                }
            }

            // update NextCancelDate
            DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrderContracts", "NextCancelDate=" + dtCancel.gsDate2Sql(),
                "ContractID=" + sItemID.glCInt().ToString());

            // Returns true for every contract, so no single contract stops the batch. Contracts
            // with an unmatched cancel type also get DateTime.MinValue written.
            return true;
        }

        /// <summary>
        /// No state is prepared or released, because each item reads and writes its own contract
        /// only.
        /// </summary>
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            return true;
        }

        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            return true;
        }

        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }
    }
}
