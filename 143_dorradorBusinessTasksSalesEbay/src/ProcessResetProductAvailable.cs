/*
 * Releases product reservations for listed auctions that are neither sold nor active.
 * bOpenServerProcess fetches items sold in the last 29 days and the currently active items. It
 * stores each set in a client value as a string of ";id;" entries. bGetItemList builds the
 * candidate ItemIDs from the database. bProcessItem checks one ItemID against both stored lists
 * and resets availability only when neither list holds it. bOpenServerProcess must therefore run
 * before bProcessItem. Otherwise both lists read back as empty and every item would be released.
 * The batch and close hooks do nothing and return true.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;

namespace dorrador.BusinessTasks.Sales.Ebay
{
    public class ProcessResetProductAvailable : IServerProcess
    {
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            return true;
        }

        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            FastString sbItemList = new FastString();
            // Selects auctions whose EbayAuctionID appears as an OrderPosID in planning rows with
            // PlanningType 9.
            Recordset rsAuctions = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdebayAuctions",
                                           "EbayAuctionID IN (SELECT DISTINCT OrderPosID FROM tdProductPlanning WHERE PlanningType=9)", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // bFirst becomes true after the first row, so ";" goes before every ItemID except the
            // first. For example, 11 and 22 give "11;22", and no rows give "".
            bool bFirst = false;
            while (!rsAuctions.EOF)
            {
                if(bFirst)
                    sbItemList.bAppend(";");
                else
                    bFirst = true;

                sbItemList.bAppend(rsAuctions["ItemID"].sValue);
                rsAuctions.MoveNext();
            }
            sItemList = sbItemList.sString;
            return true;
        }

        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            int nPages = 0;
            //Collect all Sold Items
            Collection oItems = dorrador.BusinessTasks.Sales.Ebay.Items.goGetItemsSold(oClientInfo, ref nPages, 0, 0,DateTime.Now.AddDays(-29),DateTime.Now); //Can be max 30 days
            // Null together with error text counts as a failure. Null with no error text counts as
            // no sales, and the process continues.
            if (oItems == null && !string.IsNullOrEmpty(oClientInfo.oErrors.sErrText()))
                return false;

            FastString sbItemIDList = new FastString();

            if (oItems != null && oItems.Count() > 0)
            {
                foreach (OrderType oOrder in oItems)
                {
                    foreach (TransactionType oTransaction in oOrder.TransactionArray)
                    {
                        //sItemID of a purchased Item
                        sbItemIDList.bAppend(";" + oTransaction.Item.ItemID + ";");
                    }
                }
            }

            //Store the ItemIDs, which have been sold
            ClientValues.gbSetClientValue(oClientInfo, "ebay_SoldItemList", sbItemIDList.sString);

            // nPages is passed by ref, so it is reset to 0 before the second fetch.
            nPages = 0;

            //Collect all active items
            oItems = dorrador.BusinessTasks.Sales.Ebay.Items.goGetItemsActive(oClientInfo, ref nPages, 0, 0);
            if (oItems == null && !string.IsNullOrEmpty(oClientInfo.oErrors.sErrText()))
                return false;

            // A new builder keeps the sold ids out of the active list.
            sbItemIDList = new FastString();

            if (oItems != null && oItems.Count() > 0)
            {
                foreach (ListedItem oItem in oItems)
                    sbItemIDList.bAppend(";" + oItem.sItemID + ";");
            }

            //Store the ItemIDs, which are active
            ClientValues.gbSetClientValue(oClientInfo, "ebay_ActiveList", sbItemIDList.sString);

            return true;
        }

        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            string sSoldItemList = ClientValues.gsGetClientValue(oClientInfo, "ebay_SoldItemList", "");
            string sActiveList = ClientValues.gsGetClientValue(oClientInfo, "ebay_ActiveList", "");
            bool bReleaseReservation = true;

            // A positive result from InStr means a match. Being in either list is enough to keep
            // the reservation.
            if (StringFunctions.InStr(-1, sActiveList, ";" + sItemID + ";", false) > 0)      //Exception
                bReleaseReservation = false;
            
            if (StringFunctions.InStr(-1, sSoldItemList, ";" + sItemID + ";", false) > 0)    //Exception
                bReleaseReservation = false;

            // Only items found in neither list are reset. A failed reset stops this item with
            // false.
            if(bReleaseReservation)
            {
                if (!dorrador.BusinessTasks.Sales.Ebay.Items.gbResetProductAvailable(oClientInfo, sItemID))
                    return false;
            }

			return true;
        }
    }
}
