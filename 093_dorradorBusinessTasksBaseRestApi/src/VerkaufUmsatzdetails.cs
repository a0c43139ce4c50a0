/*
 * Returns sales revenue postings from tdStatSalesDetail, enriched with order and position
 * attributes and a label for set membership. When variant data exists, the postings come from a
 * variant-aware derived table instead. oGetRecordset first probes the data for variants and then
 * picks a matching select column, FROM part and ordering. sGetClause limits rows by division,
 * sales period, set handling and the SalesOrders and Products permissions. Failures are logged and
 * returned as null.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using System;
using System.Net.Http;
using System.Web;
using System.Web.Http;




namespace dorrador.BusinessTasks.Base.RestApi
{
    public class VerkaufUmsatzdetails : IDataAccess
    {
    public VerkaufUmsatzdetails()
    {
      sTypeName = "VerkaufUmsatzdetails";
    }

    public override string gsGetSummary()
    {
      return "alle Verkaufs-Umsatzbuchungen mit definierten Filtern/Datensatzberechtigungen";
    }

    public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
    {
      return DataAccessMethods.wfEnumConnectionDataTypes.SalesOrderStats;
    }

    protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
    {
      try
      {
        string sSqlClause = "";
        if (oQueryParams.bHeaderOnly)
          sSqlClause = "1=2";
        else
          sSqlClause = sGetClause(oClientInfo, oConnectionConfig);

        string sAttributeColumns = "";
        // 3000 and 3100 are the same entity numbers used in the avOrder and avOrderPos join
        // conditions below. The prefixes Beleg_ and BelegPos_ keep order attributes and position
        // attributes apart in the result.
        sAttributeColumns = DataAccessMethods.gsGetAttributeColumns(oClientInfo, 3000, "Beleg_", "avOrder");

        string sAttributeColumnsPos = "";
        sAttributeColumnsPos = DataAccessMethods.gsGetAttributeColumns(oClientInfo, 3100, "BelegPos_", "avOrderPos");
        string sSqlL;
        string sSqlF;
        string sSqlO;
        // Checks whether any revenue row has a matching entry in tdSalesOrderPosVariants. The
        // answer decides three things: the FROM source, whether FK_VarianteID comes from
        // MainVariantID or is fixed at 0, and whether MainVariantID is added to the ordering.
        bool bPosVarianteExists = DataMethods.gbDBExists(oClientInfo, "ssd.OrderPosid", "tdStatSalesDetail ssd INNER JOIN tdSalesOrderPosVariants sopv ON ssd.OrderPosID=sopv.OrderPosID", "", nDataSource: PublicEnums.wfEnumDataSources.wfDataSourceData);
        // CombinationsMark 1 is labelled as a bill-of-materials main article, 2 as a component,
        // and any other value as a normal article. sGetClause filters on these same codes.
        sSqlL = "SalesDate AS BelegDatum,ssd.SalesPeriod AS Periode,  " + StringFunctions.vbCrLf() +
            "ssd. ProductID AS FK_ArtikelID," + DataTypeFunctions.gsCStr(BasicFunctions.IIf(bPosVarianteExists, "ssd.MainVariantID as FK_VarianteID", "0 as FK_VarianteID")) + ", CASE WHEN ssd.CombinationsMark = 1 THEN 'Stücklistenhauptartikel' " + StringFunctions.vbCrLf() +
            "       WHEN ssd.CombinationsMark = 2 THEN 'Stücklistenbestandteil' " + StringFunctions.vbCrLf() +
            "       ELSE 'normaler Artikel' " + StringFunctions.vbCrLf() +
            "  END AS HandelssetZeichen, " + StringFunctions.vbCrLf() +
            " ssd.CustomerID AS FK_KundeID,ssd.RepresentativeID AS FK_VertreterID, " + StringFunctions.vbCrLf() +
            " ssd.ProductGroup AS FK_ArtikelgruppeKurz, ssd.CustomerGroup AS FK_KundengruppeKurz, " + StringFunctions.vbCrLf() +
            " ssd.RepresentativeGroup AS FK_VertretergruppeKurz,ssd.OrderID as FK_BelegID,ssd.OrderPosID as FK_BelegPosID," + StringFunctions.vbCrLf() +
            " ssd.DivisionNr as FK_BetriebsstaetteID, ssd.Turnover AS Umsatz, ssd.Quantity AS Menge, ssd.Revenue AS Roherloes  " + StringFunctions.vbCrLf() +
            sAttributeColumns + StringFunctions.vbCrLf() + sAttributeColumnsPos;

        // The derived table is named ssd and renames PosProductID to ProductID, so the shared
        // select list and joins address ssd columns the same way in both branches. Per-variant
        // figures come from vwStatSalesVariants. Date, representative, customer group and order
        // come from the detail row matched on position ID and combination ID.
        if (bPosVarianteExists)
          sSqlF = " ( SELECT ssd.SalesDate,ssv.SalesPeriod, " + StringFunctions.vbCrLf() +
                  " ssv.PosProductID as ProductID,ssv.MainVariantID, ssv.CombinationsMark, " + StringFunctions.vbCrLf() +
                  " ssv.CustomerID, ssd.RepresentativeID,  " + StringFunctions.vbCrLf() +
                  " ssv.ProductGroup, ssd.CustomerGroup,  ssv.OrderPosCombID, " + StringFunctions.vbCrLf() +
                  " ssd.RepresentativeGroup, ssd.OrderID, ssv.OrderPosID, " + StringFunctions.vbCrLf() +
                  " ssv.DivisionNr, ssv.Turnover, ssv.Quantity, ssv.Revenue  " + StringFunctions.vbCrLf() +
                  "   FROM vwStatSalesVariants ssv WITH (NOLOCK) " + StringFunctions.vbCrLf() +
                  "     INNER JOIN tdStatSalesDetail ssd  WITH (NOLOCK) ON ssv.OrderPosID=ssd.OrderPosID AND ssv.OrderPosCombID=ssd.OrderPosCombID) as ssd " + StringFunctions.vbCrLf();
        else
          sSqlF = " tdStatSalesDetail ssd WITH (NOLOCK) " + StringFunctions.vbCrLf();

        // Products are joined as p so that the Products permission clause can be rewritten to that
        // alias. Attribute values are joined per order with entity 3000 and per position with
        // entity 3100.
        sSqlF = sSqlF +
            " LEFT JOIN tdProducts p WITH (NOLOCK)  ON ssd.ProductID=p.ProductID " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdAttributeValues avOrder WITH (NOLOCK)  ON ssd.OrderID=avOrder.RecordID AND avOrder.EntityID=3000 " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdAttributeValues avOrderPos WITH (NOLOCK)  ON ssd.OrderposID=avOrderpos.RecordID AND avOrderPos.EntityID=3100 ";

        // Without variants the ordering is OrderPosID,OrderPosCombID. With variants, MainVariantID
        // is appended as a third key.
        sSqlO = " OrderPosID,OrderPosCombID" + DataTypeFunctions.gsCStr(BasicFunctions.IIf(bPosVarianteExists, ",MainVariantID", ""));

        return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSqlL, sSqlF, sSqlClause, "", sSqlO, oQueryParams));
      }
      catch (Exception e)
      {
        oClientInfo.LogSysEvent("API", "VerkaufUmsatzdetails oGetRecordset", e);
        return null;
      }
    }

    private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
    {
      string sSqlClause = "";
      if (oConnectionConfig == null)
        sSqlClause = "1=2";
      else if (oConnectionConfig.get_bProp("Active", false))
      {
        if (oConnectionConfig.get_lProp("DivisionID", 0) > 0)
          sSqlClause = sSqlClause.gsClauseAnd("(ssd.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID", 0).ToString() + ")");

        sSqlClause = sSqlClause.gsClauseAnd(DataAccessMethods.sGetPeriodClause(oClientInfo, oConnectionConfig.get_sProp("Value1", ""), "ssd.SalesPeriod", 0));

        // When Value2 is SplitSetsYes, normal articles and set components (0 or 2) are kept. Any
        // other value keeps normal articles and set main articles (0 or 1), so a set contributes
        // either through its main article or through its parts, never both.
        if (oConnectionConfig.get_sProp("Value2", "") == "SplitSetsYes")
          sSqlClause = sSqlClause.gsClauseAnd("(ssd.CombinationsMark = 0 Or ssd.CombinationsMark = 2)");
        else
          sSqlClause = sSqlClause.gsClauseAnd("(ssd.CombinationsMark = 0 Or ssd.CombinationsMark = 1)");

        string sClkClause = "";
        //Hier nur die limitierung der tdSalesorders. Da die Umsätze an Positionen gebunden sind, kann die Permission nur
        //einstufig aufgelöst werden (indem nur die Belegnummern, die aus der SO-Permission rauskommen) in den Umsätzen geltend sind.
        sClkClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "SalesOrders", oConnectionConfig.get_sProp("Owner", ""));
        // The order permission is applied as a subquery on tdSalesOrders, so its clause keeps its
        // own table prefix. Only revenue rows whose OrderID that subquery admits pass.
        if (sClkClause.bIsNotNullOrEmpty())
          sSqlClause = sSqlClause.gsClauseAnd("ssd.OrderID IN (SELECT OrderID FROM tdSalesOrders WHERE " + sClkClause + ")");
        sClkClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", oConnectionConfig.get_sProp("Owner", ""));
        // The product permission is rewritten from tdProducts. to p., the alias of the product
        // join in oGetRecordset.
        if (sClkClause.bIsNotNullOrEmpty())
          sSqlClause = sSqlClause.gsClauseAnd(sClkClause.Replace("tdProducts.", "p."));

      }
      else
        sSqlClause = "1=2";

      return sSqlClause;
    }

    }
}
