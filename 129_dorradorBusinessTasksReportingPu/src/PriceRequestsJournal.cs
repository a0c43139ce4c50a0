/*
 * Lists generated price requests, one row per purchase order found in tdPriceRequestJournal, or
 * one row per order position when chkPositions has a value. glGetRptPageCount must run first. It
 * stores the positions flag and, via Editions.gbCheckUserEditions, whether variant columns are
 * shown, and goGetRptHeader, grsGetRptBody, gsGetRptInfoString and msGetClause all branch on those
 * fields. The count and the body build matching table expressions and share msGetClause, so page
 * numbers line up with fetched pages. In position mode gsGetRptInfoString supplies a group title
 * describing the order.
 */
namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
    using dorrador.BusinessTasks.Reporting.wfIRptInterface;
    using dorrador.Sys.Data;
    using dorrador.Sys.Main;
    using dorrador.Sys.Permissions;
    using dorrador.Sys.Tools;
    using dorrador.Sys.Xml;
    using System.Runtime.CompilerServices;

    public class PriceRequestsJournal : IRptInterface
    {
        /// <summary>
        /// Both flags are written only by glGetRptPageCount.
        /// </summary>
        private bool mbShowVariants;
        private bool mbShowPositions;
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            string tables;
            int count;
            string clause = "";
            // Any non-empty chkPositions value switches to position rows.
            this.mbShowPositions = dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkPositions", ""));
            this.mbShowVariants = Editions.gbCheckUserEditions(oClientInfo, "WWS4");
            tables = "tdPurchaseOrders PO INNER JOIN tdPriceRequestJournal PRJ ON PRJ.OrderID=PO.OrderID INNER JOIN tdSuppliers S on S.SupplierID=PO.SupplierID  INNER JOIN tdAddresses A on A.AddressID=S.AddressID ";
            if (this.mbShowPositions)
            {
                // The count joins positions like grsGetRptBody but omits the variant joins. Those
                // are left outer joins, so leaving them out does not drop positions.
                tables = tables + " INNER JOIN tdPurchaseOrderPos POP ON POP.OrderID=PO.OrderID ";
            }
            // msGetClause runs after mbShowPositions is set, since its product number filters
            // refer to the POP alias joined above.
            clause = this.msGetClause(oClientInfo, sParams);
            int pageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            count = DataMethods.glGetDBCount(oClientInfo, tables, clause, "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Ceiling division, e.g. 21 rows at 10 per page gives 3. Zero rows gives 1, because -1
            // / pageSize truncates to 0.
            return (((count - 1) / pageSize) + 1);
        }

        public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            wfIRptInterface.clsRptHeader header = new wfIRptInterface.clsRptHeader();
            // Order mode has four titles, matching BookingDate, OrderNumber, SupplierNumber and
            // Matchcode in the body.
            if (!this.mbShowPositions)
            {
                header.gAddItem("80", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
                header.gAddItem("100", "Belegnummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
                header.gAddItem("80", "Lieferant", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
                header.gAddItem("*", "Matchcode", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
                return header;
            }
            // Position titles follow ProductNumber, Name1, VariantDesc, BaseQuantity and BaseUnit.
            // The variant column is added to both the header and the field list under the same
            // mbShowVariants condition, which keeps them in step.
            header.gAddItem("80", "Artikelnr", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
            header.gAddItem("*", "Name1", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
            if (this.mbShowVariants)
            {
                header.gAddItem("150", "Variante", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
            }
            header.gAddItem("60", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
            header.gAddItem("40", "BME", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
            return header;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsBody;
            string tables;
            string fields = "";
            string clause = "";
            // Newest booking dates come first, then order number and supplier number; position
            // mode adds product number as the last key.
            string sortOrder = "PO.BookingDate desc, PO.OrderNumber, S.SupplierNumber";
            tables = "tdPurchaseOrders PO INNER JOIN tdPriceRequestJournal PRJ ON PRJ.OrderID=PO.OrderID INNER JOIN tdSuppliers S on S.SupplierID=PO.SupplierID  INNER JOIN tdAddresses A on A.AddressID=S.AddressID ";
            if (this.mbShowPositions)
            {
                sortOrder = sortOrder + ", POP.ProductNumber";
                tables = tables + " INNER JOIN tdPurchaseOrderPos POP ON POP.OrderID=PO.OrderID ";
                if (this.mbShowVariants)
                {
                    tables = tables + " LEFT OUTER JOIN tdPurchaseOrderPosVariants PosV ON PosV.OrderPosID=POP.OrderPosID  LEFT OUTER JOIN tdProductVariants PV ON PV.VariantID=PosV.VariantID ";
                }
                // PO.OrderID is selected as RptGroupOrd next to the product entity ID.
                fields = "PO.OrderID AS RptGroupOrd,POP.ProductID AS EntityProducts, POP.ProductNumber, POP.Name1, ";
                if (this.mbShowVariants)
                {
                    fields = fields + "PV.VariantDesc, ";
                }
                fields = fields + "POP.BaseQuantity, POP.BaseUnit";
            }
            else
            {
                fields = "PO.BookingDate, PO.OrderID AS EntityPurchaseOrders, PO.OrderNumber, PO.SupplierID AS EntitySuppliers, PO.SupplierNumber, A.Matchcode";
            }
            clause = this.msGetClause(oClientInfo, sParams);
            rsBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting), fields, tables, clause, "", sortOrder, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            return rsBody;
        }

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Generierte Preisanfragen", null);
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string info = "";
            // Text is produced only in position mode and only for a group title request; every
            // other case returns an empty string.
            if (this.mbShowPositions)
            {
                if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
                {
                    string groupValue;
                    Recordset rsOrder;
                    string tables = "tdPurchaseOrders PO  INNER JOIN tdSuppliers S ON S.SupplierID= PO.SupplierID  INNER JOIN tdAddresses A ON A.AddressID=S.AddressID";
                    groupValue = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
                    // Looks up the order whose OrderID is the integer form of RptGroupValue; its
                    // fields are then read by position from the first row.
                    rsOrder = DataMethods.grsGetDBRecordset(oClientInfo, "PO.BookingDate, PO.OrderNumber, S.SupplierNumber, A.Matchcode", tables, "PO.OrderID=" + DataTypeFunctions.glCInt(groupValue).ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // The result is the "$EntityPurchaseOrders$" marker, then booking date and
                    // order number, " - ", then supplier number and matchcode.
                    info = "$EntityPurchaseOrders$" + rsOrder[0].sValue + " " + rsOrder[1].sValue + " - " + rsOrder[2].sValue + " " + rsOrder[3].sValue;
                }
                return info;
            }
            return info;
        }

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            // These parameter-to-condition pairs go to gsBuildClauseFromXML: request template,
            // booking date range and supplier number range.
            string controls = "txtPriceRequestTemplate:PRJ.RequestID=$1;txtDateFrom:PO.BookingDate>=$Date$;txtDateTo:PO.BookingDate<=$Date$;txtSupplierNumberFromExt:S.SupplierNumber>='$1';txtSupplierNumberToExt:S.SupplierNumber<='$1';";
            if (this.mbShowPositions)
            {
                // Product number bounds are added only in position mode, because POP is joined
                // only then.
                controls = controls + "txtProductNumberFromExt:POP.ProductNumber>='$1';txtProductNumberToExt:POP.ProductNumber<='$1';";
            }
            return XmlFunctions.gsBuildClauseFromXML(controls, sParams);
        }
    }
}
