/*
 * Cancels an open stock inventory and removes its data. The XML overload reads the chosen
 * inventory id from the cboInventoriesOpen node and hands it to the integer overload. That
 * overload opens a transaction and refuses to cancel once the inventory has a stock session.
 * Otherwise it releases the inventory's stock lock and deletes its rows, committing only when both
 * steps succeed and rolling back on any failure. Callers get an empty string on success, or else a
 * message or error text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockInventory
{
    public class InventoryCancel
    {
        object t1;
        object t2;

        /// <summary>
        /// Any exception while reading the node or converting its text is caught and reported as
        /// generic error text, not thrown.
        /// </summary>
        public string sCancelInventory(ClientInfo oClientinfo, XmlDocument oXML)
        {
            try
            {
                XmlNode oNodeInventoryID;
                int lInventoryId;

                string[] asMessages = { "Sie haben keine Inventur gewählt" };
                // The array is translated in place, so the indexes used below must keep matching
                // the order of the original texts.
                Dictionary.gbTranslateArray(oClientinfo, ref asMessages);

                oNodeInventoryID = oXML.selectSingleNode("//cboInventoriesOpen");
                if (oNodeInventoryID.text.bIsNullOrEmpty())
                {
                    return asMessages[0];
                }

                lInventoryId = DataTypeFunctions.glCInt(oNodeInventoryID.text);

                return this.sCancelInventory(oClientinfo, lInventoryId);

            }
            catch
            {
                return "unbekannter Fehler";
            }
        }

        /// <summary>
        /// Returns an empty string on success. It returns message 0 for a zero id, message 2 when
        /// processing has already started, message 1 when the session lookup fails, or a helper's
        /// own error text.
        /// </summary>
        public string sCancelInventory(ClientInfo oClientinfo, int lInventoryID)
        {
            try
            {
                string sResult;

                string[] asMessages = { "Sie haben keine Inventur gewählt" , "Die gewählte Inventur konnte nicht abgebrochen werden..", "Die Inventur wurde schon angefangen zu verarbeiten und kann nicht mehr abgebrochen werden." };
                Dictionary.gbTranslateArray(oClientinfo, ref asMessages);

                // The zero check comes before the transaction is opened, so an empty selection
                // never touches the database.
                if(lInventoryID == 0)
                {
                    return asMessages[0];
                }

                oClientinfo.oDataConn.gbBeginTrans(oClientinfo);
                try
                {
                    // A nonzero StockSessionID on the inventory header means processing has begun,
                    // so cancelling is refused and the transaction is rolled back.
                    int lSessionID = DataMethods.glGetDBValue(oClientinfo, "StockSessionID", "tdInventory", "InventoryID=" + lInventoryID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if(lSessionID != 0)
                    {
                        oClientinfo.oDataConn.gbRollbackTrans(oClientinfo);
                        return asMessages[2];
                    }

                }
                catch(Exception e)
                {
                    // If this lookup throws, the error is logged, the transaction is rolled back
                    // and the cancel is refused.
                    oClientinfo.LogSysEvent("Inventursession konnte nicht bei der Inventur nicht abgefragt werden. Fehler:" + e.Message);
                    oClientinfo.oDataConn.gbRollbackTrans(oClientinfo);
                    return asMessages[1];
                }

                // The lock is reset before any rows are deleted. Every failure path rolls back, so
                // neither a reset lock nor partially deleted rows survive a failed cancel.
                sResult = msDeleteStockLock(oClientinfo, lInventoryID);
                if(sResult.bIsNotNullOrEmpty())
                {
                    oClientinfo.oDataConn.gbRollbackTrans(oClientinfo);
                    return sResult;
                }

                sResult = msDeleteInventoryPos(oClientinfo, lInventoryID);
                if (sResult.bIsNotNullOrEmpty())
                {
                    oClientinfo.oDataConn.gbRollbackTrans(oClientinfo);
                    return sResult;
                }

                t2 = System.DateTime.Now;

                oClientinfo.oDataConn.gbCommitTrans(oClientinfo);
                return "";
            }
            catch (Exception ex)
            {
                // Unexpected errors in any step roll back the transaction and return the exception
                // message after a fixed prefix.
                oClientinfo.oDataConn.gbRollbackTrans(oClientinfo);
                return "unbekannter Fehler:" + ex.Message;
            }
        }


        /// <summary>
        /// Releases the stock lock kept under this inventory id and the "Inventory" type. It
        /// returns an empty string on success, or logs the exception and returns error text that
        /// the caller passes back.
        /// </summary>
        private string msDeleteStockLock(ClientInfo oClientinfo, int lInventoryID)
        {
            string sResult = "";
            try
            {
                StockLock.StockLock.gbResetLock(oClientinfo, lInventoryID, "Inventory");
                return "";

            }
            catch(Exception ex)
            {
                oClientinfo.LogSysEvent("Fehler bei msDeleteStockLock:" + ex.Message);
                return "Fehler bei msDeleteStockLock:" + sResult;
            }
        }

        /// <summary>
        /// Deletes child rows before parent rows. Serial numbers and variants find their
        /// InventoryID only through joins to tdInventoryPos, so those positions must still exist
        /// when the first two deletes run. Deleting tdInventoryPos earlier would leave them
        /// unreachable.
        /// </summary>
        private string msDeleteInventoryPos(ClientInfo oClientinfo, int lInventoryID)
        {
            try
            {
                DataMethods2.glDBDelete(oClientinfo, "tdInventoryPosSerialNumbers  from tdInventoryPosSerialNumbers inner Join tdInventoryPosVariant  ON tdInventoryPosVariant.PosID = tdInventoryPosSerialNumbers.PosID  AND tdInventoryPosVariant.PosVariantID = tdInventoryPosSerialNumbers.PosVariantID  inner join tdInventoryPos on tdInventoryPosVariant.PosID = tdInventoryPos.PosID", "InventoryID=" + lInventoryID.ToString());

                DataMethods2.glDBDelete(oClientinfo, "tdInventoryPosVariant from tdInventoryPosVariant inner join tdInventoryPos on tdInventoryPosVariant.PosID = tdInventoryPos.PosID", "InventoryID=" + lInventoryID.ToString());

                DataMethods2.glDBDelete(oClientinfo, "tdInventoryPos", "InventoryID=" + lInventoryID.ToString());

                DataMethods2.glDBDelete(oClientinfo, "tdInventory", "InventoryID=" + lInventoryID.ToString());

                return "";
            }
            catch (Exception e)
            {
                oClientinfo.LogSysEvent("Fehler in msDeleteInventoryPos " + e.Message);
                return "Fehler in msDeleteInventoryPos ";
            }
        }
    }
}
