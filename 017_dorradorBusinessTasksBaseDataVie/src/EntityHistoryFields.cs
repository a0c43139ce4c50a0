/*
 * Fills the EntitySearchHistory_SearchDesc column of every loaded row with a description fetched
 * by the row's PK_EntitySearchHistory key. Only OnAfter does work, and only when that column is in
 * the recordset; a missing recordset is logged and reported through bError.
 */
using dorrador.Sys;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Base.General;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
    public class EntityHistoryFields : ISysEvents2
    {
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
        }

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            dorrador.Sys.DataViews.DataView oDataView;
            bool bFound = false;

            oDataView = (dorrador.Sys.DataViews.DataView)oParam;

            if (oDataView.rsData == null)
            {
                sMsg = "wfBaseDataViews.EntityHistoryFields: Error rsData is nothing";
                oClientInfo.LogSysEvent(sMsg);
                bError = true;
                return;
            }

            foreach (Sys.Data.Field oField in oDataView.rsData.Fields)
            {
                if (oField.Name == "EntitySearchHistory_SearchDesc")
                {
                    bFound = true;
                }
            }
            // Recordsets without the column return here, leaving bError as passed in.
            if (bFound == false)
            {
                return;
            }

            while (oDataView.rsData.EOF == false)
            {
                string sSearchDesc;
                int lID = oDataView.rsData.get_Item("PK_EntitySearchHistory").lValue;

                // Each row costs one lookup, and the description replaces whatever the query
                // loaded into the column.
                sSearchDesc = BaseTools.gsGetSearchDesc(oClientInfo, lID);
                oDataView.rsData.get_Item("EntitySearchHistory_SearchDesc").Value = sSearchDesc;
                oDataView.rsData.MoveNext();
            }

            // Rewinds so later readers start at the first row.
            oDataView.rsData.MoveFirst();

            bError = false;
            sMsg = "";

        }



    }
}
