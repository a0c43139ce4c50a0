using System;

using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

using dorrador.BusinessTasks.Stock.StockMain;
using dorrador.BusinessTasks.Stock.StockVariants;

namespace dorrador.BusinessTasks.PPS.PPSOrderTools
{
    /// <summary>
    /// Serverprozess fuer eine Materialbereitstellung
    /// interface
    /// </summary>
    public class ServerProcessCommissionBatchStockBooking : IServerProcess
    {
        /// <summary>
        /// Both the stock session and each of its positions are booked with this movement type.
        /// </summary>
        const int STOCKMOVEMENTTYPE_PPS_TRANSFER = 20;

        /// <summary>
        /// Set by mlSaveMovement when the physical booking of the last position did not succeed.
        /// </summary>
        private bool mbBookingFailed;

        /// <summary>
        /// Einen Stapelvorgang schliessen
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">die in bOpenServerProcess() gegebenen Parameter</param>
        /// <param name="oParams">die in bOpenBatch() gegebenen Parameter (DynamicObject)</param>
        /// <returns>Erfolg</returns>
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        /// <summary>
        /// Einen Serverprozess schliessen
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">die in bOpenServerProcess() gegebenen Parameter</param>
        /// <param name="bCancel">Abbruch?</param>
        /// <returns>Erfolg</returns>
        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            // Verarbeitungsvermerk
            DataMethods2.glDBUpdate(oClientInfo, "tdPPSCommissionBatches",
                                        "ProcessedDate=" + DateTime.Now.gs2Sql(true) + ",ProcessedUser=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql(),
                                        "CommissionBatchID=" + sParams.glCInt().ToString());

            return true;
        }

        /// <summary>
        /// Holt die Elemente der Warteschlange
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">die in bOpenServerProcess() gegebenen Parameter</param>
        /// <param name="sItemList">Row der Elemente (Semikolon-getrennte DB-Feld-Werte für Primary Key)</param>
        /// <returns>Erfolg</returns>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            Recordset rs;
            FastString oBuffer = new FastString();

            bool bFirst = true;

            sItemList = "";

            // Each batch position becomes one queue item. The IDs are joined with semicolons, and
            // an empty batch yields an empty list.
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "DISTINCT CommissionBatchPosID", "tdPPSCommissionBatchPos", "CommissionBatchID=" + sParams.glCInt().ToString(), "", "");

            while (!rs.EOF)
            {
                if (!bFirst)
                    oBuffer.bAppend(";");
                else
                    bFirst = false;

                oBuffer.bAppend(rs[0].lValue);

                rs.MoveNext();
            }

            sItemList = oBuffer.sString;

            return true;
        }

        /// <summary>
        /// Einen Stapelvorgang eröffnen
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">die in bOpenServerProcess() gegebenen Parameter</param>
        /// <param name="oParams">die in bOpenBatch() gegebenen Parameter (DynamicObject)</param>
        /// <returns>Erfolg</returns>
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            int lStockSessionID;

            // The stock session created in bOpenServerProcess is read back and handed to
            // bProcessItem through oParams.
            lStockSessionID = DataMethods.glGetDBValue(oClientInfo, "StockSessionID", "tdPPSCommissionBatches", "CommissionBatchID=" + sParams.glCInt().ToString()); ;

            oParams.set_Prop("StockSessionID", lStockSessionID);

            return true;
        }

        /// <summary>
        /// Einen Serverprozess öffnen
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">Eventuelle Parameter für den Serverprozess</param>
        /// <returns>Erfolg</returns>
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            // Darf die Materialbereitstellung nicht schon gebucht worden sein

            int lStockSessionID;
            string sSessionDesc;
            StockSession oStockSession;

            // A nonzero StockSessionID marks the batch as already booked. This blocks a second
            // booking of the same batch.
            lStockSessionID = DataMethods.glGetDBValue(oClientInfo, "StockSessionID", "tdPPSCommissionBatches", "CommissionBatchID=" + sParams.glCInt().ToString()); ;

            if (lStockSessionID != 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Diese Materialbereitstellung wurde schon gebucht"));
                return false;
            }

            sSessionDesc = DataMethods.gsGetDBValue(oClientInfo, "CommissionBatchDesc", "tdPPSCommissionBatches", "CommissionBatchID=" + sParams.glCInt().ToString(), "");

            oStockSession = new StockSession();
            oStockSession.bInit(oClientInfo);

            oStockSession.oProperties.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
            oStockSession.oProperties.set_Prop("SessionDesc", sSessionDesc);
            oStockSession.oProperties.set_Prop("EditDate", oClientInfo.oClientProperties.dtBookingDate);
            oStockSession.oProperties.set_Prop("MovementDate", DateTime.Now);
            // ProcessMode 0 and ReadOnly 0 leave the session editable. Each position is then
            // booked physically in mlSaveMovement.
            oStockSession.oProperties.set_Prop("ProcessMode", 0);
            oStockSession.oProperties.set_Prop("Username", oClientInfo.oClientProperties.sCurrentUser);
            oStockSession.oProperties.set_Prop("MovementType", STOCKMOVEMENTTYPE_PPS_TRANSFER);
            oStockSession.oProperties.set_Prop("ReadOnly", 0);
            oStockSession.bSave(oClientInfo);

            // Linking the session ID to the batch is what makes the check above reject any later
            // run.
            DataMethods2.glDBUpdate(oClientInfo, "tdPPSCommissionBatches", "StockSessionID=" + oStockSession.oProperties.get_lProp("SessionID", 0).ToString(), "CommissionBatchID=" + sParams.glCInt().ToString()); ;

            return true;
        }

        /// <summary>
        /// Elemente prozessieren
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">die für den gesamten Serverprozess Globalen Parameter</param>
        /// <param name="oParams">die in bOpenBatch() gegebenen Parameter (DynamicObject)</param>
        /// <param name="sItemID">Die im Element "Item" enthaltene zu prozessierende Table-Item</param>
        /// <returns>Erfolg</returns>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            Recordset rs;
            int lPosID, lStockPosID;
            int lStockSessionID;
            string sProductInfo = "";

            lPosID = sItemID.glCInt();

            lStockSessionID = oParams.get_lProp("StockSessionID", 0);

            rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPPSCommissionBatchPos", "CommissionBatchPosID=" + lPosID.ToString());

            // A position that no longer exists is skipped without error, so the batch can
            // continue.
            if (rs.EOF)
                return true;

            sProductInfo = rs["ProductInfo"].sValue;

            // ProductInfo is variant XML with lots or serial numbers. QuantitySelected is set to
            // the sum of all variant quantities before the XML is passed on to the stock position.
            if (!string.IsNullOrEmpty(sProductInfo)) //hier stehen Chargen und Seriennummern drin?
            {
                VariantInfo oVariantInfo = new VariantInfo();
                decimal cQuantitySelected;
                cQuantitySelected = 0;
                oVariantInfo.bSetXml(sProductInfo);
                // A serial number counts as 1, while a lot can carry more. Example: lots of 3 and
                // 2 give QuantitySelected 5.
                foreach (VariantInfoPos variantPos in oVariantInfo.VariantPositions) //bei Serialnummern ist die Menge 1, bei Chargen kann aber auch mehr stehen
                    cQuantitySelected = cQuantitySelected + variantPos.cQuantity;
                oVariantInfo.oMember.set_Prop("QuantitySelected", cQuantitySelected);
                sProductInfo = oVariantInfo.sXML(false);
            }

            lStockPosID = mlSaveMovement(oClientInfo, lStockSessionID, rs["ProductID"].lValue, sProductInfo, rs["SourceWarehouseID"].lValue, rs["TargetWarehouseID"].lValue, rs["Quantity"].cValue, rs["Unit"].sValue, lPosID);

            // The stock position ID is written back, linking each batch position to its movement.
            DataMethods2.glDBUpdate(oClientInfo, "tdPPSCommissionBatchPos",
                                        "StockPosID=" + lStockPosID.ToString(),
                                        "CommissionBatchPosID=" + lPosID.ToString());
            return !mbBookingFailed;
        }

        private int mlSaveMovement(ClientInfo oclientinfo, int lStockSessionID, int lProductID, string sVariantInfo, int lSourceWarehouseID, int lTargetWarehouseID, decimal cQuantity, string sUnit, int lCommissionPosID)
        {
            StockSessionPos oPos = new StockSessionPos();

            oPos.oProperties.set_Prop("SessionID", lStockSessionID);
            oPos.oProperties.set_Prop("DivisionNr", oclientinfo.oClientProperties.lDivisionNr);
            oPos.oProperties.set_Prop("ProductID", lProductID); 
            oPos.oProperties.set_Prop("TargetWarehouseID", lTargetWarehouseID); 
            oPos.oProperties.set_Prop("SourceWarehouseID", lSourceWarehouseID); 
            oPos.oProperties.set_Prop("Quantity", cQuantity);
            oPos.oProperties.set_Prop("Unit", sUnit); 
            oPos.oProperties.set_Prop("ProductInfo", sVariantInfo);
            oPos.oProperties.set_Prop("MovementType", STOCKMOVEMENTTYPE_PPS_TRANSFER); 
            oPos.oProperties.set_Prop("EditDate", DateTime.Now);
            oPos.oProperties.set_Prop("MovementDate", DateTime.Now); 
            // ReferenceInfo and ReferenceEntity tie the stock position back to the commission
            // batch position.
            oPos.oProperties.set_Prop("ReferenceInfo", lCommissionPosID);
            oPos.oProperties.set_Prop("ReferenceEntity", "PPSCommissionPos");
            oPos.oProperties.set_Prop("PosState", 0);
            oPos.bSave(oclientinfo);

            // The ID is read right after bSave and before the physical booking, so it is returned
            // even if that booking throws.
            int sPosID = oPos.oProperties.get_lProp("PosID", 0);

            mbBookingFailed = false;

            try
            {
                // This books the position physically. A failure is recorded, the position stays
                // saved and the caller still gets its ID.
                if (!oPos.bSavePositionDirect(oclientinfo, lStockSessionID, dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockProcessModes.lPhysical))
                    mbBookingFailed = true;
            }
            catch (Exception ex)
            {
                oclientinfo.oErrors.bAdd(ex.Message);
                mbBookingFailed = true;
            }

            return sPosID;
        }
    }
}
