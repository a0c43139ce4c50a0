/*
 * Applies product price changes from an update's XML values, but only when the XML holds a
 * txtXmlMasterPage4 node and names the same record as the update. Parse failures return false,
 * while skipped updates return true. The resolved record ID and raw XML go to PriceListPricesT,
 * and on success the update is flagged for reload.
 */
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.FrontendApp.AspSalesTools;

namespace dorrador.BusinessTasks.Base.Updates.Products
{
	public class ProductPrices : IBaseUpdate
	{
        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            string nProductMerkmalID;
            bool bResult;
            string sRecordID = "";

            XmlDocument oXmlDocument = new XmlDocument();
            if (!oXmlDocument.loadXML(oUpdate.sXmlNewValues))
            {
                oClientInfo.LogSysEvent("UpdateProductPrices: error parsing Values: " + oXmlDocument.parseError.reason);
                return false;
            }
            if (oXmlDocument.documentElement == null)
            {
                oClientInfo.LogSysEvent("UpdateProductPrices: error parsing Values 1: " + oXmlDocument.parseError.reason);
                return false;
            }

            XmlNode oXmlNodeManualPricingActive = oXmlDocument.documentElement.selectSingleNode("//txtXmlMasterPage4");

            // Without this node there are no prices to apply, so the update counts as successful.
            if (oXmlNodeManualPricingActive == null)
                return true;

            try
            {
                // If the record ID node is missing, the dereference throws and sRecordID stays
                // empty.
                sRecordID = oXmlDocument.documentElement.selectSingleNode("//txtXmlMasterPageRecordID4").text;
            }
            catch
            {
            }

            // A mismatch skips the update: for example, an XML ID "12" against an empty update ID.
            if ((sRecordID.bIsNotNullOrEmpty()) || (oUpdate.sRecordID.bIsNotNullOrEmpty()))
            {
                if (sRecordID != oUpdate.sRecordID)
                {
                    return true;
                }
            }

            nProductMerkmalID = oUpdate.sRecordID;
            // The ID is empty for a newly created record, so the new record ID is used.
            if (nProductMerkmalID.bIsNullOrEmpty())
				nProductMerkmalID = oUpdate.sNewRecordID;

            bResult = PriceListPricesT.gbUpdateProductPrices(oClientInfo, DataTypeFunctions.glCInt(nProductMerkmalID), oUpdate.sXmlNewValues);
            if (!bResult)
                return false;

            // Only set after a successful price update.
            oUpdate.bReload = true;
            return true;
        }
    }
}
