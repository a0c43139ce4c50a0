/*
 * Lists sales order positions with product, representative, pricing, tax, delivery state, weight
 * and revenue-code details, plus position attributes. oGetRecordset starts from tdSalesOrders and
 * LEFT JOINs positions, main positions and lookup tables. sGetClause decides which positions
 * count: product positions, optionally subtotals and surcharges, an optional division, a booking
 * period, one view of sets, and the SalesOrders permissions. Header-only requests and inactive or
 * missing configurations get 1=2 and return no rows.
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
    public class VerkaufsbelegPositionen : IDataAccess
    {
    public VerkaufsbelegPositionen()
    {
      sTypeName = "VerkaufsbelegPositionen";
    }

    public override string gsGetSummary()
    {
      return "alle Verkaufsbelegpositionen mit definierten Filtern/Datensatzberechtigungen";
    }

    public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
    {
      return DataAccessMethods.wfEnumConnectionDataTypes.SalesOrder_Pos;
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

        string sSqlL;
        string sSqlF;
        string sSqlO;
        string sAttributeColumns = "";
        // Entity number 3100 and alias avOrderPos must match the avOrderPos join condition in the
        // FROM part.
        sAttributeColumns = DataAccessMethods.gsGetAttributeColumns(oClientInfo, 3100, "BelegPos_", "avOrderPos");

        // Representative, representative group and delivery date fall back to the order header
        // through ISNULL when the position leaves them NULL. The three money columns take the sign
        // of RevenueStat: with RevenueStat -1 and InternalTurnover 100, UmsatzInterneWaehrung is
        // -100, while RevenueStat 0 or above leaves it at 100. UmsatzBasismenge is QuantityStat
        // times BaseQuantity. PosType codes 1 to 8 are spelled out, and any other code shows as
        // --.
        sSqlL = " sop.OrderPosID AS PK_BelegPosID,sop.OrderID AS FK_BelegID, sop.ProductID AS FK_ArtikelID,sop.ProductNumber AS ArtikelNummer, " + StringFunctions.vbCrLf() +
            " sop.ProductGroup AS FK_ArtikelgruppeKurz, " + StringFunctions.vbCrLf() +
            " CombinationsMark AS StuecklistenZeichen,ProductTypeDesc AS Artikeltyp,ISNULL(sop.RepresentativeID,so.representativeid) AS FK_VertreterID, " + StringFunctions.vbCrLf() +
            " ISNULL(sop.RepresentativeGroup,so.RepresentativeGroup) AS Vertretergruppe," + StringFunctions.vbCrLf() +
            " CASE WHEN RevenueStat<0 THEN -1 ELSE 1 END *sop.InternalTurnover AS UmsatzInterneWaehrung," + StringFunctions.vbCrLf() +
            " CASE WHEN RevenueStat<0 THEN -1 ELSE 1 END *sop.InternalRevenue AS RoherloesInterneWaehrung, " + StringFunctions.vbCrLf() +
            " CASE WHEN RevenueStat<0 THEN -1 ELSE 1 END *sop.Turnover AS UmsatzBelegwaehrung, " + StringFunctions.vbCrLf() +


            " sop.BaseQuantity AS Basismenge, " + StringFunctions.vbCrLf() +
            " CASE WHEN sop.PosType=1 THEN 'normale Position'  " + StringFunctions.vbCrLf() +
            "	WHEN  sop.PosType=2 THEN 'manuelle Position' " + StringFunctions.vbCrLf() +
            "	WHEN  sop.PosType=3 THEN 'Alternativposition' " + StringFunctions.vbCrLf() +
            "	WHEN  sop.PosType=4 THEN 'Textposition' " + StringFunctions.vbCrLf() +
            "	WHEN  sop.PosType=5 THEN 'Zwischensumme' " + StringFunctions.vbCrLf() +
            "	WHEN  sop.PosType=6 THEN 'Seitenwechsel' " + StringFunctions.vbCrLf() +
            "	WHEN  sop.PosType=7 THEN 'Gruppentitel' " + StringFunctions.vbCrLf() +
            "	WHEN  sop.PosType=8 THEN 'Zuschlag' " + StringFunctions.vbCrLf() +
            "	ELSE '--' " + StringFunctions.vbCrLf() +
            "	END as Positionsart, " + StringFunctions.vbCrLf() +
            " QuantityStat*sop.BaseQuantity AS UmsatzBasismenge, " + StringFunctions.vbCrLf() +
            " sop.PosNumber as PosNummer,sop.Name1 AS PosBezeichnung,sop.Name2 AS PosBezeichnungZusatz, " + StringFunctions.vbCrLf() +
            " sop.Quantity AS Menge,sop.Unit AS Mengeneinheit,sop.Price AS Einzelpreis,sop.PriceS AS PreisGesamt,sop.Discount AS RabattProzent, " + StringFunctions.vbCrLf() +
            " sop.DiscountS AS RabattBetrag,sop.TaxKey AS Steuerschluessel, tk.TaxKeyDesc AS SteuerschluesselBezeichnung, " + StringFunctions.vbCrLf() +

            " ISNULL(sop.DeliveryDate,so.DeliveryDate) AS Lieferdatum,sop.ValuationPrice AS Artikeleinzelwert,sop.BaseUnit AS Basismengeneinheit, " + StringFunctions.vbCrLf() +
            " sop.CostCenter AS FK_KostenstelleID,sop.CostObjective AS FK_KostentraegerID, " + StringFunctions.vbCrLf() +
            " sop.PosCompleted AS VollstandigErfuellt,sop. PosCompleted1 AS LieferungErfuellt, " + StringFunctions.vbCrLf() +
            " somp.State1 as BasismengeBestellt,somp.State2 as BasismengeGeliefert,somp.State3 as BasismengeVerrechnet," + StringFunctions.vbCrLf() +
            " somp.Completed1 as PositionVollstaendigGeliefert,somp.Completed2 as PositionVollstaendigVerrechnet, " + StringFunctions.vbCrLf() +
            " sop.Weight AS ArtikelEinzelgewicht,sop.WeightUnit AS ArtikelGewichtseinheit,sop.WeightS AS ArtikelGesamtgewicht, " + StringFunctions.vbCrLf() +


            " somp.MainPositionID as FK_HauptPosID, " + StringFunctions.vbCrLf() +
            " sop.RevenueCode AS Erloescode, " + StringFunctions.vbCrLf() +
            " rcp.RevenueCodeDesc AS ErloescodeBezeichnung, " + StringFunctions.vbCrLf() +
            " sop.SalesAccountID as FK_SachkontoID " + StringFunctions.vbCrLf() +

            sAttributeColumns;

        // Because orders are LEFT JOINed to positions, an order without positions gives a row of
        // NULL position columns. The sop.ProductID>0 test in sGetClause removes such rows, since a
        // comparison with NULL is not true.
        sSqlF = " tdSalesOrders so  WITH (NOLOCK) " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdSalesOrderTypes sot WITH (NOLOCK) ON so.OrderType=sot.OrderType  " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdSalesOrderPos sop WITH (NOLOCK)  ON so.OrderID=sop.OrderID  " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdProductTypes pt  WITH (NOLOCK) ON sop.ProductType=pt.ProductTypeID " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdSalesOrderMainPos somp  WITH (NOLOCK) ON sop.MainPosID=somp.MainPositionID " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdTaxKeys tk  WITH (NOLOCK) ON sop.TaxKey=tk.TaxKey " + StringFunctions.vbCrLf() +
            " LEFT JOIN tdAttributeValues avOrderPos WITH (NOLOCK)  ON sop.OrderposID=avOrderpos.RecordID AND avOrderPos.EntityID=3100  " +
            " LEFT JOIN tdRevenueCodesProd rcp ON rcp.RevenueCode = sop.RevenueCode ";
        sSqlO = "sop.OrderPosID";
        return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSqlL, sSqlF, sSqlClause, "", sSqlO, oQueryParams));
      }
      catch (Exception e)
      {
        // Errors are logged under the source name and produce a null recordset instead of an
        // exception.
        oClientInfo.LogSysEvent("API", "VerkaufsbelegPositionen oGetRecordset", e);
        return null;
      }
    }

    /// <summary>
    /// Builds the filter step by step with gsClauseAnd, starting from the product-position test. An
    /// active configuration therefore always restricts to product positions, widened only by the
    /// Value2 option.
    /// </summary>
    private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
    {
      string sSqlClause = "";
      if (oConnectionConfig == null)
        sSqlClause = "1=2";
      else if (oConnectionConfig.get_bProp("Active", false))
      {
        string sClause;
        sClause = "sop.ProductID>0";
        // When Value2 reads as the number -1, subtotal (PosType 5) and surcharge (PosType 8)
        // positions are also let through. The test then becomes (sop.ProductID>0 OR sop.PosType=5
        // OR PosType=8).
        if (oConnectionConfig.get_lProp("Value2", 0) == -1)
          sClause = "(" + sClause + " OR sop.PosType=5 OR PosType=8)";
        sSqlClause = sSqlClause.gsClauseAnd(sClause);

        // A DivisionID above 0 limits rows to that division; for example, 2 gives
        // (so.DivisionNr=2). A value of 0 keeps all divisions.
        if (oConnectionConfig.get_lProp("DivisionID", 0) > 0)
          sSqlClause = sSqlClause.gsClauseAnd("(so.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID", 0).ToString() + ")");

        // The booking period restriction is built from Value1 by sGetPeriodClause against
        // so.BookingPeriod.
        sSqlClause = sSqlClause.gsClauseAnd(DataAccessMethods.sGetPeriodClause(oClientInfo, oConnectionConfig.get_sProp("Value1", ""), "so.BookingPeriod", 0));

        // Value2 is also read as text here. SplitSetsYes keeps set components (mark 2); any other
        // value keeps set main articles (mark 1). Normal positions (mark 0) and positions with a
        // NULL mark pass in both cases.
        if (oConnectionConfig.get_sProp("Value2", "") == "SplitSetsYes")
          sSqlClause = sSqlClause.gsClauseAnd("(CombinationsMark IS NULL OR CombinationsMark = 0  Or CombinationsMark = 2)");
        else
          sSqlClause = sSqlClause.gsClauseAnd("(CombinationsMark IS NULL OR CombinationsMark = 0  Or CombinationsMark = 1)");

        string sClkClause;
        sClkClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "SalesOrders", oConnectionConfig.get_sProp("Owner", ""));
        // The SalesOrders permission clause refers to tdSalesOrders, which is aliased as so here,
        // so its prefix is rewritten before the clause is appended.
        if (sClkClause.bIsNotNullOrEmpty())
          sSqlClause = sSqlClause.gsClauseAnd(sClkClause.Replace("tdSalesOrders.", "so."));
      }
      else
        sSqlClause = "1=2";

      return sSqlClause;
    }

    }
}
