using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// Deleting one record of an entity, with the system events "EntityDelete"/entity name
    /// (parameter: the record ID) before and after it, where the clean-up handlers hook in.
    /// </summary>
    public class EntitiesT
    {
        public static bool gbDeleteEntity(ClientInfo oClientInfo, string sEntity, int lRecordID, ref string sMsg)
        {
            string sTable = Entities.gsGetEntityTable(oClientInfo, sEntity);
            if (string.IsNullOrEmpty(sTable))
            {
                sMsg = Dictionary.gsTranslate(oClientInfo, "Unbekannte Entität") + " " + sEntity;
                return false;
            }
            if (!SysEvents.gbRaiseBeforeEvent(oClientInfo, "EntityDelete", sEntity, lRecordID.ToString(), ref sMsg)) return false;
            DataMethods2.glDBDelete(oClientInfo, sTable, Entities.gsGetEntityClause(oClientInfo, sEntity, lRecordID),
                Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            return SysEvents.gbRaiseAfterEvent(oClientInfo, "EntityDelete", sEntity, lRecordID.ToString(), ref sMsg);
        }
    }
}
