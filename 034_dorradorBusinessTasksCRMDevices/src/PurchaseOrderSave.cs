/*
 * Handles the events around saving a purchase order; only the after-event for a new order does any
 * work. It collects the device ID from the order header and the devices linked to the
 * serial-number groups of every position variant. Each collected device that has no supplier yet
 * then gets the order's supplier. OnBefore and OnInfo do nothing beyond the cast and the error
 * handling.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Purchase.Orders;
using dorrador.Sys.Tools;
namespace dorrador.BusinessTasks.CRM.Devices
{
    //Wird beim Speichern von Bestellungen ausgeführt
    public class PurchaseOrderSave : ISysEvents2
    {

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            // sParams carries the is-new flag as text, and gbCBool converts it.
            Boolean bIsNew = DataTypeFunctions.gbCBool(sParams);
            // The cast sits outside the try block, so an oParam of another type throws to the
            // caller instead of setting bError.
            PurchaseOrder oOrder = (PurchaseOrder)oParam;
            
            try
            {
                if (bIsNew)
                {
                    
                    mSetDeviceSupplier(oClientInfo, oOrder);                                      
                }
                else
                {
                    //Bei Änderung wird nichts gemacht
                }
            }
            catch (Exception e)
            {
                // The error is logged, flagged through bError and appended to sMsg with a leading
                // space, so messages from several handlers stay separated.
                oClientInfo.LogSysEvent("PurchaseOrderSave:" + e.Message);
                bError = true;
                sMsg += " " + e.Message;
            }
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            Boolean bIsNew = DataTypeFunctions.gbCBool(sParams);
            PurchaseOrder oOrder = (PurchaseOrder)oParam;            
            try
            {
                if (bIsNew)
                {  
                }
                else
                {   
                }

            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("PurchaseOrderSave:" + e.Message);
                // A failure here sets bCancel, which the caller uses to stop the save.
                bCancel = true;
                sMsg += " " + e.Message;
            }
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
            
        }


        
        private void mSetDeviceSupplier(ClientInfo oClientInfo, PurchaseOrder oOrder)
        {
            //Neue liste aufbauen in der alle DeviceIDs aufgeführt sind. Gleichzeitig wird diese Liste genutzt um eine Liste ohne dubletten zu haben.
            List<Int32> lstDeviceIDs = new List<Int32>();
            // The header device comes first; its default of 0 stays in the list but is skipped
            // later.
            lstDeviceIDs.Add(oOrder.oMember.get_lProp("DeviceID", 0));

            foreach (PurchaseOrderPos  oPosition in oOrder.Positions)
            {
                Int32 lProductID = oPosition.oMember.get_lProp("ProductID", 0);

                foreach (PurchaseOrderPosVar oVariant in oPosition.Variants)
                {
                    // Each entry in SerialNumbers is converted to an integer identgroup.
                    foreach (Object o in oVariant.SerialNumbers)
                    {
                        Int32 lIdentGroup = DataTypeFunctions.glCInt(o);
                        //Die Funktion ist auf mehrere Merkmale als Geräteunterscheidung Merkmal ausgelegt. Daher hier die Zuordnung.
                        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "DimensionID,SerialNumber","tdSerialNumbers","ProductID=" + lProductID.ToString() + " AND IdentGroup=" + lIdentGroup.ToString());
                        // One identgroup can hold serial numbers for several dimensions, so the
                        // device is looked up once for each dimension row.
                        while (!rs.EOF)
                        {
                            // Returns 0 when no device matches or the lookup fails; 0 is added
                            // only once and is skipped in the update loop.
                            Int32 lDeviceID = DeviceTools.glGetDeviceIDByIdentGroup(oClientInfo, lProductID, rs["DimensionID"].lValue, lIdentGroup);
                            if (!lstDeviceIDs.Contains(lDeviceID))
                            {
                                lstDeviceIDs.Add(lDeviceID);
                            }
                            rs.MoveNext();
                        }
                    }
                }
            }

            

            foreach (Int32 lDeviceID in lstDeviceIDs)
            {
                // Skips the 0 entries left by the missing header device or by lookups that found
                // nothing.
                if (lDeviceID == 0) continue;
                Int32 lSupplierID = DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdDevices", "DeviceID=" + lDeviceID.ToString(),0,dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // A supplier that is already set is kept; only devices whose SupplierID reads as 0
                // get the order's supplier.
                if (lSupplierID > 0) continue;

                // The order's SupplierID defaults to 0, so an order without a supplier writes 0.
                DataMethods2.glDBUpdate(oClientInfo, "tdDevices", "SupplierID=" + oOrder.oMember.get_lProp("SupplierID", 0).ToString(), "DeviceID=" + lDeviceID.ToString());       
            
            }
        }

        
    }
}
