/*
 * Serves "ArtikelVariantenDimensionswerte": one row per variant and dimension entry from
 * tdDimensionCombinations, with the dimension name and description and, through LEFT JOINs, the
 * matching dimension value and charge data. oGetRecordset takes its WHERE clause from sGetClause,
 * which applies the same product division and permission rules as the variant type. It then passes
 * the columns, tables and sort to gsCreatePagedSQL and runs the result.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using DataTools = dorrador.Sys.Data.DataTools;
using StringFunctions = dorrador.Sys.Tools.StringFunctions;


namespace dorrador.BusinessTasks.Base.RestApi
{
    /// <summary>
    /// Dimensionswerte und Chargen der Artikelvarianten
    /// </summary>
 public class ArtikelVariantenDimensionswerte : IDataAccess
    {

        public ArtikelVariantenDimensionswerte()
        {
            sTypeName = "ArtikelVariantenDimensionswerte";
        }

        /// <summary>
        /// gibt den Inhalt des Wertetyps zurück
        /// </summary>
        /// <returns>sTypeContent</returns>
        public override string gsGetSummary()
        {
            
            return "Zu einer Variante die Dimensionswerte/Chargen auf einzelnen Zeilen";
        }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.Products;
        }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                string sWhere = "";
                if (oQueryParams.bHeaderOnly)
                    sWhere = "1=2";
                else
                {
                    sWhere = sGetClause(oClientInfo, oConnectionConfig);
                }

                // Value and charge columns come from LEFT JOINs, so either group is NULL on rows
                // where the entry has no matching value or charge.
                string sColumns = "dc.VariantID as FK_ArtikelVarianteID,D.DimensionName as DimensionName,d.DimensionDesc as DimensionBeschreibung," + StringFunctions.vbCrLf() +
                                    " c.ChargeNumber as ChargeNummer,c.ChargeName as ChargeName,c.ChargeDescription as ChargeBezeichnung, " + StringFunctions.vbCrLf() +
                                    " dv.ValueDesc as DimensionsWert, dv.OrderIndex as DimensionsSortierIndex, c.ExpirationDate as Chargenablaufsdatum " + StringFunctions.vbCrLf();
                // tdDimensionValues and tdCharges are both matched on DimensionID plus
                // DimensionValueID, the latter compared to ValueID or ChargeID. Which table
                // supplies data therefore depends on which one holds that ID for the dimension.
                string sTables = " tdDimensionCombinations dc WITH (NOLOCK) " + StringFunctions.vbCrLf();
                sTables += " INNER JOIN tdDimensions d WITH (NOLOCK) ";
                sTables += " ON dc.DimensionID=d.DimensionID " + StringFunctions.vbCrLf();
                sTables += " LEFT JOIN tdDimensionValues dv WITH (NOLOCK)";
                sTables += " ON dc.DimensionID=dv.DimensionID AND dc.DimensionValueID=dv.ValueID " + StringFunctions.vbCrLf();
                sTables += " LEFT JOIN tdCharges c WITH (NOLOCK)";
                sTables += " ON dc.DimensionID=c.DimensionID AND dc.DimensionValueID=c.ChargeID "+StringFunctions.vbCrLf();
                    
                
                // Sorting by variant and then dimension keeps all lines of one variant together
                // across pages.
                string sSort = " dc.VariantID,dc.DimensionID";
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sWhere, "", sSort, oQueryParams));
                
            }
            catch (Exception ex)
            {
                // Logs the failure and returns null instead of throwing.
                oClientInfo.LogSysEvent("API", "ArtikelVariantenDimensionswerte oGetRecordset",ex);
                return null;
            }
        }

        /// <summary>
        /// Without a null config, Active = true and a non-empty Owner, the result is "1=2".
        /// Otherwise it keeps only entries with DimensionValueID &gt; 0 whose variant belongs to a
        /// product allowed by the division and permission filters.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sWhere = "";
            if (oConnectionConfig == null)
                sWhere = "1=2";
            else
            {
                if (oConnectionConfig.get_bProp("Active", false) && oConnectionConfig.get_sProp("Owner", "").Length>0)
                {
                    string sProductClause = "";
                    if (oConnectionConfig.get_lProp("DivisionID", 0) > 0)
                        sProductClause = DataTools.gsClauseAnd(sProductClause, "(Division IS NULL OR Division=0 OR Division=" + oConnectionConfig.get_lProp("DivisionID", 0)+")");
                    string sEntityClause = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", oConnectionConfig.get_sProp("Owner", ""));
                    if (sEntityClause.bIsNotNullOrEmpty())
                        sProductClause = DataTools.gsClauseAnd(sProductClause, sEntityClause);
                    if (sProductClause.Length > 0)
                        sProductClause = " WHERE " + sProductClause;

                    // sWhere is still "" here, so the first call starts the clause and the variant
                    // subquery is added to it.
                    sWhere = DataTools.gsClauseAnd(sWhere, "dc.DimensionValueID>0" );
                    sWhere = DataTools.gsClauseAnd(sWhere, "dc.VariantID IN (SELECT VariantID FROM tdProductVariants WITH (NOLOCK)  WHERE ProductID IN (SELECT ProductID FROM tdProducts " + sProductClause + "))");
                }
                else
                    sWhere = "1=2";
            }
            return sWhere;
        }
    }
}
