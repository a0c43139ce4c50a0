/*
 * Stores a numbered snapshot of a sales order's XML in tdSalesOrderVersions when versioning is
 * switched on for its order type. The order type's SaveVersions flag goes into a parameter object
 * that before-event handlers may change. If the flag ends up false, nothing is written. Otherwise
 * a row is inserted, the XML is attached to it, and an after-event is raised with the new IDs.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.Orders
{
    /// <summary>
    /// Auftragsversionierung
    /// </summary>
    public class SalesOrderVersions
    {
        /// <summary>
        /// Schreibt eine neue Version des Auftrages in die Datenbank
        /// </summary>
        /// <param name="oClientInfo"><see cref="ClientInfo"/></param>
        /// <param name="oOrder">Instanz von <see cref="SalesOrder"/></param>
        /// <returns>true=Speichern ist ok, false=Fehler</returns>
        public static bool gbInserNewVersion(ClientInfo oClientInfo, SalesOrder oOrder)
        {
            bool bSaveVersions;
            int lMaxVersionNumber;
            int lNewVersionNumber;
            int lVerionID;
            string sSql;

            // Falls back to false when the order type has no SaveVersions value, so versioning
            // stays off.
            bSaveVersions = DataMethods.gbGetDBValue(oClientInfo, "SaveVersions", "tdSalesOrderTypes", "OrderType=" + oOrder.oMember.get_lProp("OrderType", 0), false, PublicEnums.wfEnumDataSources.wfDataSourceData);

            DynamicObject oParams = new DynamicObject();
            oParams.set_Prop("Order", oOrder);
            oParams.set_Prop("OrderID", oOrder.lOrderID);
            oParams.set_Prop("SaveVersions", bSaveVersions);

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "InsertNewVersion", "", oParams);
            // The flag is read back because before-event handlers may have switched versioning on
            // or off for this order.
            bSaveVersions = oParams.get_bProp("SaveVersions", false);

            // Skipping is not an error, so the method still reports success.
            if (!bSaveVersions)
                return true;

            lMaxVersionNumber = DataMethods.glGetDBValue(oClientInfo,
                                          "MAX(VersionNumber)",
                                          "tdSalesOrderVersions",
                                          "OrderID=" + oOrder.lOrderID,
                                          0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Numbers run per order, e.g. MAX 3 gives version 4.
            lNewVersionNumber = lMaxVersionNumber + 1;
            lVerionID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderVersions");
            sSql =  "INSERT INTO tdSalesOrderVersions" +
                    "(VersionID, OrderID, VersionNumber, VersionDate, UserName) " +
                    " VALUES(" + lVerionID + "," +
                    oOrder.lOrderID + "," +
                    lNewVersionNumber + "," +
                    DataTools.gsDateTime2Sql(DateTime.Now) + "," +
                    DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) +
                    ")";

            DataMethods2.glDBExecute(oClientInfo, sSql);
            // The XML is written after the INSERT because this update finds the row by its
            // VersionID.
            DataMethods2.gbUpdateMemo(oClientInfo, "tdSalesOrderVersions", "OrderXml", oOrder.sXmlOrder, "VersionID=" + lVerionID);

            // These values let after-event handlers identify the stored version.
            oParams.set_Prop("VersionID", lVerionID);
            oParams.set_Prop("VersionNumber", lNewVersionNumber);

            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "InsertNewVersion", "", oParams);

            return true;
        }
    } // public class SalesOrderVersions
} // namespace dorrador.BusinessTasks.Sales.Orders
