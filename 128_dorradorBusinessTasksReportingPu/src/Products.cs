/*
 * Builds a paged purchase history report for a single product. Each row is an order line from the
 * purchase statistics history, with supplier, prices and addresses. The framework calls it through
 * IRptInterface. The caption and info string depend on whether a product is given, and the header
 * defines the columns. grsGetRptBody assembles one full SQL statement and fetches one page of it.
 * glGetRptPageCount counts over only the inner-joined tables, using the same msGetClause.
 * msGetClause returns "1=2" when no product id is set, so such a report is empty and has zero
 * pages.
 */
using System;
using dorrador.BusinessTasks.Reporting;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Reporting.PurchaseHistory
{

    public class Products : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
    {

        /// <summary>
        /// The caption names the chosen product from txtProductExt, or says that no product is
        /// selected.
        /// </summary>
        string dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
			string sProductExt, sCaption;

			sProductExt = XmlFunctions.gsGetXMLText(sParams, "txtProductExt");
			
			sCaption = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Lieferantenkartei");

			if (sProductExt.bIsNotNullOrEmpty())
			{
				// The user-supplied product text is HTML-encoded before it is appended, so any
				// markup characters in it appear as plain text.
				sCaption = sCaption + " " + Sys.Main.Dictionary.gsTranslate(oClientInfo, "für Artikel") + " " + System.Net.WebUtility.HtmlEncode(sProductExt);
			}
			else
			{
				sCaption = sCaption + " " + Sys.Main.Dictionary.gsTranslate(oClientInfo, "für alle Artikel");
			}
			
            return sCaption;
        }

        /// <summary>
        /// Returns a translated prompt whenever txtProductExt is empty, whatever nInfoString asks
        /// for. This fits msGetClause, which yields no rows without a product.
        /// </summary>
        string dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {

			string sProductExt;

			sProductExt = XmlFunctions.gsGetXMLText(sParams, "txtProductExt");

			if (sProductExt.bIsNullOrEmpty())
			{
				return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie einen Artikel aus.");
			}
			else
			{
				return "";
			}


        }
        

        dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {

            clsRptHeader oHeader;

            // Kopfzeile
            oHeader = new clsRptHeader();
            oHeader.gAddItem("70", "Datum");
            oHeader.gAddItem("70", "Belegart");
            oHeader.gAddItem("70", "Belegnr.");
            oHeader.gAddItem("70", "Ihr Beleg", wfIRptInterface.PublicEnums.wfEnumAligns.enumLeft, null, 0);
            // This is the same edition check that adds the ProjectID and ProjectNumber columns in
            // grsGetRptBody, so the header and the data line up whether or not the edition is
            // present.
            if (Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS"))
                oHeader.gAddItem("70", "Projektnr.");
            oHeader.gAddItem("70", "Lieferantennr.");
            oHeader.gAddItem("*", "Kurzbezeichnung");
            // This header item is added even when the setting hides the column. The body then
            // selects an empty Name1 in its place, which keeps the column count the same.
            oHeader.gAddItem("250", "Pos-Name1", wfIRptInterface.PublicEnums.wfEnumAligns.enumLeft, "", 0);
            oHeader.gAddItem("50", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.enumRight);
            oHeader.gAddItem("50", "Einheit");
            oHeader.gAddItem("50", "Einzelpreis", wfIRptInterface.PublicEnums.wfEnumAligns.enumRight);
            oHeader.gAddItem("30", "Wkz");
            oHeader.gAddItem("20", "PE", wfIRptInterface.PublicEnums.wfEnumAligns.enumRight);
            oHeader.gAddItem("20", "Preis", wfIRptInterface.PublicEnums.wfEnumAligns.enumRight);
            oHeader.gAddItem("50", "Rabatt", wfIRptInterface.PublicEnums.wfEnumAligns.enumRight);
            oHeader.gAddItem("50", "<NOBR>Wert(intern)</NOBR>", wfIRptInterface.PublicEnums.wfEnumAligns.enumRight);
            oHeader.gAddItem("90", "Lieferbedingung", wfIRptInterface.PublicEnums.wfEnumAligns.enumLeft, "", 0);
            oHeader.gAddItem("90", "Lieferantenadresse Land", wfIRptInterface.PublicEnums.wfEnumAligns.enumLeft, "", 0);
            oHeader.gAddItem("90", "Lieferantenadresse PLZ", wfIRptInterface.PublicEnums.wfEnumAligns.enumLeft, "", 0);
            oHeader.gAddItem("90", "Lieferantenadresse Ort", wfIRptInterface.PublicEnums.wfEnumAligns.enumLeft, "", 0);
            oHeader.gAddItem("90", "Lieferadresse Land", wfIRptInterface.PublicEnums.wfEnumAligns.enumLeft, "", 0);
            oHeader.gAddItem("90", "Lieferadresse PLZ", wfIRptInterface.PublicEnums.wfEnumAligns.enumLeft, "", 0);
            oHeader.gAddItem("90", "Lieferadresse Ort", wfIRptInterface.PublicEnums.wfEnumAligns.enumLeft, "", 0);

            // Translates all descriptions after the full list is built.
            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oHeader;
        }
        

        Recordset dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {

            Recordset rsBody;

			string sSQL, sPageSize;
			// The setting read from ReportingTools decides whether the body reads pop.Name1 and
			// joins tdPurchaseOrderPos.
			bool bShowCol_Pos_Name1 = false; 

			// ggf. Zeile "Pos-Name1" unterdrücken
			bShowCol_Pos_Name1 = ReportingTools.gbSettingShowCol(oClientInfo, "PurchaseHistoryProducts", "Pos-Name1", true);


			// Seitengroesse
			sPageSize = Convert.ToString(Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
			
			// Recordset direkt liefern
			sSQL = "SELECT h.PurchaseDate, t.TypeInitials, h.OrderID AS EntityPurchaseOrders, h.OrderNumber, o.ReferenceOrderNumber,";

			// Adds two columns: the link id aliased EntityProjects and the project number shown
			// under the header item for the project number.
			if (Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS"))
				sSQL += "   h.ProjectID AS EntityProjects, h.ProjectNumber, ";

			// o comes from a nested LEFT JOIN whose inner part first pairs the order with its
			// country. A history row is kept even without a matching order, and COALESCE then uses
			// the address Matchcode instead of o.Matchcode.
			sSQL += "   h.SupplierID AS EntitySuppliers, " +
					"   c.SupplierNumber, COALESCE(o.Matchcode,a.Matchcode), ";
					
			// Either branch adds exactly one column, so the header items after this one keep their
			// positions.
			if (bShowCol_Pos_Name1)
			{
				sSQL += " pop.Name1,";
			}
			else
			{
				sSQL += " '' AS Name1,";
			}
			
			// The price type column shows a translated gross label when h.PriceType is -1 and a
			// net label otherwise. InternalPrice is negated when StateOutput + RevenueStat is
			// negative. For example, -1 + 0 gives SIGN -1, so 50 is shown as -50.
			sSQL +=	"hp.Quantity, hp.Unit, hp.Price, h.CurrencyUnit, " +
					"   CONVERT(float,hp.PriceUnit), " +
					"   CASE h.PriceType WHEN -1 THEN " + Sys.Data.Extensions.gs2Sql(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Brutto")) +
					" ELSE " + Sys.Data.Extensions.gs2Sql(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Netto")) + " END, " +
					"   hp.Discount, CASE WHEN SIGN(t.StateOutput + t.RevenueStat)<0 THEN hp.InternalPrice * -1 ELSE hp.InternalPrice END AS InternalPrice," +
					"o.DeliveryCondition,c2.CountryDesc,o.PostalCode,o.City,c1.CountryDesc,poa.SAPostalCode,poa.SACity" +
					" FROM tdStatPurchaseOrderHistory AS h " +
					"   INNER JOIN tdStatPurchaseOrderPosHistory AS hp ON h.OrderID = hp.OrderID " +
					"   INNER JOIN tdSuppliers AS c ON h.SupplierID = c.SupplierID " +
					"   INNER JOIN tdAddresses AS a ON c.AddressID = a.AddressID " +
					"   INNER JOIN tdPurchaseOrderTypes AS t ON h.OrderType = t.OrderType " +
					"   LEFT JOIN tdPurchaseOrders AS o INNER JOIN tdCountries c2 ON c2.CountryID=o.Country ON h.OrderID = o.OrderID "+
                    "  LEFT JOIN tdPurchaseOrderAddresses AS poa INNER JOIN tdCountries c1 ON c1.CountryID=poa.SACountry ON poa.OrderID=o.OrderID ";
					
			// The join is added only when pop.Name1 is selected. Otherwise the alias pop would be
			// unused.
			if (bShowCol_Pos_Name1)
			{
				sSQL += 
				    " LEFT JOIN tdPurchaseOrderPos pop ON hp.OrderPosID=pop.OrderPosID";
			}
			
			// The default sort "PurchaseDate" has no qualifier, unlike the Charges report. Any
			// value that msSafeOrder rejects falls back to it.
			sSQL += " WHERE " + msGetClause(oClientInfo, sParams) +
					" ORDER BY " + msSafeOrder(XmlFunctions.gsGetXMLText(sParams, "cboOrder", "PurchaseDate"), "PurchaseDate");

			// The page size is read as an int, turned into a string and then back into an int. The
			// direct variant pages the complete SQL text.
			rsBody = Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sPageSize), sSQL);

            return rsBody;
        }

        clsRptFooter dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        int dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {

            int lPageSize, lCount;

            lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // The count joins only h, hp, c, a and t, which are the tables the clause from
            // msGetClause refers to. The LEFT JOINs of the body are left out.
            lCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, 
					" tdStatPurchaseOrderHistory AS h " +
					"   INNER JOIN tdStatPurchaseOrderPosHistory AS hp ON h.OrderID = hp.OrderID " +
					"   INNER JOIN tdSuppliers AS c ON h.SupplierID = c.SupplierID " +
					"   INNER JOIN tdAddresses AS a ON c.AddressID = a.AddressID " +
					"   INNER JOIN tdPurchaseOrderTypes AS t ON h.OrderType = t.OrderType",
                        msGetClause(oClientInfo, sParams), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // This is ceiling division. For example, 41 rows at page size 20 give (40 / 20) + 1 =
            // 3 pages, and 0 rows give 0 pages.
            if (lCount > 0) return (((lCount - 1) / lPageSize) + 1); else return 0;
        }

        clsRptFooter dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }


        // ******************************************************************************************************************************
        // PRIVATE METHODEN
        // ******************************************************************************************************************************

        // Sortierung nur aus Spaltennamen, Kommas und Leerzeichen zulassen
        private string msSafeOrder(string sOrder, string sDefault)
        {
            // Same check as in the Charges report. A null or empty value is returned unchanged,
            // and any other character forces sDefault.
            if (string.IsNullOrEmpty(sOrder)) return sOrder;
            foreach (char ch in sOrder)
            {
                if (!(char.IsLetterOrDigit(ch) || ch == '_' || ch == '.' || ch == ',' || ch == ' '))
                    return sDefault;
            }
            return sOrder;
        }

        private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
        {

            string sClause, sWhereDefinition;
            int lProduct;

            // Clause aus ClientXML übernehmen und dabei Tabellenqualifier wechseln
            sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause");

            // The FilterClause from the client XML may name tdSuppliers and tdAddresses columns.
            // These are rewritten to the aliases c and a that are used in both the body and the
            // count.
            sClause = Sys.Tools.StringFunctions.Replace(sClause, "tdSuppliers.", "c.", true);
            sClause = Sys.Tools.StringFunctions.Replace(sClause, "tdAddresses.", "a.", true);

            // Parameter auf Selektion abbilden
            sWhereDefinition = "txtSupplierFromExt:c.SupplierNumber>='$1';" + 
                    "txtSupplierToExt:c.SupplierNumber<='$1';" + 
                    "cboPeriodFrom:h.PurchasePeriod>='$1';" +
                    "cboPeriodTo:h.PurchasePeriod<='$1'";

            // Each entry pairs a parameter name with a condition template in which $1 stands for
            // the value. Periods are compared against h.PurchasePeriod.
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sWhereDefinition, sParams));

            // The product id is read through glCInt. The condition on hp.ProductID is passed
            // together with the flag lProduct != 0.
            lProduct = Sys.Tools.DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtProduct"));
            sClause = DataTools.gsClauseAnd(sClause, "hp.ProductID = " + lProduct, (lProduct != 0));


			// Without a product id, every filter built so far is dropped and "1=2" is returned.
			// The report then has no rows, and the page count is 0.
			if (lProduct == 0)
			{
				return "1=2";
			}


    		string sValues;
            // With chkSubGroups, the supplier group is widened to all groups whose tree path
            // starts with the selected group's path. If no path is found, the exact group is used.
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
                    sParentNode = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + sValues.gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sParentNode.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "c.SupplierGroup IN (SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + (sParentNode+"%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "c.SupplierGroup=" + sValues.gs2Sql());
                }
            }

            // Unless chkAllDivisions is set, only history rows of the client's current division
            // are included.
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "h.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

            // Case 1 selects offer types with StateOutput 0. Cases 2 to 4 test bits 0, 1 and 2 of
            // StateOutput through division and % 2, as in the Charges report. Any other value adds
            // no filter.
            switch (Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboOrderType", Convert.ToString(0))))
            {
                case 1:
                    sClause = DataTools.gsClauseAnd(sClause, "t.IsOffer = -1 AND t.StateOutput = 0");
                    break;
                case 2:
                    sClause = DataTools.gsClauseAnd(sClause, "ABS(t.StateOutput/1) % 2 = 1");
                    break;
                case 3:
                    sClause = DataTools.gsClauseAnd(sClause, "ABS(t.StateOutput/2) % 2 = 1");
                    break;
                case 4:
                    sClause = DataTools.gsClauseAnd(sClause, "ABS(t.StateOutput/4) % 2 = 1");
                    break;
            }

			Int32 iNrPurchaseOrderType;
			// A cboPurchaseOrderType greater than 0 restricts the rows to that exact order type.
			// The default "0" adds nothing.
			iNrPurchaseOrderType = Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "cboPurchaseOrderType", "0"));
			if (iNrPurchaseOrderType > 0)
			{
				sClause = DataTools.gsClauseAnd(sClause, "h.OrderType = " + iNrPurchaseOrderType);
			}

            // ablesen, ob explizite Selektion über Supplier
            string sWhereClause;
            // Only the supplier permission clause is applied here. Its tdSuppliers qualifier is
            // rewritten to the alias c.
            sWhereClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers");
            if (sWhereClause.bIsNotNullOrEmpty())
            {
                sWhereClause = Sys.Tools.StringFunctions.Replace(sWhereClause, "tdSuppliers.", "c.", false);
                sClause = DataTools.gsClauseAnd(sClause, sWhereClause);
            }


			
			// This fallback returns " 1=1 " so that the WHERE keyword in grsGetRptBody is always
			// followed by a condition.
			if (sClause.bIsNullOrEmpty())
				sClause = " 1=1 ";

            return sClause;
        }

    }
}
