/*
 * Runs a one-time data step at workplace start: every eBay auction row still carrying
 * EbayAuctionID 0 gets a newly allocated record ID, and a general property then records that the
 * step is done. Only OnBefore does any work, and it never sets bCancel.
 */
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using System;

namespace dorrador.BusinessTasks.Sales.Ebay
{
    public class UpdateInfo : ISysEvents
    {

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
        {

        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bCancel, ref string sMsg)
        {
            if (sPublisher == "Workplace" && sEventName == "WorkplaceStart")
            {
                // Version prüfen und Datenbank-Updates durchführen
                int lVersion = GeneralProperties.glGetGeneralProperty(oClientInfo, "UpdateEbayAuction");
                // The property acts as a done-flag: 0 triggers the loop, and setting it to 1
                // afterwards keeps later starts from repeating it.
                if (lVersion == 0)
                {

                    Recordset rsTemp = DataMethods.grsGetDBRecordset(oClientInfo, "ItemID", "tdebayAuctions", "EbayAuctionID=0", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    while (!rsTemp.EOF)
                    {
                        int lEbayAuctionID = RecordID.glGetNextRecordID(oClientInfo, "tdebayAuctions");
                        // The update is keyed by ItemID, so every row sharing that ItemID receives
                        // the number just allocated.
                        DataMethods2.glDBUpdate(oClientInfo, "tdebayAuctions", "EbayAuctionID=" + lEbayAuctionID.ToString(), "ItemID=" + DataTools.gsStr2Sql(rsTemp.get_Item("ItemID").sValue));
                        rsTemp.MoveNext();
                    }
                    GeneralProperties.gbSetGeneralProperty(oClientInfo, "UpdateEbayAuction", 1);

                }
            }


        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg)
        {

        }
    }
}
