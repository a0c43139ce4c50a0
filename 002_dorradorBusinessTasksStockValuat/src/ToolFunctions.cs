using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Stock.Valuation.ValuationGroup
{
    /// <summary>The warehouse types (tdWarehouseTypes) a withdrawal may search or must skip.</summary>
    internal static class ToolFunctions
    {
        /// <summary>Comma list of the types that hold stock and are not blocked.</summary>
        public static string gsAutoUseTypes(ClientInfo oClientInfo)
        {
            return msTypes(oClientInfo, "HasStocks<>0 AND Blocked=0");
        }

        /// <summary>Comma list of the blocked types.</summary>
        public static string gsBlockedTypes(ClientInfo oClientInfo)
        {
            return msTypes(oClientInfo, "Blocked<>0");
        }

        private static string msTypes(ClientInfo oClientInfo, string sClause)
        {
            string sTypes = "";
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "WarehouseTypeID", "tdWarehouseTypes", sClause, "", "WarehouseTypeID", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rs.EOF)
            {
                sTypes += (sTypes == "" ? "" : ",") + rs["WarehouseTypeID"].lValue.ToString();
                rs.MoveNext();
            }
            return sTypes;
        }
    }
}
