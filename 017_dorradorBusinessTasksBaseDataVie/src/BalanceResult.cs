/*
 * Prepares and post-processes the balance data view for a financial statement print. OnBefore runs
 * before the query: it reads the print dialog values saved for the client, narrows the query with
 * extra clause fields, asks for the helper columns that OnAfter needs, and stores the dialog
 * values in the session cache. OnAfter then walks the loaded rows, reads those values back from
 * the cache and rewrites the value columns as styled two-decimal text. Both handlers do nothing
 * unless the view contains a table named Balance. OnAfter depends on OnBefore having cached the
 * parameters in the same session.
 */
using System;

using dorrador.Sys;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
    public class BalanceResult : ISysEvents2
    {
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

        /// <summary>
        /// Adjusts the query of a Balance view before it runs; every path that returns normally
        /// clears bCancel, so this handler never stops the query.
        /// </summary>
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            dorrador.Sys.DataViews.DataView oDataView;
            bool bMainValue = false;
            bool bCompareValue = false;
            bool bBalanceView = false;

            string sDialog;
            dorrador.Sys.Xml.XmlDocument oXmlDocumentResponse = new Sys.Xml.XmlDocument();
            dorrador.Sys.Xml.XmlNode oParamNode;
            //Get the Dialog Params XmlNode
            dorrador.Sys.Xml.XmlNode oDlgParams;
            dorrador.Sys.Tools.DynamicObject oParams = new dorrador.Sys.Tools.DynamicObject();

            oDataView = (dorrador.Sys.DataViews.DataView)oParam;

            // Only the view's table names matter here; any table named Balance marks the view as
            // one this handler must change.
            foreach (dorrador.Sys.DataViews.DataViewTable oDataViewTable in oDataView.DataViewTables)
            {
                if (oDataViewTable.sDataViewName == "Balance") { bBalanceView = true; }
            }
            if (!bBalanceView)
            {
                bCancel = false;
                sMsg = "";
                return;
            }


            //Read logged in Values from previous selection in Financial staement print dialog
            sDialog = ClientValues.gsGetClientValue(oClientInfo, "BalancePrintParam", "");

            // The client value holds the XML saved by the print dialog; when it is empty, oParams
            // stays empty and every lookup below falls back to its default.
            if (sDialog.bIsNotNullOrEmpty())
            {
                oXmlDocumentResponse.loadXML(sDialog);
                oDlgParams = oXmlDocumentResponse.selectSingleNode("//DlgParams");

                // The DlgParams content is passed through gsXmlConvertFromDialog, and the
                // resulting document is searched for a Values element whose children are the
                // dialog values.
                sDialog = dorrador.Sys.Xml.XmlFunctions.gsXmlConvertFromDialog(oDlgParams.xml);
                oXmlDocumentResponse.loadXML(sDialog);
                oParamNode = oXmlDocumentResponse.selectSingleNode("//Values");

                // Each child element becomes a property named after the element with its text as
                // value, so a ShowAccounts element sets the ShowAccounts property read below.
                foreach (dorrador.Sys.Xml.XmlNode oNode in oParamNode.childNodes())
                {
                    oParams.set_Prop(oNode.nodeName, oNode.text);
                }

                oXmlDocumentResponse.loadXML(sDialog);
                oParamNode = oXmlDocumentResponse.selectSingleNode("//Values");

                foreach (dorrador.Sys.Xml.XmlNode oNode in oParamNode.childNodes())
                {
                    oParams.set_Prop(oNode.nodeName, oNode.text);
                }
            }

            // A missing or zero ShowAccounts keeps account detail rows out of the result by
            // requiring Balance.IsAccountDetail to be 0.
            if (oParams.get_lProp("ShowAccounts", 0) == 0)
            {
                oDataView.bAddAdditionalClauseField(oClientInfo, "Balance.IsAccountDetail", "0");
            }

            // OnAfter reads this object back under the same three keys, so it is stored before the
            // query runs even when the dialog value was empty.
            oClientInfo.oSessionCache.gbSetValue("Dataview", "Balance", "PrintParam", oParams);

            // Restricts the rows to those stored for the current user.
            oDataView.bAddAdditionalClauseField(oClientInfo, "Balance.UserInitials", oClientInfo.oClientProperties.sCurrentUser);

            foreach (dorrador.Sys.DataViews.DataViewField oDataViewField in oDataView.DataViewFields)
            {
                if (oDataViewField.sFieldName == "MainValue_All") { bMainValue = true; }
                if (oDataViewField.sFieldName == "CompareValue_All") { bCompareValue = true; }
            }

            // OnAfter reads these two columns on every row, so they are added whether or not the
            // view asked for them.
            oDataView.bAddDataFields(oClientInfo, "Balance_IsAccountPartValue");
            oDataView.bAddDataFields(oClientInfo, "Balance_StyleValues");


            // The detail and plain main values are the sources of the MainValue_All column, so
            // they are only added when the view shows it; the compare values below follow the same
            // rule.
            if (bMainValue)
            {
                oDataView.bAddDataFields(oClientInfo, "Balance_MainValueDetail");
                oDataView.bAddDataFields(oClientInfo, "Balance_MainValue");
            }

            if (bCompareValue)
            {
                oDataView.bAddDataFields(oClientInfo, "Balance_CompareValueDetail");
                oDataView.bAddDataFields(oClientInfo, "Balance_CompareValue");
            }

            bCancel = false;
            sMsg = "";
        }

        /// <summary>
        /// Turns the raw balance numbers of each loaded row into styled text, then rewinds the
        /// recordset so later readers start at the first row.
        /// </summary>
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            dorrador.Sys.DataViews.DataView oDataView;
            bool bMainValue = false;
            bool bMainValueField = false;
            bool bCompareValueField = false;
            bool bAccount;
            decimal cResultValue;
            string sStyle, sData;
            dorrador.Sys.Tools.DynamicObject oParams = new dorrador.Sys.Tools.DynamicObject();
            bool bCompare = false;

            oDataView = (dorrador.Sys.DataViews.DataView)oParam;

            // Without a recordset there is nothing to format; the failure is logged and reported
            // through bError.
            if (oDataView.rsData == null)
            {
                sMsg = "wfBaseDataViews.BalanceResult: Error rsData is nothing";
                oClientInfo.LogSysEvent(sMsg);
                bError = true;
                return;
            }

            foreach (dorrador.Sys.DataViews.DataViewTable oDataViewTable in oDataView.DataViewTables)
            {
                if (oDataViewTable.sDataViewName == "Balance") { bMainValue = true; }
            }
            // Views without a Balance table return here with bError left as passed in.
            if (!bMainValue)
            {
                return;
            }

            // The dialog values come from the cache filled by OnBefore; oParams is passed as the
            // fallback, so an empty object is used when nothing is cached.
            oParams = (dorrador.Sys.Tools.DynamicObject)oClientInfo.oSessionCache.gvntGetValue("Dataview", "Balance", "PrintParam", oParams);

            // A nonzero ComparePeriodFrom means a comparison period was chosen; without one the
            // compare columns are cleared instead of formatted.
            if (oParams.get_lProp("ComparePeriodFrom", 0) != 0)
            {
                bCompare = true;
            }

            foreach (dorrador.Sys.DataViews.DataViewField oDataViewField in oDataView.DataViewFields)
            {
                if (oDataViewField.sFieldName == "MainValue_All") { bMainValueField = true; }
                if (oDataViewField.sFieldName == "CompareValue_All") { bCompareValueField = true; }
            }


            //Go through the data and calculate additional Fields
            while (!oDataView.rsData.EOF)
            {
                // Balance_StyleValues holds a template in which $1$ marks where the formatted
                // number goes.
                bAccount = oDataView.rsData.get_Item("Balance_IsAccountPartValue").bValue;
                sStyle = oDataView.rsData.get_Item("Balance_StyleValues").sValue;
             
                // Account rows show no totals, so their combined columns are blanked.
                if (bAccount)
                {
                    if (bMainValueField)
                    {
                        oDataView.rsData.get_Fields("Balance_MainValue_All").Value = "";
                    }
                    if (bCompareValueField)
                    {
                        oDataView.rsData.get_Fields("Balance_CompareValue_All").Value = "";
                    }
                }
                else
                {
                    if (bMainValueField)
                    {
                        // The combined column prefers the detail value and falls back to the main
                        // value; for example, an empty detail and a main value of 1234.5 give
                        // sStyle with $1$ replaced by 1234.5 formatted to two decimals.
                        sData = "";
                        sData = oDataView.rsData.get_Fields("Balance_MainValueDetail").sValue;
                        if (sData.bIsNullOrEmpty())
                        {
                            sData = oDataView.rsData.get_Fields("Balance_MainValue").sValue;
                        }
                        if (sData.bIsNotNullOrEmpty())
                        {
                            cResultValue = DataTypeFunctions.gcCCur(sData);
                            oDataView.rsData.get_Fields("Balance_MainValue_All").Value = StringFunctions.Replace(sStyle, "$1$", DataTypeFunctions.gsFormatNumber(cResultValue, 2) );
                        }

                        // The source columns are overwritten only after the combined column has
                        // been computed from their raw values; reversing the order would feed
                        // already styled text to gcCCur.
                        if (oDataView.rsData.get_Fields("Balance_MainValue").sValue.bIsNotNullOrEmpty())
                        {
                            cResultValue = oDataView.rsData.get_Fields("Balance_MainValue").cValue;
                            oDataView.rsData.get_Fields("Balance_MainValue").Value = StringFunctions.Replace(sStyle, "$1$", DataTypeFunctions.gsFormatNumber(cResultValue, 2));
                        }
                        if (oDataView.rsData.get_Fields("Balance_MainValueDetail").sValue.bIsNotNullOrEmpty())
                        {
                            cResultValue = oDataView.rsData.get_Fields("Balance_MainValueDetail").cValue;
                            oDataView.rsData.get_Fields("Balance_MainValueDetail").Value = StringFunctions.Replace(sStyle, "$1$", DataTypeFunctions.gsFormatNumber(cResultValue, 2));
                        }
                    }

                    if (bCompare)
                    {
                        if (bCompareValueField)
                        {
                            sData = "";
                            sData = oDataView.rsData.get_Fields("Balance_CompareValueDetail").sValue;
                            if (sData.bIsNullOrEmpty())
                            {
                                sData = oDataView.rsData.get_Fields("Balance_CompareValue").sValue;
                            }
                            if (sData.bIsNotNullOrEmpty())
                            {
                                cResultValue = DataTypeFunctions.gcCCur(sData);

                                oDataView.rsData.get_Fields("Balance_CompareValue_All").Value = StringFunctions.Replace(sStyle, "$1$", DataTypeFunctions.gsFormatNumber(cResultValue, 2) );
                            }

                            if (oDataView.rsData.get_Fields("Balance_CompareValue").sValue.bIsNotNullOrEmpty())
                            {
                                cResultValue = oDataView.rsData.get_Fields("Balance_CompareValue").cValue;
                                oDataView.rsData.get_Fields("Balance_CompareValue").Value = StringFunctions.Replace(sStyle, "$1$", DataTypeFunctions.gsFormatNumber(cResultValue, 2));
                            }
                            if (oDataView.rsData.get_Fields("Balance_CompareValueDetail").sValue.bIsNotNullOrEmpty())
                            {
                                cResultValue = oDataView.rsData.get_Fields("Balance_CompareValueDetail").cValue;
                                oDataView.rsData.get_Fields("Balance_CompareValueDetail").Value = StringFunctions.Replace(sStyle, "$1$", DataTypeFunctions.gsFormatNumber(cResultValue, 2));
                            }
                        }
                    }
                    else
                    {
                        // With no compare period, the compare source columns are emptied on every
                        // non-account row.
                        if (bCompareValueField)
                        {
                            oDataView.rsData.get_Fields("Balance_CompareValue").Value = "";
                            oDataView.rsData.get_Fields("Balance_CompareValueDetail").Value = "";
                        }
                    }
                }

                oDataView.rsData.MoveNext();
            }

            // Rewinds so whatever reads the recordset after this event starts at the first row.
            oDataView.rsData.MoveFirst();

            bError = false;
            sMsg = "";
        }



    }
}
