using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Main;

using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
    public sealed class TaskDelete : ISysEvents2
    {
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
        }

        /// <summary>
        /// Eintrag in Queue-Tabelle wenn Task gelöscht worden ist.
        /// </summary>
        /// <param name="oClientInfo">Client Infos</param>
        /// <param name="sPublisher">Publisher (Fremdschlüsselfeldname der Datenverbindung)</param>
        /// <param name="sEventName">Event Name</param>
        /// <param name="sParams">Params in der Form PropName1=Value1Sep; PropName2=Value2Sep; ...;</param>
        /// <param name="sMsg">Output Message der Validierung / Fehlermeldung</param>
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            // Nothing is queued unless task connections exist, so deletions without any connection
            // leave the queue untouched.
            if (ExchangeMethods.gbHasTaskConnections(oClientInfo))
            {
                // oParam must be a DynamicObject; any other type throws an invalid cast here.
                DynamicObject oData = (DynamicObject)oParam;
                int lTaskID = oData.get_lProp("TaskID");
                // A TaskID of zero is treated as no task and is skipped.
                if (lTaskID != 0)
                    TaskMethods.gbMarkForDeleting(oClientInfo, lTaskID);
            }
        }
    }
}
