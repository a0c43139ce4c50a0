/*
 * Serves production-order positions, meaning the material and work-step rows of
 * tdPPSOrderPositions, as a read-only data source with German column aliases. oGetRecordset first
 * gets a WHERE clause from sGetClause, or uses a false predicate for header-only requests. It then
 * builds a column list, a join list and a paging key, passes them to gsCreatePagedSQL and runs the
 * result. gsGetFieldSummary describes the aliased key columns, and goGetConfigDataType binds the
 * source to the PPS connection configuration. Any exception is logged and becomes a null
 * recordset.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.RestApi
{ 
    public class MaterialUndArbeitsgaenge : IDataAccess
    {
        public MaterialUndArbeitsgaenge() :base() 
        {
            // sTypeName is reused as the prefix of the log message in oGetRecordset.
            sTypeName = "MaterialUndArbeitsgaenge";
        }


        public override string gsGetSummary()
        {
            return ""; 
        }

        
        /// <summary>
        /// The keys must match the aliases produced in sColumns. Any name not listed, including
        /// every non-key column, yields an empty string.
        /// </summary>
        public override string gsGetFieldSummary(string sFieldName)
        {
            switch (sFieldName)
            {
                case "PK_MaterialUndArbeitsgangID": return "Eindeutige Material und Arbeitsgang-ID auf welche aus anderen Tabellen verwiesen wird";
                case "FK_ProduktionsauftragID": return "Verweis auf den Produktionsauftrag"; 
                case "FK_UebergeordnetesMaterialUndArbeitsgangID": return "Verweis auf das übergeordnete Material und Arbeitsgang";
                case "FK_ReferenzID": return "Verweis auf die Referenz";
                case "FK_ReferenzVarianteID": return "Verweis auf die Referenz-Variante";
                case "FK_ReferenzVersionID": return "Verweis auf die Referenz-Version"; 
                case "FK_Abgangslager": return "Verweis auf das Abgangslager"; 
                case "FK_UnterProduktionsauftragID": return "Verweis auf den Unterproduktionsauftrag";
                case "FK_FremdfertigungLieferantID": return "Verweis auf den Lieferanten (Fremdfertigung)"; 
                case "FK_FremdfertigungArtikelID": return "Verweis auf den Artikel (Fremdfertigung)"; 
                case "FK_ArbeitsplatzID": return "Verweis auf den Arbeitsplatz"; 
                case "FK_StuecklistenpositionID": return "Verweis auf die Stücklistenposition";
                case "FK_FremdfertigungVarianteID": return "Verweis auf die Variante (Fremdfertigung)";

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
                // A header-only request gets the always-false predicate 1=2, so the query returns
                // the column layout but no rows, and sGetClause is not consulted at all.
                if (oQueryParams.bHeaderOnly)
                    sWhere = "1=2";
                else
                   sWhere= sGetClause(oClientInfo, oConnectionConfig); 

                //Attribute für Positions-Level
                string sLines = "";
                // The attribute columns come from entity 11100 under the prefix
                // MaterialUndArbeitsgang_ and read from alias av. The same number must appear in
                // the av join below, or the columns would read attribute values of another entity.
                // The result is appended directly after the last fixed column without a separator.
                sLines = DataAccessMethods.gsGetAttributeColumns(oClientInfo, 11100, "MaterialUndArbeitsgang_", "av");

                //Felder
                string sColumns = "PPSOrderPosID AS PK_MaterialUndArbeitsgangID," +
                    "PPSOrderID AS FK_ProduktionsauftragID,OrderPosIndex AS Positionsreihenfolge,ParentPosID AS FK_UebergeordnetesMaterialUndArbeitsgangID," +
                    "pop.PosIndex AS Positionsnummer,cpt.DescriptionText AS KomponentenTyp,pop.ReferenceKeyID AS FK_ReferenzID,pop.ReferenceKeyVariantID AS FK_ReferenzVarianteID,pop.ReferenceKeyVersionID AS FK_ReferenzVersionID,pop.DescriptionText AS Beschreibungstext," +
                    "PosQuantity AS Positionsmenge,PosUnit AS Positionsmengeneinheit,PosDecimals AS DezimalstellenPositionsmenge,pop.BaseQuantity AS Positionsbasismenge,pop.BaseUnit AS Positionsbasismengeneinheit,pop.BaseDecimals AS DezimalstellenPositionsbasismenge,UnitConversion AS Umrechnungsfaktor," +
                    "PosNumber AS HierarchischePositionsnummer,BaseComponentQuantity AS Basisverwendungsfaktor,WarehouseOut AS FK_Abgangslager,ComponentQuantity AS Verwendungsfaktor,PPSSubOrderID AS FK_UnterProduktionsauftragID,cpept.DescriptionText AS Buchungsart," +
                       "ExternalSupplierID AS FK_FremdfertigungLieferantID,ExternalProductID AS FK_FremdfertigungArtikelID,pop.WorkcenterID AS FK_ArbeitsplatzID,wc.Name1 AS Arbeitsplatz,pop.IsPrintable AS Druckbar," +
                    "KeepTogether As Zusammenhalten,CASE WHEN pop.ReduceQuantityType=1 THEN 'Nie' " +
                    " WHEN pop.ReduceQuantityType=2 THEN 'Lager' " +
                    " WHEN pop.ReduceQuantityType=3 THEN 'Verfügbarer Bestand' " +
                    " WHEN pop.ReduceQuantityType=4 THEN 'Immer' END AS MaterialentnahmeStattUnterauftrag," +
                    "pop.ComponentPosID AS FK_StuecklistenpositionID,cp.DescriptionText AS Stuecklistenposition,ExternalVariantID AS FK_FremdfertigungVarianteID,pop.OverlapQuantity AS Ueberlappungsmenge," +
                    "KeepTogetherState2 AS ZusammenhaltenEinplanen,KeepTogetherState3 AS ZusammenhaltenFreigeben,KeepTogetherState4 AS ZusammenhaltenRueckmelden,KeepTogetherState5 AS ZusammenhaltenFertigmelden,ExternalUnitConverionFormula AS FremdfertigungUmrechnungsformel,pop.CreationDate as Anlagedatum,pop.CreationUser as FK_AnlagebenutzerKurz" + sLines;

               
                //From
                string sFrom = "tdPPSOrderPositions pop WITH (NOLOCK) " +
                    "LEFT JOIN tdComponentPosTypes cpt WITH (NOLOCK) ON pop.ComponentPosTypeID = cpt.ComponentPosTypeID " +
                      "LEFT JOIN tdWorkcenters wc WITH (NOLOCK) ON pop.WorkcenterID = wc.WorkcenterID " +
                       "LEFT JOIN tdComponentPos cp WITH (NOLOCK) ON pop.ComponentPosID = cp.ComponentPosID " +
                   "LEFT JOIN tdComponentPosExternalProductionTypes cpept WITH (NOLOCK) ON pop.ExternalProduction = cpept.ExternalProductionTypeID " +
                    "LEFT JOIN tdAttributeValues av WITH (NOLOCK) ON av.RecordID = pop.PPSOrderPosID and av.EntityID=11100";

               
                //eindeutiger Index für Abfrage-Paging
                string sUnique = "PPSOrderPosID";


                // PPSOrderPosID is the primary key of the positions table, so it gives the pager a
                // unique, stable key. The empty argument supplies no extra ordering.
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sFrom, sWhere, "", sUnique, oQueryParams));
            }
            catch (Exception ex)
            {
                // Callers receive null rather than an exception and must check for it.
                oClientInfo.LogSysEvent("API", sTypeName + " oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// Null config or an inactive config gives 1=2, which returns no rows. An active config
        /// with DivisionID 0 or less gives an empty clause, which applies no filter. With
        /// DivisionID 3, only positions whose order has DivisionNr NULL, 0 or 3 remain. Positions
        /// carry no division of their own, so the filter goes through a subquery on tdPPSOrders.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            //zusätzlichen WHERE Bedingungen
            string sWhere = "";
            if (oConnectionConfig == null)
                sWhere = "1=2";
            else if (oConnectionConfig.get_bProp("Active", false))
            {
                //Configs prüfen
                long lNr = oConnectionConfig.get_lProp("DivisionID", 0);
                if (lNr > 0)
                    sWhere = DataTools.gsClauseAnd(sWhere, "PPSOrderID IN (SELECT PPSOrderID FROM tdPPSOrders WHERE DivisionNr IS NULL OR DivisionNr=0 OR DivisionNr=" + lNr.ToString() + ")");
            }
            else sWhere = "1=2";
            return sWhere;
        }


    }
}
