/*
 * Fills the SalesOrderPosTemp data view with the positions of one sales order. It does this in two
 * handler calls that run around the view's query. OnBefore works out the order ID and loads that
 * order. It then writes one tsDataViewTemp row for the current client for each position of type 1,
 * and puts the loaded order into the session cache. The view's query returns those rows. OnAfter
 * then takes the cached order back and copies position properties, and after them values from
 * tdSalesOrderMainPos, into each returned row. OnAfter can only find the order if OnBefore has
 * already run in the same session.
 */
using System;

using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.DataViews;

using dorrador.Sys.Tools;
using dorrador.Sys;

using dorrador.BusinessTasks.Sales.Orders;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
    using DataView = dorrador.Sys.DataViews.DataView;

    public class SalesOrderPosTemp : ISysEvents2
    {
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            // oParam must be a DataView, because any other object makes this cast throw.
            DataView oDataView = (DataView)oParam;

            int nOrderID = 0;

            bool bFound = false;

            // The handler acts only when one of the view's tables is SalesOrderPosTemp. Otherwise
            // the view runs unchanged.
            foreach (DataViewTable oDataViewTable in oDataView.DataViewTables)
            {
                if (oDataViewTable.sDataViewName == "SalesOrderPosTemp")
                    bFound = true;
            }
            if (!bFound)
            {
                // DataView nicht überschreiben
                bCancel = false;
                sMsg = "";
                return;
            }

            // nOrderID is still 0 here, so the additional clause fields are always scanned. An
            // OrderID clause on SalesOrderPosTemp supplies the order to load.
            if (nOrderID == 0)
            {
                foreach (AdditionalClauseField oAddClause in oDataView.DataViewAdditionalClauseFields)
                {
                    if (oAddClause.sDataViewName == "SalesOrderPosTemp")
                    {
                        if (oAddClause.sFieldName == "OrderID")
                            nOrderID = DataTypeFunctions.glCInt(oAddClause.sCompareValue);
                        // Every clause field of this view is marked bTempField, whether or not it
                        // is the OrderID clause.
                        oAddClause.bTempField = true;
                    }
                    // The sort field is cleared once for each clause field in the view, including
                    // clauses of other views. With no clause fields it keeps its value.
                    oDataView.sOrderField = "";
                }
            }
            // If there is no OrderID clause, or its value converts to 0, the lowest OrderID in
            // tdSalesOrders is used.
            if (nOrderID == 0)
            {
                nOrderID = DataMethods.glGetDBValue(oClientInfo, "min(OrderID)", "tdSalesOrders", "",
                                                    0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            }

            // Limits the query to rows of the current client, which matches the ClientID written
            // into tsDataViewTemp below.
            oDataView.bAddAdditionalClauseField(oClientInfo, "SalesOrderPosTemp.ClientID", oClientInfo.sClientID);
            SalesOrder oSalesOrder = new SalesOrder();
            oSalesOrder.gbLoad(oClientInfo, nOrderID);

            // Clears this client's earlier temp rows for the view before inserting, so positions
            // of a previously shown order do not appear again.
            DataMethods2.glDBDelete(oClientInfo, "tsDataViewTemp", "ClientID=" + DataTools.gsStr2Sql(oClientInfo.sClientID) + " AND DataViewName=" + DataTools.gsStr2Sql("SalesOrderPosTemp"));

            foreach (SalesOrderPos oSalesOrderPos in oSalesOrder.Positions)
            {
                // Only positions whose PosType is 1 get a temp row. TempID holds the OrderPosID,
                // which OnAfter reads back as PK_SalesOrderPosTemp.
                if (oSalesOrderPos.oMember.get_lProp("PosType") == 1)
                {
                    string sSQL = "INSERT tsDataViewTemp (ClientID, TempID, DataViewName) VALUES($1$,$2$,$3$)";
                    sSQL = StringFunctions.Replace(sSQL, "$1$", DataTools.gsStr2Sql(oClientInfo.sClientID));
                    sSQL = StringFunctions.Replace(sSQL, "$2$", oSalesOrderPos.oMember.get_lProp("OrderPosID"));
                    sSQL = StringFunctions.Replace(sSQL, "$3$", DataTools.gsStr2Sql("SalesOrderPosTemp"));
                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }
            }

            // The whole loaded order is cached under the key SalesOrderPosTemp, so OnAfter can
            // fill the rows without loading it again.
            oClientInfo.oSessionCache.gbSetValue("DataView", "Data", "SalesOrderPosTemp", oSalesOrder);

            bCancel = false;
            sMsg = "";
        }

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            DataView oDataView = (DataView)oParam;

            if (oDataView.rsData == null)
            {
                sMsg = "wfBaseDataViews.SalesOrderPosTemp: Error rsData is nothing";
                oClientInfo.LogSysEvent(sMsg);
                bError = true;
                return;
            }

            SalesOrder oSalesOrder = null;
            // The cache is read under sEventName, so the order is found only when the event name
            // equals SalesOrderPosTemp, the key that OnBefore wrote.
            oSalesOrder = (SalesOrder)oClientInfo.oSessionCache.gvntGetValue("DataView", "Data", sEventName, oSalesOrder);
            if (oSalesOrder == null)
            {
                sMsg = "wfBaseDataViews.SalesOrderPosTemp: Error No SalesOrder";
                oClientInfo.LogSysEvent(sMsg);
                bError = true;
                return;
            }

            // For each returned row, every position of the order is checked, and only the position
            // whose OrderPosID equals the row's key fills it.
            while (!oDataView.rsData.EOF)
            {
                foreach (SalesOrderPos oSalesOrderPos in oSalesOrder.Positions)
                {
                    int nViewPrefixLen;
                    // Only fields named as event name, separator, property name are filled. For
                    // example, SalesOrderPosTemp_Quantity has a prefix of length 17, so the
                    // property name Quantity is read from character 19 on.
                    nViewPrefixLen = StringFunctions.Len(sEventName);

                    int nMainPosID = 0;
                    nMainPosID = oSalesOrderPos.oMember.get_lProp("MainPosID");

                    if (oSalesOrderPos.oMember.get_lProp("OrderPosID") == oDataView.rsData.get_Item("PK_SalesOrderPosTemp").lValue)
                    {
                        // Felder des Hauptartikels einfüllen
                        foreach (Field oDVField in oDataView.rsData.Fields)
                        {
                            DataTypeFunctions.wfEnumDataTypes dtype;
                            dtype = oDVField.Type;
                            // The prefix comparison ignores case. Fields of other tables in the
                            // row are left alone.
                            if (StringFunctions.UCase(StringFunctions.Left(oDVField.Name, nViewPrefixLen)) ==
                                StringFunctions.UCase(sEventName))
                            {
                                // Fields of any type other than these four keep the value the
                                // query returned.
                                switch (dtype)
                                {
                                    case DataTypeFunctions.wfEnumDataTypes.wfDataTypeDateTime:
                                        oDVField.Value = oSalesOrderPos.oMember.get_dtProp(StringFunctions.Mid(oDVField.Name, nViewPrefixLen + 2), new DateTime(0));
                                        break;
                                    case DataTypeFunctions.wfEnumDataTypes.wfDataTypeInt:
                                        oDVField.Value = oSalesOrderPos.oMember.get_lProp(StringFunctions.Mid(oDVField.Name, nViewPrefixLen + 2));
                                        break;
                                    case DataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber:
                                        oDVField.Value = oSalesOrderPos.oMember.get_cProp(StringFunctions.Mid(oDVField.Name, nViewPrefixLen + 2));
                                        break;
                                    case DataTypeFunctions.wfEnumDataTypes.wfDataTypeString:
                                        oDVField.Value = oSalesOrderPos.oMember.get_sProp(StringFunctions.Mid(oDVField.Name, nViewPrefixLen + 2));
                                        break;
                                }
                            }
                        }

                        Recordset rs;
                        // The main position record is read after the position values have been
                        // copied. Its columns therefore override those values for fields with the
                        // same name.
                        rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrderMainPos", "MainPositionID=" + nMainPosID, "",
                                                           "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        // If no main position record exists, only the values copied from the
                        // position remain.
                        if (!rs.EOF)
                        {
                            foreach (Field oDVField in oDataView.rsData.Fields)
                            {
                                DataTypeFunctions.wfEnumDataTypes dtype;
                                dtype = oDVField.Type;
                                if (StringFunctions.UCase(StringFunctions.Left(oDVField.Name, nViewPrefixLen)) == 
                                    StringFunctions.UCase(sEventName))
                                {
                                    // A field that has no column of the same name in
                                    // tdSalesOrderMainPos throws here, and it keeps the value
                                    // copied from the position.
                                    try
                                    {
                                        switch (dtype)
                                        {
                                            case DataTypeFunctions.wfEnumDataTypes.wfDataTypeDateTime:
                                                oDVField.Value = rs.get_Fields(StringFunctions.Mid(oDVField.Name, nViewPrefixLen + 2)).dtValue;
                                                break;
                                            case DataTypeFunctions.wfEnumDataTypes.wfDataTypeInt:
                                                oDVField.Value = rs.get_Fields(StringFunctions.Mid(oDVField.Name, nViewPrefixLen + 2)).lValue;
                                                break;
                                            case DataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber:
                                                oDVField.Value = rs.get_Fields(StringFunctions.Mid(oDVField.Name, nViewPrefixLen + 2)).cValue;
                                                break;
                                            case DataTypeFunctions.wfEnumDataTypes.wfDataTypeString:
                                                oDVField.Value = rs.get_Fields(StringFunctions.Mid(oDVField.Name, nViewPrefixLen + 2)).sValue;
                                                break;
                                        }
                                    }
                                    catch (Exception)
                                    {
                                        // Nicht alle Felder werden aus tdSalesOrderMainPos befüllt
                                    }
                                }
                            }
                        }
                    }
                }
                // After this loop the recordset is left at EOF. It is not rewound.
                oDataView.rsData.MoveNext();
            }
            bError = false;
            sMsg = "";
        }
    }
}
