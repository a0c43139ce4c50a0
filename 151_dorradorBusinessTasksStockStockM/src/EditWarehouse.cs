/*
 * Before an edit action on the Warehouses entity runs, the handler reads the record's
 * MainParentID. When the warehouse belongs to a main warehouse, it replaces the edit command with
 * the default edit command of the WarehousesProperties entity, with the record ID put in place of
 * $1. The action, changed or not, is written back into the same parameter object. OnAfter and
 * OnInfo do nothing.
 */
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Stock.StockMain
{
    public class EditWarehouse : ISysEvents2
    {
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            // Gehoert das Lager zu einem Hauptlager, wird die Bearbeitungsaktion auf die Lagereigenschaften umgestellt.

            var oDynParam = (DynamicObject)oParam;
            string sRecordID = oDynParam.get_sProp("RecordID", "");
            string sEntityName = oDynParam.get_sProp("EntityName", "");
            string sMethodAction = oDynParam.get_sProp("MethodAction", "");

            // The comparison is case-sensitive, unlike the event checks in DeleteWarehouse.
            if (sEntityName != "Warehouses")
                return;

            int lWarehouseID = DataTypeFunctions.glCInt(sRecordID);
            // The value defaults to 0 when no row is found, so unknown IDs keep the original
            // action.
            int MainParentID = DataMethods.glGetDBValue(oClientInfo, "MainParentID", "tdWarehouses", "WarehouseID=" + lWarehouseID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (MainParentID != 0)
            {
                // If no DefaultEditCmd is stored, the current action is passed as the default and
                // stays unchanged.
                sMethodAction = DataMethods.gsGetDBValue(oClientInfo, "DefaultEditCmd", "tsEntities", "EntityName='WarehousesProperties'", sMethodAction, PublicEnums.wfEnumDataSources.wfDataSourceData);
                sMethodAction = StringFunctions.Replace(sMethodAction, "$1", sRecordID, true);
            }

            // This is written back even when MainParentID is 0, which leaves the incoming action
            // as it was.
            oDynParam.set_Prop("MethodAction", sMethodAction);
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

    }
}
