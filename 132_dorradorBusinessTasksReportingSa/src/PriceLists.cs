/*
 * Builds a price list report through the IRptInterface callbacks: a caption, a group title per
 * price list, a column header, the rows of one page and the page count. The report's XML parameter
 * string feeds every callback, and msGetTables and msGetClause build the shared FROM and WHERE
 * parts, so the page count and the body page over the same rows. goGetRptHeader fills sAttrFields
 * and sAttrTables with the attribute columns and their joins, and the body and the count read them
 * back. Build the header on the same instance before asking for the body or the count, or no
 * attribute columns or joins are added. Both footers come back as null.
 */
#pragma warning disable 1573

using System;
using System.Text;
using dorrador.Sys;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using dorrador.Sys.Xml;
using dorrador.Sys.Document;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesBasics
{
    /// <summary>
    /// Has no constructor and keeps state only in the two attribute strings, which the header
    /// writes and the body and table builder read.
    /// </summary>
    public class PriceLists : IRptInterface
    {
    /// <summary>
    /// Takes the language from cboLanguage, or the user's language when it is empty, and returns
    /// the translated word "Preisliste" as the caption.
    /// </summary>
    string IRptInterface.gsGetRptCaption(ClientInfo    oClientInfo,
                                                                 string   sParams)
    //­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­-­­­­­ 
    // Funktion übernimmt Daten aus Params, Parameter und
    // Rechteinformationen des Bedieners und liefert eine
    // Kopfzeile für den Bericht.


    {
      // This language fallback appears again in the info string, the body and msGetTables, so the
      // caption, the group titles and the product descriptions share one language.
      string sLanguage = XmlFunctions.gsGetXMLText(sParams, "cboLanguage");

      if (System.String.IsNullOrEmpty(sLanguage))
        sLanguage = User.gsGetUserLanguage(oClientInfo, "");

      return Dictionary.gsTranslateUserLanguage(oClientInfo, "Preisliste", sLanguage);
    }
    //------------------------------------------------------------------------

    string IRptInterface.gsGetRptInfoString(ClientInfo    oClientInfo,
                                                                    string   sParams,
                                                                    wfEnumRptInfoStrings nInfoString)
    //­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­-­­­­­ 
    // Funktion übernimmt Daten aus Params, Parameter und
    // Rechteinformationen des Bedieners und liefert einen
    // Info-String zur Gruppe (Header oder Footer)

    {
      // Only wfRptInfoGroupTitle produces text, so any other kind of info string comes back empty.
      string sInfoText = "";
      Int32 lPriceListID;
      string sLanguage;
      string sPriceListDesc = "";
      Recordset rs;
    //--------------------------------------------

      sLanguage = XmlFunctions.gsGetXMLText(sParams, "cboLanguage");

      if (System.String.IsNullOrEmpty(sLanguage))
        sLanguage = User.gsGetUserLanguage(oClientInfo, "");

      // The group value is the price list ID. It is converted with Convert.ToInt32, so an empty or
      // non-numeric value throws instead of giving zero.
      if (nInfoString == wfEnumRptInfoStrings.wfRptInfoGroupTitle)
      {
        lPriceListID = Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""));
        // Reads the description, type and validity dates of the single price list that heads this
        // group.
        rs = DataMethods.grsGetDBRecordset(oClientInfo, "PriceListDesc,PriceListType,ValidFrom,ValidTo",
          "tdPriceLists", "PriceListID=" + lPriceListID.ToString(), "", "", wfEnumDataSources.wfDataSourceData);
        sPriceListDesc = DataMethods.gsGetDBValue(oClientInfo, "PriceListDesc", "tdPriceLists",
          "PriceListID=" + lPriceListID.ToString(), "", wfEnumDataSources.wfDataSourceData);

        // $1 is replaced right away with the list's description, before any validity text is
        // added. This leaves $1 free for the ValidFrom date in the text added after it.
        sInfoText = Dictionary.gsTranslateUserLanguage(oClientInfo, "Preisliste: $1", sLanguage);
        sInfoText = StringFunctions.Replace(sInfoText, "$1", rs.get_Fields("PriceListDesc").sValue,true);

        // With a start date, a type 1 list gets the "$2:" prefix, and $2 becomes the translated
        // "Aktionspreisliste" at the end. For example, a type 1 list named X valid from <from> to
        // <to> reads "Preisliste: X<br> Aktionspreisliste: Gültig von <from> bis <to>".
        if (rs.get_Fields("ValidFrom").Value != DBNull.Value)
        {
          if (rs.get_Fields("PriceListType").lValue == 1)
            sInfoText += "<br> " + Dictionary.gsTranslateUserLanguage(oClientInfo, "$2: Gültig von $1", sLanguage);
          else
            sInfoText += "<br> " + Dictionary.gsTranslateUserLanguage(oClientInfo, "Gültig von $1", sLanguage);
          sInfoText = StringFunctions.Replace(sInfoText, "$1", rs.get_Fields("ValidFrom").sValue,true);
        }

        // Without a start date but with an end date, only "Gültig" is added, and the next block
        // adds " bis <to>". With neither date, nothing follows the description.
        if (rs.get_Fields("ValidFrom").Value == DBNull.Value &&
            rs.get_Fields("ValidTo").Value != DBNull.Value)
        {
          if (rs.get_Fields("PriceListType").lValue == 1)
            sInfoText += "<br> " + Dictionary.gsTranslateUserLanguage(oClientInfo, "$2: Gültig", sLanguage);
          else
            sInfoText += "<br> " + Dictionary.gsTranslateUserLanguage(oClientInfo, "Gültig", sLanguage);
        }

        if (rs.get_Fields("ValidTo").Value != DBNull.Value)
        {
          sInfoText += " " + Dictionary.gsTranslateUserLanguage(oClientInfo, "bis", sLanguage);
          sInfoText += " " + rs.get_Fields("ValidTo").sValue;
        }

        // Runs after all the pieces are added, because only the appended validity text carries $2.
        sInfoText = StringFunctions.Replace(sInfoText, "$2", Dictionary.gsTranslateUserLanguage(oClientInfo, "Aktionspreisliste", sLanguage),true);

        // The checkbox value is -1 when it is ticked. The $PageBreak$ marker is put in front, so
        // each price list group starts on its own page.
        if (XmlFunctions.gsGetXMLText(sParams, "chkNewPage", "0") == "-1")
          sInfoText = "$PageBreak$" + sInfoText;
      }

      return sInfoText;
    }
    //------------------------------------------------------------------------

    clsRptHeader IRptInterface.goGetRptHeader(ClientInfo    oClientInfo,
                                                                 string   sParams)
    //­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­-­­­­­ 
    // Funktion übernimmt Daten aus Params, Parameter und
    // Rechteinformationen des Bedieners und liefert ein
    // RptHeader-Objekt mit den Feldern des Reports.


    {
      // The language here is used as read from cboLanguage, without the fallback to the user's
      // language that the other methods apply.
      string sLanguage = XmlFunctions.gsGetXMLText(sParams, "cboLanguage");
      clsRptHeader RptHeader = new clsRptHeader();
    //---------------------------------------------

      RptHeader.gAddItem("70", "Artikelnummer", wfEnumAligns.wfAlignLeft, "");
      // The width "*" marks this column, which gets the composed ProductName built in the body, as
      // the one that takes the remaining width.
      RptHeader.gAddItem("*", "Bezeichnung", wfEnumAligns.wfAlignLeft, "");
      // Columns marked wfStyleHidden start hidden. The body computes the net price and difference
      // columns only when the report settings show at least one of them.
      RptHeader.gAddItem("150", "Kurzbezeichnung", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("150", "Kurzbez.(Zusatz)", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("150", "Artikelbezeichnung", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("150", "Artikelbez.(Zusatz)", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("150", "Variantenbez.", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("150", "Varianten-ID", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("100", "Artikelgruppe", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("100", "HST-Nummer", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("250", "Hersteller", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("100", "EAN-Nummer", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("100", "Artikeltyp", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("250", "Langtext", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHidden);
      // Uses the same edition check as bWWS in grsGetRptBody, which adds the Quantity column under
      // the same condition. The two must stay in step so the header and the recordset agree on the
      // columns.
      if( Editions.gbCheckUserEditions(oClientInfo, "KFM2,WWS,FIL")) RptHeader.gAddItem("70", "Ab Menge", wfEnumAligns.wfAlignRight, "");
      RptHeader.gAddItem("30", "Einheit", wfEnumAligns.wfAlignLeft, "");
      RptHeader.gAddItem("120", "BME", wfEnumAligns.wfAlignLeft, "",(int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("70", "Preis", wfEnumAligns.wfAlignRight, "");
      RptHeader.gAddItem("40", "Währung", wfEnumAligns.wfAlignLeft, "");
      clsRptHeaderItem oHeaderItem;
      // goAddItem returns the item so the four purchase price columns can get four-decimal
      // formatting. The average stock column keeps the default format.
      oHeaderItem = RptHeader.goAddItem("90", "Mittlerer EK", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleHidden);
      oHeaderItem.sNumberFormat = "#0.0000";
      RptHeader.gAddItem("90", "Durch. Bestand", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleHidden);
      oHeaderItem = RptHeader.goAddItem("90", "Letzer EK", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleHidden);
      oHeaderItem.sNumberFormat = "#0.0000";
      oHeaderItem = RptHeader.goAddItem("90", "Kalk. EK", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleHidden);
      oHeaderItem.sNumberFormat = "#0.0000";
      oHeaderItem = RptHeader.goAddItem("90", "Kalk. EK2", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleHidden);
      oHeaderItem.sNumberFormat = "#0.0000";
      RptHeader.gAddItem("75", "Preiseinheit", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("100", "Preis(Netto EW)", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("75", "Int.Wert", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("75", "Differenzwert", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("75", "Abschlag(%)", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("75", "Aufschlag(%)", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("75", "Länge", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("75", "Breite", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("75", "Höhe", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleHidden);
      RptHeader.gAddItem("80", "Artikelbild", wfEnumAligns.wfAlignCenter, "", (int)wfEnumStyles.wfStyleHidden);
      // Adds the attribute columns to the header and writes the matching SELECT fragment and join
      // fragment into sAttrFields and sAttrTables by reference. Later callbacks on this instance
      // read them from there.
      ReportingTools.gAddAttributeColumns(oClientInfo, 2000, RptHeader, true, "p.ProductID", ref sAttrFields, ref sAttrTables);

      // Translates the column captions in one pass after all the columns, attribute columns
      // included, are added.
      RptHeader.gbTranslateDescriptions(oClientInfo, sLanguage, "*");

      return RptHeader;
    }
    //------------------------------------------------------------------------

    Recordset IRptInterface.grsGetRptBody(ClientInfo    oClientInfo,
                                                                 string   sParams,
                                                                 Int32    lPage)
    //­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­-­­­­­ 
    // Funktion übernimmt Daten aus Params, Parameter und
    // Rechteinformationen des Bedieners und liefert ein
    // Recordset mit den Daten der einzelnen Zeilen (lPage).

    {
      // Runs one paged SQL query, then loops over the fetched page to fill the computed columns.
      // These are the display name, the formatted quantity and price, the optional net and
      // difference values and the optional picture tags.
      string  sLanguage;
      Recordset rs;
      StringBuilder sbSql = new StringBuilder();
      string sPageSize;
      string sOrder;
      string sClause;
      bool bWWS;
      string sQty;
      bool bNetAndDifferences;
      string sInternalLanguage;
      bool bIsIntarnLanguage;
    //-----------------------------------------------------------------------

      sLanguage = XmlFunctions.gsGetXMLText(sParams, "cboLanguage");
      if (System.String.IsNullOrEmpty(sLanguage))
        sLanguage = User.gsGetUserLanguage(oClientInfo, "");

      // The quantity column and its sort key are added only for these editions.
      bWWS = Editions.gbCheckUserEditions(oClientInfo,"KFM2,WWS,FIL");
      sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
      sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
      // Keeps cboOrder only when it has nothing but word characters, dots, blanks, commas and
      // brackets. For example, "p.Name1, p.ProductNumber" is used, but an empty value or one with
      // a quote or semicolon falls back to p.ProductNumber.
      if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]+$")) sOrder = "p.ProductNumber";
      // msGetClause returns a bare condition, so WHERE is added here. glGetRptPageCount passes the
      // same clause without it.
      sClause = msGetClause(oClientInfo, sParams);
      if (System.String.IsNullOrEmpty(sClause) == false)
        sClause = " WHERE " + sClause;

      // The empty CONVERT literals, and later the 0 literals, reserve columns that the row loop
      // below fills with text.
      sbSql.Append("SELECT p.ProductID as EntityProducts, p.ProductNumber, CONVERT(VARCHAR(80), '') as ProductName, p.Matchcode, p.MatchcodeAdd, ISNULL(pd.Name1,p.Name1) AS Name1, ISNULL(pd.Name2,p.Name2) AS Name2, pv.VariantDesc, pv.VariantID, pg.ProductGroupDesc, p.ManufacturerNumber, isnull(m.ManufacturerName, '') as Manufacturer, ISNULL(pv.EANNumber,p.EANNumber),  pt.ProductTypeDesc, pd.DescriptionText, ");
      if (bWWS == true)
        sbSql.Append(" CONVERT(VARCHAR(50), '') as Quantity, ");
      sbSql.Append(" ISNULL(p.SalesUnit,p.BaseUnit) AS Unit , p.BaseUnit as BME, CONVERT(VARCHAR(50), '') as Price, pl.CurrUnit ");
      // For a product with DivisionDependency -1, the stock values come from the client's division
      // (ps1), otherwise from division 0 (ps0). Both joins are built in msGetTables.
      sbSql.Append(" , CASE WHEN p.DivisionDependency=-1 THEN ps1.MeanPurchasePrice ELSE ps0.MeanPurchasePrice END AS MeanPurchasePrice");
      sbSql.Append(" , CASE WHEN p.DivisionDependency=-1 THEN ps1.AverageStockPrice ELSE ps0.AverageStockPrice END AS AverageStockPrice");
      sbSql.Append(" , CASE WHEN p.DivisionDependency=-1 THEN ps1.LastPurchasePrice ELSE ps0.LastPurchasePrice END AS LastPurchasePrice");
      sbSql.Append(" , CASE WHEN p.DivisionDependency=-1 THEN ps1.CalcPurchasePrice ELSE ps0.CalcPurchasePrice END AS CalcPurchasePrice");
      sbSql.Append(" , CASE WHEN p.DivisionDependency=-1 THEN ps1.CalcPurchasePrice2 ELSE ps0.CalcPurchasePrice2 END AS CalcPurchasePrice2");
      // The HIDDEN columns carry the raw values the row loop needs to compose names and format
      // prices. HiddenLanguage is the language of the joined description row.
      sbSql.Append(" , pl.PriceListID as RptGroupPriceListID ,p.Matchcode as HIDDENMatchCode, p.ProductID as HIDDENProductID,  pl.PriceDecimals as HIDDENPriceDecimals, plp.Price as HIDDENPrice,  p.Name1 as HIDDENName1, p.Name2 as HIDDENName2, pv.VariantDesc as HIDDENVariantDesc,  pd.Name1 as HIDDENPDName1, pd.Name2 as HIDDENPDName2, pd.Language as HiddenLanguage ");
      if (bWWS == true)
        sbSql.Append(" , plp.Quantity as HIDDENQuantity ");

      sbSql.Append(", p.PriceUnit ");
      sbSql.Append(", 0 AS NetPrice ");
      sbSql.Append(" , CASE WHEN p.DivisionDependency=-1 THEN ps1.ValuationPrice ELSE ps0.ValuationPrice END AS ValuationPrice");
      sbSql.Append(", 0 AS Diff, 0 AS DiffPercent1, 0 AS DiffPercent2, pl.PriceType AS HiddenPriceType, p.BaseUnit AS HiddenBaseUnit ");

      sbSql.Append(",ProductLength, ProductWidth, ProductHeight");

      sbSql.Append(", '' AS ProductImg");

      // Stays empty unless goGetRptHeader ran first on this instance.
      sbSql.Append(sAttrFields);

      sbSql.Append(" FROM ");
      sbSql.Append(msGetTables(oClientInfo, sParams));

      sbSql.Append(sClause);

      // The price list description is the first sort key, so the rows of each price list stay
      // together under one group title. Within a list, rows follow the chosen order and then the
      // variant. With the quantity column, rows for the same product and variant follow in
      // ascending quantity.
      sbSql.Append(" ORDER BY pl.PriceListDesc ," + sOrder + ",pv.VariantID");

      if (bWWS == true)
        sbSql.Append(", HIDDENQuantity");

      string sReport = XmlFunctions.gsGetXMLText(sParams, "Report");
      // The currency, tax and unit conversions in the loop are costly per row, so they run only
      // when at least one of these five columns is switched on for this report. Otherwise those
      // columns keep the query's literal 0.
      bNetAndDifferences = ReportingTools.gbSettingShowCol(oClientInfo, sReport, "Preis(Netto EW)")
        || ReportingTools.gbSettingShowCol(oClientInfo, sReport, "Int.Wert")
        || ReportingTools.gbSettingShowCol(oClientInfo, sReport, "Differenzwert")
        || ReportingTools.gbSettingShowCol(oClientInfo, sReport, "Abschlag(%)")
        || ReportingTools.gbSettingShowCol(oClientInfo, sReport, "Aufschlag(%)");

      sInternalLanguage = GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage");

      // Fetches only page lPage, using the reporting page size. The loop below touches only these
      // rows.
      rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sPageSize), sbSql.ToString());
      while(rs.EOF == false)
      {
        if (bWWS == true)
        {
          // A quantity of zero is shown as an empty cell. Any other quantity is formatted with the
          // price list's decimal count.
          if (rs.get_Fields("HiddenQuantity").cValue == 0)
            rs.get_Fields("Quantity").Value = null;
          else
            rs.get_Fields("Quantity").Value = DataTypeFunctions.gsFormatNumber(rs.get_Fields("HIDDENQuantity").cValue, rs.get_Fields("HIDDENPriceDecimals").nValue);
        }

        // A description in a language other than the internal one takes priority. When no
        // description row was joined, HIDDENPDName1 is null, so the product's own names are used.
        bIsIntarnLanguage = (sInternalLanguage == rs[("HiddenLanguage")].sValue);


        if ((bIsIntarnLanguage == false) && (DataTypeFunctions.IsNull(rs[("HIDDENPDName1")].Value) == false))
        {
          // sQty collects the display name as Name1, then "; " and Name2 when Name2 is present.
          // For example, "Screw" and "M4" give "Screw; M4".
          sQty = rs[("HIDDENPDName1")].sValue;
          if (DataTypeFunctions.IsNull(rs[("HIDDENPDName2")].Value) == false)
            sQty = sQty + "; " + rs[("HIDDENPDName2")].sValue;
        }
        else
        {
          if (DataTypeFunctions.IsDBNull(rs.get_Fields("HIDDENName1").Value)==false)
          {
            sQty = rs.get_Fields("HIDDENName1").sValue;
            if (DataTypeFunctions.IsDBNull(rs.get_Fields("HIDDENName2").Value)==false)
              sQty = sQty + "; " + rs.get_Fields("HIDDENName2").sValue;
          }
          else
            sQty = rs.get_Fields("HIDDENMatchCode").sValue;

        }

        // A variant's description is added with " - ". For example, "Screw; M4" with variant
        // "Steel" becomes "Screw; M4 - Steel".
        if (DataTypeFunctions.IsDBNull(rs.get_Fields("HIDDENVariantDesc").Value)==false)
          sQty = sQty + " - " + rs.get_Fields("HIDDENVariantDesc").sValue;

        rs.get_Fields("ProductName").Value =  sQty;

        // The untranslated unit is kept, because the base unit comparison further down must use
        // the raw code and not the translated text.
        string sRawUnit = rs[("Unit")].sValue;
        rs[("Unit")].Value =  Dictionary.gsTranslateUserLanguage(oClientInfo, sRawUnit, sLanguage);

        // A negative decimal count hands the price to currency formatting for the list's currency.
        // Otherwise the price is shown with exactly that many decimals.
        if (rs[("HIDDENPriceDecimals")].lValue < 0)
          rs.get_Fields("Price").Value = Currencies.gsCurrFormat(oClientInfo, rs.get_Fields("HIDDENPrice").cValue, rs.get_Fields("CurrUnit").sValue, -1);
        else
          rs[("Price")].Value =  DataTypeFunctions.gsFormatNumber(rs[("HIDDENPrice")].cValue, rs[("HIDDENPriceDecimals")].lValue);


        if (bNetAndDifferences)
        {
          decimal cConvPrice = rs[("HIDDENPrice")].cValue;
          decimal cConvPriceValuation = rs[("ValuationPrice")].cValue;
          decimal cDiff = 0;
          // Converts the list price from the row's currency at the client's booking date. It is
          // then divided by the price unit when that is non-zero, so a price of 50 per 100 pieces
          // becomes 0.5.
          cConvPrice = Currencies.gcCurrConvert(oClientInfo, cConvPrice, oClientInfo.oClientProperties.dtBookingDate, rs[("CurrUnit")].sValue, 0, "", 0, true);
          if (rs[("PriceUnit")].cValue != 0)
            cConvPrice = cConvPrice / rs[("PriceUnit")].cValue;

          // A non-zero price type makes the net price the converted price minus the tax computed
          // for the product's tax group at the booking date.
          if (rs[("HiddenPriceType")].lValue != 0)
          {
            Int32 lTaxGroup = Tax.glGetTaxGroup(oClientInfo, true, rs[("HiddenProductID")].lValue, 1, "", -1);
            decimal cTax = Tax.gcGetTaxValue(oClientInfo, lTaxGroup, "", oClientInfo.oClientProperties.dtBookingDate, cConvPrice, false);
            cConvPrice = cConvPrice - cTax;
          }

          // When the sales unit differs from the base unit, the valuation price is converted
          // through the product's unit definitions. The converted value is written back into
          // cConvPriceValuation by reference.
          if (sRawUnit != rs[("HiddenBaseUnit")].sValue)
          {
            Base.ProductUnits.ProductUnit.gbConvertToBaseUnit(oClientInfo, cConvPriceValuation, sRawUnit, rs[("HIDDENProductID")].lValue, ref cConvPriceValuation);
          }

          rs[("ValuationPrice")].Value = DataTypeFunctions.gsFormatNumber(cConvPriceValuation, 2);
          rs[("NetPrice")].Value = DataTypeFunctions.gsFormatNumber(cConvPrice, 2);
          // The difference is net minus valuation. DiffPercent1 relates it to the net price and
          // DiffPercent2 to the valuation price. For example, net 12 and valuation 10 give a Diff
          // of 2, a DiffPercent1 of 16.67 and a DiffPercent2 of 20.00.
          cDiff = cConvPrice - cConvPriceValuation;
          rs[("Diff")].Value = DataTypeFunctions.gsFormatNumber(cDiff, 2);
          // A zero denominator leaves the percentage at the query's 0, which avoids a division by
          // zero.
          if (cConvPrice != 0)
          {
            rs[("DiffPercent1")].Value = DataTypeFunctions.gsFormatNumber((cDiff / cConvPrice * 100), 2);
          }
          if (cConvPriceValuation != 0)
          {
            rs[("DiffPercent2")].Value = DataTypeFunctions.gsFormatNumber((cDiff / cConvPriceValuation * 100), 2);
          }
        }
        rs.MoveNext();
      }

      // Rewinds after the fill loop so the recordset can be walked again from its first row.
      rs.MoveFirst();

      // Pictures are looked up only when the report settings show the Artikelbild column, because
      // each row costs several document lookups.
      if (ReportingTools.gbSettingShowCol(oClientInfo, sReport, "Artikelbild"))
      {
        if (rs.RecordCount > 0)
          rs.MoveFirst();

        while (rs.EOF == false)
        {
          Int32 lProductID;
          Int32 lDocID;

          lProductID = rs[("EntityProducts")].lValue;
          // A document ID of 0 means the product has no main picture, and its cell stays empty.
          lDocID = DocDocumentsT.glGetMainPicture(oClientInfo, lProductID, 2);
          if (lDocID != 0)
          {
            var bIsImage = DocDocumentsT.gbStatAttributIsImage(oClientInfo, lDocID);
            if (bIsImage)
            {
              string Link;
              string sReplaceDescription = "";
              // Builds the document link for the request's SSL setting. The img tag limits the
              // picture to 100 pixels high and 200 pixels wide.
              Link = DocDocumentsT.gsGetDocumentLink(oClientInfo, oClientInfo.bSSLRequest, lDocID, false, "", ref sReplaceDescription);
              rs[("ProductImg")].Value = "<img height=\"100px\" src=\"" + Link + "\" style=\"max-height:100px;max-width:200px\"  />";
            }
          }


          rs.MoveNext();
        }
      }


      return rs;
    }
    //------------------------------------------------------------------------

    clsRptFooter IRptInterface.goGetRptFooter(ClientInfo    oClientInfo,
                                           string   sParams, ref string sRepeatParam)
    //­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­-­­­­­ 
    // Funktion übernimmt Daten aus Params, Parameter und
    // Rechteinformationen des Bedieners und liefert ein
    // RptFooter-Objekt mit den Feldern des Berichts.


    {
      // Returns null, so the report has no footer, and sRepeatParam is left as it came in.
      clsRptFooter RptFooter = null;
    //----------------------------

      return RptFooter;
    }
    //------------------------------------------------------------------------

    int IRptInterface.glGetRptPageCount(ClientInfo    oClientInfo,
                                                              string   sParams,
                                                            ref string   sInfoText)
    //­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­-­­­­­ 
    // Funktion übernimmt Daten aus Params, Parameter und
    // Information auf die Seitenanzahl des Reports werden zurückgeliefert


    {
      // Counts the rows with the same tables and clause that the body queries, so the page numbers
      // match the pages grsGetRptBody returns.
      Int32 lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
      int lRowCount;
      string sClause;
      string sTables;
      sClause=msGetClause(oClientInfo, sParams);
      sTables=msGetTables(oClientInfo, sParams);
      lRowCount = DataMethods.glGetDBCount(oClientInfo, sTables, sClause, "*", wfEnumDataSources.wfDataSourceData);
      if (lRowCount > 0)
      {
        // Integer division gives the ceiling of rows over page size. For example, 45 rows at 20
        // per page give 44/20 + 1 = 3 pages, and 40 rows give 39/20 + 1 = 2 pages.
        return (lRowCount-1)/lPageSize +1;
      }
      // No matching rows gives 0 pages.
      return 0;
    }
    //------------------------------------------------------------------------

    clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo    oClientInfo,
                                                                      string                sParams,
                                                                      object                vntGroupValue)
    //­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­-­­­­­ 
    // Funktion übernimmt Daten aus Params, Parameter und
    // Rechteinformationen des Bedieners und liefert ein
    // RptGruppenfooter-Objekt mit den Feldern des Berichts.


    {
      // Returns null, so no price list group gets a footer.
      clsRptFooter RptGroupFooter = null;
    //-----------------------------------

      return RptGroupFooter;
    }
    //------------------------------------------------------------------------
    public string sAttrFields = "";
    /// <summary>
    /// sAttrFields and sAttrTables hold the SELECT fragment and the join fragment for the attribute
    /// columns. goGetRptHeader fills them and the body and table builder read them. Until the
    /// header is built they stay empty.
    /// </summary>
    public string sAttrTables = "";

    private string msGetTables(ClientInfo    oClientInfo,
                                                              string   sParams)
    //­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­-­­­­­ 
    // FROM-Clause für Report
    {
      string sTables;
      string sLanguage = XmlFunctions.gsGetXMLText(sParams, "cboLanguage");
      if (System.String.IsNullOrEmpty(sLanguage))
        sLanguage = User.gsGetUserLanguage(oClientInfo, "");
      // Only products on a price list take part, through the inner joins. The description,
      // variant, stock, group, type and manufacturer joins are left joins, so a missing record
      // there leaves nulls and never drops the row.
      sTables = " tdProducts as p " + 
        "  INNER JOIN (tdPriceLists as pl " +
        "  INNER JOIN tdPriceListProducts as plp ON pl.PriceListID = plp.PriceListID) " +
        "       ON p.ProductID = plp.ProductID " +
        "  LEFT JOIN tdProductDesc pd ON p.ProductID=pd.ProductID AND pd.Language=" + DataTools.gsStr2Sql(sLanguage) +
        "  LEFT JOIN tdProductVariants pv ON plp.ProductID=pv.ProductID AND plp.VariantID=pv.VariantID ";
      // ps0 is the stock information for division 0 and ps1 the one for the client's current
      // division. The body chooses between them per product with DivisionDependency.
      sTables = sTables + " LEFT JOIN tdProductStockInfo ps0 ON p.ProductID=ps0.ProductID AND ps0.VariantID=plp.VariantID AND ps0.DivisionNr=0";
      sTables = sTables + " LEFT JOIN tdProductStockInfo ps1 ON p.ProductID=ps1.ProductID AND ps1.VariantID=plp.VariantID AND ps1.DivisionNr=" 
        + oClientInfo.oClientProperties.lDivisionNr.ToString() +
        " LEFT JOIN tdProductGroups pg ON p.ProductGroup=pg.ProductGroupName " +
        " LEFT JOIN tdProductTypes pt ON p.ProductType=pt.ProductTypeID " +
        " LEFT JOIN tdManufacturers m ON p.ManufacturerID=m.ManufacturerID ";
      // Adds the attribute joins, so the page count and the body join the same attribute tables.
      sTables = sTables + sAttrTables;


      return sTables;

    }
    //------------------------------------------------------------------------

    private string msGetClause(ClientInfo    oClientInfo,
                                                              string   sParams)
    //­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­­-­­­­­ 
    // WHERE-Clause für Report
    {
      string sClause;
      // Starts from the generic filter and the attribute filter. The full table prefixes are then
      // rewritten to the aliases p, plp and pl used in msGetTables.
      sClause =  XmlFunctions.gsGetXMLText(sParams, "FilterClause");
      sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsGetXMLText(sParams, "AttributeClause"));
      sClause = StringFunctions.Replace(sClause, "tdProducts.", "p.", true);
      sClause = StringFunctions.Replace(sClause, "tdPriceListProducts.", "plp.",true);
      sClause = StringFunctions.Replace(sClause, "tdPriceLists.", "pl.",true);

      string sPriceList;
      sPriceList = XmlFunctions.gsGetXMLText(sParams, "txtPriceList");
      if (System.String.IsNullOrEmpty(sPriceList) == false)
      {
        // A price list ID of 0 adds no filter.
        if (DataTypeFunctions.glCInt(sPriceList) != 0)
          sClause = DataTools.gsClauseAnd(sClause, "pl.PriceListID = " + DataTypeFunctions.glCInt(sPriceList).ToString());
      }

      string sPriceListType;
      sPriceListType = XmlFunctions.gsGetXMLText(sParams, "cboPriceListType");
      // Any non-empty list type filters, including one that converts to 0.
      if (System.String.IsNullOrEmpty(sPriceListType) == false)
        sClause = DataTools.gsClauseAnd(sClause, "pl.PriceListType = " + DataTypeFunctions.glCInt(sPriceListType).ToString());

      string sFrom;
      sFrom = XmlFunctions.gsGetXMLText(sParams, "txtProductFromExt");
      // Both bounds of the product number range are inclusive and are quoted through gsStr2Sql.
      if (System.String.IsNullOrEmpty(sFrom) == false)
        sClause = DataTools.gsClauseAnd(sClause, "p.ProductNumber >= " + DataTools.gsStr2Sql(sFrom));

      string sTo;
      sTo = XmlFunctions.gsGetXMLText(sParams, "txtProductToExt");
      if (System.String.IsNullOrEmpty(sTo) == false)
        sClause = DataTools.gsClauseAnd(sClause, "p.ProductNumber <= " + DataTools.gsStr2Sql(sTo));

      string sProductGroup;
      sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");
      if (System.String.IsNullOrEmpty(sProductGroup) == false)
      {
        // Without chkSubGroups only the exact group matches. With it, every group whose tree path
        // starts with the chosen group's path matches, so subgroups are included. If the group has
        // no tree path, the exact match is used instead.
        if (System.String.IsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkSubGroups")))
          sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup=" + sProductGroup.gs2Sql());
        else
        {
          string sProductGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
          if (System.String.IsNullOrEmpty(sProductGroupTree) == false)
            sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sProductGroupTree+"%").gs2Sql()+ ")");
          else
            sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup=" + sProductGroup.gs2Sql());
        }
      }

      Int32 lProductCatalogID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboProductCatalog"));

      // A catalog ID of 0 or less adds no filter. The subcatalog rule works like the product group
      // rule, using CatalogTree.
      if (lProductCatalogID > 0)
      {
        if (System.String.IsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkSubCatalogs")))
        {
          sClause = sClause.gsClauseAnd("p.ProductID IN (SELECT ProductID FROM tdProductCatalogProducts WHERE CatalogID= " + lProductCatalogID.ToString() + ")");
        }
        else
        {
          string sCatalogTree;
          sCatalogTree = DataMethods.gsGetDBValue(oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" + lProductCatalogID.ToString(), "", wfEnumDataSources.wfDataSourceData);
          if (string.IsNullOrEmpty(sCatalogTree))
          {
            sClause = sClause.gsClauseAnd("p.ProductID IN (SELECT ProductID FROM tdProductCatalogProducts WHERE CatalogID= " + lProductCatalogID.ToString() + ")");
          }
          else
          {
            sClause = sClause.gsClauseAnd("p.ProductID IN (SELECT ProductID FROM tdProductCatalogProducts WHERE CatalogID IN (SELECT CatalogID FROM tdProductCatalogs WHERE CatalogTree like " + (sCatalogTree + "%").gs2Sql() + "))");
          }
        }
      }

      
      int lPriceType;
      // The value 1 is passed for a missing cboPriceType, and price type 1 adds no filter.
      // Convert.ToInt32 throws on a non-numeric value.
      lPriceType = System.Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "cboPriceType", System.Convert.ToString(1)));
      if (lPriceType != 1)
        sClause = DataTools.gsClauseAnd(sClause, "pl.PriceType = " + lPriceType.ToString());

      int lShowInactive;
      lShowInactive = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboShowInactive"));
      // Option 1 keeps active products. It also drops expired variants, where a null IsExpired
      // counts as not expired, so rows without a variant stay. Option 2 keeps only inactive
      // products, and any other value shows all.
      if (lShowInactive == 1)
      { 
        // aktive Artikel
        sClause = DataTools.gsClauseAnd(sClause, "p.InActive=0");
        // prüfen, ob keine ausgelaufenen Varianten
         sClause = sClause.gsClauseAnd("(pv.IsExpired IS NULL OR pv.IsExpired=0)");
      }
      else if (lShowInactive == 2)
        // inaktive Artikel
        sClause = DataTools.gsClauseAnd(sClause, "p.InActive=-1");

      // lShowInactive is reused for the product state, where any non-zero state filters.
      lShowInactive = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboProductState"));
      if (lShowInactive != 0)
        sClause = DataTools.gsClauseAnd(sClause, "p.ProductState = " + lShowInactive.ToString());


      // It is reused again for the webshop filter, where 1 keeps products listed in
      // tdWebShopProducts and 2 keeps those not listed.
      lShowInactive = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboFilterWebshopProducts"));
      if (lShowInactive == 1)
      {
        sClause = DataTools.gsClauseAnd(sClause, "EXISTS(SELECT ProductID FROM tdWebShopProducts WHERE ProductID=p.ProductID)");
      }
      else if (lShowInactive == 2)
        sClause = DataTools.gsClauseAnd(sClause, "NOT EXISTS(SELECT ProductID FROM tdWebShopProducts WHERE ProductID=p.ProductID)");

      string sEntityPermissionClause = "";
      // The entity permission clause for PriceLists is added last. Its tdPriceLists prefix is
      // rewritten to pl, so it applies to the aliased query like the other filters.
      sEntityPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PriceLists");
      if (System.String.IsNullOrEmpty(sEntityPermissionClause) == false)
      {
        // Spaltennamen für Auswertung anpassen        
        sEntityPermissionClause = StringFunctions.Replace(sEntityPermissionClause, "tdPriceLists.", "pl.", true);
        sClause = DataTools.gsClauseAnd(sClause, sEntityPermissionClause);
      }

      // May be empty when no filter applies. The body then adds no WHERE, and the count runs over
      // all joined rows.
      return sClause;
    }
    //------------------------------------------------------------------------

    }
}
