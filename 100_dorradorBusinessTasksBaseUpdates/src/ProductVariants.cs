/*
 * Rejects a product variant update when its EAN fails validation. The EAN is read from the new XML
 * values, and checking is enabled by the CheckEAN general property. The actual check is done by
 * ProductMain.gbCheckProductVariantEAN, and a false from it blocks the update.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.Updates.Products
{
    class ProductVariants : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        bool dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate.gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            string sEANNumber = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtEANNumber", "");
            // An empty or absent EAN skips every check, so the update is accepted.
            if (!string.IsNullOrEmpty(sEANNumber))
            {
                bool bEAN = dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "CheckEAN", false, 0, 0);
                if (bEAN)
                {
                    // Two IDs go to the check: the first from the new values' txtProductID field,
                    // the second from the updated record's ID.
                    int product = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtProductID", ""));
                    int productid = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oUpdate.sRecordID);
                    if (!ProductMain.gbCheckProductVariantEAN(oClientInfo, sEANNumber, product, productid))
                        return false;
                }
            }
            return true;
        }
    }
}
