/*
 * When a product profile is created as a copy of another, the source's field assignments and
 * profile properties are copied to the new profile. The new-values XML is parsed first, and a
 * parse failure is reported through oClientInfo.oErrors with a result of false. Otherwise the
 * method returns true. Each copied field assignment gets a fresh ID from RecordID, while each
 * copied property row carries only the new profile ID.
 */
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    internal class SCProductProfiles : IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            // The parsed document is used only to report parse errors and is not read afterwards.
            XmlDocument oNewXMLDoc = new XmlDocument();
            // lade das XML-Dokument wegen evt. Fehlermeldungen
            if (!oNewXMLDoc.loadXML(oUpdate.sXmlNewValues))
            {
                oClientInfo.oErrors.bAdd(0, oNewXMLDoc.parseError.reason, "");
                return false;
            }

            // only before insert
            if (oUpdate.sRecordID.bIsNullOrEmpty() && oUpdate.sCopySourceID.bIsNotNullOrEmpty())
            {
                QueryParams P = new QueryParams();

                // The new profile's ID comes from sNewRecordID, so the caller must have set it
                // before this runs.
                int lProductProfileID = DataTypeFunctions.glCInt(oUpdate.sNewRecordID);
                int lCopySourceID = DataTypeFunctions.glCInt(oUpdate.sCopySourceID);

                // field properties
                string sRecordHeads = "ProductProfileFieldAssignmentID,ProductProfileID," +
                                    "FieldID,MaxFieldLength,Decimals,Param1Name,Param1Value,Param2Name,Param2Value," +
                                    "Param3Name,Param3Value,Param4Name,Param4Value,FixText,ShopTypeFieldID,ShopFieldName,ValueMapping";
                string sTable = "tdSCProductProfileFieldAssignments";
                string sWhere = "ProductProfileID=" + lCopySourceID;
                Recordset rsFrom = DataMethods.grsGetDBRecordset(oClientInfo, sRecordHeads, sTable, sWhere, "", "");
                while (!rsFrom.EOF)
                {
                    int lNewRecordID;
                    string sSQL;
                    // A new parameter set for each row keeps the parameter names from being added
                    // twice.
                    P = new QueryParams();

                    // Each copied row gets a new primary key, and the old ID at index 0 is not
                    // reused.
                    lNewRecordID = RecordID.glGetNextRecordID(oClientInfo, "tdSCProductProfileFieldAssignments");
                    sSQL = "INSERT INTO tdSCProductProfileFieldAssignments(" + sRecordHeads + ") " +
                           "VALUES (@ProductProfileFieldAssignmentID,@ProductProfileID,"
                           + "@FieldID,@MaxFieldLength,@Decimals,@Param1Name,@Param1Value,@Param2Name,@Param2Value"
                           + ",@Param3Name,@Param3Value,@Param4Name,@Param4Value,@FixText,@ShopTypeFieldID,@ShopFieldName,@ValueMapping)";
                    P.AddParamInt("ProductProfileFieldAssignmentID", lNewRecordID);
                    // The new profile ID takes the place of the source's profile ID at index 1.
                    P.AddParamInt("ProductProfileID", lProductProfileID);
                    P.AddParamInt("FieldID", rsFrom[2].lValue);
                    P.AddParamInt("MaxFieldLength", rsFrom[3].lValue);
                    P.AddParamInt("Decimals", rsFrom[4].lValue);
                    P.AddParamString("Param1Name", rsFrom[5].sValue);
                    P.AddParamString("Param1Value", rsFrom[6].sValue);
                    P.AddParamString("Param2Name", rsFrom[7].sValue);
                    P.AddParamString("Param2Value", rsFrom[8].sValue);
                    P.AddParamString("Param3Name", rsFrom[9].sValue);
                    P.AddParamString("Param3Value", rsFrom[10].sValue);
                    P.AddParamString("Param4Name", rsFrom[11].sValue);
                    P.AddParamString("Param4Value", rsFrom[12].sValue);
                    P.AddParamString("FixText", rsFrom[13].sValue);
                    P.AddParamInt("ShopTypeFieldID", rsFrom[14].lValue);
                    P.AddParamString("ShopFieldName", rsFrom[15].sValue);
                    P.AddParamInt("ValueMapping", rsFrom[16].lValue);
                    DataMethods2.glDBExecutePQ(oClientInfo, sSQL, P);

                    rsFrom.MoveNext();
                }

                // profile properties
                sRecordHeads = "ProductProfileID,PropertyName,PropertyValue";
                sTable = "tdSCProductProfileProperties";
                sWhere = "ProductProfileID=" + lCopySourceID;
                rsFrom = DataMethods.grsGetDBRecordset(oClientInfo, sRecordHeads, sTable, sWhere, "", "");
                while (!rsFrom.EOF)
                {
                    string sSQL;
                    P = new QueryParams();
                    sSQL = "INSERT INTO tdSCProductProfileProperties(" + sRecordHeads + ") " +
                        "VALUES (@ProductProfileID,@PropertyName,@PropertyValue)";

                    P.AddParamInt("ProductProfileID", lProductProfileID);
                    P.AddParamString("PropertyName", rsFrom[1].sValue);
                    P.AddParamString("PropertyValue", rsFrom[2].sValue);

                    DataMethods2.glDBExecutePQ(oClientInfo, sSQL, P);
                    rsFrom.MoveNext();
                }
            }
            // Also reached for edits of existing profiles and for sources with nothing to copy.
            return true;
        }
    }
}
