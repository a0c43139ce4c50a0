/*
 * Handles attribute deletion for the EntityDelete publisher. OnInfo warns when the attribute
 * column still holds values, and OnBefore cancels when the DeleteLock flag in tdAttributes is set;
 * otherwise it removes the definition rows, the column and the list-view settings through
 * gbDeleteAttributeField. OnAfter does nothing.
 */
using System.Collections.Generic;
using dorrador.Sys.Main;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.Attributes
{
    public class DeleteAttribute : ISysEvents
    {
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
        {
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bCancel, ref string sMsg)
        {
            // sParams carries the attribute name.
            if (sPublisher != "EntityDelete" || sEventName != "Attributes") return;
            string sParam = sParams;

            // The lock lookup uses the name as passed, without normalization; a missing row yields
            // false and deletion proceeds.
            if (DataMethods.gbGetDBValue(oClientInfo, "DeleteLock", "tdAttributes", "AttributeName=" + sParam.gs2Sql()
                                    ,false, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                sMsg = Dictionary.gsTranslate(oClientInfo, "Das Kennzeichen kann nicht gelöscht werden, da es mit einer internen Lösch-Sperre versehen wurde.");
                bCancel = true;
            }
            else
                AttributeFields.gbDeleteAttributeField(oClientInfo, sParam, true, true);
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg)
        {
            string sCol;
            bool bExists = false;
            if (sPublisher != "EntityDelete" || sEventName != "Attributes") return;

            sCol = "Attr_" + AttributeFields.gsGetAttributeName(sParams);

            // Any lookup failure, such as a column that does not exist, leaves bExists false and
            // no warning is given.
            try { bExists = DataMethods.gbDBExists(oClientInfo, sCol, "tdAttributeValues", sCol + " is not null", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData); }
            catch { }

            if (bExists)
                sMsg = Dictionary.gsTranslate(oClientInfo, "Für das Kennzeichen existieren noch Werte, möchten Sie es dennoch löschen?");
        }
    }
}
