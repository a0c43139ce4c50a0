/*
 * Builds a paged history of documents for one supplier from the purchase-order statistics table,
 * joined to the orders and their order types. Data appears only when a supplier ID is given in
 * sParams; otherwise msGetClause returns a condition that matches nothing, and the info string
 * asks the user to pick a supplier. The body and the page count share msGetClause and the same
 * three-table join. The header's project column depends on the same edition check that adds the
 * project fields to the body, which keeps columns and values aligned.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Reporting.PurchaseHistory
{
    public class SupplierOrders : IRptInterface
    {


        //Eigenschaften für Druckdialog von myRpt
        #region IRptInterface Members

        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sResult;
            string sSupplier = XmlFunctions.gsGetXMLText(sParams, "txtSupplierExt", "");
            
            sResult = Dictionary.gsTranslate(oClientInfo, "Belegkartei");

            // The supplier name is added to the caption only when txtSupplierExt is filled.
            if (sSupplier.bIsNotNullOrEmpty())
                sResult += " " + Dictionary.gsTranslate(oClientInfo, "für Lieferanten") + " " + sSupplier;

            return sResult;
        }

        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sSupplier = XmlFunctions.gsGetXMLText(sParams, "txtSupplierExt", "");

            // When no supplier text is given, the dialog shows this prompt instead of an empty
            // info string.
            if (sSupplier.bIsNullOrEmpty())
                return Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie einen Lieferanten aus.");
            else
                return "";
        }

        //Tabellenkopf
        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader = new clsRptHeader();

            oHeader.gAddItem("100", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.tqLeft);
            oHeader.gAddItem("80", "Belegart", wfIRptInterface.PublicEnums.wfEnumAligns.tqLeft);
            oHeader.gAddItem("100", "Belegnummer", wfIRptInterface.PublicEnums.wfEnumAligns.tqLeft);

            // Must use the same edition check as the project fields in grsGetRptBody, or the
            // header columns would shift against the data.
            if (Editions.gbCheckUserEditions(oClientInfo, "WWS"))
                oHeader.gAddItem("100", "Projektnummer", wfIRptInterface.PublicEnums.wfEnumAligns.tqLeft);

            oHeader.gAddItem("100", "Bruttobetrag", wfIRptInterface.PublicEnums.wfEnumAligns.tqRight);
            oHeader.gAddItem("100", "Steuer", wfIRptInterface.PublicEnums.wfEnumAligns.tqRight);
            oHeader.gAddItem("80", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.tqLeft);
            // The internal-value column label includes the internal currency unit for the client's
            // current period.
            oHeader.gAddItem("100", "Wert intern (" + Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod) + ")", wfIRptInterface.PublicEnums.wfEnumAligns.tqRight);
            oHeader.gAddItem("100", "Ihr Beleg", wfIRptInterface.PublicEnums.wfEnumAligns.tqRight, "", 0);

            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oHeader;
        }


        //Erzeuge body
        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRs;
            string sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
            string sSql;
            string sOrderBy;

            // Same whitelist as the serial-number report: a value containing anything other than
            // word characters, dots, whitespace or commas falls back to PurchaseDate.
            sOrderBy = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "PurchaseDate");
            if (sOrderBy != null && !System.Text.RegularExpressions.Regex.IsMatch(sOrderBy, @"^[\w\.\s,]*$"))
                sOrderBy = "PurchaseDate";
                       
            sSql = "SELECT PurchaseDate, t.TypeDesc, h.OrderID AS EntityPurchaseOrders, h.OrderNumber, " +
                (Editions.gbCheckUserEditions(oClientInfo, "WWS") ? "" +
                    "  h.ProjectID AS EntityProjects, ProjectNumber, ": "");
            
            // The gross column uses OrderSum unchanged when PriceType is -1 and adds TaxSum
            // otherwise, so 100 + 19 gives 119. InternalSum is negated when StateOutput +
            // RevenueStat is negative; for example 0 + (-1) shows the value as negative.
            sSql = sSql +" CASE h.PriceType WHEN -1 THEN h.OrderSum ELSE h.OrderSum + h.TaxSum END AS OrderSum," +
                "   h.TaxSum, h.CurrencyUnit, " +
                "   CASE WHEN SIGN(t.StateOutput + t.RevenueStat)<0 THEN h.InternalSum * -1 ELSE h.InternalSum END AS InternalSum, po.ReferenceOrderNumber" +
                "  FROM tdStatPurchaseOrderHistory AS h " + "  JOIN tdPurchaseOrders po ON po.OrderID = h.OrderID " + 
                "  INNER JOIN tdPurchaseOrderTypes AS t " +
                "   ON h.OrderType = t.OrderType" + 
                " WHERE " + msGetClause(oClientInfo, sParams) + 
                " ORDER BY " + sOrderBy;

            // The complete SQL statement, including ORDER BY, is passed through and paged by
            // lPage.
            oRs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sPageSize),  sSql);

            // Translates each row's TypeDesc on the returned page in place. The cursor is at EOF
            // when the loop ends.
            while (!(oRs.EOF))
            {
                oRs["TypeDesc"].Value = Dictionary.gsTranslate(oClientInfo, oRs["TypeDesc"].sValue);
                oRs.MoveNext();
            }
            return oRs;
        }

        //Tabellenfuß
        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;

        }

        //Bestimme Anzahl zu druckender Seiten
        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // This FROM text must stay identical to the joins in grsGetRptBody, because both use
            // msGetClause with the h, po and t aliases.
            int lZahl = DataMethods.glGetDBCount(oClientInfo, " tdStatPurchaseOrderHistory AS h " + 
                "JOIN tdPurchaseOrders po ON po.OrderID = h.OrderID " + 
                " INNER JOIN tdPurchaseOrderTypes AS t" + 
                " ON h.OrderType = t.OrderType", msGetClause(oClientInfo, sParams));

            // Ceiling division: 41 rows with a page size of 20 give (40 / 20) + 1 = 3 pages.
            if(lZahl > 0)
                return (lZahl - 1) / lPageSize + 1;
            else
                return 0;

        }

        //Ausgabe einer Gruppensumme
        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        #endregion

        #region Interne Methoden

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause="";
            int lSupplier;
            int lPurchaseOrderType;
            string sTemp;

            sTemp = "cboPeriodFrom:PurchasePeriod>='$1';cboPeriodTo:PurchasePeriod<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sTemp, sParams));
            
            //Lieferant Pflichtfeld
            lSupplier = Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "txtSupplier", Convert.ToString(0)));
            sClause = DataTools.gsClauseAnd(sClause, "h.SupplierID = " + lSupplier, lSupplier != 0);

            // Without a supplier, "1=2" replaces everything built so far, so the count is 0 and
            // the body returns no rows. A non-numeric txtSupplier makes Convert.ToInt32 throw
            // before this point.
            if(lSupplier == 0)
                return "1=2";
            else
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "h.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

                // Cases 2 to 4 test bits 0, 1 and 2 of StateOutput in the same way as in the
                // serial-number report. An unlisted value adds no condition.
                switch (Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboOrderType", Convert.ToString(0))))
                {
                    case 1: // Angebote
                        sClause = DataTools.gsClauseAnd(sClause, "t.IsOffer = -1 AND t.StateOutput = 0");
                        break;
                    case 2: // bestätigte Aufträge
                        sClause = DataTools.gsClauseAnd(sClause, "ABS(t.StateOutput/1)%2 = 1");
                        break;
                    case 3: // lieferbestätigte Aufträge
                        sClause = DataTools.gsClauseAnd(sClause, "ABS(t.StateOutput/2)%2 = 1");
                        break;
                    case 4: // fakturierte Aufträge
                        sClause = DataTools.gsClauseAnd(sClause, "ABS(t.StateOutput/4)%2 = 1");
                        break;
                    case 5: // FIBU-Buchungen
                        sClause = DataTools.gsClauseAnd(sClause, "t.OrderType = 7");
                        break;
                }

                // Any positive cboPurchaseOrderType limits the results to that exact order type,
                // in addition to the category chosen above.
                lPurchaseOrderType = Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "cboPurchaseOrderType", "0"));
                if (lPurchaseOrderType > 0)
                    sClause = DataTools.gsClauseAnd(sClause, "h.OrderType = " + lPurchaseOrderType);

                sTemp = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PurchaseOrders", "");
                if (sTemp.bIsNotNullOrEmpty())
                {
                    // Rewrites the permission clause from the full table name to the po alias used
                    // in the join.
                    sTemp = StringFunctions.Replace(sTemp, "tdPurchaseOrders.", "po.", false);
                    sClause = DataTools.gsClauseAnd(sClause, sTemp);
                }

                if (sClause.bIsNullOrEmpty())
                    sClause = " 1=1 ";

                return sClause;
            }
        }
        #endregion

    }
}
