/*
 * Holds one cash-book position as a DynamicObject whose properties mirror the columns of
 * tdCashBookPos, and reads and writes it. bInit starts a new position for a cash book and period
 * with a fresh position number. bSetTemplate copies defaults from a cash-book template, and bLoad
 * fills the object from an existing row. bSave validates and then inserts or updates the row.
 * glGetNextNumber derives the next position number, either per period or per year.
 */
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.Accounting.Tools {
    public class CashBookPos {


        DynamicObject moMember;//definition of properties- same as the recordset of the corresponding table
        /// <summary>
        /// Created on first access, so oMember is never null; bInit, bClear and bLoad replace it
        /// with a fresh object.
        /// </summary>
        public DynamicObject oMember {
            get {
                if (moMember == null) { moMember = new DynamicObject(); }
                return moMember;
            }
        }

        /// <summary>
        /// Discards any previous values. The booking date defaults to the client's booking date and
        /// both amounts to 0; callers overwrite what they need before bSave.
        /// </summary>
        public bool bInit(ClientInfo oClientInfo, int lCashBookID, int lPeriod) {
            moMember = new DynamicObject();
            oMember.set_Prop("BookingPeriod", lPeriod);
            oMember.set_Prop("CashBookID", lCashBookID);
            oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
            oMember.set_Prop("BookingDate", oClientInfo.oClientProperties.dtBookingDate);
            oMember.set_Prop("BookingAmount", 0);
            oMember.set_Prop("TaxAmount", 0);
            oMember.set_Prop("PosNumber", glGetNextNumber(oClientInfo, lCashBookID, lPeriod, false));

            return true;
        }


        /// <summary>
        /// With general property CashBookBookingNumberType equal to 0, numbering restarts each
        /// period. Otherwise it runs across all periods sharing the first four digits of lPeriod,
        /// so 1234005 gives the range 1234000 to 1234999. With bFMSTransfer, only positions that
        /// have a BookingPosID are considered.
        /// </summary>
        public static int glGetNextNumber(ClientInfo oClientInfo, int lCashBookID, int lPeriod, bool bFMSTransfer) {
            string sQuery;
            string sClause = "CashBookID=" + lCashBookID.ToString();
            if (GeneralProperties.glGetGeneralProperty(oClientInfo, "CashBookBookingNumberType", null, 0, 0) == 0)
                sClause =sClause.gsClauseAnd(" BookingPeriod=" + lPeriod.ToString());
            else {
                string sYear = StringFunctions.Left(lPeriod.ToString(),4);
                sClause =sClause.gsClauseAnd(" BookingPeriod>=" + sYear + "000 AND BookingPeriod<=" + sYear + "999");
            }
            if (bFMSTransfer)
                sClause += " AND BookingPosID IS NOT NULL ";

            // ORDER BY is appended to the clause, so the value read is the PosNumber of the row
            // with the highest PosID. The next number therefore follows the newest row rather than
            // the largest number.
            sQuery = DataMethods.gsGetDBValue(oClientInfo, "PosNumber", "tdCashBookPos", sClause + "  ORDER BY PosID DESC", "", wfEnumDataSources.wfDataSourceData);
            sQuery = (DataTypeFunctions.glCInt(sQuery) + 1).ToString();

            return DataTypeFunctions.glCInt(sQuery);
        }



        public bool bClear() {
            moMember = new DynamicObject();
            return true;
        }

        /// <summary>
        /// Requires a nonzero CashBookID and a non-empty PosNumber; the first failing check records
        /// its error and returns false.
        /// </summary>
        public bool bValidate(ClientInfo oClientInfo) {
            if (oMember.get_lProp("CashBookID", 0 ) == 0) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Kein Kassenbuch angegeben."));
                return false;
            }
            if (oMember.get_sProp("PosNumber", "").bIsNullOrEmpty()) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Keine Positionsnummer angegeben."));
                return false;
            }
            return true;
        }

        /// <summary>
        /// Overwrites the template-related fields, including cost centre and cost objective. The
        /// booking text falls back to the template description when the template's own text is
        /// empty. Returns false with an error when the template ID is not found.
        /// </summary>
        public bool bSetTemplate(ClientInfo oClientInfo, int lTemplateID) {
            var sRes = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCashBookTemplates", "TemplateID=" + lTemplateID.ToString(), "", "", wfEnumDataSources.wfDataSourceData);
            if (sRes.EOF) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Schablone konnte nicht ermittelt werden"));
                return false;
            }
            oMember.set_Prop("TemplateID", sRes["TemplateID"].lValue);
            oMember.set_Prop("TaxKey", sRes["TaxKey"].lValue);
            oMember.set_Prop("ContraAccountID", sRes["ContraAccountID"].lValue);
            oMember.set_Prop("BookingDirection", sRes["BookingDirection"].lValue);
            oMember.set_Prop("CostCenterID", sRes["CostCenter"].lValue);
            oMember.set_Prop("CostObjectiveID", sRes["CostObjective"].lValue);
            if (sRes["BookingText"].sValue.bIsNullOrEmpty())
                oMember.set_Prop("BookingText", sRes["TemplateDesc"].sValue);
            else
                oMember.set_Prop("BookingText", sRes["BookingText"].sValue);
            return true;

        }

        public bool bSave(ClientInfo oClientInfo) {
            bool bInsert;
            string sFields = "";
            string sValues = "";
            string sQuery;
            string sWhere = "";
            if (!bValidate(oClientInfo)) return false;


            // A PosID of 0 or -1 means a new position: a new record ID is drawn and stored on the
            // object, so a second bSave takes the update path.
            if (oMember.get_lProp("PosID", 0) == 0 || oMember.get_lProp("PosID", 0) == -1) {
                oMember.set_Prop("PosID", RecordID.glGetNextRecordID(oClientInfo, "tdCashBookPos"));
                bInsert = true;

            } else {
                sWhere = "PosID=" + oMember.get_lProp("PosID", 0).ToString();
                // A set PosID with no matching row is inserted under that same ID.
                bInsert = (!DataMethods.gbDBExists(oClientInfo, "PosID", "tdCashBookPos", sWhere, wfEnumDataSources.wfDataSourceData));
            }

            sFields = "";
            sValues = "";

            if (bInsert) {

                // The clause 1=2 returns no rows, only the table's columns, against which the
                // insert expression is built from the object's properties.
                Recordset oRecSet = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCashBookPos", "1=2", "", "", wfEnumDataSources.wfDataSourceData);
                DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oMember, oRecSet, "", ref sFields, ref sValues);
                oRecSet.Close();
                sQuery = "INSERT INTO tdCashBookPos(" + sFields + ") VALUES(" + sValues + ")";
                DataMethods2.glDBExecute(oClientInfo, sQuery);
            } else {
                Recordset oRecSet = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCashBookPos", sWhere, "", "", wfEnumDataSources.wfDataSourceData);
                // The update expression is built against the stored row with PosID passed as the
                // key field, and no statement runs when the expression comes back empty.
                DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oMember, oRecSet, "PosID", ref sValues);
                oRecSet.Close();
                if (sValues.bIsNotNullOrEmpty())
                    DataMethods2.glDBUpdate(oClientInfo, "tdCashBookPos", sValues, sWhere);
            }
            return true;
        }


        /// <summary>
        /// The object is cleared first, so when the row is missing it stays empty and false is
        /// returned.
        /// </summary>
        public bool bLoad(ClientInfo oClientInfo, int lPosID) {
            bClear();
            var oRes = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCashBookPos", "PosID=" + lPosID.ToString(), "", "", wfEnumDataSources.wfDataSourceData);
            if (oRes.EOF) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Position konnte nicht ermittelt werden"));
                return false;
            }
            DynamicObjectTools.gbInit(oMember, oRes);
            return true;
        }
    }
}
