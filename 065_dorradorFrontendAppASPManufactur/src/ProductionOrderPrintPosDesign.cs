/*
 * Holds one position of a production-order print design. Its property bag carries ReportID, the
 * custom report to print, and ProductionOrderPrintID, the link to the parent design. The parent
 * loads these rows and calls gbSave with its own ID. gbSave inserts when ProductionOrderPrintPosID
 * is 0; otherwise it updates by comparing the snapshot in msXMLLoadValues with the current sXml
 * output. gbLoad and gbSave refresh that snapshot, and gbNew and mbClear reset it, so the next
 * update starts from the last persisted state.
 */
using System;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

using StringFunctions = dorrador.Sys.Tools.StringFunctions;
using DataMethods2 = dorrador.Sys.Data.DataMethods2;
using TableDefFunctions = dorrador.Sys.Main.TableDefFunctions;
using System.Windows.Forms;

namespace dorrador.FrontendApp.ASPManufacturing
{
    public class ProductionOrderPrintPosDesign
    {
        /// <summary>
        /// Backing store for oMember, created lazily; mbClear empties an existing bag instead of
        /// discarding it.
        /// </summary>
        DynamicObject moDynamic = null;
        /// <summary>
        /// Snapshot of the last loaded or saved XML, used as the before-image when an update is
        /// built.
        /// </summary>
        public string msXMLLoadValues = "";

        public DynamicObject oMember
        {
            get
            {
                if (moDynamic == null)
                {
                    moDynamic = new DynamicObject();
                }
                return moDynamic;
            }
        }

        /// <summary>
        /// Clears the bag and the snapshot, then sets ReportID, the report this position prints.
        /// </summary>
        public bool gbNew(ClientInfo oClientInfo, int lReportID)
        {
            mbClear();
            oMember.set_Prop("ReportID", lReportID);
            msXMLLoadValues = "<tdProductionOrderPrintPosDesign></tdProductionOrderPrintPosDesign>";
            return true;
        }

        #region gbInitFromXML
        /// <summary>
        /// Clears the bag, then sets one property per child of the root element from the element's
        /// text; a parse error is logged and returns false.
        /// </summary>
        public bool gbInitFromXML(ClientInfo oClientInfo, string sXmlProductionOrderPrintPos)
        {
            mbClear();

            XmlDocument oXml = new XmlDocument();

            if (!oXml.loadXML(sXmlProductionOrderPrintPos))
            {
                oClientInfo.LogSysEvent("\r\n" + "ProductionOrderPrintPos:gbInitFromXml " + oXml.parseError.reason + "\r\n");
                return false;
            }

            XmlNode oMembers = oXml.documentElement;
            string sProp = "";
            foreach (XmlNode oXmlMember in oMembers.childNodes())
            {
                sProp = oXmlMember.nodeName;
                oMember.set_Prop(sProp, oXmlMember.text);
            }
            return true;
        }
        #endregion

        #region sXml
        /// <summary>
        /// Writes every property as an element of the same name with encoded text under a
        /// tdProductionOrderPrintPosDesign root, the form gbInitFromXML reads back.
        /// </summary>
        public string sXml()
        {
            FastString sb = new FastString();

            sb.bAppend("<tdProductionOrderPrintPosDesign>" + StringFunctions.vbCrLf());

            foreach (DynamicObjectProperty oProperty in oMember)
                sb.bAppend("<" + oProperty.sName + ">" + XmlFunctions.gsXMLEncode(Convert.ToString(oProperty.vntValue)) + "</" + oProperty.sName + ">" + StringFunctions.vbCrLf());

            sb.bAppend("</tdProductionOrderPrintPosDesign>" + StringFunctions.vbCrLf());
            return sb.sString;
        }
        #endregion
        #region gbLoad
        /// <summary>
        /// If no row is found, the object is left unchanged and true is still returned.
        /// When a row is found, msXMLLoadValues is refreshed to the loaded values.
        /// </summary>
        public bool gbLoad(ClientInfo oClientInfo, int lProductionOrderPrintPosID)
        {
            Recordset rsProdOrderPrintPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPrintPosDesigns", "ProductionOrderPrintPosID=" + lProductionOrderPrintPosID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!(rsProdOrderPrintPos.EOF))
            {
                if (!(DynamicObjectTools.gbInit(oMember, rsProdOrderPrintPos)))
                    return false;
                msXMLLoadValues = sXml();
            }
            rsProdOrderPrintPos.Close();

            return true;
        }
        #endregion

        public int lProductionOrderPrintID
        {
            get
            {
                return oMember.get_lProp("ProductionOrderPrintID", 0);
            }
        }

        public int lProductionOrderPrintPosID
        {
            get
            {
                return oMember.get_lProp("ProductionOrderPrintPosID", 0);
            }
        }
        #region gbSave
        /// <summary>
        /// Every path returns true; failures are reported only through the client's log and error
        /// list.
        /// </summary>
        public bool gbSave(ClientInfo oClientInfo, long lProductionOrderPrintID)
        {
            string sSqlStmt = "";
            int lNextID = 0;
            string sTableDef = "";
            string sFields = "";
            string sValues = "";
            string sErrors = "";

            // The parent ID is set before any XML is built, so it is part of both the insert lists
            // and the update comparison.
            oMember.set_Prop("ProductionOrderPrintID", lProductionOrderPrintID);

            try
            {

                sTableDef = oClientInfo.sAppPath + @"\ie50\manufacturing\basedata\ProductionOrders\tableProductionOrderPrintPosDesign.xml";

                if (lProductionOrderPrintPosID == 0)
                {
                    // Insert: columns come from the table definition, and the new position ID and
                    // the parent ID are placed first explicitly.
                    bool bTest = (TableDefFunctions.gbBuildInsertExpression(oClientInfo, sXml(), sTableDef, ref sFields, ref sValues, ref sErrors, false, -1));
                    if (bTest)
                    {
                        // Takes the next record ID for the positions table; it is stored in the
                        // bag only if the insert affects a row.
                        lNextID = RecordID.glGetNextRecordID(oClientInfo, "tdProductionOrderPrintPosDesigns");
                        sSqlStmt = "INSERT INTO tdProductionOrderPrintPosDesigns(ProductionOrderPrintPosID,ProductionOrderPrintID," + sFields + ") VALUES(" + lNextID + "," + lProductionOrderPrintID + "," + sValues + ")";
                        if (DataMethods2.glDBExecute(oClientInfo, sSqlStmt) > 0)
                            oMember.set_Prop("ProductionOrderPrintPosID", lNextID);
                        else
                        {
                            oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragsprintposition:" + sSqlStmt);
                            oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragsprintposition:" + sSqlStmt);
                        }
                    }
                    else
                    {
                        oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragsprintposition:" + "Fields(" + sFields + "):Values(" + sValues + "):Errors(" + sErrors + ")");
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragsprintposition:" + sErrors);

                    }
                }
                else
                {
                    // Update: the SET list is built from the last snapshot and the current XML.
                    bool bTest = (TableDefFunctions.gbBuildUpdateExpression(oClientInfo, msXMLLoadValues, sXml(), sTableDef, ref sValues, ref sErrors, false, -1));
                    if (bTest)
                    {
                        // The parent ID is always appended to the SET list, with a comma only when
                        // other values precede it. Example: with an empty list and parent 5, the
                        // SET list is just ProductionOrderPrintID=5.
                        if (sValues.bIsNotNullOrEmpty())
                            sValues += ",";
                        sValues += "ProductionOrderPrintID=" + lProductionOrderPrintID;
                        if ((DataMethods2.glDBUpdate(oClientInfo, "tdProductionOrderPrintPosDesigns", sValues, "ProductionOrderPrintPosID=" + lProductionOrderPrintPosID) == 0))
                        {
                            oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragsprintposition:" + "Update(" + sValues + "):Errors(" + sErrors + ")");
                            oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragsprintposition:" + sErrors);
                            // A zero-row update returns here, before the snapshot refresh below.
                            return true;
                        }
                    }

                }

                // Reached after an insert, whether or not it wrote a row, and after an update that
                // changed a row; it refreshes the snapshot.
                msXMLLoadValues = sXml();
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragsprintposition:" + ex.Message);
                oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragsprintposition:" + ex.Message);
            }
            return true;
        }
        #endregion

        /// <summary>
        /// Empties an existing bag in place and resets the snapshot to an empty root element.
        /// </summary>
        bool mbClear()
        {
            if (moDynamic != null)
                moDynamic.gbClear();
            msXMLLoadValues = "<tdProductionOrderPrintPosDesign></tdProductionOrderPrintPosDesign>";
            return true;
        }
    }
}
