/*
 * Fills the user attribute columns of any data view from the attribute values stored in
 * tdAttributeValues. It collects the columns named as the event name, then _UserAttributes_, then
 * an attribute name, and resolves the view's entity ID. For each row it then reads the stored
 * attribute record for that row's key and copies the values into those columns. OnBefore runs
 * exactly the same code as OnAfter.
 */
using System;
using System.Data;

using dorrador.Sys;

using dorrador.Sys.Data;
using dorrador.Sys.DataViews;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

using StringFunctions = dorrador.Sys.Tools.StringFunctions;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
    using DataView = dorrador.Sys.DataViews.DataView;

    public class UserAttributes : ISysEvents2
    {
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            // wird ein Feld UserAttributes im Dataview verwendet? Wenn ja: Datensätze auslesen und Sonderfelder 
            // statt des Feldes UserAttributes befüllen
            OnAfter(oClientInfo, sPublisher, sEventName, sParams, oParam, ref bCancel, ref sMsg);
        }

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            DataView oDataView = (DataView)oParam;

            if (oDataView.rsData == null)
            {
                sMsg = "wfBaseDataViews.UserAttributes: Error rsData is nothing";
                oClientInfo.LogSysEvent(sMsg);
                bError = true;
                return;
            }

            // An empty recordset is left as it is and reported as success.
            if (!oDataView.rsData.EOF)
            {
                Collection oAttrFields = new Collection();

                // The prefix comparison ignores case. For example, with the event Products, the
                // field Products_UserAttributes_Color gets the attribute name Color, which is read
                // from the column Attr_Color.
                String sEventName2 = StringFunctions.UCase(sEventName + "_UserAttributes_");
                int nViewPrefixLen = StringFunctions.Len(sEventName2);
                foreach (Field oDVField in oDataView.rsData.Fields)
                {
                    if (StringFunctions.UCase(StringFunctions.Left(oDVField.Name, nViewPrefixLen)) == sEventName2)
                    {
                        DynamicObject oAttrField = new DynamicObject();
                        oAttrField.set_Prop("FieldName", oDVField.Name);
                        oAttrField.set_Prop("AttrName", StringFunctions.Mid(oDVField.Name, nViewPrefixLen + 1));
                        oAttrFields.Add(oAttrField);
                    }
                }

                // Views without attribute columns end here without any database lookup.
                if (oAttrFields.Count() < 1)
                {
                    bError = false;
                    sMsg = "";
                    return;
                }

                int lEntityID = 0;
                // EntityID auf Feld
                lEntityID = DataMethods.glGetDBValue(oClientInfo, "FieldEntityID", "tsDataViewFields", " DataViewName=" + DataTools.gsStr2Sql(sEventName)
                    + " AND FieldName='UserAttributes'", 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // A FieldEntityID set on the view's UserAttributes field takes precedence. If it
                // is 0 or there is no entry, the entity is looked up by name.
                if (lEntityID == 0)
                {
                    // EntityID aus Entity
                    switch (sEventName)
                    {
                        // The event name CMSText is looked up as the entity CMSTexts.
                        case "CMSText":
                            // Übergabename stimmt nicht mit Entity überein
                            lEntityID = DataMethods.glGetDBValue(oClientInfo, "EntityID", "tsEntities", "EntityName='CMSTexts'",
                                                                 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                            break;
                        default:
                            lEntityID = DataMethods.glGetDBValue(oClientInfo, "EntityID", "tsEntities", "EntityName=" + DataTools.gsStr2Sql(sEventName),
                                                                 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                            break;
                    }
                }

                // Tabellenschlüsselfeld
                string objKeyField;
                // Each row's record key must be in the column PK_ followed by the event name, for
                // example PK_Products.
                objKeyField = "PK_" + sEventName;

                oDataView.rsData.MoveFirst();
                while (!oDataView.rsData.EOF)
                {
                    Recordset rsAttributes;
                    // Runs one query per row, filtered by that row's key and the entity. Rows
                    // without a stored attribute record keep their values.
                    rsAttributes = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAttributeValues", "RecordID="
                                                                 + DataTypeFunctions.glCInt(oDataView.rsData.get_Fields(objKeyField).sValue).ToString()
                                                                 + " AND EntityID=" + lEntityID.ToString(), "", "",
                                                                 dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (!rsAttributes.EOF)
                    {
                        foreach (DynamicObject oAttrField in oAttrFields)
                        {
                            // A missing view column or Attr_ column throws only for that
                            // attribute, and the remaining attributes are still copied.
                            try
                            {
                                oDataView.rsData.get_Fields(oAttrField.get_sProp("FieldName")).Value =
                                rsAttributes.get_Item("Attr_" + oAttrField.get_sProp("AttrName")).Value;
                            }
                            catch
                            {
                                // die Datenfelder existieren nicht im Datensatz (falscher String)
                            }
                        }
                    }
                    oDataView.rsData.MoveNext();
                }
                // Rewinds so that the next reader starts at the first row.
                oDataView.rsData.MoveFirst();
            }
            bError = false;
            sMsg = "";
        }
    }
}
