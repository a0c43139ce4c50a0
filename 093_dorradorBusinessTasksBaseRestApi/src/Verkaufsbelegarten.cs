/*
 * Serves the list of sales order types as a REST data source, reducing each type's booking
 * behaviour to -1, 0 or 1. oGetRecordset reads tdSalesOrderTypes, maps the sign of the stock,
 * financials, planning and statistics columns through CASE expressions, and pages the query with
 * gsCreatePagedSQL. gsGetFieldSummary describes those five derived columns under their output
 * names. sGetClause returns "1=2" only when the config is missing. Errors are logged and return
 * null.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using static dorrador.BusinessTasks.Base.RestApi.DataAccessMethods;
using dorrador.BusinessTasks.Base.RestApi;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Verkaufsbelegarten : IDataAccess
    {
        public Verkaufsbelegarten() : base()
        {
            this.sTypeName = "Verkaufsbelegarten";
        }

        public override string gsGetSummary()
        {
            return "Verkaufsbelegarten mit Infos zu Beleglogik";
        }

        /// <summary>
        /// The keys are the column aliases from the SQL in oGetRecordset, so renaming an alias
        /// there needs the matching case here. Any other name returns an empty string.
        /// </summary>
        public override string gsGetFieldSummary(string sFieldName)
        {
            switch (sFieldName)
            {
                case "Lagerbuchung":
                    {
                        return "1, wenn die Menge zum Lager gebucht wird, -1 wenn die Menge abgebucht wird und 0, wenn der Beleg keine Lagerbuchung schreibt";
                    }
                case "Fibuuebergabe":
                    {
                        return "1, wenn Betrag positiv an die Fibu übergeben wird(z,B. Rechnung), -1 wenn der Betrag negativ gebucht wird(z.B. Gutschrift) und 0, wenn der Beleg keine Fibubuchung schreibt(z.B. Lieferschein)";
                    }
                case "Dispowirksam":
                    {
                        return "1, wenn die Menge als Bedarf gebucht wird, -1 wenn die Menge als geplanter Zugang verarbeitet wird und 0, wenn der Beleg keine Dispoeinträge schreibt";
                    }
                case "Mengenumsatzwirksam":
                    {
                        return "1, wenn die Menge positiv in die Umsatzstatistik geschrieben werden, -1 wenn die Mengen negativ in die Umsatzstatistik gehen und 0, wenn der Beleg keine Mengenstatistikwerte schreibt";
                    }
                case "Umsatzwirksam":
                    {
                        return "1, wenn die Betrag/Roherlös positiv in die Umsatzstatistik gebucht wird, -1 wenn die Mengen negativ in die Umsatzstatistik gehen und 0, wenn der Beleg keine Statistikwerte schreibt";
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

                // Each CASE reduces a signed setting to its sign. For example, WarehouseStock 5
                // gives Lagerbuchung 1, -2 gives -1 and 0 gives 0. Fibuuebergabe maps the other
                // way round: a positive Fincancials value gives -1 and a negative one gives 1.
                var SQLFields = @" OrderType as PK_VerkaufsbelegartID,TypeDesc as Belegart,NumberRange as Nummernkreis, " + StringFunctions.vbCrLf()
                    + @" CASE WHEN WarehouseStock>0 THEN 1 WHEN WarehouseStock<0 THEN -1 ELSE 0 END AS Lagerbuchung, " + StringFunctions.vbCrLf()
                    + @" CASE WHEN Fincancials>0 THEN -1 when Fincancials<0 THEN 1 ELSE 0 END AS Fibuuebergabe, " + StringFunctions.vbCrLf()
                    + @" CASE WHEN PlanningOperation>0 THEN 1 WHEN PlanningOperation<0 THEN -1 ELSE 0 END AS Dispowirksam, " + StringFunctions.vbCrLf()
                    + @" CASE WHEN QuantityStat>0 THEN 1 WHEN QuantityStat<0 THEN -1 ELSE 0 END AS Mengenumsatzwirksam, " + StringFunctions.vbCrLf()
                    + @" CASE WHEN RevenueStat>0 THEN 1 WHEN RevenueStat<0 THEN -1 ELSE 0 END AS Umsatzwirksam ";


                // This is a single table with no alias, so the field list and the order clause use
                // bare column names.
                var sTables = " tdSalesOrderTypes WITH (NOLOCK)  ";

                var sOrderClause = " OrderType ";
                var rsData = DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(SQLFields, sTables, sClause, "", sOrderClause, oQueryParams));

                return rsData;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API", "Verkaufsbelegarten oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// With a non-null config the clause stays empty, so neither Active nor DivisionID limits
        /// this list. Only a missing config returns "1=2".
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {

            string sClause = "";
            if ((oConnectionConfig == null))
            {
                sClause = "1=2";
            }
            else
            {
            }

            return sClause;
        }
    }
}
