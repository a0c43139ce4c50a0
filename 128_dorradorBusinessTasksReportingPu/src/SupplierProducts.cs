/*
 * Runs a paged purchase-history report of product positions bought from a supplier, through the
 * report interface the host calls for the caption, info text, header, body pages, page count and
 * footers. The header columns and the SELECT list in the body are built from the same parameters:
 * txtSupplierExt, the WWS edition check, chkUsePosDesc and the column settings. Their conditional
 * parts must therefore stay in the same order. The body and the page count both filter through
 * msGetClause, which turns the XML parameter string into a WHERE clause. Variant texts are filled
 * row by row after a page has been read.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting;
using dorrador.Sys.Xml;
using dorrador.Sys.Permissions;
using Dictionary = dorrador.Sys.Main.Dictionary;
using PublicEnums = dorrador.Sys.Main.PublicEnums;
using StringFunctions = dorrador.Sys.Tools.StringFunctions;

namespace dorrador.BusinessTasks.Reporting.PurchaseHistory
{
	public class SupplierProducts : wfIRptInterface.IRptInterface
	{
        /// <summary>
        /// Builds the caption from a translated base text plus a supplier phrase. For example, with
        /// txtSupplierExt "L100" the result is the base text, then the translated "für
        /// Lieferanten", then "L100"; with no supplier it ends in the translated "für alle
        /// Lieferanten".
        /// </summary>
        string wfIRptInterface.IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            var sResult = "";
            var sSupplierExt = XmlFunctions.gsGetXMLText(sParams, "txtSupplierExt", "");

            sResult = Dictionary.gsTranslate(oClientInfo, "Artikelkartei");
            if (sSupplierExt.bIsNotNullOrEmpty())
                sResult += " " + Dictionary.gsTranslate(oClientInfo, "für Lieferanten") + " " + sSupplierExt;
            else
                sResult += " " + Dictionary.gsTranslate(oClientInfo, "für alle Lieferanten");

            return sResult;
        }


        /// <summary>
        /// Returns a translated prompt to choose a supplier whenever txtSupplierExt is empty,
        /// whatever nInfoString asks for; otherwise it returns an empty string.
        /// </summary>
        string wfIRptInterface.IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            var sSupplierExt = XmlFunctions.gsGetXMLText(sParams, "txtSupplierExt", "");
            if (sSupplierExt.bIsNullOrEmpty())
                return Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie einen Lieferanten aus.");
            else
                return "";
        }


        /// <summary>
        /// Column order here has to match the field order that grsGetRptBody selects, including the
        /// conditional columns.
        /// </summary>
        wfIRptInterface.clsRptHeader wfIRptInterface.IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            wfIRptInterface.clsRptHeader oRptHeader;
            var sSupplierExt = XmlFunctions.gsGetXMLText(sParams, "txtSupplierExt", "");

            oRptHeader = new wfIRptInterface.clsRptHeader();
            oRptHeader.gAddItem("70", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("60", "Belegart", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("70", "Belegnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);

            // Supplier number and name are only shown when no single supplier was chosen; the body
            // adds s.SupplierNumber and a.Matchcode under the same condition.
            if (sSupplierExt.bIsNullOrEmpty())
            {
                oRptHeader.gAddItem("70", "Lieferant", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
                oRptHeader.gAddItem("120", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            }

            // Same condition as the project fields in the body: the WWS edition plus a chosen
            // supplier.
            if (Editions.gbCheckUserEditions(oClientInfo, "WWS") && sSupplierExt.bIsNotNullOrEmpty())
                oRptHeader.gAddItem("70", "Projektnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);

			oRptHeader.gAddItem("100", "Betreff", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
            oRptHeader.gAddItem("70", "Artikelnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);

            // Any non-empty chkUsePosDesc value switches to the position description; the body
            // selects hp.PosDesc instead of p.Matchcode under the same test.
            if (XmlFunctions.gsGetXMLText(sParams, "chkUsePosDesc", "").bIsNotNullOrEmpty())
                oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            else
                oRptHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);

			// These two columns are backed by empty placeholder fields in the body, which are
			// filled per row after the page is read.
			oRptHeader.gAddItem("150", "Varianten", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
			oRptHeader.gAddItem("150", "Hauptvarianten", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);


            oRptHeader.gAddItem("40", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oRptHeader.gAddItem("40", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("50", "EPreis", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oRptHeader.gAddItem("40", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("30", "PE", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oRptHeader.gAddItem("50", "Rabatt", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oRptHeader.gAddItem("50", "<NOBR>Wert(intern)</NOBR>", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			oRptHeader.gAddItem("100", "Hersteller-Nr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);

            // Translation runs once, after every item has been added, so captions are passed in
            // untranslated.
            oRptHeader.gbTranslateDescriptions(oClientInfo);

            return oRptHeader;
        }


        /// <summary>
        /// Builds the select list and the FROM clause step by step, reads one page, then fills in
        /// the variant texts on that page's rows.
        /// </summary>
        Recordset wfIRptInterface.IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsResult;
            string sSql;
            var lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            var sSupplierExt = XmlFunctions.gsGetXMLText(sParams, "txtSupplierExt", "");

            // The Betreff setting controls both the selected field here and the extra join to
            // tdPurchaseOrders further down. When it is off, an empty literal keeps the column in
            // place.
            var bShowPositionText = wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo,"PurchaseHistorySupplierProducts","Betreff",true);
            sSql = "h.PurchaseDate, t.TypeInitials, h.OrderID AS EntityPurchaseOrders, h.OrderNumber,";
            if (sSupplierExt.bIsNullOrEmpty())
                sSql +=
                "   s.SupplierID AS EntitySuppliers, s.SupplierNumber, a.Matchcode, ";
            if (Editions.gbCheckUserEditions(oClientInfo, "WWS") && sSupplierExt.bIsNotNullOrEmpty())
                sSql +=
                "   h.ProjectID AS EntityProjects, h.ProjectNumber, ";
            if (bShowPositionText)
                sSql += " po.ReferenceText, ";
            else
                sSql += " '' AS ReferenceText, ";
            sSql +=
                " p.ProductID AS EntityProducts, p.ProductNumber, ";
            if (XmlFunctions.gsGetXMLText(sParams, "chkUsePosDesc", "").bIsNotNullOrEmpty())
                sSql +=
                "   hp.PosDesc, ";
            else
                sSql +=
                "   p.Matchcode, ";
            // Empty placeholders keep the column positions fixed; the loop after the page read
            // writes the real texts into them.
            sSql +=
                " '' AS VariantText, ";
            sSql +=
                " '' AS MainVariantText, ";


            // Sorting defaults to PurchaseDate. Any value holding characters other than word
            // characters, dots, whitespace, commas or square brackets clears the sort entirely.
            var sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "PurchaseDate");
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]*$")) sOrder = "";
            // Matchcode is qualified with p because a.Matchcode may also be in the select list
            // when no supplier is chosen.
            if (sOrder == "Matchcode")
                sOrder = "p.Matchcode";

            // The internal price is negated when StateOutput + RevenueStat is negative. For
            // example, a sum of -1 turns 50 into -50, while a sum of 0 leaves it unchanged.
            sSql +=
                " hp.Quantity, hp.Unit, hp.Price, h.CurrencyUnit, " +
                "  CONVERT(float,hp.PriceUnit), hp.Discount, " +
                "   CASE WHEN SIGN(t.StateOutput + t.RevenueStat)<0 THEN hp.InternalPrice * -1 ELSE hp.InternalPrice END AS InternalPrice " +
               "  , p.ManufacturerNumber ";

            // Suppliers and addresses are always joined here, while the page count joins only the
            // first four tables. The filter from msGetClause only refers to the h, p and t
            // aliases.
            var sClause = " tdStatPurchaseOrderHistory AS h WITH (NOLOCK) " +
                "   INNER JOIN tdStatPurchaseOrderPosHistory AS hp WITH (NOLOCK) ON h.OrderID = hp.OrderID " +
                "  INNER JOIN tdProducts AS p WITH (NOLOCK) ON hp.ProductID = p.ProductID " +
                "  INNER JOIN tdPurchaseOrderTypes AS t WITH (NOLOCK) ON h.OrderType = t.OrderType " +
                "  INNER JOIN tdSuppliers AS s WITH (NOLOCK) ON h.SupplierID = s.SupplierID " +
                  "  INNER JOIN tdAddresses AS a WITH (NOLOCK) ON s.AddressID = a.AddressID";
            if (bShowPositionText)
                sClause += " INNER JOIN tdPurchaseOrders po WITH (NOLOCK) ON h.OrderID=po.OrderID ";

			// Konditionell und nur bei Bedarf
			bool bShowVariants = wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo,"PurchaseHistorySupplierProducts","Varianten",true) ;
			bool bShowMainVariants = wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo,"PurchaseHistorySupplierProducts","Hauptvarianten",true);
			// A left join keeps history positions that have no matching row in tdPurchaseOrderPos.
			// The TOP 1 subquery only yields one VariantID as a marker that variants exist.
			if (bShowVariants | bShowMainVariants )
			{
				sClause += " LEFT JOIN tdPurchaseOrderPos sop WITH (NOLOCK) ON hp.OrderPosID=sop.OrderPosID";				
				sSql +=" ,sop.OrderPosID AS HiddenOrderPosID, (SELECT TOP 1 VariantID FROM tdPurchaseOrderPosVariants sopv WITH (NOLOCK) WHERE sopv.OrderPosID=sop.OrderPosID) AS HiddenHasVariants";
			}

            // Fetches only page lPage of lPageSize rows, using the filter from msGetClause and the
            // checked sort.
            rsResult = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sSql, sClause, msGetClause(oClientInfo, sParams), "", sOrder);

			// Walks every row of the fetched page, resolving variant texts through the purchase
			// tools for each order and position.
			if (bShowVariants) // Varianten durch Aufruf ermitteln
			{
                while (!rsResult.EOF)
                {
                    // Only rows for which the subquery found a variant get the variant text
                    // lookup.
                    if (rsResult["HiddenHasVariants"].bValue)
                    {
                        rsResult["VariantText"].Value = FrontendApp.AspPurchaseTools.PurchaseOrderInfo.gsGetVariantsText(oClientInfo, rsResult["EntityPurchaseOrders"].lValue, rsResult["HiddenOrderPosID"].lValue, true); 
                    }
					if (bShowMainVariants)
					{
                        rsResult["MainVariantText"].Value = FrontendApp.AspPurchaseTools.PurchaseOrderInfo.gsGetMainVariantsText(oClientInfo, rsResult["EntityPurchaseOrders"].lValue, rsResult["HiddenOrderPosID"].lValue); 
					}
                    rsResult.MoveNext();
                }
			}
            return rsResult;
        }


        /// <summary>
        /// No footer is produced for this report.
        /// </summary>
        wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }


        /// <summary>
        /// Gibt die Anzahl der Protokollseiten des Reports zurück
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams">XML-Parameterstring</param>
        /// <param name="sInfoText">eventuell weitere Information zum Laufzeitverhalten</param>
        /// <returns>Anzahl der Protokollseiten des Reports</returns>
        int wfIRptInterface.IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            // Counts all matching positions with the same filter as the body and rounds up to
            // whole pages. With page size 50, 101 rows give (100/50)+1 = 3 pages, 100 rows give
            // (99/50)+1 = 2, and 0 rows give 0.
            var lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            var sSql = " tdStatPurchaseOrderHistory AS h WITH (NOLOCK) " +
                "   INNER JOIN tdStatPurchaseOrderPosHistory AS hp WITH (NOLOCK) ON h.OrderID = hp.OrderID " +
                "  INNER JOIN tdProducts AS p WITH (NOLOCK) ON hp.ProductID = p.ProductID " +
                "  INNER JOIN tdPurchaseOrderTypes AS t WITH (NOLOCK) ON h.OrderType = t.OrderType";
            var lEntityCount = DataMethods.glGetDBCount(oClientInfo, sSql, msGetClause(oClientInfo, sParams));
            if (lEntityCount > 0)
                return (lEntityCount - 1) / lPageSize + 1;
            else
                return 0;
        }


        /// <summary>
        /// Gibt den Footer, der nur im Gruppenwechsel ausgegeben wird, zurück
        /// Rückgabe Nothing bedeutet, dass kein Gruppenwechsel stattfindet
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams">XML-Parameterstring</param>
        /// <param name="vntGroupValue">Wert des Gruppenfelds, das den Gruppenwechsel auslöst</param>
        /// <returns></returns>
        wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // Returns null, so the report never has a group change.
            return null;
        }


        /// <summary>
        /// Combines the free filter, the product and period ranges, the supplier and the other
        /// options into one WHERE clause joined with AND. A missing supplier yields a clause that
        /// matches nothing.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sResult;

            var sDescClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            // The free filter is written against tdProducts, so it is rewritten to the p alias
            // used in the FROM clauses.
            sDescClause = StringFunctions.Replace(
                sDescClause, "tdProducts.", "p.", true);
            // Pairs the parameter names with condition templates, in which $1 marks the parameter
            // value, for gsBuildClauseFromXML.
            var sSql = "txtProductFromExt:p.ProductNumber>='$1';" +
                "txtProductToExt:p.ProductNumber<='$1';" +
                "cboPeriodFrom:h.PurchasePeriod>='$1';" +
                "cboPeriodTo:h.PurchasePeriod<='$1'";
            sSql = DataTools.gsClauseAnd(sDescClause, XmlFunctions.gsBuildClauseFromXML(sSql, sParams));

            // Convert.ToInt32 throws on a non-numeric txtSupplier; a missing value defaults to 0.
            var lSupplier = Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "txtSupplier", Convert.ToString(0)));
            sSql = DataTools.gsClauseAnd(sSql, "h.SupplierID = " + lSupplier, lSupplier != 0);
            // With no supplier, everything built so far is replaced by 1=2. The body then returns
            // no rows and the page count is 0.
            if (lSupplier == 0)
                sSql = "1=2";
            else
            {
                var sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");

                if (sProductGroup.bIsNotNullOrEmpty())
                {
                    // With chkSubGroups set, the group's tree path is looked up and every group
                    // whose path starts with it is included, so the group and all groups below it
                    // match. If no path is found, this falls back to an exact group match.
                    if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
                        sSql = DataTools.gsClauseAnd(sSql, "p.ProductGroup=" + sProductGroup.gs2Sql());
                    else
                    {
                        var sRootTree = DataMethods.gsGetDBValue(
                            oClientInfo, "ProductGroupTree", "tdProductGroups",
                            "ProductGroupName=" + sProductGroup.gs2Sql());
                        if (sRootTree.bIsNotNullOrEmpty())
                            sSql = DataTools.gsClauseAnd(
                                sSql,
                            "p.ProductGroup IN (" +
                            "SELECT ProductGroupName FROM tdProductGroups " +
                            "WHERE ProductGroupTree LIKE " + (sRootTree + "%").gs2Sql() + ")");
                        else
                            sSql = DataTools.gsClauseAnd(sSql, "p.ProductGroup=" + sProductGroup.gs2Sql());
                    }
                }

                // Unless chkAllDivisions is set, only history rows of the user's current division
                // are included.
                if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                    sSql = DataTools.gsClauseAnd(
                        sSql, "h.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

                // Cases 2 to 4 treat StateOutput as bit flags through division and modulo. For
                // example, a value of 6 gives 6/1 = 6 (even, so not an order), 6/2 = 3 (odd, an
                // invoice) and 6/4 = 1 (odd, a credit note). A value of 0 or any other code adds
                // no condition, and a non-numeric value throws.
                switch (Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboOrderType", Convert.ToString(0))))
                {
                    case 1: // Angebote
                        sSql = DataTools.gsClauseAnd(
                            sSql, "t.IsOffer = -1 AND t.StateOutput = 0");
                        break;
                    case 2:  // Aufträge
                        sSql = DataTools.gsClauseAnd(
                            sSql, "ABS(t.StateOutput/1) % 2 = 1");
                        break;
                    case 3:  // Rechnungen
                        sSql = DataTools.gsClauseAnd(
                            sSql, "ABS(t.StateOutput/2) % 2 = 1");
                        break;
                    case 4: // Gutschriften
                        sSql = DataTools.gsClauseAnd(
                            sSql, "ABS(t.StateOutput/4) % 2 = 1");
                        break;
                }

                int lPurchaseOrderType;
                string sWithPurchasePermission;

                // A purchase order type of 0 or below means no restriction on h.OrderType.
                lPurchaseOrderType = Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "cboPurchaseOrderType", "0"));
                if (lPurchaseOrderType > 0)
                    sSql = DataTools.gsClauseAnd(sSql, "h.OrderType = " + lPurchaseOrderType);

                // The row permission clause for products refers to tdProducts and is rewritten to
                // the p alias before it is added.
                sWithPurchasePermission =
                    EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products");
                if (sWithPurchasePermission.bIsNotNullOrEmpty())
                {
                    sWithPurchasePermission = StringFunctions.Replace(sWithPurchasePermission,
                        "tdProducts.", "p.");
                    sSql = DataTools.gsClauseAnd(
                        sSql, sWithPurchasePermission);
                }

                // Keeps the returned clause from being empty, so callers always receive a valid
                // condition.
                if (sSql.bIsNullOrEmpty())
                    sSql = " 1=1 ";
            }
            sResult = sSql;

            return sResult;
        }
	}
}
