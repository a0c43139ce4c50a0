/*
 * Builds a paged report of charge (batch) movements on sales documents: each row ties a charge to
 * the stock journal line that moved it, to the sales order behind that movement, and to the
 * customer and its address. goGetRptHeader and grsGetRptBody both read chkShowName, so the fifth
 * column's header and its selected field switch together. grsGetRptBody and glGetRptPageCount
 * share msTables and msGetClause, so the page count and the page contents are computed over the
 * same joined rows and filter. The filter comes from the XML report parameters, the current
 * division, and the customer and product permission clauses.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using System.Text.RegularExpressions;
using static dorrador.Sys.Main.PublicEnums;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using static dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesHistory
{
    /// <summary>
    /// Implements IRptInterface with no fields, so every method rebuilds its result from
    /// oClientInfo and the sParams XML alone.
    /// </summary>
    public class Charges : IRptInterface
    {
        #region IRptInterface implementation

        public string gsGetRptCaption(ClientInfo oClientInfo, String sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Chargenkartei");
        }

        /// <summary>
        /// No info text is offered for this report, whatever nInfoString asks for.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, String sParams, wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, String sParams)
        {
            clsRptHeader oHeader;
            // Any non-empty chkShowName value counts as checked; a missing element yields the
            // empty default and so false.
            var bShowName = dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkShowName", ""));
            oHeader = new clsRptHeader();
            // Header items are listed in the same order as the visible SELECT columns in
            // grsGetRptBody; the ID columns aliased Entity... there have no header item and sit
            // directly before the number they belong to.
            oHeader.gAddItem("70", "Datum", wfEnumAligns.wfAflgLeft);
            oHeader.gAddItem("70", "Belegart", wfEnumAligns.wfAflgLeft);
            oHeader.gAddItem("70", "BelegNr.", wfEnumAligns.wfAflgLeft);
            oHeader.gAddItem("70", "KundenNr.", wfEnumAligns.wfAflgLeft);
            if (bShowName)
                oHeader.gAddItem("*", "Name", wfEnumAligns.wfAflgLeft);
            else
                oHeader.gAddItem("*", "Kurzbezeichnung", wfEnumAligns.wfAflgLeft);
            oHeader.gAddItem("70", "ArtikelNr.", wfEnumAligns.wfAflgLeft);
            oHeader.gAddItem("*", "Kurzbezeichnung", wfEnumAligns.wfAflgLeft);        
            oHeader.gAddItem("60", "Menge", wfEnumAligns.wfAflgRight);
            oHeader.gAddItem("40", "ME", wfEnumAligns.wfAflgLeft);
            oHeader.gAddItem("150", "Charge", wfEnumAligns.wfAflgLeft);
            oHeader.gAddItem("150", "Ablaufdatum", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("150", "Variante", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("150", "Adresse Name", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("150", "Adr. Name (Zusatz)", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("150", "Adr. Straße", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("150", "Adr. Straße (Zusatz)", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("50" , "Adr. Land", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("50" , "Adr. PLZ", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("150", "Adr. Ort", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("150", "Adr. Telefon", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("150", "Adr. E-Mail", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("120", "Hersteller", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("100", "Hersteller-ArtikelNr.", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gbTranslateDescriptions(oClientInfo);

            return oHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, String sParams, int lPage)
        {
            var bShowName = dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkShowName", ""));
            String sFROM, sSELECT, sORDERBY, sWHERE;

            var lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
            sFROM = msTables(oClientInfo, sParams);
            sSELECT = "so.BookingDate, sot.TypeInitials, so.OrderID AS EntitySalesOrders, so.OrderNumber, ";
            sSELECT += " c.CustomerID AS EntityCustomers, c.CustomerNumber, ";
            if (bShowName)
                sSELECT += "so.Name1, ";
            else
                sSELECT += "a.Matchcode, ";
            // The quantity is QuantityRemoved minus QuantityAdded, so a journal line removing 5
            // shows 5, while one adding 2 shows -2.
            sSELECT += " p.ProductID AS EntityProducts, p.ProductNumber, p.Matchcode, "
                       +
                       " sjw.QuantityRemoved-sjw.QuantityAdded, p.BaseUnit, s.ChargeID AS EntityCharges, s.ChargeNumber ";
            // VariantDesc comes from mv, which msTables joins only when the variant is not its own
            // main variant, so the column is null otherwise.
            sSELECT += " , s.ExpirationDate, mv.VariantDesc ";
            sSELECT +=
                " , a.Name1, a.Name2, a.Street, a.Street2, a.Country, a.PostalCode, a.City, a.PhoneNr " +
                " , a.EMail,m.ManufacturerName,p.ManufacturerNumber";
            sWHERE = msGetClause(oClientInfo, sParams);

            // cboOrder is pasted into ORDER BY as text; it is kept only if it consists of word
            // characters, dots, commas and whitespace (for example "so.BookingDate,
            // s.ChargeNumber"), otherwise the booking date is used.
            var sOrderBy = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "so.BookingDate");
            if (sOrderBy == null || !Regex.IsMatch(sOrderBy, @"^[\w.,\s]+$"))
                sOrderBy = "so.BookingDate";
            // Rows are fetched one page at a time; lPage selects the page, and the page size is
            // the reporting setting read above.
            var recordset = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sSELECT, sFROM, sWHERE, "",
                sOrderBy);

            return recordset;
        }

        /// <summary>
        /// No footer and no group footer are produced; sRepeatParam is left untouched.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, String sParams, ref String sRepeatParam)
        {
            return null;
        }

        public int glGetRptPageCount(ClientInfo oClientInfo, String sParams, ref string sInfoText)
        {
            var lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
            // Counts over the same FROM and WHERE as grsGetRptBody, so the number of pages matches
            // the paged body.
            var lCount = DataMethods.glGetDBCount(oClientInfo, msTables(oClientInfo, sParams),
                msGetClause(oClientInfo, sParams), "*");
            // Ceiling division: 101 rows at page size 50 gives (100 / 50) + 1 = 3 pages, and 100
            // rows gives 2; zero rows gives 0 pages rather than 1.
            if (lCount > 0)
                return ((lCount - 1) / lPageSize + 1);
            return 0;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, String sParams, object vntGroupValue)
        {
            return null;
        }

        #endregion

        #region Private Functions

        /// <summary>
        /// Joins each charge to the variant dimension combination whose DimensionID and
        /// DimensionValueID match it, then to that variant's stock journal lines for the same
        /// product. The order comes from the combination position if one exists and from the plain
        /// order position otherwise (ISNULL); because tdSalesOrders is inner-joined, movements with
        /// neither are dropped. The parameters are not used.
        /// </summary>
        private string msTables(ClientInfo oClientInfo, string sParams)
        {
            string sTables =
                "tdCharges s INNER JOIN tdProducts AS p ON s.ProductID=p.ProductID INNER JOIN tdProductVariants AS pv ON p.ProductID=pv.ProductID  INNER JOIN tdDimensionCombinations AS dc ON dc.VariantID=pv.VariantID AND dc.DimensionID=s.DimensionID AND dc.DimensionValueID=s.ChargeID INNER JOIN tdStockJournalWarehouse AS sjw ON sjw.VariantID=pv.VariantID INNER JOIN tdStockJournalMain AS sjm ON sjw.JournalMainID=sjm.JournalMainID AND s.ProductID=sjm.ProductID LEFT JOIN tdSalesOrderPos AS sop ON sop.StockPosID=sjm.PosID  LEFT JOIN tdSalesOrderPosCombinations AS sopc ON sopc.StockPosID=sjm.PosID  INNER JOIN tdSalesOrders AS so ON ISNULL(sopc.OrderID,sop.OrderID)=so.OrderID INNER JOIN tdCustomers AS c ON c.CustomerID=so.CustomerID INNER JOIN tdAddresses AS a ON a.AddressID=c.AddressID INNER JOIN tdSalesOrderTypes AS sot ON so.OrderType=sot.OrderType LEFT JOIN tdProductVariants AS mv ON mv.VariantID=pv.MainVariantID AND pv.VariantID<>pv.MainVariantID" +
                            " LEFT JOIN tdManufacturers AS m ON m.ManufacturerID = p.ManufacturerID";
            return (sTables);
        }

        /// <summary>
        /// Builds the WHERE clause by AND-ing conditions one after another with gsClauseAnd; the
        /// result is never empty.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, String sParams)
        {
            string sClause = "";

            //----------Specific Clauses-----------
            var sCharge = XmlFunctions.gsGetXMLText(sParams, "txtCharge", "");
            if (sCharge.bIsNotNullOrEmpty())
            {
                // Every * becomes % and a trailing % is added, so "AB*7" becomes the LIKE pattern
                // "AB%7%", and a plain "AB" matches every charge number starting with AB.
                sCharge = sCharge.Replace("*", "%");
                sCharge = sCharge + "%";
                sClause = sClause.gsClauseAnd("s.ChargeNumber Like " + sCharge.gsStr2Sql());
            }

            // Each entry maps a parameter name to a comparison in which $1 stands for that
            // parameter's value; the from/to pairs give inclusive ranges on customer number,
            // product number and booking period.
            var sMapping =
                "txtCustomerFromExt:c.CustomerNumber>='$1';txtCustomerToExt:c.CustomerNumber<='$1';" +
                "txtProductFromExt:p.ProductNumber>='$1';txtProductToExt:p.ProductNumber<='$1';" +
                "cboPeriodFrom:so.BookingPeriod>='$1';cboPeriodTo:so.BookingPeriod<='$1'";
            sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sMapping, sParams));

            var sGroup = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup");

            // With chkSubGroups empty, only the selected customer group matches; otherwise every
            // group whose tree path starts with the selected group's path is included, falling
            // back to the exact group when no path is stored.
            if (sGroup.bIsNotNullOrEmpty())
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
                    sClause = sClause.gsClauseAnd("c.CustomerGroup=" + sGroup.gs2Sql());
                else
                {
                    var entityTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups",
                        "CustomerGroupName=" + sGroup.gs2Sql());
                    if (entityTree.bIsNotNullOrEmpty())
                        sClause = sClause.gsClauseAnd("c.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " +
                                         (entityTree + "%").gs2Sql() + ")");
                    else
                        sClause = sClause.gsClauseAnd("c.CustomerGroup=" + sGroup.gs2Sql());
                }
            }

            sGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");

            // Product groups follow the same rule as customer groups, switched by chkSubGroups2.
            if (sGroup.bIsNotNullOrEmpty())
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups2").bIsNullOrEmpty())
                    sClause = sClause.gsClauseAnd("p.ProductGroup=" + sGroup.gs2Sql());
                else
                {
                    var entityTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups",
                        "ProductGroupName=" + sGroup.gs2Sql());
                    if (entityTree.bIsNotNullOrEmpty())
                        sClause = sClause.gsClauseAnd("p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " +
                                         (entityTree + "%").gs2Sql() + ")");
                    else
                        sClause = sClause.gsClauseAnd("p.ProductGroup=" + sGroup.gs2Sql());
                }
            }

            // Unless chkAllDivisions is set, only orders of the user's current division are shown.
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty())
                sClause = sClause.gsClauseAnd("so.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

            //----------OrderType-----------
            //Auftragsart: 0 = Alle; 1 = Angebote; 2 = Aufträge; 3 = Lieferscheine; 4 = Rechnungen
            long lOrderType = XmlFunctions.gsGetXMLText(sParams, "cboOrderType", "0").glCInt();

            // The type tests read StateOutput as bit flags through integer division and modulo: a
            // value of 6 gives 6/1=6, 6%2=0 (no order), 6/2=3, 3%2=1 (delivery note), and 6/4=1,
            // 1%2=1 (invoice). Any value other than 1 to 4 adds no condition, just like 0.
            switch (lOrderType)
            {
                case 0: // Alle
                    break;
                case 1: // Angebote 
                    sClause = sClause.gsClauseAnd("sot.IsOffer = -1 AND sot.StateOutput = 0");
                    break;
                case 2: // Aufträge
                    sClause = sClause.gsClauseAnd("ABS(sot.StateOutput/1) % 2 = 1");
                    break;
                case 3: // Lieferscheine
                    sClause = sClause.gsClauseAnd("ABS(sot.StateOutput/2) % 2 = 1");
                    break;
                case 4: // Rechnungen
                    sClause = sClause.gsClauseAnd("ABS(sot.StateOutput/4) % 2 = 1");
                    break;
            }

            // Permission clauses are written against the full table names, so those prefixes are
            // rewritten to the c and p aliases of msTables; only prefixes spelled exactly
            // "tdCustomers." or "tdProducts." are changed.
            var sPermission = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers");
            if (sPermission.bIsNotNullOrEmpty())
            {
                sPermission = sPermission.Replace("tdCustomers.", "c.");
                sClause = sClause.gsClauseAnd(sPermission);
            }

            sPermission = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products");
            if (sPermission.bIsNotNullOrEmpty())
            {
                sPermission = sPermission.Replace("tdProducts.", "p.");
                sClause = sClause.gsClauseAnd(sPermission);
            }
             //----------Null-Replace-----------
            if (sClause.bIsNullOrEmpty())
                sClause = " 1=1 ";

            // An empty filter was replaced by 1=1 above, so the WHERE handed on is always a valid
            // condition.
            return (sClause);
        }

        #endregion
    }
}
