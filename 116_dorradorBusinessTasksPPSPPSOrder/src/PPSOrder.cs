/*
 * Holds PPS orders, their positions and their work plans as lazily created DynamicObject holders,
 * filled from the database by bLoad and written back by a few insert, update and delete methods.
 * PPSOrder.bLoad reads all positions in one flat pass and then links each under its parent. As a
 * result, an order's oPositions holds only the root positions, and every PPSOrderPos holds its own
 * children. The static function classes read PPS settings, falling back from the order's
 * configuration template to the general setting. They also render material positions as HTML
 * tables and read or create PPS proposals and their references. Errors are reported through
 * oErrors together with a false, 0 or empty result.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.PPS.PPSOrders
{
    /// <summary>
    /// Container for the position-type enum; only the nested enum is used.
    /// </summary>
    public class PPSEnums
    {
        /// <summary>
        /// Position types of a PPS order (tdComponentPosTypes.ComponentPosTypeID)
        /// </summary>
        public enum wfEnumPPSOrderPosTypes : int
        {
            lCBTSubordinateProductionOrder = 1,
            /// <summary>
            /// The only member compared here, by gsGetComponentPrintHTMLPurchase.
            /// </summary>
            ecpt_Material = 2,
            wfPPSOrderPosTypeWorkProcess = 3,
            lCBTFreeTextPos = 4,
            lCBTQuote = 5,
            ecpt_SerialnumberString = 6
        }
    }

    /// <summary>
    /// PPS-Auftrag (tdPPSOrders) mit Positionen (tdPPSOrderPositions) und Mengenständen (tdPPSOrderStates)
    /// </summary>
    public class PPSOrder
    {
        /// <summary>
        /// The holders stay null until their property is first read, which then creates them, so
        /// callers never get null.
        /// </summary>
        private DynamicObject moMember = null;
        private DynamicObject moStates = null;
        private PPSOrderPositions moPositions = null;

        public DynamicObject oMember
        {
            get { if (moMember == null) moMember = new DynamicObject(); return moMember; }
        }

        public DynamicObject oStates
        {
            get { if (moStates == null) moStates = new DynamicObject(); return moStates; }
        }

        public PPSOrderPositions oPositions
        {
            get { if (moPositions == null) moPositions = new PPSOrderPositions(); return moPositions; }
        }

        /// <summary>
        /// 0 until a header has been loaded into oMember.
        /// </summary>
        public int lPPSOrderID
        {
            get { return oMember.get_lProp("PPSOrderID", 0); }
        }

        /// <summary>
        /// Lädt Kopf, Mengenstände und (außer bOnlyHeader) die Positionen als Baum über ParentPosID.
        /// </summary>
        public bool bLoad(ClientInfo oclientinfo, int lPPSOrderID, bool bOnlyHeader = false, bool bLoadStates = true)
        {
            try
            {
                Recordset ors = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSOrders", "PPSOrderID=" + lPPSOrderID.ToString());
                // The header decides success: a missing row or a failed copy into oMember adds an
                // error and returns false before anything else is read.
                if (ors.EOF || DynamicObjectTools.gbInit(oMember, ors) == false)
                {
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Der Produktionsauftrag wurde nicht gefunden."));
                    return false;
                }

                // Without bLoadStates, oStates is neither read nor cleared and keeps what it held
                // before.
                if (bLoadStates)
                {
                    ors = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderStates", "PPSOrderID=" + lPPSOrderID.ToString());
                    if (!ors.EOF) DynamicObjectTools.gbInit(oStates, ors);
                }

                // Positions are cleared before the header-only return, so bOnlyHeader leaves an
                // empty oPositions rather than stale ones.
                oPositions.bClear();
                if (bOnlyHeader) return true;

                // Rows come sorted by PosIndex and then by id, and siblings keep that order once
                // linked into the tree.
                ors = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderPositions", "PPSOrderID=" + lPPSOrderID.ToString(), "", "PosIndex,PPSOrderPosID");
                // dicPos finds a parent by id, and lstPos keeps the read order for the linking
                // pass.
                Dictionary<int, PPSOrderPos> dicPos = new Dictionary<int, PPSOrderPos>();
                List<PPSOrderPos> lstPos = new List<PPSOrderPos>();
                while (!ors.EOF)
                {
                    PPSOrderPos oPos = new PPSOrderPos();
                    DynamicObjectTools.gbInit(oPos.oMember, ors);
                    if (bLoadStates)
                    {
                        // Each position's states are read with a query of their own, so loading
                        // states costs one query per position.
                        Recordset rsState = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderPosStates", "PPSOrderPosID=" + oPos.lPPSOrderPosID.ToString());
                        if (!rsState.EOF) DynamicObjectTools.gbInit(oPos.oStates, rsState);
                    }
                    dicPos[oPos.lPPSOrderPosID] = oPos;
                    lstPos.Add(oPos);
                    ors.MoveNext();
                }

                // Linking runs only after all rows are read, so a parent that sorts after its
                // child is still found.
                foreach (PPSOrderPos oPos in lstPos)
                {
                    int lParentPosID = oPos.oMember.get_lProp("ParentPosID", 0);
                    // A parent id of 0, or one that is not a position of this order, makes the
                    // position a root. With 10 (parent 0), 11 (parent 10) and 12 (parent 99), 10
                    // and 12 are roots and 11 sits under 10.
                    if (lParentPosID != 0 && dicPos.ContainsKey(lParentPosID))
                        dicPos[lParentPosID].oPositions.bAdd(oPos);
                    else
                        oPositions.bAdd(oPos);
                }
                return true;
            }
            catch (Exception ex)
            {
                // Any exception becomes an error entry with its message and a false result.
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Unerwarteter Fehler beim Laden des Produktionsauftrags:") + ex.Message);
                return false;
            }
        }
    }

    /// <summary>
    /// One node of the position tree, with its own row, its states and its child positions.
    /// </summary>
    public class PPSOrderPos
    {
        private DynamicObject moMember = null;
        private DynamicObject moStates = null;
        private PPSOrderPositions moPositions = null;

        public DynamicObject oMember
        {
            get { if (moMember == null) moMember = new DynamicObject(); return moMember; }
        }

        public DynamicObject oStates
        {
            get { if (moStates == null) moStates = new DynamicObject(); return moStates; }
        }

        /// <summary>
        /// Unterpositionen (ParentPosID = diese Position)
        /// </summary>
        public PPSOrderPositions oPositions
        {
            get { if (moPositions == null) moPositions = new PPSOrderPositions(); return moPositions; }
        }

        public int lPPSOrderPosID
        {
            get { return oMember.get_lProp("PPSOrderPosID", 0); }
        }

        /// <summary>
        /// Cast from the stored number; 0 when unset, which is not a member of the enum.
        /// </summary>
        public PPSEnums.wfEnumPPSOrderPosTypes lComponentPosTypeID
        {
            get { return (PPSEnums.wfEnumPPSOrderPosTypes)oMember.get_lProp("ComponentPosTypeID", 0); }
        }
    }

    /// <summary>
    /// Thin list wrapper; the non-generic enumerator lets foreach cast each entry to its declared
    /// loop type.
    /// </summary>
    public class PPSOrderPositions : IEnumerable
    {
        private List<PPSOrderPos> mcolPositions = new List<PPSOrderPos>();

        /// <summary>
        /// An index outside 0..lCount()-1 throws, as List does.
        /// </summary>
        public PPSOrderPos this[int lIndex]
        {
            get { return mcolPositions[lIndex]; }
        }

        public int lCount()
        {
            return mcolPositions.Count;
        }

        /// <summary>
        /// Always returns true; the position is appended at the end.
        /// </summary>
        public bool bAdd(PPSOrderPos oPos)
        {
            mcolPositions.Add(oPos);
            return true;
        }

        public bool bClear()
        {
            mcolPositions.Clear();
            return true;
        }

        public IEnumerator GetEnumerator()
        {
            return mcolPositions.GetEnumerator();
        }
    }

    /// <summary>
    /// Arbeitsplan eines PPS-Auftrags (tdPPSOrderWorkplans) mit seinen Positionen
    /// </summary>
    public class PPSOrderWorkPlan
    {
        /// <summary>
        /// Work plan header with its positions; oMember must carry PPSOrderWorkplanID for
        /// bUpdateDates and bDelete.
        /// </summary>
        private DynamicObject moMember = null;
        private PPSOrderWorkPlanPositions moPositions = null;

        public DynamicObject oMember
        {
            get { if (moMember == null) moMember = new DynamicObject(); return moMember; }
        }

        public PPSOrderWorkPlanPositions oPositions
        {
            get { if (moPositions == null) moPositions = new PPSOrderWorkPlanPositions(); return moPositions; }
        }

        public bool bLoad(ClientInfo oclientinfo, int lPPSOrderWorkplanID)
        {
            try
            {
                Recordset ors = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderWorkplans", "PPSOrderWorkplanID=" + lPPSOrderWorkplanID.ToString());
                if (ors.EOF || DynamicObjectTools.gbInit(oMember, ors) == false)
                {
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Fehler beim Einlesen des Arbeitsplanes"));
                    return false;
                }

                // Positions are cleared first so that a reload does not append to those of an
                // earlier load.
                oPositions.bClear();
                // No sort order is given, so positions come in the order the database returns.
                ors = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderWorkplanPositions", "PPSOrderWorkplanID=" + lPPSOrderWorkplanID.ToString());
                while (!ors.EOF)
                {
                    PPSOrderWorkPlanPosition oPos = new PPSOrderWorkPlanPosition();
                    // The first position that fails to load ends the load with false; positions
                    // read until then stay in the list.
                    if (!oPos.bLoad(oclientinfo, ors)) return false;
                    oPositions.bAdd(oPos, -1);
                    ors.MoveNext();
                }
                return true;
            }
            catch (Exception ex)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden des Arbeitsplanes:") + ex.Message);
                return false;
            }
        }

        public bool bInsert(ClientInfo oclientinfo)
        {
            try
            {
                string sFields = "";
                string sValues = "";

                // A work plan needs its order: without PPSOrderID nothing is written.
                if (oMember.get_lProp("PPSOrderID", 0) == 0)
                {
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Der Arbeitsplan kann nicht eingefügt werden, da kein Produktionsauftrag zugeordnet ist."));
                    return false;
                }

                // The new id and creation data are set on oMember before the insert, so they go
                // into the row and stay on the object afterwards.
                oMember.set_Prop("PPSOrderWorkplanID", RecordID.glGetNextRecordID(oclientinfo, "tdPPSOrderWorkplans"));
                oMember.set_Prop("CreationDate", DateTime.Now);
                oMember.set_Prop("CreationUser", oclientinfo.oClientProperties.sCurrentUser);

                // The always-false clause 1=2 gives an empty recordset whose columns are passed,
                // with oMember, to gbBuildInsertExpression to build the column and value lists.
                Recordset ors = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderWorkplans", "1=2");
                DynamicObjectTools.gbBuildInsertExpression(oclientinfo, oMember, ors, "", ref sFields, ref sValues);

                // Zero affected rows counts as failure.
                if (DataMethods2.glDBExecute(oclientinfo, "INSERT INTO tdPPSOrderWorkplans(" + sFields + ") VALUES(" + sValues + ")") == 0)
                {
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Der Arbeitsplan konnte nicht eingefügt werden."));
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Unerwarteter Fehler beim Einfügen des Arbeitsplanes:") + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Setzt Start und Ende des Arbeitsplanes auf den frühesten Start und das späteste Ende seiner Positionen.
        /// </summary>
        public bool bUpdateDates(ClientInfo oclientinfo)
        {
            try
            {
                QueryParams PQParams = new QueryParams();
                PQParams.AddParam("PPSOrderWorkplanID", oMember.get_lProp("PPSOrderWorkplanID", 0));
                // MIN and MAX over all positions give the plan's span: positions covering days 3
                // to 5 and 4 to 9 make the plan run from day 3 to day 9.
                Recordset ors = DataMethods.grsGetDBRecordsetPQ(oclientinfo, "MIN(StartDate) AS StartDate, MAX(EndDate) AS EndDate", "tdPPSOrderWorkplanPositions",
                    "PPSOrderWorkplanID=@PPSOrderWorkplanID", PQParams, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // With no positions the start is NULL, and the plan is left unchanged with true.
                if (ors.EOF || ors.get_Item("StartDate").Value is DBNull) return true;

                // oMember and the database row are both updated, so the object matches the table
                // afterwards.
                oMember.set_Prop("StartDate", ors.get_Item("StartDate").dtValue);
                oMember.set_Prop("EndDate", ors.get_Item("EndDate").dtValue);
                // The parameter set already holds the plan id from the query and is extended for
                // the update.
                PQParams.AddParamDateTime("StartDate", ors.get_Item("StartDate").dtValue);
                PQParams.AddParamDateTime("EndDate", ors.get_Item("EndDate").dtValue);
                DataMethods2.glDBExecutePQ(oclientinfo, "UPDATE tdPPSOrderWorkplans SET StartDate=@StartDate, EndDate=@EndDate WHERE PPSOrderWorkplanID=@PPSOrderWorkplanID", PQParams);
                return true;
            }
            catch (Exception ex)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Unerwarteter Fehler beim Aktualisieren des Arbeitsplanes:") + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Löscht die Positionen (mit ihren Belegungen) und den Arbeitsplan.
        /// </summary>
        public bool bDelete(ClientInfo oclientinfo)
        {
            try
            {
                // Only positions held in oPositions are deleted, so bLoad must run first; the
                // first failure returns false and leaves the header in place.
                foreach (PPSOrderWorkPlanPosition oPos in oPositions)
                    if (!oPos.bDelete(oclientinfo)) return false;

                DataMethods2.glDBDelete(oclientinfo, "tdPPSOrderWorkplans", "PPSOrderWorkplanID=" + oMember.get_lProp("PPSOrderWorkplanID", 0).ToString());
                return true;
            }
            catch (Exception ex)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Unerwarteter Fehler beim Löschen des Arbeitsplanes:") + ex.Message);
                return false;
            }
        }
    }

    public partial class PPSOrderFunctions
    {
        /// <summary>
        /// PPS-Einstellung: die Spalte sName der Konfigurationsvorlage des Auftrags, wenn eine angegeben ist und
        /// die Spalte führt, sonst die allgemeine Einstellung sName.
        /// </summary>
        public static int glGetPPSProperty(ClientInfo oClientInfo, string sName, int lDefault = 0, int lPPSOrderConfigID = 0)
        {
            // The column check comes first because sName is used as a column name in the query;
            // without a template or the column, the general setting is read directly.
            if (lPPSOrderConfigID != 0 && DataTools.gbExistDBField(oClientInfo, "tdPPSOrderConfigTemplates", sName))
            {
                QueryParams PQParams = new QueryParams();
                PQParams.AddParam("PPSOrderConfigID", lPPSOrderConfigID);
                Recordset ors = DataMethods.grsGetDBRecordsetPQ(oClientInfo, sName, "tdPPSOrderConfigTemplates", "PPSOrderConfigID=@PPSOrderConfigID", PQParams, "", "",
                    dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // A missing template row or a NULL value falls back to the general setting; for
                // example, template 7 with NULL in sName gives the general value.
                if (!ors.EOF && !(ors.get_Item(sName).Value is DBNull)) return ors.get_Item(sName).lValue;
            }
            // lDefault applies only here, not to the template lookup.
            return GeneralProperties.glGetGeneralProperty(oClientInfo, sName, lDefault);
        }

        public static int glGetPPSProperty(ClientInfo oClientInfo, string sName, string sPPSOrderConfigID)
        {
            // A non-numeric config id becomes 0, which means the general setting with default 0.
            return glGetPPSProperty(oClientInfo, sName, 0, DataTypeFunctions.glCInt(sPPSOrderConfigID));
        }

        /// <summary>
        /// Arbeitet die Firma mit PPS-Aufträgen (allgemeine Einstellung UsePPSOrders)?
        /// </summary>
        public static bool gbGetUsePPSOrders(ClientInfo oClientInfo)
        {
            // Any non-zero value counts as on.
            return GeneralProperties.glGetGeneralProperty(oClientInfo, "UsePPSOrders", 0) != 0;
        }

        /// <summary>
        /// Bereitstellungslager des Auftrags: das der Konfigurationsvorlage, sonst die Einstellung CommissionStockWarehouseID.
        /// </summary>
        public static int glGetCommissionStockWarehouseID(ClientInfo oClientInfo, int lPPSOrderID)
        {
            // An unknown order gives config 0 and so the general CommissionStockWarehouseID.
            int lConfigID = DataMethods.glGetDBValue(oClientInfo, "PPSOrderConfigID", "tdPPSOrders", "PPSOrderID=" + lPPSOrderID.ToString(), 0,
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            return glGetPPSProperty(oClientInfo, "CommissionStockWarehouseID", 0, lConfigID);
        }
    }

    public partial class PPSOrderFunctions
    {
        /// <summary>
        /// HTML-Tabelle der Materialpositionen des PPS-Auftrags für eine Einkaufsposition, Mengen auf cBaseQuantity
        /// umgerechnet (Komponentenmenge je Einheit); bWithHeader gibt eine Kopfzeile aus.
        /// </summary>
        public static string gsGetComponentPrintHTMLPurchase(ClientInfo oClientInfo, int lOrderPosID, int lProductID, int lVariantID, decimal cBaseQuantity,
            int lPPSOrderID, bool bWithHeader, string sLanguage)
        {
            // No order gives an empty string, not an empty table.
            if (lPPSOrderID == 0) return "";
            PPSOrder oOrder = new PPSOrder();
            // Positions are loaded without states; a failed load also gives an empty string, with
            // the error left in oErrors.
            if (!oOrder.bLoad(oClientInfo, lPPSOrderID, false, false)) return "";

            System.Text.StringBuilder sbHTML = new System.Text.StringBuilder("<table>");
            if (bWithHeader)
                sbHTML.Append("<tr><th>" + Dictionary.gsTranslateUserLanguage(oClientInfo, "Artikel", sLanguage) + "</th><th>" +
                    Dictionary.gsTranslateUserLanguage(oClientInfo, "Bezeichnung", sLanguage) + "</th><th>" +
                    Dictionary.gsTranslateUserLanguage(oClientInfo, "Menge", sLanguage) + "</th></tr>");
            // Only the root positions are visited; material positions under another position sit
            // in that position's oPositions and are not listed.
            foreach (PPSOrderPos oPos in oOrder.oPositions)
            {
                if (oPos.lComponentPosTypeID != PPSEnums.wfEnumPPSOrderPosTypes.ecpt_Material) continue;
                // Quantity per unit times the base quantity: 0.25 per unit for 8 units gives 2,
                // and a missing ComponentQuantity counts as 0.
                decimal cQuantity = oPos.oMember["ComponentQuantity", 0m] * cBaseQuantity;
                // Text values are HTML-encoded; the quantity shows up to four decimals without
                // trailing zeros (2.5000 as 2.5, 3 as 3), using the current culture's separator.
                sbHTML.Append("<tr><td>" + System.Web.HttpUtility.HtmlEncode(oPos.oMember.get_sProp("ProductNumber", "")) + "</td><td>" +
                    System.Web.HttpUtility.HtmlEncode(oPos.oMember.get_sProp("Name", "")) + "</td><td>" + cQuantity.ToString("0.####") + " " +
                    System.Web.HttpUtility.HtmlEncode(oPos.oMember.get_sProp("PosUnit", "")) + "</td></tr>");
            }
            return sbHTML.Append("</table>").ToString();
        }

        /// <summary>
        /// HTML-Tabelle der Materialpositionen des PPS-Auftrags einer Verkaufsposition (tdPPSOrders.SalesOrderPosID), sobald
        /// er angelegt ist (lPPSOrderCreated, das Kennzeichen der Position), in der Form des Einkaufs (gsGetComponentPrintHTMLPurchase).
        /// </summary>
        public static string gsGetComponentPrintHTML(ClientInfo oClientInfo, int lOrderPosID, int lProductID, int lVariantID, decimal cBaseQuantity,
            int lPPSOrderCreated, bool bWithHeader, string sLanguage)
        {
            // A position without a created PPS order gives an empty string without any lookup.
            if (lPPSOrderCreated == 0) return "";
            // Only lOrderPosID is used for the lookup, and the clause sorts candidates by
            // PPSOrderID; a result of 0 makes the purchase variant return an empty string.
            int lPPSOrderID = DataMethods.glGetDBValuePQ(oClientInfo, "PPSOrderID", "tdPPSOrders", "SalesOrderPosID=@OrderPosID ORDER BY PPSOrderID",
                new QueryParams("OrderPosID", lOrderPosID));
            return gsGetComponentPrintHTMLPurchase(oClientInfo, lOrderPosID, lProductID, lVariantID, cBaseQuantity, lPPSOrderID, bWithHeader, sLanguage);
        }
    }

    public class PPSProposalFunctions
    {
        /// <summary>
        /// Offene Fertigungsdispo eines Artikels: Basismenge der Fertigungsdispoeinträge, aus denen noch kein Auftrag entstand.
        /// </summary>
        public static decimal gcGetOpenPPSProposalQuantity(ClientInfo oClientInfo, int lProductID, int lVariantID, int lDivisionNr)
        {
            QueryParams PQParams = new QueryParams();
            PQParams.AddParam("ProductID", lProductID);
            PQParams.AddParam("VariantID", lVariantID);
            // Proposals that already have any row in tdPPSProposalOrders are left out of the sum.
            string sClause = "ProductID=@ProductID AND VariantID=@VariantID AND NOT EXISTS (SELECT PPSProposalID FROM tdPPSProposalOrders ppo WHERE ppo.PPSProposalID=tdPPSProposals.PPSProposalID)";
            // Division 0 sums over all divisions.
            if (lDivisionNr != 0)
            {
                PQParams.AddParam("DivisionNr", lDivisionNr);
                sClause += " AND DivisionNr=@DivisionNr";
            }
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "SUM(BaseQuantity) AS Quantity", "tdPPSProposals", sClause, PQParams, "", "",
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // No row gives 0.
            return rs.EOF ? 0 : rs.get_Item("Quantity").cValue;
        }

        /// <summary>
        /// Legt einen Fertigungsdispoeintrag an; oProps bringt weitere Spalten (z.B. ProposalDate). Gibt die PPSProposalID zurück, 0 bei Fehler.
        /// </summary>
        public static int glCreatePPSProposal(ClientInfo oClientInfo, int lProductID, int lVariantID, decimal cBaseQuantity, string sDescription, DynamicObject oProps)
        {
            PPSProposal oProposal = new PPSProposal();
            // The fixed columns are set after gbNew, so they are the values the proposal is
            // inserted with.
            oProposal.oMember.gbNew(oProps);
            oProposal.oMember.set_Prop("ProductID", lProductID);
            oProposal.oMember.set_Prop("VariantID", lVariantID);
            oProposal.oMember.set_Prop("BaseQuantity", cBaseQuantity);
            // An empty or null description is not set here.
            if (!string.IsNullOrEmpty(sDescription)) oProposal.oMember.set_Prop("Description", sDescription);
            if (!oProposal.bInsert(oClientInfo)) return 0;
            // 0 when the insert failed or when no PPSProposalID is found on the member afterwards.
            return oProposal.oMember.get_lProp("PPSProposalID", 0);
        }

        /// <summary>
        /// Verweise des Fertigungsdispoeintrags auf die Bedarfe: sPlanningIDs (durch ; getrennt) aus tdProductPlanning.
        /// </summary>
        public static bool gbInsertReferences(ClientInfo oClientInfo, int lPPSProposalID, string sPlanningIDs)
        {
            List<string> lstIDs = new List<string>();
            // Non-numeric and zero entries are dropped and the rest rewritten as plain integers:
            // "5;abc;;12" gives the list 5,12.
            foreach (string sID in sPlanningIDs.Split(';'))
                if (DataTypeFunctions.glCInt(sID) != 0) lstIDs.Add(DataTypeFunctions.glCInt(sID).ToString());
            // Nothing to reference counts as success, without a query.
            if (lstIDs.Count == 0) return true;
            QueryParams PQParams = new QueryParams();
            PQParams.AddParam("PPSProposalID", lPPSProposalID);
            // GROUP BY writes one reference per PlanningType and OrderPosID even when several
            // planning rows share them; the result is false when no row was inserted.
            return DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdPPSProposalReferences(PPSProposalID,ReferenceType,ReferenceID) SELECT @PPSProposalID,PlanningType,OrderPosID" +
                " FROM tdProductPlanning WHERE PlanningID IN (" + string.Join(",", lstIDs) + ") GROUP BY PlanningType, OrderPosID", PQParams) != 0;
        }
    }

    /// <summary>
    /// Wraps one row of tdPPSProposalOrders taken from a recordset.
    /// </summary>
    public class PPSProposalOrder
    {
        private DynamicObject moMember = null;
        public DynamicObject oMember
        {
            get { if (moMember == null) moMember = new DynamicObject(); return moMember; }
        }

        public bool bLoad(ClientInfo oclientinfo, Recordset rs)
        {
            if (DynamicObjectTools.gbInit(oMember, rs)) return true;
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Fehler beim Einlesen des Fertigungsdispoeintrags"));
            return false;
        }

        public bool bDelete(ClientInfo oclientinfo)
        {
            // Deletes by the id in oMember and always returns true.
            DataMethods2.glDBDelete(oclientinfo, "tdPPSProposalOrders", "PPSProposalOrderID=" + oMember.get_lProp("PPSProposalOrderID", 0).ToString());
            return true;
        }
    }

    public class PPSProposalReference
    {
        private DynamicObject moMember = null;
        public DynamicObject oMember
        {
            get { if (moMember == null) moMember = new DynamicObject(); return moMember; }
        }

        public bool bLoad(ClientInfo oclientinfo, Recordset rs)
        {
            if (DynamicObjectTools.gbInit(oMember, rs)) return true;
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Fehler beim Einlesen des Fertigungsdispoeintrags"));
            return false;
        }

        public bool bDelete(ClientInfo oclientinfo)
        {
            // Deletes by the id in oMember and always returns true.
            DataMethods2.glDBDelete(oclientinfo, "tdPPSProposalReferences", "PPSProposalReferenceID=" + oMember.get_lProp("PPSProposalReferenceID", 0).ToString());
            return true;
        }
    }

    /// <summary>
    /// Append-only list wrapper; entries are enumerated in insertion order.
    /// </summary>
    public class PPSProposalOrders : IEnumerable
    {
        private List<PPSProposalOrder> mcolOrders = new List<PPSProposalOrder>();
        public bool bAdd(PPSProposalOrder oOrder) { mcolOrders.Add(oOrder); return true; }
        public int lCount() { return mcolOrders.Count; }
        public IEnumerator GetEnumerator() { return mcolOrders.GetEnumerator(); }
    }

    public class PPSProposalReferences : IEnumerable
    {
        private List<PPSProposalReference> mcolReferences = new List<PPSProposalReference>();
        public bool bAdd(PPSProposalReference oRef) { mcolReferences.Add(oRef); return true; }
        public int lCount() { return mcolReferences.Count; }
        public IEnumerator GetEnumerator() { return mcolReferences.GetEnumerator(); }
    }
}
