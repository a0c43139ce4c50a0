/*
 * Saves price-matrix entries in tdPriceMatrix from an XML string of form rows. Each row pairs one
 * fixed price group with the group named in that row. Each pair gets a base price row with
 * Quantity=0 and optional quantity-scale rows. All rows are written in one transaction, and the
 * method returns the commit result.
 */
using dorrador.BusinessTasks.Base;
using dorrador.BusinessTasks.Base.Updates.General;

using System;
using System.Collections.Concurrent;


using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;



using dorrador.BusinessTasks.Base.RecordIDs;
using dorrador.BusinessTasks.Base.Updates.General;


using ProductRID = dorrador.BusinessTasks.Base.RecordIDs.RecordIDsStdEnums.wfStdRecordIDEnum;



namespace dorrador.FrontendApp.AspSalesTools
{
    public class PriceMatrixPricesT
    {
        /// <summary>
        /// When bPriceGroupCustomer is true, sPriceGroupFix is the customer group and each row
        /// names a product group. When it is false, sPriceGroupFix is the product group and each
        /// row names a customer group. An empty fixed group or unparsable XML returns false before
        /// the transaction starts.
        /// </summary>
        public static bool gbUpdatePriceMatrixPrices(ClientInfo oClientInfo, string sPriceGroupFix, bool bPriceGroupCustomer, string sXmlValues)
        {
            if (sPriceGroupFix.bIsNullOrEmpty())
                return false;

            XmlDocument oParam = new Sys.Xml.XmlDocument();
            if (!oParam.loadXML(sXmlValues))
            {
                oClientInfo.LogSysEvent("PriceMatrixPricesT: error parsing Values: " + oParam.parseError.reason);
                return false;
            }


            // The row count comes from the general property PriceMatrixScaleCount. A value of 0
            // falls back to 10 rows, R0 to R9.
            int lMaxScale = dorrador.Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "PriceMatrixScaleCount");
            if (lMaxScale == 0)
                lMaxScale = 10;

            oClientInfo.oDataConn.gbBeginTrans(oClientInfo);

            int lCount, lRow;
            string sPriceGroup;
            string sPriceGroupOther;
            string sPriceScale;
            string sPrice;
            decimal cPrice = 0;


            XmlNode oRoot = oParam.documentElement;

            for (lRow = 0; lRow <= lMaxScale - 1; lRow++)
            {
                sPriceGroup = "";
                try { sPriceGroup = oRoot.selectSingleNode("txtPriceGroupName_R" + lRow.ToString()).text; }
                catch { }

                // Rows with an empty group name are skipped entirely.
                if (sPriceGroup.bIsNotNullOrEmpty())
                {
                    sPrice = "";
                    try { sPrice = oRoot.selectSingleNode("txtPrice_R" + lRow).text; }
                    catch { }
                    sPriceScale = "";
                    try { sPriceScale = oRoot.selectSingleNode("txtPriceScale_R" + lRow).text; }
                    catch { }
                    if (DataTypeFunctions.IsNumeric(sPrice)) cPrice = DataTypeFunctions.gcCCur(sPrice);
                    // After this swap, sPriceGroup always holds the product group and
                    // sPriceGroupOther holds the customer group, matching the SQL columns below.
                    if (bPriceGroupCustomer)
                    {
                        sPriceGroupOther = sPriceGroupFix;
                    }
                    else
                    {
                        sPriceGroupOther = sPriceGroup;
                        sPriceGroup = sPriceGroupFix;

                    }

                    // Unlike the price list version, "N" with an empty price deletes the whole
                    // pair, including its scale rows.
                    if  ((sPrice.bIsNullOrEmpty()) && (sPriceScale.bIsNullOrEmpty() || sPriceScale == "N"))
                    {
                        // price deleted
                        DataMethods2.glDBDelete(oClientInfo, "tdPriceMatrix", "PriceGroupCustomer=" + sPriceGroupOther.gs2Sql() + " AND PriceGroupProduct=" + sPriceGroup.gs2Sql());
                    }
                    else
                    {
                        // The base row is updated first. When no row matches (the update returns
                        // 0), a new row with the next MatrixID is inserted.
                        if (DataMethods2.glDBUpdate(oClientInfo, "tdPriceMatrix", "Price=" + DataTypeFunctions.Str(cPrice), "PriceGroupCustomer=" + sPriceGroupOther.gs2Sql() + " AND PriceGroupProduct=" + sPriceGroup.gs2Sql() + " AND Quantity=0") == 0)
                            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPriceMatrix (MatrixID, PriceGroupProduct, PriceGroupCustomer, Quantity, Price) VALUES (" + RecordID.glGetNextRecordID(oClientInfo, "tdPriceMatrix").ToString() + ", " + sPriceGroup.gs2Sql() + ", " + sPriceGroupOther.gs2Sql() + ", 0, " + DataTypeFunctions.Str(cPrice) + ")");

                        // "N" keeps the existing scale rows. Any other value replaces them, and an
                        // empty scale only deletes them.
                        if (sPriceScale != "N")
                        {
                            DataMethods2.glDBDelete(oClientInfo, "tdPriceMatrix", "PriceGroupCustomer=" + sPriceGroupOther.gs2Sql() + " AND PriceGroupProduct=" + sPriceGroup.gs2Sql() + " AND Quantity<>0");

                            if (sPriceScale.bIsNotNullOrEmpty())
                            {
                                string[] Quantity = sPriceScale.Split('#');
                                string[] Prices;
                                decimal cQty;

                                for (lCount = 0; lCount <= BasicFunctions.UBound(Quantity); lCount++)
                                {

                                    // Pairs use the same "qty;price" format joined by '#'. A pair
                                    // without ';' gets price 0. For example, "10;9.50#25" inserts
                                    // quantity 10 at 9.50 and quantity 25 at 0.
                                    Prices = Quantity[lCount].Split(';');
                                    cPrice = 0;
                                    cQty = 0;

                                    if (Prices.Length > 1 && DataTypeFunctions.IsNumeric(Prices[1])) cPrice = DataTypeFunctions.gcCCur(Prices[1]);
                                    if (DataTypeFunctions.IsNumeric(Prices[0])) cQty = DataTypeFunctions.gcCCur(Prices[0]);
                                    // Pairs whose quantity is 0 or not numeric are skipped, so a
                                    // scale row never collides with the base row.
                                    if (cQty != 0)
                                        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPriceMatrix (MatrixID, PriceGroupProduct, PriceGroupCustomer, Quantity, Price) VALUES (" + RecordID.glGetNextRecordID(oClientInfo, "tdPriceMatrix").ToString() + ", " + sPriceGroup.gs2Sql() + ", " + sPriceGroupOther.gs2Sql() + ", " + DataTypeFunctions.Str(cQty) + ", " + DataTypeFunctions.Str(cPrice) + ")");
                                }
                            }
                        }

                    }
                }
            }

            // All rows are committed together, and the commit result is returned.
            return (oClientInfo.oDataConn.gbCommitTrans(oClientInfo));
        }
    }
}
