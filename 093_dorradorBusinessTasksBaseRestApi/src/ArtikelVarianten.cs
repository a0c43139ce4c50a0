/*
 * Serves the REST data type "ArtikelVarianten": one row per product variant, with the variant's
 * base fields, its attribute values and one name column plus one sort-index column for each
 * dimension of types 1, 3 and 5. oGetRecordset first takes a WHERE clause from sGetClause, or
 * "1=2" for a header-only request. It then reads tdDimensions to build those dimension columns at
 * run time and wraps everything in gsCreatePagedSQL. When the query returns at least one row, it
 * appends a placeholder row with ID 0 before handing back the recordset.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using DataTools = dorrador.Sys.Data.DataTools;
using StringFunctions = dorrador.Sys.Tools.StringFunctions;


namespace dorrador.BusinessTasks.Base.RestApi
{
    /// <summary>
    /// Artikel und einzelne Varianten
    /// </summary>
 public class ArtikelVarianten : IDataAccess
    {
        /// <summary>
        /// Entity number used twice in oGetRecordset: to pick the attribute columns and in the
        /// tdAttributeValues join condition. Both uses read this one constant, so they cannot drift
        /// apart.
        /// </summary>
        private const int lEntityID = 2200;

        public ArtikelVarianten()
        {
            sTypeName = "ArtikelVarianten";
        }

        /// <summary>
        /// gibt den Inhalt des Wertetyps zurück
        /// </summary>
        /// <returns>sTypeContent</returns>
        public override string gsGetSummary()
        {
            
            return "kompletter Artikelstamm mit definierten Filtern/Datensatzberechtigungen";
        }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.Products;
        }

        /// <summary>
        /// Returns the paged variant recordset. On any exception it logs the error and returns
        /// null, so callers must handle a null result.
        /// </summary>
        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                string sWhere = "";
                // "1=2" is never true, so the query still yields the full column layout but no
                // rows.
                if (oQueryParams.bHeaderOnly)
                    sWhere = "1=2";
                else
                {
                    sWhere = sGetClause(oClientInfo, oConnectionConfig);
                }

                string sFields = "";
                // The alias "av" passed here has to match the alias of the tdAttributeValues LEFT
                // JOIN in sTables, or the generated column list would not resolve.
                sFields = DataAccessMethods.gsGetAttributeColumns(oClientInfo, lEntityID, "ArtikelVariante_", "av");
                string sColumns, sTables, sSort;
                string sAddColumns = "";
                string sDimensionDescColumns = "";
                // Each dimension read here adds two output columns and two matching pivot
                // expressions, so the result width depends on what tdDimensions holds when the
                // call runs.
                Recordset oDimRs=DataMethods.grsGetDBRecordset(oClientInfo, "DimensionID,DimensionName", "tdDimensions", "DimensionType IN (1,3,5)");
                while (!oDimRs.EOF)
                {
                    // Builds the column base from the cleaned dimension name plus "_" plus the ID.
                    // For example, a dimension with ID 7 ends in "_7", which keeps two dimensions
                    // apart even if their cleaned names are equal.
                    string sDimensionColumnName = StringFunctions.gsCleanWordText(oDimRs["DimensionName"].sValue) + "_" + oDimRs["DimensionID"].lValue.ToString();
                    sAddColumns += ",[" + DataAccessMethods.gsPrepareSQLColumnName("DimName_" + sDimensionColumnName) + "]" + StringFunctions.vbCrLf();
                    sAddColumns += ",[" + DataAccessMethods.gsPrepareSQLColumnName("DimName_" + sDimensionColumnName) + "SortierIndex]" + StringFunctions.vbCrLf();
                    // Pivots the one-row-per-dimension data into columns. MAX over a CASE that
                    // yields ValueDesc only for this dimension's name, and '' otherwise, leaves
                    // that variant's value. The name is put in a SQL literal with each ' doubled,
                    // so O'Neil becomes 'O''Neil'.
                    sDimensionDescColumns += ",MAX(CASE WHEN DimensionName='" + oDimRs["DimensionName"].sValue.Replace("'", "''") +
                                    "' THEN ValueDesc ELSE '' END) AS [" + DataAccessMethods.gsPrepareSQLColumnName("DimName_" + sDimensionColumnName) + "]"
                                    + StringFunctions.vbCrLf();
                    sDimensionDescColumns += ",MAX(CASE WHEN DimensionName='" + oDimRs["DimensionName"].sValue.Replace("'", "''") +
                                    "' THEN OrderIndex ELSE 0 END) AS [" + DataAccessMethods.gsPrepareSQLColumnName("DimName_" + sDimensionColumnName) + "SortierIndex]"
                                    + StringFunctions.vbCrLf();
                    oDimRs.MoveNext();
                }
                // The outer select lists the variant fields with German aliases, then the
                // attribute columns, then the dimension columns. These columns come out of the
                // grouped subquery, since sAddColumns uses the same bracketed names as the aliases
                // in sDimensionDescColumns.
                sColumns = "pv.VariantID as PK_VarianteID, ProductID as FK_ArtikelID,VariantDesc as Variantenbezeichnung,IsExpired as VarianteAusgeschlossen," + StringFunctions.vbCrLf() +
                    " MainVariantID as FK_HauptvarianteID,StockNotification as VarianteMeldebestand,VariantText as VarianteLangtext,EANNumber as VariantenEANNummer " + StringFunctions.vbCrLf() + sFields + sAddColumns;
                // Because the dimension subquery is joined with INNER JOIN, a variant with no rows
                // in tdDimensionCombinations for any dimension does not appear in the result.
                sTables = " tdProductVariants pv WITH (NOLOCK) " + StringFunctions.vbCrLf() +
                            " LEFT JOIN tdAttributeValues av WITH (NOLOCK) ON pv.VariantID=av.RecordID AND av.EntityID=" + lEntityID + " " + StringFunctions.vbCrLf() +
                            " INNER JOIN ( SELECT VariantID " + StringFunctions.vbCrLf() +
                            sDimensionDescColumns + StringFunctions.vbCrLf() +
                            "     FROM " + StringFunctions.vbCrLf() +
                            " ( " + StringFunctions.vbCrLf() +
                            " SELECT pv.VariantID,d.DimensionName, dv.ValueDesc, dv.OrderIndex " + StringFunctions.vbCrLf() +
                            " FROM tdProductVariants pv WITH (NOLOCK) " + StringFunctions.vbCrLf() +
                            " INNER JOIN tdDimensionCombinations dc WITH (NOLOCK) ON pv.VariantID=dc.VariantID " + StringFunctions.vbCrLf() +
                            " INNER JOIN tdDimensions d WITH (NOLOCK) ON dc.DimensionID=d.DimensionID " + StringFunctions.vbCrLf() +
                            " INNER JOIN tdDimensionValues dv WITH (NOLOCK) ON dc.DimensionValueID=dv.ValueID AND dc.DimensionID=dv.DimensionID " + StringFunctions.vbCrLf() +
                            " WHERE DimensionCombinations IS NOT NULL " + StringFunctions.vbCrLf() +
                            " ) AS Variants   " + StringFunctions.vbCrLf() +
                            " GROUP BY VariantID ) as VariantDimensionInfos   " + StringFunctions.vbCrLf() +
                            " ON pv.VariantID=VariantDimensionInfos.VariantID   " + StringFunctions.vbCrLf();
                sSort = " pv.VariantID";
                // The finished SQL is paged and sorted by pv.VariantID, so the order between pages
                // stays stable.
                Recordset oQueryRS=DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sWhere, "", sSort, oQueryParams));
                // The extra row with PK_VarianteID 0 and the text "keine Variante" is added only
                // when real rows exist. MoveFirst then puts the cursor back on the first record
                // for the caller.
                if (oQueryRS.RecordCount>0)
                {
                    oQueryRS.AddNew();
                    oQueryRS["PK_VarianteID"].Value = 0;
                    oQueryRS["FK_ArtikelID"].Value = 0;
                    oQueryRS["Variantenbezeichnung"].Value = "keine Variante";
                    oQueryRS.MoveFirst();
                }
                return oQueryRS;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API", "ArtikelVarianten oGetRecordset",ex);
                return null;
            }
        }

        /// <summary>
        /// Access filter for the variants. A null config, an inactive config or an empty Owner
        /// gives "1=2", so no rows come back. Otherwise variants are limited to products that pass
        /// the division filter and the owner's product permissions.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sWhere = "";
            if (oConnectionConfig == null)
                sWhere = "1=2";
            else
            {
                // Both conditions are required: Active defaults to false and Owner to "", so a
                // config missing either key yields no data.
                if (oConnectionConfig.get_bProp("Active", false) && oConnectionConfig.get_sProp("Owner", "").Length>0)
                {
                    string sProductClause = "";
                    if (oConnectionConfig.get_lProp("DivisionID", 0) > 0)
                        sProductClause = DataTools.gsClauseAnd(sProductClause, "(Division IS NULL OR Division=0 OR Division=" + oConnectionConfig.get_lProp("DivisionID", 0)+")");
                    // Permission clause for the "Products" entity and the configured owner. It is
                    // added only when it is not empty.
                    string sEntityClause = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", oConnectionConfig.get_sProp("Owner", ""));
                    if (sEntityClause.bIsNotNullOrEmpty())
                        sProductClause = DataTools.gsClauseAnd(sProductClause, sEntityClause);
                    if (sProductClause.Length > 0)
                        sProductClause = " WHERE " + sProductClause;
                    // With neither a division nor a permission clause, the subquery has no WHERE
                    // and covers all products in tdProducts.
                    sWhere="pv.ProductID IN (SELECT ProductID FROM tdProducts  WITH (NOLOCK) "+ sProductClause+ ")";
                }
                else
                    sWhere = "1=2";
            }
            return sWhere;
        }
    }

}
