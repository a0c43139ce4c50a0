/*
 * Builds a paged report of purchase order reminders, either one row per order or, when
 * chkWithProducts is "-1", one row per order position with product, quantity and remaining
 * quantity. glGetRptPageCount reads that flag into mbWithProducts and counts rows. goGetRptHeader,
 * grsGetRptBody and msGetTables then branch on the stored flag, so the page count has to be
 * requested first on the same instance. Row filtering comes from msGetClause, which the count and
 * the body share, so both see the same rows. gsGetRptInfoString looks up the order named by
 * RptGroupValue to produce a title line.
 */
namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
    using dorrador.BusinessTasks.Reporting.wfIRptInterface;
    using dorrador.Sys.Data;
    using dorrador.Sys.Main;
    using dorrador.Sys.Tools;
    using dorrador.Sys.Xml;
    using System.Runtime.CompilerServices;

    public class OrderReminderJournal : IRptInterface
    {
        /// <summary>
        /// Set only in glGetRptPageCount; every later call that picks columns or joins reads it
        /// from there.
        /// </summary>
        private bool mbWithProducts;
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount;
            // Only the exact text "-1" enables the product view; any other value, including an
            // absent parameter, leaves it off.
            this.mbWithProducts = XmlFunctions.gsGetXMLText(sParams, "chkWithProducts", "") == "-1";
            lCount = DataMethods.glGetDBCount(oClientInfo, this.msGetTables(), this.msGetClause(oClientInfo, sParams), "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // Ceiling division: 45 rows at a page size of 20 gives (44 / 20) + 1 = 3. With zero
            // rows, -1 / 20 truncates to 0, so the result is 1.
            return (((lCount - 1) / lPageSize) + 1);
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
            // The six product titles follow the order of ProductNumber, Matchcode, Name1,
            // Quantity, the State1 minus State2 difference and Unit in grsGetRptBody's field list.
            if (this.mbWithProducts)
            {
                header.goAddItem("100", "Artikelnr", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
                header.goAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
                header.goAddItem("250", "Name1", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
                header.goAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
                header.goAddItem("100", "Restmenge", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
                header.goAddItem("50", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
            }
            else
            {
                // Order-level titles follow OrderNumber, Bookingdate, SupplierNumber and Matchcode
                // from the order field list.
                header.gAddItem("120", "Belegnr", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
                header.gAddItem("100", "Mahndatum", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
                header.gAddItem("100", "Lieferantennr", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
                header.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
            }
            // Added in both branches, lining up with DeliveryDate, which ends both field lists.
            header.goAddItem("50", "Termin", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0x200);
            return header;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsBody;
            string sFields;
            string sTables;
            string sClause = this.msGetClause(oClientInfo, sParams);
            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            if (this.mbWithProducts)
            {
                // The remaining quantity is computed in SQL as POMP.State1 minus POMP.State2 and
                // has no alias; PO.OrderID is also selected as RptGroupOrderNr next to the product
                // entity ID.
                sFields = "P.ProductID AS EntityProducts, P.ProductNumber, P.Matchcode, P.Name1, POP.Quantity, POMP.State1-POMP.State2, POP.Unit, PO.OrderID as RptGroupOrderNr, POP.DeliveryDate";
            }
            else
            {
                sFields = " PO.OrderID As EntityPurchaseOrders, PO.OrderNumber, PO.Bookingdate, S.SupplierID AS EntitySuppliers, S.SupplierNumber, A.Matchcode, PO.DeliveryDate";
            }
            sTables = this.msGetTables();
            // Uses the same clause and table expression as glGetRptPageCount, so the page numbers
            // computed there match the pages fetched here.
            rsBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            return rsBody;
        }

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Bestellmahnungen", null);
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sInfo;
            Recordset rsOrder;
            // An empty group value yields an empty info string without a database call;
            // nInfoString is not consulted.
            string sGroupValue = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
            if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sGroupValue))
            {
                return "";
            }
            // The group value goes through glCInt before being concatenated into the condition.
            // The table expression follows mbWithProducts, so in product mode the join can return
            // one row per position; only the first row is read.
            rsOrder = DataMethods.grsGetDBRecordset(oClientInfo, "PO.OrderNumber, PO.BookingDate, S.SupplierNumber, A.Matchcode", this.msGetTables(), "PO.OrderID=" + DataTypeFunctions.glCInt(sGroupValue).ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (rsOrder.EOF)
            {
                return "";
            }
            // The result is order number, booking date, supplier number and matchcode, prefixed
            // with the "$EntityPurchaseOrders$" marker.
            sInfo = rsOrder["OrderNumber"].sValue + ", " + rsOrder["BookingDate"].dtValue.ToString() + ", " + rsOrder["SupplierNumber"].sValue + " " + rsOrder["Matchcode"].sValue;
            return ("$EntityPurchaseOrders$" + sInfo);
        }

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            // Each semicolon-separated entry pairs a parameter name with a condition template.
            // gsBuildClauseFromXML turns these into a WHERE fragment from the values in sParams.
            string sCoreClause = "txtDateFrom:PO.BookingDate>=$Date$;txtDateTo:PO.BookingDate<=$Date$;txtCreator:PO.UserName='$1'";
            sClause = XmlFunctions.gsBuildClauseFromXML(sCoreClause, sParams);
            // Unless chkAllDivisions carries a value, rows are limited to the caller's division
            // taken from ClientInfo.
            if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "")))
            {
                sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "PO.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            }
            // The order type condition is appended in every case, after the optional filters.
            sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "PO.OrderType=12");
            return sClause;
        }

        /// <summary>
        /// Product mode starts from positions and inner-joins products, suppliers, addresses and
        /// main positions, so a position lacking any of these is excluded; order mode joins only
        /// suppliers and addresses.
        /// </summary>
        private string msGetTables()
        {
            string sTables;
            if (this.mbWithProducts)
            {
                sTables = "tdPurchaseOrderPos AS POP INNER JOIN tdPurchaseOrders PO ON PO.OrderID=POP.OrderID INNER JOIN tdProducts AS P ON P.ProductID=POP.ProductID INNER JOIN tdSuppliers S ON S.SupplierID=PO.SupplierID INNER JOIN tdAddresses A ON A.AddressID=S.AddressID INNER JOIN tdPurchaseOrderMainPos POMP ON POMP.MainPositionID=POP.MainPosId";
            }
            else
            {
                sTables = "tdPurchaseOrders AS PO INNER JOIN tdSuppliers S ON S.SupplierID=PO.SupplierID INNER JOIN tdAddresses A ON A.AddressID=S.AddressID ";
            }
            return sTables;
        }
    }
}
