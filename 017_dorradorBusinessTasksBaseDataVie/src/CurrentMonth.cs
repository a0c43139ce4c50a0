/*
 * Fills a per-client temporary table with one row per day of a month so that a CurrentMonth view
 * can list every day. OnBefore only acts when the view contains a CurrentMonth table. It clears
 * the client's earlier rows for that view and restricts the view to the client's own rows.
 */
using System;
using System.Data;

using dorrador.Sys;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
    public class CurrentMonth : ISysEvents2
    {
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            dorrador.Sys.DataViews.DataView oDataView;
            string sSql;
            bool bCurrentMonthView = false;
            int lDay;
            System.DateTime dtDateTo;
            int lDaysInMonth;
            int lStartDay;
            int lTempID = 0;

            oDataView = (dorrador.Sys.DataViews.DataView)oParam;


            foreach (dorrador.Sys.DataViews.DataViewTable oDataViewTable in oDataView.DataViewTables)
            {
                if (oDataViewTable.sDataViewName == "CurrentMonth") { bCurrentMonthView = true; }
            }
            if (!bCurrentMonthView)
            {
                bCancel = false;
                sMsg = "";
                return;
            }

            // CurrentDay shifts the reference day away from today; 0 means the month containing
            // today.
            lDay = oDataView.oUserMembers.get_lProp("CurrentDay", 0);

            dtDateTo = System.DateTime.Today.AddDays(lDay);
            lDaysInMonth = System.DateTime.DaysInMonth(dtDateTo.Year, dtDateTo.Month);

            oDataView.bAddAdditionalClauseField(oClientInfo, "CurrentMonth.ClientID" , oClientInfo.sClientID);

            // Removes earlier rows first, so repeated runs do not add duplicates.
            DataMethods2.glDBDelete(oClientInfo, "tsDataViewTemp", "ClientID=" + DataTools.gsStr2Sql(oClientInfo.sClientID) +
                                                        " AND DataViewName=" + DataTools.gsStr2Sql("CurrentMonth"));

            // TempID is each day's offset from today and ViewOrder counts upward from 1. For
            // example, lDay 0 on the 10th of a 30-day month runs i from -9 to 20, giving 30 rows
            // where -9 is the 1st and 0 is today.
            lStartDay = lDay - dtDateTo.Day + lDaysInMonth;

            for (int i = (lDay - dtDateTo.Day + 1); i <= lStartDay; i++)
            {
                lTempID++;
                sSql = "INSERT tsDataViewTemp (ClientID, TempID, DataViewName,ViewOrder) VALUES($1$,$2$,$3$,$4$)";
                sSql = StringFunctions.Replace(sSql, "$1$", DataTools.gsStr2Sql(oClientInfo.sClientID));
                sSql = StringFunctions.Replace(sSql, "$2$", i);
                sSql = StringFunctions.Replace(sSql, "$3$", DataTools.gsStr2Sql("CurrentMonth"));
                sSql = StringFunctions.Replace(sSql, "$4$", lTempID);
                DataMethods2.glDBExecute(oClientInfo, sSql);
            }


            bCancel = false;
            sMsg = "";
        }

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
        }



    }
}
