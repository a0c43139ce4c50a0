/*
 * Builds a paged serial-number report for purchase history. For each serial number it shows the
 * purchase order that booked it into stock, along with the order's supplier and the product. The
 * report host calls the IRptInterface members. The body and the page count both rebuild the same
 * join from msTables and the same filter from msGetClause out of the XML in sParams, so the page
 * count agrees with the rows the body can return. The filter combines the user's choices with
 * division and permission restrictions. Both footers return null.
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
    public class SerialNumbers : IRptInterface
    {


        //Eigenschaften für Druckdialog von myRpt
        #region IRptInterface Members

        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Seriennummerkartei");
        }

        /// <summary>
        /// Returns an empty string for every info kind, so this report never shows a hint in the
        /// print dialog.
        /// </summary>
        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        //Tabellenkopf
        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader = new clsRptHeader();

            oHeader.gAddItem("70", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.tqLeft);
            oHeader.gAddItem("70", "Belegart", wfIRptInterface.PublicEnums.wfEnumAligns.tqLeft);
            oHeader.gAddItem("70", "BelegNr.", wfIRptInterface.PublicEnums.wfEnumAligns.tqLeft);
            oHeader.gAddItem("70", "KundenNr.", wfIRptInterface.PublicEnums.wfEnumAligns.tqLeft);
            oHeader.gAddItem( "*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.tqLeft);
            oHeader.gAddItem("70", "ArtikelNr.", wfIRptInterface.PublicEnums.wfEnumAligns.tqLeft);
            oHeader.gAddItem( "*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.tqLeft);
            oHeader.gAddItem("150", "Seriennummer", wfIRptInterface.PublicEnums.wfEnumAligns.tqLeft);
            
            // Runs after all eight columns are added so that every column description is
            // translated.
            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oHeader;
        }
        
        //Erzeuge body
        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRs;
            // Uses the same reporting page-size setting as glGetRptPageCount, so page numbers from
            // both methods refer to the same slices of rows.
            string sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
            string sTables;
            string sFields;
            string sOrderBy;
            string sClause;

            sTables = msTables(oClientInfo, sParams);
            // Twelve fields are selected, and four of them carry IDs under Entity aliases; the
            // remaining eight match the eight header columns. The serial reference joins
            // ProductID, the letter A and IdentGroup: ProductID 12 with IdentGroup 3 gives "12A3".
            sFields = "so.BookingDate, sot.TypeInitials, so.OrderID AS EntityPurchaseOrders, so.OrderNumber, " +
                "c.SupplierID AS EntitySuppliers, c.SupplierNumber, a.Matchcode, " +
                "p.ProductID AS EntityProducts, p.ProductNumber, p.Matchcode, " +
                "(CAST(s.ProductID AS varchar) + 'A' + cast(s.IdentGroup AS varchar)) AS EntitySerialNumberReferences, " +
                "s.SerialNumber ";

            sClause = msGetClause(oClientInfo, sParams);
            sOrderBy = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "so.BookingDate");
            // Only word characters, dots, whitespace and commas are accepted, because the value is
            // placed into ORDER BY as raw text. Anything else, such as a quote or semicolon, falls
            // back to so.BookingDate.
            if (sOrderBy != null && !System.Text.RegularExpressions.Regex.IsMatch(sOrderBy, @"^[\w\.\s,]*$"))
                sOrderBy = "so.BookingDate";

            // lPage chooses which page-size slice of the joined, filtered and ordered rows is
            // returned.
            oRs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, Convert.ToInt32(sPageSize), sFields, sTables, sClause, "", sOrderBy);
          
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
            // Counts over exactly the same tables and clause as grsGetRptBody. If either query
            // changes, the other must change too.
            int lZahl = DataMethods.glGetDBCount(oClientInfo, msTables(oClientInfo, sParams), msGetClause(oClientInfo, sParams));

            // Ceiling division: 45 rows with a page size of 20 give (44 / 20) + 1 = 3 pages. Zero
            // rows give 0 pages.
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

        private string msTables(ClientInfo oClientInfo, string sParams)
        {
            string sTables;

            // Walks from the serial number through the stock journal to the stock-session position
            // that references a purchase order. The main journal must belong to the same product
            // as the serial. All joins are inner joins, so a serial with no purchase-order
            // booking, or an order without a supplier, address or type, never appears.
            sTables = "tdSerialNumbers s " +
                "INNER JOIN tdProducts p ON s.ProductID=p.ProductID " +
                "INNER JOIN tdStockJournalSerialNumbers sjs ON sjs.IdentGroup=s.IdentGroup " +
                "INNER JOIN tdStockJournalWarehouse sjw ON sjw.JournalWarehouseID=sjs.JournalWarehouseID " + 
                "INNER JOIN tdStockJournalMain sjm ON sjw.JournalMainID=sjm.JournalMainID AND s.ProductID=sjm.ProductID " +
                "INNER JOIN tdStockSessionPos ssp ON sjm.PosID=ssp.PosID AND ssp.ReferenceEntity='PurchaseOrders' " + 
                "INNER JOIN tdPurchaseOrders so ON ssp.ReferenceInfo=so.OrderID " +
                "INNER JOIN tdSuppliers c ON c.SupplierID=so.SupplierID " +
                "INNER JOIN tdAddresses a ON a.AddressID=c.AddressID " +
                "INNER JOIN tdPurchaseOrderTypes sot ON so.OrderType=sot.OrderType";

            return sTables;
        }

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            // Keeps only numeric ReferenceInfo values; the join compares these with so.OrderID.
            string sClause = "IsNumeric(ssp.ReferenceInfo)=1";
            string sTemp;

            sTemp = XmlFunctions.gsGetXMLText(sParams, "txtSerialNumber", "");
            if (sTemp.bIsNotNullOrEmpty())
            {
                // Turns user "*" wildcards into SQL "%" and appends a trailing "%", so "AB*7"
                // becomes "AB%7%" and matches any serial that starts with that pattern.
                sTemp = StringFunctions.Replace(sTemp, "*", "%", true);
                sTemp = sTemp + "%";
                sClause = DataTools.gsClauseAnd(sClause, "s.SerialNumber Like " + DataTools.gsStr2Sql(sTemp));
            }
            

            // Semicolon-separated pairs of a parameter name and a condition, in which $1 stands
            // for that parameter's value. The range bounds are inclusive on both ends.
            sTemp = "txtSupplierFromExt:c.SupplierNumber>='$1';txtSupplierToExt:c.SupplierNumber<='$1';" +
                "txtProductFromExt:p.ProductNumber>='$1';txtProductToExt:p.ProductNumber<='$1';" +
                "cboPeriodFrom:so.BookingPeriod>='$1';cboPeriodTo:so.BookingPeriod<='$1'";

            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sTemp, sParams));

            sTemp = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup", "");
            if (sTemp.bIsNotNullOrEmpty())
            {
                // Without chkSubGroups the supplier group must match exactly. With it, every group
                // whose tree value begins with the chosen group's tree value is included.
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "c.SupplierGroup=" + sTemp.gs2Sql());
                else
                {
                    string sValidValues;

                    // If the chosen group has no tree value, the code falls back to the exact
                    // group match below.
                    sValidValues = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + sTemp.gs2Sql());
                    if (sValidValues.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "c.SupplierGroup IN " +
                            "(SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + (sValidValues + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "c.SupplierGroup=" + sTemp.gs2Sql());
                }
            }

            sTemp = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
            if (sTemp.bIsNotNullOrEmpty())
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup=" + sTemp.gs2Sql());
                else
                {
                    string sValidValues;

                    sValidValues = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sTemp.gs2Sql());
                    if (sValidValues.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup IN " +
                            "(SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sValidValues + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup=" + sTemp.gs2Sql());
                }
            }

            // Unless chkAllDivisions is set, only orders from the current client's division are
            // shown.
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "so.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

            // A non-numeric cboOrderType makes Convert.ToInt16 throw. A value of 0, or any value
            // outside 1 to 4, adds no condition.
            switch (Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboOrderType", Convert.ToString(0))))
            {
                case 1: // Angebote
                    sClause = DataTools.gsClauseAnd(sClause, "sot.IsOffer = -1 AND sot.StateOutput = 0");
                    break;
                case 2: // bestätigte Aufträge
                    // Cases 2 to 4 each test one bit of StateOutput using integer division and
                    // modulo. For StateOutput 5 (binary 101), /1 %2 = 1 and /4 %2 = 1 both match,
                    // while /2 %2 = 0 does not.
                    sClause = DataTools.gsClauseAnd(sClause, "ABS(sot.StateOutput/1) % 2 = 1");
                    break;
                case 3: // lieferbestätigte Aufträge
                    sClause = DataTools.gsClauseAnd(sClause, "ABS(sot.StateOutput/2) % 2 = 1");
                    break;
                case 4: // fakturierte Aufträge
                    sClause = DataTools.gsClauseAnd(sClause, "ABS(sot.StateOutput/4) % 2 = 1");
                    break;
            }
            
                      
            sTemp = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers", "");
            if (sTemp.bIsNotNullOrEmpty())
            {
                // Permission clauses refer to full table names, so they are rewritten to the
                // aliases c and p that the join uses.
                sTemp = StringFunctions.Replace(sTemp, "tdSuppliers.", "c.", false);
                sClause = DataTools.gsClauseAnd(sClause, sTemp);
            }

            sTemp = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", "");
            if (sTemp.bIsNotNullOrEmpty())
            {
                sTemp = StringFunctions.Replace(sTemp, "tdProducts.", "p.", false);
                sClause = DataTools.gsClauseAnd(sClause, sTemp);
            }


            // Never hands an empty WHERE condition to the data layer.
            if (sClause.bIsNullOrEmpty())
                sClause = " 1=1 ";

            return sClause;
        }
        #endregion

    }
}
