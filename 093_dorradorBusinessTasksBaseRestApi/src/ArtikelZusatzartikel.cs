/*
 * Serves "ArtikelZusatzartikel": pairs of main product and additional product from
 * tdProductProducts, each with the usage text found through RelationType in tdProductUsages.
 * oGetRecordset uses "1=2" for header-only requests and otherwise the clause from sGetClause. It
 * then runs the paged query built by gsCreatePagedSQL.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using DataTools = dorrador.Sys.Data.DataTools;
using StringFunctions = dorrador.Sys.Tools.StringFunctions;


namespace dorrador.BusinessTasks.Base.RestApi
{
    /// <summary>
    /// Zusatzartikel zu Hauptartikeln
    /// </summary>
 public class ArtikelZusatzartikel : IDataAccess
    {
        private const int lEntityID = 2000;

        public ArtikelZusatzartikel()
        {
            sTypeName = "ArtikelZusatzartikel";
        }

        /// <summary>
        /// gibt den Inhalt des Wertetyps zurück
        /// </summary>
        /// <returns>sTypeContent</returns>
        public override string gsGetSummary()
        {
            return "Zusatzartikel zu Hauptartikel mit dem Verwendungszweck";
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
                // Verwendungszweck comes from a LEFT JOIN, so it is NULL when RelationType has no
                // entry in tdProductUsages.
                string sColumns = "MainProductID AS FK_HauptartikelID,SubProductID AS FK_ZusatzartikelID,ProductUsageDesc AS Verwendungszweck" + StringFunctions.vbCrLf();
                string sTables = " tdProductProducts pp WITH (NOLOCK) " + StringFunctions.vbCrLf() +
                                  " LEFT JOIN tdProductUsages pu WITH (NOLOCK)" +
                                  " ON pp.RelationType=pu.ProductUsageID " + StringFunctions.vbCrLf();
                // Sorting by main product, additional product and relation type gives a fixed
                // order, which paging across requests relies on.
                string sSort = " pp.MainProductID,SubProductID,pp.RelationType";
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sWhere, "", sSort, oQueryParams));
                
            }
            catch (Exception ex)
            {
                // Errors are logged under this class's name, and null is returned.
                oClientInfo.LogSysEvent("API", "ArtikelZusatzartikel oGetRecordset",ex);
                return null;
            }
        }

        /// <summary>
        /// A null config, an inactive config or an empty Owner produces "1=2" and therefore an
        /// empty result.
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
                }
                else
                    sWhere = "1=2";
            }
            return sWhere;
        }
    }

}
