/*
 * Builds a paged report that lists stock movements for batch-tracked products, each one traced
 * back to its purchase order, supplier and variant. The report framework calls it through
 * IRptInterface. The caption is a fixed translated label, and goGetRptHeader defines the column
 * layout. grsGetRptBody returns one page of rows, and glGetRptPageCount returns the number of
 * pages. Both body and count use the same join string from msTables and the same WHERE text from
 * msGetClause, so the page count matches the rows the body can return. msGetClause turns the XML
 * parameters (charge pattern, number ranges, periods, groups, division, order type) and the user's
 * entity permission clauses into one AND-joined condition.
 */
using System;
using dorrador.BusinessTasks.Reporting;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Reporting.PurchaseHistory
{

    public class Charges : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
    {

        /// <summary>
        /// The caption does not depend on sParams. It is always the same dictionary key, translated
        /// for the client.
        /// </summary>
        string dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Chargenkartei");
        }

        /// <summary>
        /// Returns an empty string for every nInfoString value, so this report shows no extra info
        /// text.
        /// </summary>
        string dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }
        

        dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {

            clsRptHeader oHeader;
            bool bPrintName;
				
            // The same chkShowName test is repeated in grsGetRptBody. The header label and the
            // selected column must switch together, or the captions shift against the data.
            bPrintName = XmlFunctions.gsGetXMLText(sParams, "chkShowName").bIsNotNullOrEmpty();

            // Kopfzeile
            oHeader = new clsRptHeader();
            // Not counting the columns aliased Entity..., the select list in grsGetRptBody matches
            // these eleven items one to one and in order. Adding or moving a column means changing
            // both places.
            oHeader.gAddItem("70", "Datum");
            oHeader.gAddItem("70", "Belegart");
            oHeader.gAddItem("70", "BelegNr.");

            oHeader.gAddItem("70", "LieferantenNr.");
            // With chkShowName set, this column shows so.Name1 from the order. Otherwise it shows
            // the address Matchcode, matching the branch in grsGetRptBody.
            if (bPrintName) oHeader.gAddItem("*", "Name"); else oHeader.gAddItem("*", "Kurzbezeichnung");
            
            oHeader.gAddItem("70", "ArtikelNr.");
            oHeader.gAddItem("*", "Kurzbezeichnung");
            oHeader.gAddItem("60", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.enumRight);
            oHeader.gAddItem("40", "ME");

            oHeader.gAddItem("150", "Charge");
            oHeader.gAddItem("150", "Variante", wfIRptInterface.PublicEnums.wfEnumAligns.enumLeft, "", 0);

            // Runs after all items are added, so every description gets translated in one pass.
            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oHeader;

        }
        

        Recordset dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {

            Recordset rsBody;

            string sSelect, sTables, sWhere, sOrder;
            int lPageSize;
            bool bPrintName;

            bPrintName = XmlFunctions.gsGetXMLText(sParams, "chkShowName").bIsNotNullOrEmpty();

            // Seitengroesse
            lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // Tabelle
            sTables = msTables(oClientInfo, sParams);

            // Auswahlfelder
            sSelect = "so.BookingDate, sot.TypeInitials, "
                           + "so.OrderID AS EntityPurchaseOrders, "
                           + "so.OrderNumber, "
                           + " c.SupplierID AS EntitySuppliers, "
                           + "c.SupplierNumber, ";
            // Picks the same column that goGetRptHeader labelled from the same flag.
            if (bPrintName)
                {
                    sSelect += "so.Name1, ";
                }
                else
                {
                    sSelect += "a.Matchcode, ";
                }
            // The quantity is the net movement of the journal row. For example, QuantityAdded 10
            // and QuantityRemoved 3 give 7.
            sSelect += " p.ProductID AS EntityProducts, "
							+ "p.ProductNumber, "
							+ "p.Matchcode, "
							+ " sjw.QuantityAdded-sjw.QuantityRemoved, "
							+ "p.BaseUnit, s.ChargeID as EntityCharges, s.ChargeNumber ";
            // mv comes from a LEFT JOIN that matches only when the variant is not its own main
            // variant, so VariantDesc is NULL for rows on a main variant.
            sSelect += " ,mv.VariantDesc ";

            // Clause
            sWhere = msGetClause(oClientInfo, sParams);


            // The sort comes from cboOrder, or so.BookingDate when the parameter is absent.
            // msSafeOrder swaps in so.BookingDate when the value holds other characters.
            sOrder = msSafeOrder(XmlFunctions.gsGetXMLText(sParams, "cboOrder", "so.BookingDate"), "so.BookingDate");

            // Recordset liefern
            rsBody = Sys.Data.DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sSelect, sTables, sWhere, "", sOrder, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            return rsBody;
        }

        /// <summary>
        /// Returns null, so this report has no footer, and sRepeatParam is left unchanged.
        /// </summary>
        clsRptFooter dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        int dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {

            int lPageSize, lCount;


            lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // Counts rows with the same tables and clause as grsGetRptBody, so the page count
            // covers exactly the body's result set.
            lCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, msTables(oClientInfo, sParams),
                        msGetClause(oClientInfo, sParams), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // This is ceiling division. For example, 45 rows with page size 20 give (44 / 20) + 1
            // = 3 pages. A count of 0 gives 0 pages.
            if (lCount > 0) return (((lCount - 1) / lPageSize) + 1); else return 0;
        }


        /// <summary>
        /// Returns null, so this report has no group footers.
        /// </summary>
        clsRptFooter dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }



        // ******************************************************************************************************************************
        // PRIVATE METHODEN
        // ******************************************************************************************************************************

        private string msTables(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // The join chain goes from charge to product to variant. tdDimensionCombinations keeps
            // only variants whose dimension value is this charge. The chain then continues to the
            // warehouse journal rows of that variant, to the purchase order line booked from the
            // journal, and on to the order, supplier, address and order type. All of these are
            // inner joins, so a movement with no purchase order line does not appear.
            string sTables;
            // Tabellen
            sTables = "tdCharges s" +	" INNER JOIN tdProducts p ON s.ProductID=p.ProductID " +
						" INNER JOIN tdProductVariants pv ON p.ProductID=pv.ProductID " +
						" INNER JOIN tdDimensionCombinations dc " +
						"    ON dc.VariantID=pv.VariantID AND dc.DimensionID=s.DimensionID AND dc.DimensionValueID=s.ChargeID " +
						" INNER JOIN tdStockJournalWarehouse sjw " +
						"    ON sjw.VariantID=pv.VariantID " +
						" INNER JOIN tdStockJournalMain sjm " +
						" ON sjw.JournalMainID=sjm.JournalMainID AND s.ProductID=sjm.ProductID " +
						" INNER JOIN tdPurchaseOrderPos sop ON sop.StockPosID=sjm.PosID " +
						" INNER JOIN tdPurchaseOrders so ON sop.OrderID=so.OrderID " +
						" INNER JOIN tdSuppliers c ON c.SupplierID=so.SupplierID " +
						" INNER JOIN tdAddresses a ON a.AddressID=c.AddressID " +
						" INNER JOIN tdPurchaseOrderTypes sot ON so.OrderType=sot.OrderType" +
						" LEFT JOIN tdProductVariants mv ON mv.VariantID=pv.MainVariantID AND pv.VariantID<>pv.MainVariantID";
            return sTables;

        }

        // Sortierung nur aus Spaltennamen, Kommas und Leerzeichen zulassen
        private string msSafeOrder(string sOrder, string sDefault)
        {
            // A null or empty value is returned as it is. The default is not substituted.
            if (string.IsNullOrEmpty(sOrder)) return sOrder;
            foreach (char ch in sOrder)
            {
                // Only letters, digits, underscore, dot, comma and space pass. For example,
                // "so.BookingDate DESC" is kept, but any value with a quote, parenthesis or dash
                // falls back to sDefault as a whole.
                if (!(char.IsLetterOrDigit(ch) || ch == '_' || ch == '.' || ch == ',' || ch == ' '))
                    return sDefault;
            }
            return sOrder;
        }
		
        private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
        {


            string sClause, sValues, sXMLWhereDefinition;

			sClause = "";

			string sCharge;
			// The charge number filter is a prefix match. Users write "*" as a wildcard, and it is
			// turned into SQL "%".
			sCharge = XmlFunctions.gsGetXMLText(sParams, "txtCharge");

			if (sCharge.bIsNotNullOrEmpty()) {
				// For example, input "AB*1" becomes "AB%1" and then "AB%1%", so the filter matches
				// charge numbers that start with AB and contain a 1 after that.
				sCharge = Sys.Tools.StringFunctions.Replace(sCharge, "*", "%", true);
				sCharge = sCharge + "%";
				sClause = DataTools.gsClauseAnd(sClause, "s.ChargeNumber Like " + DataTools.gsStr2Sql(sCharge));
			}

            // Parameter auf Selektion abbilden
            sXMLWhereDefinition = "txtSupplierFromExt:c.SupplierNumber>='$1';"
                    + "txtSupplierToExt:c.SupplierNumber<='$1';"
                    + "txtProductFromExt:p.ProductNumber>='$1';"
                    + "txtProductToExt:p.ProductNumber<='$1';"
                    + "cboPeriodFrom:so.BookingPeriod>='$1';"
                    + "cboPeriodTo:so.BookingPeriod<='$1'";
                    
            // Each entry in the definition pairs a parameter name with a condition template, where
            // $1 stands for that parameter's value. The results are ANDed onto the charge filter.
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sXMLWhereDefinition, sParams));

            // With no chkSubGroups, only the exact supplier group matches. Otherwise the group's
            // tree path is looked up so that subgroups are included.
            sValues = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup");
            if (sValues.bIsNotNullOrEmpty())
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
                {
                    sClause = DataTools.gsClauseAnd(sClause, "c.SupplierGroup=" + sValues.gs2Sql());
                }
                else
                {
                    string sParentNode;
                    // Every group whose tree path starts with the selected group's path matches.
                    // For example, path "01.03" matches "01.03" and "01.03.02". If no path is
                    // found, the code falls back to the exact group.
                    sParentNode = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + sValues.gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sParentNode.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "c.SupplierGroup IN (SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + (sParentNode+"%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "c.SupplierGroup=" + sValues.gs2Sql());
                }
            }

            // The product group filter works like the supplier group filter, but uses
            // chkSubGroups2 and tdProductGroups.
            sValues = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");
            if (sValues.bIsNotNullOrEmpty())
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups2").bIsNullOrEmpty())
                {
                    sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup=" + sValues.gs2Sql());
                }
                else
                {
                    string sParentNode;
                    sParentNode = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sValues.gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sParentNode.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sParentNode+"%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup=" + sValues.gs2Sql());
                }
            }

            // Unless chkAllDivisions is set, only orders of the client's current division are
            // included.
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "so.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

            // Case 1 selects offer types with StateOutput 0. Cases 2 to 4 treat StateOutput as bit
            // flags and test bits 0, 1 and 2. Under integer division, StateOutput 6 fails case 2
            // (6 % 2 = 0) and passes cases 3 (3 % 2 = 1) and 4 (1 % 2 = 1). A value of 0 or any
            // other number adds no filter.
            switch (Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboOrderType", Convert.ToString(0))))
            {
                case 1:
                    sClause = DataTools.gsClauseAnd(sClause, "sot.IsOffer = -1 AND sot.StateOutput = 0");
                    break;
                case 2:
                    sClause = DataTools.gsClauseAnd(sClause, "ABS(sot.StateOutput/1) % 2 = 1");
                    break;
                case 3:
                    sClause = DataTools.gsClauseAnd(sClause, "ABS(sot.StateOutput/2) % 2 = 1");
                    break;
                case 4:
                    sClause = DataTools.gsClauseAnd(sClause, "ABS(sot.StateOutput/4) % 2 = 1");
                    break;
            }

            // ablesen, ob explizite Selektion über Supplier
            string sWhereClause;

            // The permission clause names tdSuppliers columns. The FROM clause uses the alias c,
            // so the qualifier is rewritten before the clause is ANDed in.
            sWhereClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers");
            if (sWhereClause.bIsNotNullOrEmpty())
            {
                sWhereClause = Sys.Tools.StringFunctions.Replace(sWhereClause, "tdSuppliers.", "c.", false);
                sClause = DataTools.gsClauseAnd(sClause, sWhereClause);
            }

            sWhereClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products");
            if (sWhereClause.bIsNotNullOrEmpty())
            {
                sWhereClause = Sys.Tools.StringFunctions.Replace(sWhereClause, "tdProducts.", "p.", false);
                sClause = DataTools.gsClauseAnd(sClause, sWhereClause);
            }

            // When no condition applies, " 1=1 " is returned, so callers always get a non-empty
            // WHERE text.
            if (sClause.bIsNullOrEmpty())
                sClause = " 1=1 ";

            return sClause;
        }
    }
}
