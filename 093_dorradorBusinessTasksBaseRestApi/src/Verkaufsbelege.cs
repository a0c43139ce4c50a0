/*
 * Serves sales order headers as a REST data source. oGetRecordset selects order, customer,
 * delivery and billing address, employee and attribute columns from tdSalesOrders and its joined
 * tables. It filters them by sGetClause (division, booking period and three permission clauses)
 * and pages the query with gsCreatePagedSQL. It then walks every returned row in memory,
 * converting the internal-currency totals when the order currency differs from the internal
 * currency of the current period, and negating all four totals for order types with a negative
 * StateOutput. Finally it rewinds and returns the recordset; any exception is logged with the
 * current database name and returns null.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using System.Data;
using static dorrador.BusinessTasks.Base.RestApi.DataAccessMethods;
using dorrador.BusinessTasks.Base.RestApi;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Verkaufsbelege : IDataAccess
    {
        public Verkaufsbelege() : base()
        {
            this.sTypeName = "Verkaufsbelege";
        }

        public override string gsGetSummary()
        {
            return "alle Verkaufsbelege mit definierten Filtern/Datensatzberechtigungen";
        }

        /// <summary>
        /// The keys are the aliases of the total columns. The two "Intern" totals are only in
        /// internal currency after the loop in oGetRecordset has converted them.
        /// </summary>
        public override string gsGetFieldSummary(string sFieldName)
        {
            switch (sFieldName)
            {
                case "BelegsummeExkl":
                    {
                        return "Belegsumme in Belegwährung ohne Steuer";
                    }
                case "BelegsummeInkl":
                    {
                        return "Belegsumme in Belegwährung mit Steuer";
                    }
                case "BelegsummeExklIntern":
                    {
                        return "Belegsumme in interner Währung ohne Steuer";
                    }
                case "BelegsummeInklIntern":
                    {
                        return "Belegsumme in interner Währung mit Steuer";
                    }
                default:
                    {
                        return "";
                    }
            }
        }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.SalesOrder_Pos;
        }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {

            try
            {
                var sClause = "";
                if (oQueryParams.bHeaderOnly)
                    sClause = "1=2";
                else
                    sClause = sGetClause(oClientInfo, oConnectionConfig);
                var sAttributeColumns = "";

                // Entity 3000 and alias "avOrder" must match the tdAttributeValues join in
                // sTables.
                sAttributeColumns = DataAccessMethods.gsGetAttributeColumns(oClientInfo, 3000, "Beleg_", "avOrder");

                // BelegsummeExklIntern (gross minus tax) and BelegsummeInklIntern (gross) start in
                // the order's own currency; only the loop below converts them to internal
                // currency. The loop also reads Waehrung, Waehrungskurs, BuchungsDatum and
                // HiddenStateOutput, so these aliases must not change. An OrderState outside 0 to
                // 3 matches no WHEN branch, so Belegstatus is NULL.
                var SQLFields = @" so.OrderID AS PK_BelegID, CASE so.OrderState WHEN 0 THEN 'neu' WHEN 1 THEN 'verarbeitet' WHEN 2 THEN 'in Bearbeitung' WHEN 3 THEN 'gedruckt' END AS Belegstatus"
                             + @", so.DivisionNr AS FK_BetriebsstaetteID, so.ProjectID AS FK_ProjektID"
                             + @",sot.TypeDesc AS BelegartBeschreibung, OrderTypeInitials AS BelegartKurz"
                             + @", so.OrderType AS FK_VerkaufsbelegartID, OrderNumber AS Belegnummer, BookingDate AS BuchungsDatum, BookingPeriod AS Buchungsperiode"
                             + @", so.CustomerID AS FK_KundeID,so.CustomerNumber AS Kundennummer, so.CustomerGroup AS FK_KundengruppeKurz, so.RepresentativeID AS FK_VertreterID, so.RepresentativeGroup AS FK_VertretergruppeKurz, so.UserName as FK_BearbeiterBenutzerKurz, so.Matchcode AS KundeKurzbezeichnung, AdressTitle AS KundeAnrede,so.Name1 AS KundeName,so.Name2 AS KundeNameZusatz, so.Street AS KundeStrasse, so.Street2 AS KundeStrasse2, so.Country AS KundeLand,"
                             + @"so.PostalCode AS KundePostleitzahl, so.City AS KundeOrt, soa.SAName1 AS LieferName, soa.SAName2 AS LieferNameZusatz, soa.SAStreet AS LieferStraße, soa.SAStreet2 AS LieferStraßeZusatz, soa.SACountry AS LieferLand, soa.SAPostalCode AS LieferPostleitzahl, soa.SACity AS LieferOrt, soa.SAContactID AS LieferAnsprechpartnerID, soa.SAContactName AS LieferAnsprechpartner, soa.PAName1 AS RechnungName, soa.PAName2 AS RechnungNameZusatz, soa.PAStreet AS RechnungStraße, soa.PAStreet2 AS RechnungStraßeZusatz, soa.PACountry AS RechnungLand, soa.PAPostalCode AS RechnungPostleitzahl, soa.PACity AS RechnungOrt, soa.PAContactID AS RechnungAnsprechpartnerID, soa.PAContactName AS RechnungAnsprechpartner"
                             + @", so.OrderSum AS BelegsummeExkl, so.OrderSumGross AS BelegsummeInkl, so.TaxSum AS Steuerbetrag, (so.OrderSumGross-so.TaxSum) AS BelegsummeExklIntern, so.OrderSumGross As BelegsummeInklIntern, so.ShipmentCondition AS Versandart, sot.StateOutput AS HiddenStateOutput, so.DeliveryCondition AS Lieferbedingung,CurrUnit AS Waehrung,so.CurrRate AS Waehrungskurs"
                             + @", CASE WHEN so.pricetype=0 THEN 'Netto' ELSE 'Brutto' END as Preiskennzeichen,so.Language AS Sprache, so.Completed AS BelegAbgeschlossen, so.VATNumber AS FK_UmsatzsteuerID"
                             + @",so.DeliveryDate AS BelegLieferdatum,so.ReferenceText AS Belegbetreff, so.ValidTo AS BelegGueltigBis, so.TourID AS FK_TourID"
                             + @",so.ReferenceOrderID AS FK_VorgaengerbelegID,so.SalesDistrictID AS FK_GebietID,so.CostCenter AS FK_KostenstelleID, so.CostObjective AS FK_KostentraegerID"
                             + @", so.StockSessionID AS FK_LagersitzungID, so.InvoiceTo AS FK_RechnungsempfaengerKundeID, so.ValutaDate AS ValutaDatum,so.OrderCompleted AS BelegVollstaendigErfuellt, so.OrderCompleted1 AS BelegLieferungErfuellt"
                             + @", sos.StateDesc AS ManuellerBelegstatus, sog.SalesOrderGroupDesc AS Beleggruppe, MainReferenceNumber AS Referenz, sosrc.SourceDesc AS Belegherkunft, so.ContactID AS FK_AnsprechspartnerID"
                             + @", so.ContactName AS ZuHaendenText, so.OrderSumCashDiscountable AS SkontierfaehigeSumme, so.DeliveryAddressID AS FK_LieferadresseID, so.WeightSum AS BeleggewichtKG,so.ReferenceSign AS IhrZeichen, so.orderdate AS BelegDatum, so.Referencepurchaseorderid AS FK_ReferenzEinkaufsbelegID,so.CollectiveInvoiceTypeOrder AS Sammelrechnungskreis, so.CentralTransactor as FK_ZentralreguliererID"
                             + @",so.CreationDate as Anlagedatum,so.CreationUser as FK_AnlagebenutzerKurz, so.ChangeDate as Aenderungsdatum,so.ChangeUser as FK_AenderungsbenutzerKurz, emp.EmployeeNumber as VerantwortlicherMitarbeiterNummer,emp.EmployeeID as FK_VerantwortlicherMitarbeiterID,aEmp.Matchcode as VerantwortlicherMitarbeiterKurzbez "
                             + sAttributeColumns;

                // The INNER joins mean a row needs matching tdSalesOrderTypes, tdCustomers and
                // tdAddresses entries. The aliases c and a are also the targets that sGetClause
                // rewrites the Customers and Addresses permission clauses to.
                var sTables = " tdSalesOrders so  WITH (NOLOCK) INNER JOIN tdSalesOrderTypes sot WITH (NOLOCK) ON so.OrderType=sot.OrderType INNER JOIN tdCustomers c WITH (NOLOCK) ON so.CustomerID=c.CustomerID "
                                   + @" INNER JOIN tdAddresses a  WITH (NOLOCK) ON so.AddressID=a.AddressID "
                                   + @" LEFT JOIN tdSalesOrderStates sos  WITH (NOLOCK) ON so.ManualOrderState=sos.StateID "
                                   + @" LEFT JOIN tdSalesOrderGroups sog WITH (NOLOCK)  ON so.SalesOrderGroup=sog.SalesOrderGroupName "
                                   + @" LEFT JOIN tdSalesOrderAddresses soa WITH (NOLOCK) ON so.OrderID = soa.OrderID "
                                   + @" LEFT JOIN tdAttributeValues avOrder WITH (NOLOCK) ON so.OrderID=avOrder.RecordID AND avOrder.EntityID=3000 "
                                   + @" LEFT JOIN tdSalesOrderSources sosrc WITH (NOLOCK) ON so.OrderSource = sosrc.SourceName "
                                   + " LEFT JOIN tdEmployees emp WITH (NOLOCK) ON  so.EmployeeID = emp.EmployeeID "
                                   + @" LEFT JOIN tdAddresses aEmp  WITH (NOLOCK) ON emp.AddressID=aEmp.AddressID ";

                //Eindeutige Kombination aus fixen Werten
                var sOrderClause = "so.OrderID";

                // This is the internal currency of the client's current period, and each row's
                // Waehrung is compared against it.
                var sCurr = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);

                var rsData = DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(SQLFields, sTables, sClause, "", sOrderClause, oQueryParams));

                // The loop writes back into the recordset, so the returned totals are no longer
                // the raw database values.
                while (!rsData.EOF)
                {
                    // Conversion runs only when the row's currency differs from the internal one.
                    // A NULL Waehrungskurs is passed to Currencies.gcCurrConvert as rate 0,
                    // together with the booking date.
                    if (sCurr != rsData["Waehrung"].sValue)
                    {
                        double dCurr = 0d;
                        if (DataTypeFunctions.IsDBNull(rsData["Waehrungskurs"].Value))
                        {
                            dCurr = 0;
                        }
                        else
                        {
                            dCurr = rsData["Waehrungskurs"].dValue;
                        }

                        // Both internal totals are converted from the row's currency to sCurr. The
                        // remaining arguments 0d and true are passed as they stand.
                        rsData["BelegsummeExklIntern"].Value = Currencies.gcCurrConvert(oClientInfo, rsData["BelegsummeExklIntern"].cValue, rsData["BuchungsDatum"].dtValue, rsData["Waehrung"].sValue, dCurr, sCurr, 0d, true);
                        rsData["BelegsummeInklIntern"].Value = Currencies.gcCurrConvert(oClientInfo, rsData["BelegsummeInklIntern"].cValue, rsData["BuchungsDatum"].dtValue, rsData["Waehrung"].sValue, dCurr, sCurr, 0d, true);

                    }

                    // For order types with a negative StateOutput all four totals are negated, so
                    // 100 becomes -100. This happens after conversion, so the converted values are
                    // the ones that get negated.
                    if (rsData["HiddenStateOutput"].lValue < 0)  //Beleg mit negativen Summen
                    {
                        rsData["BelegsummeExkl"].Value = -rsData["BelegsummeExkl"].cValue;
                        rsData["BelegsummeInkl"].Value = -rsData["BelegsummeInkl"].cValue;
                        rsData["BelegsummeExklIntern"].Value = -rsData["BelegsummeExklIntern"].cValue;
                        rsData["BelegsummeInklIntern"].Value = -rsData["BelegsummeInklIntern"].cValue;
                    }

                    rsData.MoveNext();
                }

                // Rewinds to the first row so the caller reads from the start; without it the
                // returned recordset would be left at EOF.
                rsData.MoveFirst();
                return rsData;
            }
            catch (Exception ex)
            {
                // The current database name is added to the log text so the entry shows which
                // database failed.
                oClientInfo.LogSysEvent("API", "Verkaufsbelege oGetRecordset " + oClientInfo.oClientProperties.get_sCurrentDatabase(false), ex);
                return null;
            }
        }

        /// <summary>
        /// Returns "1=2" when the config is missing or inactive. Otherwise it combines an optional
        /// division filter (only for DivisionID &gt; 0) and the booking-period filter that
        /// sGetPeriodClause builds from the Value1 string on so.BookingPeriod. It then adds
        /// permission clauses for sales orders, customers and addresses.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {

            string sClause = "";
            if ((oConnectionConfig == null))
            {
                sClause = "1=2";
            }
            else if (oConnectionConfig.get_bProp("Active", false) == true)
            {
                // Mandanten einschränken
                if (oConnectionConfig.get_lProp("DivisionID", 0) > 0)
                    sClause = DataTools.gsClauseAnd(sClause, "(so.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID", 0) + ")");

                //Datum/Buchungsperiode 
                sClause = DataTools.gsClauseAnd(sClause, DataAccessMethods.sGetPeriodClause(oClientInfo, oConnectionConfig.get_sProp("Value1", ""), "so.BookingPeriod", 0));

                //Berechtigungen / Zugriffsrechte
                var sNewClause = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "SalesOrders", oConnectionConfig.get_sProp("Owner", ""));
                // Each permission clause names its full table, so it is rewritten to the alias
                // used in sTables (so, c or a) before merging. An empty clause adds nothing.
                if (sNewClause.bIsNotNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, sNewClause.Replace("tdSalesOrders.", "so."));

                //Berechtigungen / Zugriffsrechte
                sNewClause = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", oConnectionConfig.get_sProp("Owner", ""));
                if (sNewClause.bIsNotNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, sNewClause.Replace("tdCustomers.", "c."));

                //Berechtigungen / Zugriffsrechte
                sNewClause = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", oConnectionConfig.get_sProp("Owner", ""));
                if (sNewClause.bIsNotNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, sNewClause.Replace("tdAddresses.", "a."));
            }
            else
            {
                sClause = "1=2";
            }


            return sClause;
        }
    }
}
