/*
 * Handles the after-delete event of the EntityDelete publisher for products by resetting the
 * product's stock lock under the 'Products' key; the before and info events do nothing.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.Updates.General
{
    public class ProductDelete : ISysEvents
    {
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
        {
            if (sPublisher != "EntityDelete")
            {
                sMsg = Dictionary.gsTranslate(oClientInfo,"ChangeLogDelete: Fehlerhafter Publisher") + " " + sPublisher;
                bError = true;
                return;
            }

            // sParams carries the deleted product's ID; an ID of 0 returns with bError untouched.
            int lProductID = DataTypeFunctions.glCInt(sParams);
            if (lProductID == 0)
                return;

            // bError is true exactly when the lock reset fails.
            bError = !Stock.StockLock.StockLock.gbResetLock(oClientInfo, lProductID, "Products");
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
        {
            
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg)
        {
            
        }
    }
}
