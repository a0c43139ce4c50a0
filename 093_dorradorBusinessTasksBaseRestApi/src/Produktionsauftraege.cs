/*
 * Serves production orders from tdPPSOrders with priority, order-type template, version text and
 * entity attributes. oGetRecordset assembles the column list and joins and pages the query through
 * gsCreatePagedSQL. sGetClause applies the division restriction directly on the order's own
 * DivisionNr. gsGetFieldSummary describes the foreign-key aliases, and goGetConfigDataType ties
 * the source to the PPS configuration.
 */
using System;
using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.RestApi
{ 
    public class Produktionsauftraege : IDataAccess
    {
        public Produktionsauftraege() :base() 
        {
            sTypeName = "Produktionsauftraege";
        }


        public override string gsGetSummary()
        {
            return ""; 
        }

        
        public override string gsGetFieldSummary(string sFieldName)
        {
            switch (sFieldName)
            {
                case "PK_ProduktionsauftragID": return "Eindeutige Produktionsauftrag-ID auf welche aus anderen Tabellen verwiesen wird";
                case "FK_StuecklisteID": return "Verweis auf die Stückliste"; 
                case "FK_ArtikelID": return "Verweis auf den Artikel";
                case "FK_VarianteID": return "Verweis auf die Variante";
                // The case keys are matched exactly against the aliases in sColumns.
                case "FK_UebergeordneterProduktionsauftrag": return "Verweis auf den übergeordneten Prduktionsauftrag"; 
                case "FK_LagersitzungID": return "Verweis auf die Lagersitzung"; 
                case "FK_ZiellagerID": return "Verweis auf das Ziellager";
                case "FK_VerkaufspositionsID": return "Verweis auf die Verkaufsposition";
                case "FK_ReservierungID": return "Verweis auf die Reservierung"; 
                case "FK_Hauptproduktionsauftrag": return "Verweis auf den Hauptproduktionsauftrag"; 
                case "FK_ProjektID": return "Verweis auf das Projekt"; 
                case "FK_AusschussArtikelID": return "Verweis auf den Ausschuss-Artikel";
                case "FK_AusschussVarianteID": return "Verweis auf die Ausschuss-Variante"; 
                case "FK_AusschussZiellager": return "Verweis auf das Ausschuss-Ziellager"; 
                case "FK_VerkaufsbelegID": return "Verweis auf den Verkaufsbeleg";
                case "FK_VerkaufshandelssetpositionsID": return "Verweis auf die Verkaufshandelssetposition"; 
                case "FK_HauptauftragVerkaufspositionsID": return "Verweis auf die Verkaufsposition des Hauptauftrags"; 
                case "FK_MateriallagerID": return "Verweis auf das Materiallager";

                default: 
                    return "";
            }
            
        }


        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.PPS;
        }


        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {


                //zusätzlichen WHERE Bedingungen
                string sWhere = "";
                // Header-only requests use 1=2 and skip the configuration check, so they return
                // columns with no rows.
                if (oQueryParams.bHeaderOnly)
                    sWhere = "1=2";
                else
                   sWhere= sGetClause(oClientInfo, oConnectionConfig); 

                //Attribute für Header-Level
                string sLines = "";
                // Attribute columns of entity 11000 are prefixed Produktionsauftrag_ and read from
                // alias av, and the number matches the av join condition. The result is appended
                // directly after FK_AnlagebenutzerKurz.
                sLines = DataAccessMethods.gsGetAttributeColumns(oClientInfo, 11000, "Produktionsauftrag_", "av");


                //Felder
                string sColumns = "PPSOrderID AS PK_ProduktionsauftragID, po.PPSOrderNumber AS Produktionsauftragsnummer, ComponentID AS FK_StuecklisteID, ProductID AS FK_ArtikelID, VariantID AS FK_VarianteID, dv.ValueDesc AS Versionsnummer, OrderQuantity As Menge, OrderUnit As Mengeneinheit, OrderDecimals As DezimalstellenMengeneinheit, BaseQuantity AS Basismenge, BaseUnit AS Basismengeneinheit, BaseDecimals AS DezimalstellenBasismengeneinheit, ComponentNumber AS Stuecklistennummer, DescriptionText AS Beschreibungstext, " +
                    "UnitConversion AS Mengenumrechnungsfaktor, DivisionNr AS Betriebsstaette, po.IsClosed AS Abgeschlossen, ParentPPSOrderID AS FK_UebergeordneterProduktionsauftrag, StockSessionID AS FK_LagersitzungID, CAST(NextStartdate AS Date) AS Startdatum, WarehouseIn AS FK_ZiellagerID, SalesOrderPosID AS FK_VerkaufspositionsID, ReservationID AS FK_ReservierungID, " +
                    "CASE WHEN PlanningType=0 THEN 'Vorwärts' " +
                    "WHEN PlanningType=1 THEN 'Rückwärts' END AS Terminierungsart, " +
                    "CAST(NextEnddate AS Date) AS Enddatum, IsChangedSubOrder AS IndividuellerUnterproduktionsauftrag, MainPPSOrderID AS FK_Hauptproduktionsauftrag, OrderSubLevel AS Hierarchiestufe, OrderPosPrefix AS NummernpraefixPositionen, ProjectID AS FK_ProjektID, ScrapPercentage AS AusschussanteilProzent, ScrapProductID AS FK_AusschussArtikelID, ScrapVariantID AS FK_AusschussVarianteID, ScrapWarehouseID AS FK_AusschussZiellager, ScrapQuantity AS Ausschussmenge, ScrapUnit AS MengeneinheitAusschuss, " +
                    "pp.PriorityDesc AS Prioritaet, ReferenceSalesOrderID AS FK_VerkaufsbelegID, SalesOrderPosCombID AS FK_VerkaufshandelssetpositionsID, IsManualRemoving As ManuelleEntnahme, " +
                    "poct.ConfigShortDesc AS Auftragstyp, IsTemporary AS Temporaer, MainSalesOrderPosID AS FK_HauptauftragVerkaufspositionsID, PPSVariantMatching AS Variantenvererbung," +
                    "CommissionWarehouseID AS FK_MateriallagerID, MaxImmediatelySize AS Sofortmenge, MaxImmediatelySizeCalcTime AS ZeitstempelSofortmenge, po.CreationDate as Anlagedatum, " +
                    "case when po.IsClosed = -1 THEN (SELECT MAX(ChangeDate) from tdPPSJournalOrderStates jos where jos.PPSOrderID = po.PPSOrderID) else NULL end as Abschlussdatum, po.CreationUser as FK_AnlagebenutzerKurz" + sLines;

               
                //From
                string sFrom = "tdPPSOrders po " +
                       "LEFT JOIN tdProductionPriorities pp WITH (NOLOCK) ON pp.PriorityID = po.PriorityID " +
                        "LEFT JOIN tdPPSOrderConfigTemplates poct WITH (NOLOCK) ON poct.PPSOrderConfigID = po.PPSOrderConfigID " +
                     "LEFT JOIN tdDimensionValues dv WITH (NOLOCK) ON dv.ValueID = po.VersionID " +
                     "LEFT JOIN tdAttributeValues av WITH (NOLOCK) ON av.RecordID = po.PPSOrderID and av.EntityID=11000";


               
                //eindeutiger Index für Abfrage-Paging
                string sUnique = "PPSOrderID";


                // PPSOrderID is unique per order and drives the paging.
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sFrom, sWhere, "", sUnique, oQueryParams));
            }
            catch (Exception ex)
            {
                // On failure the error is logged under sTypeName, and the method returns null.
                oClientInfo.LogSysEvent("API", sTypeName + " oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// Null or inactive configuration gives 1=2. Active with DivisionID 0 or less gives no
        /// filter. Active with DivisionID 5 keeps orders with DivisionNr NULL, 0 or 5, written
        /// without an alias because DivisionNr is unambiguous here.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            //zusätzlichen WHERE Bedingungen
            string sWhere = "";
            if (oConnectionConfig == null)
                sWhere = "1=2";
            else if (oConnectionConfig.get_bProp("Active",false))
            {
                //Configs prüfen
                long lNr = oConnectionConfig.get_lProp("DivisionID", 0);
                if (lNr > 0)
                    sWhere = DataTools.gsClauseAnd(sWhere, "(DivisionNr IS NULL OR DivisionNr=0 OR DivisionNr=" + lNr.ToString()+")");
            }
            else sWhere = "1=2";
            return sWhere;
        }


    }
}
