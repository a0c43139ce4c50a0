/*
 * Every member is a one-line forward with no logic of its own, so its behaviour is that of the
 * DataMethods or DataMethods2 call it names. All reads go to DataMethods and default to
 * wfDataSourceData, while the update and execute calls go to DataMethods2 and take no data source.
 */
using dorrador.Sys.Data;
using wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources;

namespace dorrador.Sys.Tools
{
    /// <summary>
    /// The data calls in the extension form the C# parts use (oClientInfo.gsGetDBValue(...),
    /// x.IsNull()); each hands on to DataMethods / DataMethods2.
    /// </summary>
    public static class ClientInfoExtensions
    {
        /// <summary>
        /// True only for a null reference; a database null held as DBNull.Value counts as not null
        /// here, which ToolsExtensions.IsDBNull covers instead.
        /// </summary>
        public static bool IsNull(this object oValue) => oValue == null;

        /// <summary>
        /// The non-PQ reads take the clause as finished SQL text, so any value in it has to be put
        /// into the string by the caller, as InventoryOpen does with "ProductID=" plus a number.
        /// </summary>
        public static int glGetDBValue(this ClientInfo oClientInfo, string sField, string sTable, string sClause = "", int lDefault = 0, wfEnumDataSources nDataSource = wfEnumDataSources.wfDataSourceData)
            => DataMethods.glGetDBValue(oClientInfo, sField, sTable, sClause, lDefault, nDataSource);
        public static string gsGetDBValue(this ClientInfo oClientInfo, string sField, string sTable, string sClause = "", string sDefault = "", wfEnumDataSources nDataSource = wfEnumDataSources.wfDataSourceData)
            => DataMethods.gsGetDBValue(oClientInfo, sField, sTable, sClause, sDefault, nDataSource);
        public static int glGetDBValuePQ(this ClientInfo oClientInfo, string sField, string sTable, string sClause, QueryParams oParams, int lDefault = 0, wfEnumDataSources nDataSource = wfEnumDataSources.wfDataSourceData)
            => DataMethods.glGetDBValuePQ(oClientInfo, sField, sTable, sClause, oParams, lDefault, nDataSource);
        public static string gsGetDBValuePQ(this ClientInfo oClientInfo, string sField, string sTable, string sClause, QueryParams oParams, string sDefault = "", wfEnumDataSources nDataSource = wfEnumDataSources.wfDataSourceData)
            => DataMethods.gsGetDBValuePQ(oClientInfo, sField, sTable, sClause, oParams, sDefault, nDataSource);
        public static bool gbDBExistsPQ(this ClientInfo oClientInfo, string sField, string sTable, string sClause, QueryParams oParams, wfEnumDataSources nDataSource = wfEnumDataSources.wfDataSourceData)
            => DataMethods.gbDBExistsPQ(oClientInfo, sField, sTable, sClause, oParams, nDataSource);
        /// <summary>
        /// Takes the same arguments as gfrsGetFastRecordsetPQ below; the two differ only in the
        /// DataMethods method they call and in returning a Recordset or a FastRecordset.
        /// </summary>
        public static Recordset grsGetDBRecordsetPQ(this ClientInfo oClientInfo, string sFields, string sTable, string sClause, QueryParams oParams, string sGroup = "", string sOrder = "", wfEnumDataSources nDataSource = wfEnumDataSources.wfDataSourceData)
            => DataMethods.grsGetDBRecordsetPQ(oClientInfo, sFields, sTable, sClause, oParams, sGroup, sOrder, nDataSource);
        public static FastRecordset gfrsGetFastRecordsetPQ(this ClientInfo oClientInfo, string sFields, string sTable, string sClause, QueryParams oParams, string sGroup = "", string sOrder = "", wfEnumDataSources nDataSource = wfEnumDataSources.wfDataSourceData)
            => DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, sFields, sTable, sClause, oParams, sGroup, sOrder, nDataSource);
        public static int glDBUpdate(this ClientInfo oClientInfo, string sTable, string sUpdateCmd, string sClause)
            => DataMethods2.glDBUpdate(oClientInfo, sTable, sUpdateCmd, sClause);
        /// <summary>
        /// The command goes to DataMethods2 as given, with neither parameters nor a data source, so
        /// any values in it have to be part of the text.
        /// </summary>
        public static int glDBExecute(this ClientInfo oClientInfo, string sCommand)
            => DataMethods2.glDBExecute(oClientInfo, sCommand);
    }
}
