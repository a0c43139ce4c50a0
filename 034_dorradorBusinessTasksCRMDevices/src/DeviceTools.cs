/*
 * Static helpers that turn serial numbers stored in tdSerialNumbers into device rows in tdDevices
 * and find those devices again. A dimension counts as a device dimension when its IsDevice flag is
 * set. The lookups join serial numbers to devices on product and on serial number equal to device
 * number, limited to such dimensions. glCreateDevice checks the dimension, an optional skip
 * setting and an existing device before it inserts a new device, marks the serial number group
 * used and raises an after-event. glCreateDeviceBySerialNumber passes the first matching
 * serial-number row to glCreateDevice, and glAssignPartToDevice records one part assignment row.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.CRM.Devices
{
    public class DeviceTools
    {

        /// <summary>
        /// Liefert true, wenn das angegebene Merkmal ein Merkmal ist, das Geräte zugeordnet werden soll
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lDimensionID"></param>
        /// <returns></returns>
        public static bool gbIsDeviceDimension(ClientInfo oClientInfo, Int32 lDimensionID)
        {
            // Defaults to false, so an unknown dimension ID is treated as not a device dimension.
            return DataMethods.gbGetDBValue(oClientInfo, "IsDevice", "tdDimensions", "DimensionID=" + lDimensionID.ToString(),false,PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        /// <summary>
        /// Liefert alle Dimensionen eines Artikels welche als Geräte Merkmal markiert sind
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lProductID"></param>
        /// <returns></returns>
        public static List<Int32> glstDeviceDimensions(ClientInfo oClientInfo, Int32 lProductID)
        {
            List<Int32> ls = new List<Int32>();
            // The join keeps only dimensions with IsDevice=-1, the same value this code writes for
            // a set flag (IsUsed=-1 below). DISTINCT lists each dimension once, and ISNULL makes
            // product ID 0 also match rows without a product.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "DISTINCT pd.DimensionID", "tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID=d.DimensionID AND d.IsDevice=-1", "ISNULL(ProductID,0)=" + lProductID.ToString());
            // If there are no rows, the loop never runs and an empty list is returned.
            while (!rs.EOF)
            {
                ls.Add(rs["DimensionID"].lValue);
                rs.MoveNext();
            }
            return ls;
        }


        

                        

        /// <summary>
        /// Liefert die DeviceID, wenn für diesen IdentGroup bereits ein Gerät existiert. eine 0 wenn Fehler
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lProductID"></param>
        /// <param name="lDimensionID"></param>
        /// <param name="lIdentGroup"></param>
        /// <returns></returns>
        public static int glGetDeviceIDByIdentGroup(ClientInfo oClientInfo, Int32 lProductID, Int32 lDimensionID, Int32 lIdentGroup)
        {
            try
            {
                // Returns the default 0 when no joined row matches. Because a caught exception
                // also returns 0, callers cannot tell "no device" from a failed query.
                Int32 lDeviceID = DataMethods.glGetDBValue(oClientInfo, "d.DeviceID",
                    "tdSerialNumbers sn INNER JOIN tdDimensions dim ON sn.DimensionID=dim.DimensionID AND dim.IsDevice=-1 INNER JOIN tdDevices d ON sn.ProductID=d.ProductID AND sn.SerialNumber=d.DeviceNumber",
                    "sn.IdentGroup=" + lIdentGroup.ToString() + " AND sn.ProductID=" + lProductID.ToString() + " AND sn.DimensionID=" + lDimensionID.ToString(),
                    0,PublicEnums.wfEnumDataSources.wfDataSourceData);
                return lDeviceID;
            }
            catch (Exception ex)
            {
                // The exception is logged with the search keys and then swallowed, so callers only
                // see 0.
                oClientInfo.LogSysEvent("DeviceTools.glGetDeviceIDByIdentGroup(): IdentGroup=" + lIdentGroup.ToString() + ", ProductID=" + lProductID.ToString() + ", DimensionID=" + lDimensionID.ToString() + StringFunctions.vbCrLf() + ex.Message + StringFunctions.vbCrLf() + ex.ToString());
                return 0;
            }

        }

        /// <summary>
        /// Liefert die DeviceID wenn bereits ein Gerät für die SeriennNummer existiert. 0 wenn kein Gerät existiert.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lProductID"></param>
        /// <param name="lDimensionID"></param>
        /// <param name="sSerialNumber"></param>
        /// <returns></returns>
        public static int glGetDeviceIDBySerialNumber(ClientInfo oClientInfo, Int32 lProductID, Int32 lDimensionID, string sSerialNumber)
        {
            try
            {
                // Same join as the identgroup lookup, but filtered by the serial number text,
                // which gsStr2Sql quotes for SQL.
                Int32 lDeviceID = DataMethods.glGetDBValue(oClientInfo, "d.DeviceID",
                    "tdSerialNumbers sn INNER JOIN tdDimensions dim ON sn.DimensionID=dim.DimensionID AND dim.IsDevice=-1 INNER JOIN tdDevices d ON sn.ProductID=d.ProductID AND sn.SerialNumber=d.DeviceNumber",
                    "sn.SerialNumber=" + DataTools.gsStr2Sql(sSerialNumber) + " AND sn.ProductID=" + lProductID.ToString() + " AND sn.DimensionID=" + lDimensionID.ToString(), 
                    0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                return lDeviceID;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("DeviceTools.glGetDeviceIDBySerialNumber(): SerialNumber=" + DataTools.gsStr2Sql(sSerialNumber) + ", ProductID=" + lProductID.ToString() + ", DimensionID=" + lDimensionID.ToString() + StringFunctions.vbCrLf() + ex.Message + StringFunctions.vbCrLf() + ex.ToString());
                return 0;
            }

        }
        /// <summary>
        /// Erzeugt ein Gerät aus den angegebenen Parametern. Gibt 0 oder -1 wenn nichts zu tun ist oder bei Fehler zurück
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lIdentGroup"></param>
        /// <param name="lProductID"></param>
        /// <param name="lVariantID"></param>
        /// <param name="lDimensionID"></param>
        /// <param name="sSerialNumber"></param>
        /// <returns></returns>
        public static int glCreateDevice(ClientInfo oClientInfo, Int32 lIdentGroup, Int32 lProductID, Int32 lVariantID, Int32 lDimensionID, string sSerialNumber)
        {
            try
            {
                // A non-device dimension returns 0, which means nothing to do.
                if (!gbIsDeviceDimension(oClientInfo, lDimensionID)) return 0;
                // The client setting key combines product, dimension and variant. For example,
                // product 12, dimension 3 and variant 7 give SerialSkipCreateDevice_12_3_7, and a
                // value of "skip" in any letter case stops creation with 0.
                string sSkipCreate = ClientValues.gsGetClientValue(oClientInfo, "SerialSkipCreateDevice_" + lProductID.ToString() + "_" + lDimensionID.ToString() +"_"+lVariantID.ToString(),"");
                if (sSkipCreate.ToUpper() == "SKIP") return 0;

                // An existing device ID is returned unchanged, so repeated calls for the same
                // serial number do not add rows. A lookup error yields 0 and leads on to the
                // insert.
                Int32 lDeviceID = glGetDeviceIDBySerialNumber(oClientInfo, lProductID, lDimensionID, sSerialNumber);
                if (lDeviceID > 0) return lDeviceID;
                // The new ID is reserved through RecordID before the insert and becomes the
                // method's return value.
                lDeviceID = RecordID.glGetNextRecordID(oClientInfo, "tdDevices");
                string sSQL;
                // The new device is stored as active (InActive 0), stamped with the local current
                // time and the current user.
                sSQL = "INSERT INTO tdDevices (DeviceID, DeviceNumber, ProductID, DimensionID, InActive, CreationDate, CreationUser) VALUES ("
                    + "" + lDeviceID.ToString() + ", " + DataTools.gsStr2Sql(sSerialNumber) + ", " + lProductID.ToString() + ", " + lDimensionID.ToString() + ", 0, "
                    + DataTools.gsDateTime2Sql(DateTime.Now) + ", " + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + ")";
                // The update that follows marks every serial-number row of this identgroup,
                // product, variant and dimension as used, without filtering on the serial number
                // itself.
                DataMethods2.glDBExecute(oClientInfo, sSQL);
                //Seriennummer in tdSerialNumbers als "verwendet" markieren
                DataMethods2.glDBUpdate(oClientInfo, "tdSerialNumbers", "IsUsed=-1", "IdentGroup=" + lIdentGroup.ToString() + " AND ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString()+ " AND DimensionID=" + lDimensionID.ToString() );
                // The event is raised only after the insert and the update, so handlers can read
                // the new device by the DeviceID passed here.
                DynamicObject doParams = new DynamicObject();
                doParams.set_Prop("DeviceID", lDeviceID);
                Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "CRMDevicesDeviceTools", "CreateDevice", "", doParams);
                return lDeviceID;
            }
            catch(Exception ex)
            {
                // Any exception returns -1, which separates a failure from the 0 of "nothing to
                // do".
                oClientInfo.LogSysEvent("DeviceTools.gbCreateDevice(): " + ex.Message + StringFunctions.vbCrLf() + ex.ToString());
                return -1;                
            }
        }

        /// <summary>
        /// Die angegebene SerienNummer anlegen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lIdentGroup"></param>
        /// <param name="lProductID"></param>
        /// <param name="lDimensionID"></param>
        /// <returns></returns>
        public static int glCreateDeviceBySerialNumber(ClientInfo oClientInfo, Int32 lProductID, Int32 lIdentGroup, Int32 lDimensionID)
        {
            // The parameter order (product, identgroup, dimension) differs from glCreateDevice,
            // and only the first returned row is used.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "VariantID, DimensionID, SerialNumber","tdSerialNumbers","ProductID=" + lProductID.ToString() + " AND IdentGroup=" + lIdentGroup.ToString() + " AND DimensionID=" + lDimensionID.ToString());
           
            // When no serial number exists for these keys, 0 is returned and glCreateDevice is not
            // called.
            if (rs.EOF) return 0;
            return glCreateDevice(oClientInfo, lIdentGroup, lProductID, rs["VariantID"].lValue, rs["DimensionID"].lValue, rs["SerialNumber"].sValue);
        }

        /// <summary>
        /// Kopiert in dieser Methode die Part-Daten in die Abbildungstabelle tdDevicePartAssignments
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lDeviceID"></param>
        /// <param name="lProductID"></param>
        /// <param name="lVariantID"></param>
        /// <param name="lIdentGroup"></param>
        /// <param name="cQuantity"></param>
        /// <param name="dtDateAdd"></param>
        /// <returns></returns>
        public static int glAssignPartToDevice(ClientInfo oClientInfo, Int32 lDeviceID, Int32 lProductID, Int32 lVariantID, Int32 lIdentGroup, decimal cQuantity, DateTime dtDateAdd)
        {
            // There is no try block and no check that the device exists, so database exceptions
            // reach the caller. The assignment ID is reserved first and returned after the insert.
            Int32 lAssignID = RecordID.glGetNextRecordID(oClientInfo, "tdDevicePartAssignments");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDevicePartAssignments (AssignmentID,DeviceID,ProductID,VariantID,IdentGroup,Quantity,DateAdd,CreationUser) VALUES ("
                +lAssignID.ToString() +", " 
                +lDeviceID.ToString()+", "
                +lProductID .ToString()+"," 
                +lVariantID .ToString()+"," 
                +lIdentGroup .ToString()+"," 
                +cQuantity .gs2Sql()+"," 
                +DataTools.gsDateTime2Sql(dtDateAdd)+"," 
                +oClientInfo.oClientProperties.sCurrentUser.gs2Sql()+")");
            return lAssignID;
        }
    }
}
