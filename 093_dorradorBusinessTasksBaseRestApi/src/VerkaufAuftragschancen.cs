/*
 * Serves sales opportunities as a REST data source. oGetRecordset builds one SQL query over
 * tdSalesOpportunities and its lookup tables, pages it with gsCreatePagedSQL and runs it through
 * DataMethods.grsGetDBRecordsetDirect. The WHERE text comes from sGetClause, which reads the
 * connection config (Active, DivisionID, Value1, Owner) and merges in the entity permission rules.
 * A header-only request skips sGetClause and uses "1=2", which is never true, so no rows come
 * back. Any exception is logged and returns null.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using static dorrador.BusinessTasks.Base.RestApi.DataAccessMethods;
using dorrador.BusinessTasks.Base.RestApi;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class VerkaufAuftragschancen : IDataAccess
    {
        public VerkaufAuftragschancen() : base()
        {
            this.sTypeName = "VerkaufAuftragschancen";
        }
        public override string gsGetSummary()
        {
            return "alle VerkaufAuftragschancen mit definierten Filtern/Datensatzberechtigungen";
        }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.SalesOpportunities;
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

                sAttributeColumns = DataAccessMethods.gsGetAttributeColumns(oClientInfo, 7000, "Chance_", "avOpportunity");
                // BewerteterAuftragswert weights the internal order sum by the phase and rating
                // percentages. A missing phase value counts as 100 (full weight), a missing rating
                // as 0 and a missing sum as 0. For example, with no phase, rating 100 and sum 1000
                // the result is 1 * 1 * 1000 = 1000. Chancenbewertung joins the rating description
                // with its value in parentheses, followed by a percent sign.
                var SQLFields = @" OpportunityDesc AS Chancenbeschreibung,sOppor.AddressID AS FK_AddresseID, " + StringFunctions.vbCrLf()
                                                     + @" sOppor.CustomerID AS FK_KundeID, sOppor.RepresentativeID AS FK_VertreterID, " + StringFunctions.vbCrLf()
                                                     + @" sOppor.ProjectID AS FK_ManuelleProjektID, so.ProjectID AS FK_BelegProjektID, " + StringFunctions.vbCrLf()
                                                     + @" sOppor.CreationDate AS Aufnahmedatum, sOppor.OpportunityDate AS ErwartetesDatum, " + StringFunctions.vbCrLf()
                                                     + @" sOppor.OrderSumInternal AS Auftragswert, sOppor.OrderID as FK_VerkaufBelegID,so.OrderNumber as Belegnummer, " + StringFunctions.vbCrLf()
                                                     + @" (ISNULL(sosp.PhaseRatingValue,100)/100) * (ISNULL(sor.RatingValue,0)/100) * ISNULL(sOppor.OrderSumInternal,0) AS BewerteterAuftragswert, " + StringFunctions.vbCrLf()
                                                     + @" sosp.PhaseDesc AS Vertriebsphase,sos.StateDesc AS Status, sor.RatingDesc + ' (' + CAST(ISNULL(sor.RatingValue,'') AS NVARCHAR(10)) + '%)' AS Chancenbewertung, " + StringFunctions.vbCrLf()
                                                     + @" lr.LossReasonDesc AS Verlustgrund " + StringFunctions.vbCrLf() + sAttributeColumns;

                // The INNER JOIN on tdSalesOpportunityRatings drops opportunities whose
                // OpportunityRating has no matching RatingID. All other joins are LEFT, so a
                // missing state, phase, loss reason or linked order only gives NULL columns. The
                // attribute join alias avOpportunity and EntityID 7000 must match the values
                // passed to gsGetAttributeColumns above.
                var sTables = " tdSalesOpportunities sOppor WITH (NOLOCK) " + StringFunctions.vbCrLf()
                                  + @" LEFT JOIN tdAttributeValues avOpportunity WITH (NOLOCK)  ON sOppor.OpportunityID=avOpportunity.RecordID AND avOpportunity.EntityID=7000 " + StringFunctions.vbCrLf()
                                  + @" INNER JOIN tdSalesOpportunityRatings sor WITH (NOLOCK) ON sOppor.OpportunityRating = sor.RatingID " + StringFunctions.vbCrLf()
                                  + @" LEFT JOIN tdSalesOpportunityStates sos WITH (NOLOCK) ON sOppor.completed=sos.stateid " + StringFunctions.vbCrLf()
                                  + @" LEFT JOIN tdSalesOpportunitySalesPhases sosp WITH (NOLOCK) ON sOppor.SalesPhaseID = sosp.PhaseID " + StringFunctions.vbCrLf()
                                  + @" LEFT JOIN tdLossReasons lr WITH (NOLOCK) ON lr.LossReasonName=sOppor.LossReason " + StringFunctions.vbCrLf()
                                  + @" LEFT JOIN tdSalesOrders so WITH (NOLOCK) ON sOppor.OrderID=so.OrderID ";

                // Ordering by OpportunityID gives the paged query a fixed sort column.
                var sOrderClause = " sOppor.OpportunityID";
                var rsData = DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(SQLFields, sTables, sClause, "", sOrderClause, oQueryParams));

                return rsData;
            }
            catch (Exception ex)
            {
                // Errors are logged and reported as a null recordset, so callers must check for
                // null instead of catching an exception.
                oClientInfo.LogSysEvent("API", "VerkaufAuftragschancen oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// Returns "1=2" (no rows) when the config is missing or not Active. Otherwise it combines
        /// an optional division filter (only for DivisionID &gt; 0), an optional open-only filter
        /// and the permission clause, each through DataTools.gsClauseAnd. With none of these set
        /// the clause stays empty.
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
                    sClause = DataTools.gsClauseAnd(sClause, "(sOppor.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID", 0) + ")");

                // If Value1 is true, only opportunities with Completed=0 are returned.
                if (oConnectionConfig.get_bProp("Value1", false) == true)
                {
                    sClause = DataTools.gsClauseAnd(sClause, "sOppor.Completed=0");
                }
                // The permission clause names columns as tdSalesOpportunities.<column>, but the
                // query aliases that table as sOppor, so the prefix is rewritten before merging.
                // The Owner property is passed straight to the permission lookup.
                var sNewClause = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "SalesOpportunities", oConnectionConfig.get_sProp("Owner", ""));
                if (sNewClause.bIsNotNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, sNewClause.Replace("tdSalesOpportunities.", "sOppor."));

            }
            else
            {
                sClause = "1=2";
            }

            return sClause;
        }
    }
}
