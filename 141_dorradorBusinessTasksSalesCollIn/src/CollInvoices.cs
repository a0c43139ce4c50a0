/*
 * Builds collective invoices for sales orders in two stages that share the
 * tdCollectiveInvoiceSources table. gbCreateBatchesAndSources turns an XML filter into a query for
 * open orders that are in no batch yet. It keeps the orders whose collective invoice type is in
 * the requested list, groups consecutive rows by billed customer and writes them as source rows of
 * one new batch, optionally only for groups that reach a minimum gross sum.
 * gbCreateCollectiveInvoices then marks the orders chosen in that batch, groups the marked sources
 * by currency, price type, customer or invoice recipient and optional split keys, and saves one
 * new sales order per group, recording it in tdCollectiveInvoiceResults and optionally queuing it
 * for batch printing. Afterwards it stamps the batch with the booking date and deletes all of the
 * batch's source rows. SysEvents before and after hooks at each step receive DynamicObject
 * property bags and can replace SQL fragments, order lists or results.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.PrintServices;
using dorrador.BusinessTasks.Sales.Orders;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Sales.CollInvoices
{
    /// <summary>
    /// The class has only static methods and no fields, so each call works entirely through the
    /// database connection and properties reached via oClientInfo.
    /// </summary>
    public class CollInvoices
    {
        /// <summary>
        /// Fills one new collective invoice batch with candidate orders and returns true when a
        /// batch was created. sXmlOrder supplies filter nodes that become extra WHERE conditions,
        /// and the before hook may rewrite the query parts. sInvoiceValues is a semicolon list of
        /// collective invoice types, and an order is kept only when
        /// mbCheckAgainstCollectiveInvoiceTyp finds its effective type in that list. Every group
        /// found in one run goes into the same batch, because the ID returned by the first
        /// mlCreateBatches call is passed back into later calls.
        /// </summary>
        public static bool gbCreateBatchesAndSources(ClientInfo oClientInfo, string sXmlOrder, string sInvoiceValues)
        {
            // Anlegen der LS-Sammelrechnung (Vorbelegung)
            XmlDocument oXML = null;
            // Holds the batch ID returned by mlCreateBatches, not a row count: it stays 0 until
            // the first group is written and is then handed back so later groups join the same
            // batch.
            int lRows;
            int lDivNr;
            string sSQL = "";
            string sClause = "";
            string sANDClause = "";
            string sOrderType;
            string sTag;
            string sData;
            string sInvoiceTo;
            int lCustomerID;
            string sCustomerGroup;
            int lOrderID;
            string sSourceOrders = "";
            // Minimum gross sum a customer group must reach before it is written; 0 means groups
            // are written without building and summing a trial order.
            decimal cInvoiceSumGross = 0;
            // When set, orders are grouped by their ordering customer even if they name a separate
            // invoice recipient.
            bool bCheckOrderCustomer = false;
            // When set by the AllDivisions node, the division restriction is not appended, so
            // orders of every division qualify.
            bool bAllDivision = false;
            // Load Xml
            oXML = new XmlDocument();
            // A parse failure is logged with the parser's reason and ends the method with false
            // before any query runs or any batch is created.
            if (!oXML.loadXML(sXmlOrder))
            {
                oClientInfo.LogSysEvent(StringFunctions.vbCrLf() + "CollInvoices::gbCreate " +
                                        oXML.parseError.reason + StringFunctions.vbCrLf());
                return false;
            }
            // The current division is read up front; it is only used if no AllDivisions node turns
            // the restriction off.
            lDivNr = oClientInfo.oClientProperties.lDivisionNr;
            // The inner joins produce one row per order position together with its main position,
            // so DISTINCT collapses the result to one row per order and its customer, customer
            // group and invoice recipient. c2 is the invoice recipient, used only by the InvoiceTo
            // range filters. sp2 finds positions in orders whose type has StateOutput 4 that
            // reference this position, and sp3 finds positions that in turn reference those sp2
            // positions; the WHERE clause uses both to decide whether the position still counts as
            // open.
            sSQL =
                "SELECT DISTINCT tdSalesOrders.CustomerID, tdSalesOrders.OrderID, tdSalesOrders.CustomerGroup, tdSalesOrders.InvoiceTo " +
                " FROM tdSalesOrders " +
                "       INNER JOIN tdSalesOrderPos ON tdSalesOrderPos.OrderID=tdSalesOrders.OrderID " +
                "       INNER JOIN tdSalesOrderMainPos ON tdSalesOrderPos.MainPosID=tdSalesOrderMainPos.MainPositionID" +
                "       LEFT JOIN tdCustomers c2 ON tdSalesOrders.InvoiceTo = c2.CustomerID " +
                "       LEFT JOIN (tdSalesOrderPos sp2 " +
                "               INNER JOIN tdSalesOrders so2 ON sp2.OrderID=so2.OrderID AND so2.OrderType IN (SELECT OrderType FROM tdSalesOrderTypes " +
                "                                       WHERE StateOutput=4)) " +
                "          ON sp2.ReferencePosID=tdSalesOrderPos.OrderPosID" +
                "       LEFT JOIN tdSalesOrderPos sp3 ON sp2.OrderPosID=sp3.ReferencePosID";
            // Felder dürfen nur aus den FROM-Tabellen kommen

            sClause =
                " WHERE tdSalesOrders.OrderID NOT IN (SELECT OrderID FROM tdCollectiveInvoiceSources)" +
                "    AND tdSalesOrderMainPos.State2-tdSalesOrderMainPos.State3<>0" +
                "    AND tdSalesOrderMainPos.Completed2=0" +
                "    AND tdSalesOrders.OrderType IN (SELECT OrderType FROM tdSalesOrderTypes" +
                "    WHERE StateOutput=2 OR StateOutput=-2 OR StateOutput=3 OR StateOutput=-3)" +
                "    AND tdSalesOrders.Completed=0" +
                "    AND tdSalesOrders.NoCollectiveInvoices=0" +
                "   AND (tdSalesOrders.OrderState=1 OR tdSalesOrders.OrderState=3)" +
                "   AND (sp2.OrderPosID IS NULL OR ABS(sp2.BaseQuantity)<tdSalesOrderPos.BaseQuantity OR sp3.OrderPosID IS NOT NULL)"; //#ZC2025120753721

            // The fixed clause above admits only orders absent from every batch's sources, with
            // main positions whose State2 and State3 differ and that are not Completed2, of order
            // types whose StateOutput is 2, -2, 3 or -3, not completed, not flagged
            // NoCollectiveInvoices, in OrderState 1 or 3. A position must also have no referencing
            // sp2 position, a referencing quantity smaller in absolute value than its own base
            // quantity, or an sp3 position further down the chain.
            Recordset rsOrderStates;
            string OrderStates= "";
            // Collects the IDs of order states marked TransformLock=-1; orders whose manual state
            // is one of them are excluded below.
            rsOrderStates = DataMethods.grsGetDBRecordset(oClientInfo, "StateID", "tdSalesOrderStates", "TransformLock=-1", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsOrderStates.EOF)                                              //#ZC2025120753721
            {                                                                       //#ZC2025120753721
                // Builds a comma list; with IDs 3 and 7 the loop yields "3,7", and without any
                // rows the string stays empty.
                if (OrderStates.bIsNotNullOrEmpty()) OrderStates += ",";            //#ZC2025120753721
                OrderStates += rsOrderStates.get_Item(0).sValue;                    //#ZC2025120753721
                rsOrderStates.MoveNext();                                           //#ZC2025120753721
            }                                                                       //#ZC2025120753721
            // The NOT IN condition is only appended when at least one state was found, since an
            // empty IN list is not valid SQL.
            if (OrderStates.bIsNotNullOrEmpty()) sClause += " AND tdSalesOrders.ManualOrderState NOT IN (" + OrderStates + ")"; //#ZC2025120753721

            // Each child element of the root is one filter; elements whose trimmed name matches no
            // case are ignored, and empty values add no condition.
            foreach (XmlNode nUserNode in oXML.documentElement.childNodes())
            {
                // Mid cuts the leading characters off the node name, so the elements in sXmlOrder
                // carry a prefix in front of the names used in the cases below.
                sTag = StringFunctions.Mid(nUserNode.nodeName, 4);
                sData = nUserNode.text;
                switch (sTag)
                {
                    // Customer and order number bounds are inclusive on both ends and can be given
                    // independently, so a lone lower or upper bound is allowed.
                    case "CustomerFromExt":
                        if (sData.bIsNotNullOrEmpty())
                            sANDClause += " AND (tdSalesOrders.CustomerNumber>= " +
                                          sData.gs2Sql() + ") ";
                        break;
                    case "CustomerToExt":
                        if (sData.bIsNotNullOrEmpty())
                            sANDClause += " AND (tdSalesOrders.CustomerNumber<= " +
                                          sData.gs2Sql() + ") ";
                        break;
                    case "SalesOrderFromExt":
                        if (sData.bIsNotNullOrEmpty())
                            sANDClause += " AND (tdSalesOrders.OrderNumber>= " +
                                          sData.gs2Sql() + ") ";
                        break;
                    case "SalesOrderToExt":
                        if (sData.bIsNotNullOrEmpty())
                            sANDClause += " AND (tdSalesOrders.OrderNumber<= " +
                                          sData.gs2Sql() + ") ";
                        break;
                    // The group condition is only applied for a non-empty value; whether subgroups
                    // are included depends on a separate chkSubGroups element read straight from
                    // sXmlOrder.
                    case "CustomerGroup":
                        if (sData.bIsNotNullOrEmpty())
                        {
                            sCustomerGroup = sData;
                            if (sCustomerGroup.bIsNotNullOrEmpty())
                            {
                                // Without chkSubGroups only orders whose CustomerGroup equals the
                                // given group name match.
                                if (XmlFunctions.gsGetXMLText(sXmlOrder, "chkSubGroups").bIsNullOrEmpty())
                                {
                                    sANDClause += " AND (tdSalesOrders.CustomerGroup=" + sCustomerGroup.gs2Sql() +
                                                  ") ";
                                }
                                else
                                {   // Untergruppen müssen ebenfalls markiert werden: Debitorengruppierung mss. vorausgehen
                                    // The group's CustomerGroupTree path is fetched so that all
                                    // groups below it can be matched by prefix.
                                    string sGroup = DataMethods.gsGetDBValue(oClientInfo,
                                        "CustomerGroupTree", "tdCustomerGroups",
                                        "CustomerGroupName=" + sCustomerGroup.gs2Sql());
                                    // LIKE path plus "%" matches the group itself and every group
                                    // whose tree path starts with it; if the group has no tree
                                    // path the condition falls back to an exact name match.
                                    if (sGroup.bIsNotNullOrEmpty())
                                    {                                                                   //#ZC2024112138294
                                        sANDClause +=                                                   //#ZC2024112138294
                                            " AND (tdSalesOrders.CustomerGroup IN " +                   //#ZC2024112138294
                                            "(SELECT CustomerGroupName FROM tdCustomerGroups " +        //#ZC2024112138294
                                            "WHERE CustomerGroupTree LIKE " +                           //#ZC2024112138294
                                            (sGroup + "%").gs2Sql() + " )) "; //#ZC2024112138294
                                    }
                                    else 
                                        sANDClause +=                                                   //#ZC2024112138294
                                            " AND (tdSalesOrders.CustomerGroup="+sCustomerGroup.gs2Sql() + ") ";  //#ZC2024112138294
                                }
                            }
                        }
                        break;
                        case "AllDivisions":
                            // Any value gbCBool reads as true switches off the division filter
                            // appended after the loop.
                            if (sData.gbCBool()) bAllDivision = true;
                            break;
                    case "InvoiceSumGross":                                                             //#ZC2023103020975
                        // The threshold is taken as a currency value; an empty node resets it to
                        // 0, which disables the sum check.
                        if (sData.bIsNotNullOrEmpty()) cInvoiceSumGross = sData.gcCCur();               //#ZC2023103020975
                        else cInvoiceSumGross = 0;                                                      //#ZC2023103020975
                        break;
                    // c2 comes from a LEFT JOIN, so orders without an invoice recipient have a
                    // NULL c2.CustomerNumber and fail these comparisons; any InvoiceTo bound
                    // therefore excludes them.
                    case "InvoiceToFromExt":
                        if (sData.bIsNotNullOrEmpty())
                            sANDClause += " AND (c2.CustomerNumber>= " + sData.gs2Sql() + ") ";
                        break;
                    case "InvoiceToToExt":
                        if (sData.bIsNotNullOrEmpty())
                            sANDClause += " AND (c2.CustomerNumber<= " + sData.gs2Sql() + ") ";
                        break;
                    case "SalesOrderDateFrom":
                        // Dates that gbDate rejects are dropped silently instead of producing a
                        // condition.
                        if (sData.gbDate())
                            sANDClause += " AND tdSalesOrders.OrderDate>=" + DataTools.gsDate2Sql(sData);
                        break;
                    case "SalesOrderDateTo":
                        if (sData.gbDate())
                            sANDClause += " AND tdSalesOrders.OrderDate<=" + DataTools.gsDate2Sql(sData);
                        break;
                    case "CheckOrderCustomer":
                        // Only sets the flag; the grouping loop below reads it to choose between
                        // CustomerID and InvoiceTo.
                        if (sData.gbCBool())
                            bCheckOrderCustomer = true;
                        break;
                    case "UserName":
                        if (sData.bIsNotNullOrEmpty())
                           sANDClause += " AND tdSalesOrders.UserName="+DataTools.gsStr2Sql(sData);
                        break;
                    case "ManualOrderState":
                        // The value is converted to an integer, so the condition compares against
                        // a number.
                        if (sData.bIsNotNullOrEmpty())
                            sANDClause += " AND tdSalesOrders.ManualOrderState=" + 
                                          (sData.glCInt()).ToString();
                        break;
                    case "OrderSource":
                        if (sData.bIsNotNullOrEmpty())
                            sANDClause += " AND tdSalesOrders.OrderSource=" +
                                          (sData.gs2Sql());
                        break;
                    case "ProjectID":
                        // ProjectID and OrderType filters apply only to values greater than 0, so
                        // 0 or a non-numeric value means no filter.
                        if (sData.glCInt() > 0)
                            sANDClause += " AND tdSalesOrders.ProjectID=" +
                                          (sData.glCInt()).ToString();
                        break;
                    case "OrderType":
                        if (sData.glCInt() > 0)
                            sANDClause += " AND tdSalesOrders.OrderType=" +
                                          (sData.glCInt()).ToString();
                        break;
                    case "PaymentCondition":
                        if (sData.glCInt() > 0)
                        {
                            // gsClauseAnd adds an EXISTS test that the order's default payment row
                            // (IsDefault=-1) carries the requested payment condition.
                            sANDClause = sANDClause.gsClauseAnd
                                ("EXISTS (SELECT OrderID FROM tdSalesOrderPayments WHERE "+
                                 "tdSalesOrderPayments.OrderID=tdSalesOrders.OrderID " +
                                 "AND tdSalesOrderPayments.IsDefault=-1 " +
                                 "AND PaymentCondition=" + (sData.glCInt()).ToString()+")");
                        }
                        break;
                }
            }
            // Without AllDivisions only orders of the caller's current division are considered.
            if (!bAllDivision)
                sANDClause += " AND (tdSalesOrders.DivisionNr = " + lDivNr + ") ";
            //-%U_BeforeEvent SalesColInvoices.CreateBatchesAndSources%

            DynamicObject oDyn;
            // The bag gives the before hook the raw parameters and the three SQL parts so it can
            // inspect or replace them.
            oDyn = new DynamicObject();
            oDyn.set_Prop("XmlParams",sXmlOrder);
            oDyn.set_Prop("InvoiceValues",sInvoiceValues);
            oDyn.set_Prop("ANDClause",sANDClause);
            oDyn.set_Prop("Clause",sClause);
            oDyn.set_Prop("SQL",sSQL);

            // When the hook returns true, ANDClause is taken back as the hook left it, so clearing
            // it removes all XML filters, whereas Clause and SQL are only replaced by non-empty
            // values.
            if (SysEvents.gbRaiseBeforeEventObject(oClientInfo,
                "SalesColInvoices",
                "CreateBatchesAndSources", "", oDyn))
            {
                sANDClause = oDyn.get_sProp("ANDClause","");
                if (oDyn.get_sProp("Clause","") != "")
                    sClause = oDyn.get_sProp("Clause","");
                if (oDyn.get_sProp("SQL","") != "")
                    sSQL = oDyn.get_sProp("SQL","");
            }

            // The sort order matters: the loop below compares each row only with the previous
            // group's customer, so orders of one billed customer must be adjacent to end up in one
            // group.
            sSQL += sClause + sANDClause +
                    " ORDER BY tdSalesOrders.InvoiceTo, tdSalesOrders.CustomerID, tdSalesOrders.OrderID";
            //-%E_BeforeEvent%	

            Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            lRows = 0;
            // With no matching orders no batch is created and lRows stays 0, so the method returns
            // false.
            if (!rs.EOF)
            {
                sSourceOrders = "";
                // The first row's customer is computed with the same InvoiceTo rule as inside the
                // loop, so the first accepted order starts the group instead of flushing an empty
                // one.
                int lLastCustomerID = rs.get_Fields("CustomerID").lValue;
                if (rs.get_Item("InvoiceTo").lValue != 0 && !bCheckOrderCustomer) lLastCustomerID = rs.get_Item("InvoiceTo").lValue;
                // Example: rows (InvoiceTo 0, customer 5, order 10), (0, 5, 11), (0, 7, 12)
                // collect "10;11", flush it into a new batch when customer 7 appears, restart with
                // "12", and the final flush adds "12" to the same batch.
                while (!rs.EOF)
                {
                    sCustomerGroup = rs.get_Fields("CustomerGroup").sValue;
                    lCustomerID = rs.get_Fields("CustomerID").lValue;
                    // An order with an invoice recipient is billed to that recipient unless
                    // CheckOrderCustomer is set; the recipient then also supplies the customer
                    // group used for the type check.
                    if (rs.get_Item("InvoiceTo").lValue != 0 && !bCheckOrderCustomer)
                    {
                        lCustomerID = rs.get_Item("InvoiceTo").lValue;
                        // The group comes from the recipient's customer record because the order
                        // row only carries the ordering customer's group.
                        sCustomerGroup =
                            DataMethods.gsGetDBValue
                                (oClientInfo, "CustomerGroup", "tdCustomers",
                                 "CustomerID=" + lCustomerID.ToString());
                    }
                    lOrderID = rs.get_Fields("OrderID").lValue;
                    // Orders that fail the type check are skipped entirely and do not move
                    // lLastCustomerID, so they neither open nor close a group.
                    if (mbCheckAgainstCollectiveInvoiceTyp(oClientInfo, sInvoiceValues, lCustomerID, sCustomerGroup, lOrderID))
                    {
                        // Same billed customer as the previous accepted order, so the order ID is
                        // appended to the semicolon list.
                        if (lLastCustomerID == lCustomerID)
                        {
                            if (sSourceOrders.bIsNotNullOrEmpty()) sSourceOrders += ";" + lOrderID.ToString();
                            else sSourceOrders = lOrderID.gsCStr();
                        }
                        else
                        {
                            // The customer changed; the finished group is written first and a new
                            // list starts with the current order.
                            if (sSourceOrders.bIsNotNullOrEmpty())
                            {
                                // With a threshold, mbCheckSalesOrdersSum builds a trial order
                                // from the group and only groups at or above the threshold are
                                // written; smaller groups are dropped.
                                if (cInvoiceSumGross == 0) lRows = mlCreateBatches(oClientInfo, sSourceOrders, lRows);
                                else if (mbCheckSalesOrdersSum(oClientInfo, sSourceOrders, cInvoiceSumGross))
                                    lRows = mlCreateBatches(oClientInfo, sSourceOrders, lRows);
                                lLastCustomerID = lCustomerID;
                                sSourceOrders = lOrderID.gsCStr();
                            }
                            else sSourceOrders = lOrderID.gsCStr();
                            // Reached whether or not a group was flushed, so the new customer
                            // becomes the comparison value for the next row.
                            lLastCustomerID = lCustomerID;
                        }
                    }
                    rs.MoveNext();
                }
                // letzte Zeilen erfassen
                if (sSourceOrders.bIsNotNullOrEmpty())
                {
                    // The last group has no following customer change to flush it, so it is
                    // written here under the same threshold rule.
                    if (cInvoiceSumGross == 0) lRows = mlCreateBatches(oClientInfo, sSourceOrders, lRows);
                    else if (mbCheckSalesOrdersSum(oClientInfo, sSourceOrders, cInvoiceSumGross))
                        lRows = mlCreateBatches(oClientInfo, sSourceOrders, lRows);
                }
            }
            // The recordset is closed before the after hook so the hook runs without an open
            // reader on this query.
            rs.Close();
            rs = null;
            //-%U_AfterEvent SalesColInvoice.CreateBatchesAndSources%
            oDyn = new DynamicObject();
            // The after hook receives the batch ID as BatchIDNew, which is 0 when nothing was
            // written.
            oDyn.set_Prop("XmlParams",sXmlOrder);
            oDyn.set_Prop("InvoiceValues",sInvoiceValues);
            oDyn.set_Prop("BatchIDNew",lRows);
            // The after hook's return value is ignored; the method returns whether lRows received
            // a nonzero batch ID.
            SysEvents.gbRaiseAfterEventObject(oClientInfo,
                "SalesColInvoices",
                "CreateBatchesAndSources", "", oDyn);
            //-%E_AfterEvent%

            return (lRows != 0);
        }

        /// <summary>
        /// Each shorter overload forwards to the next longer one, adding the next argument as
        /// false, DataTypeFunctions.dtNull or null, until the twelve-argument version does the
        /// work.
        /// </summary>
        public static bool gbCreateCollectiveInvoices(ClientInfo oClientInfo, string sBatchID, string sMarkedOrders, string sXmlOrder)
        {
            return gbCreateCollectiveInvoices(oClientInfo, sBatchID, sMarkedOrders, sXmlOrder, false);
        }

        public static bool gbCreateCollectiveInvoices(ClientInfo oClientInfo, string sBatchID, string sMarkedOrders, string sXmlOrder, bool bInvoiceTo)
        {
            return gbCreateCollectiveInvoices(oClientInfo, sBatchID, sMarkedOrders, sXmlOrder, bInvoiceTo, false);
        }

        public static bool gbCreateCollectiveInvoices(ClientInfo oClientInfo, string sBatchID, string sMarkedOrders, string sXmlOrder, bool bInvoiceTo, bool bOrderSplit)
        {
            return gbCreateCollectiveInvoices(oClientInfo, sBatchID, sMarkedOrders, sXmlOrder, bInvoiceTo, bOrderSplit, false);
        }
        
        public static bool gbCreateCollectiveInvoices(ClientInfo oClientInfo, string sBatchID, string sMarkedOrders, string sXmlOrder, bool bInvoiceTo, bool bOrderSplit, bool bSingleOrders)
        {
            return gbCreateCollectiveInvoices(oClientInfo, sBatchID, sMarkedOrders, sXmlOrder, bInvoiceTo, bOrderSplit, bSingleOrders, DataTypeFunctions.dtNull);
        }

        /// <summary>
        /// A dtNull valuta date means the created orders keep their own valuta date, because
        /// mlSaveSalesOrders only sets it for a value gbDate accepts.
        /// </summary>
        public static bool gbCreateCollectiveInvoices(ClientInfo oClientInfo, string sBatchID, string sMarkedOrders, string sXmlOrder, bool bInvoiceTo, bool bOrderSplit, bool bSingleOrders, System.DateTime dtValutaDate)
        {
            return gbCreateCollectiveInvoices(oClientInfo, sBatchID, sMarkedOrders, sXmlOrder, bInvoiceTo, bOrderSplit, bSingleOrders, dtValutaDate, false);
        }

        public static bool gbCreateCollectiveInvoices(ClientInfo oClientInfo, string sBatchID, string sMarkedOrders, string sXmlOrder, bool bInvoiceTo, bool bOrderSplit, bool bSingleOrders, System.DateTime dtValutaDate, bool bSplitPaymentConditions)
        {
            return gbCreateCollectiveInvoices(oClientInfo, sBatchID, sMarkedOrders, sXmlOrder, bInvoiceTo, bOrderSplit, bSingleOrders, dtValutaDate, bSplitPaymentConditions, false);
        }

        public static bool gbCreateCollectiveInvoices(ClientInfo oClientInfo, string sBatchID, string sMarkedOrders, string sXmlOrder, bool bInvoiceTo, bool bOrderSplit, bool bSingleOrders, System.DateTime dtValutaDate, bool bSplitPaymentConditions, bool bAddDeliveryAddresses)
        {
            return gbCreateCollectiveInvoices(oClientInfo, sBatchID, sMarkedOrders, sXmlOrder, bInvoiceTo, bOrderSplit, bSingleOrders, dtValutaDate, bSplitPaymentConditions, bAddDeliveryAddresses, null);
        }

        public static bool gbCreateCollectiveInvoices(ClientInfo oClientInfo, string sBatchID, string sMarkedOrders, string sXmlOrder, bool bInvoiceTo, bool bOrderSplit, bool bSingleOrders, System.DateTime dtValutaDate, bool bSplitPaymentConditions, bool bAddDeliveryAddresses, DynamicObject oDynAddParams)
        {
            return gbCreateCollectiveInvoices(oClientInfo, sBatchID, sMarkedOrders, sXmlOrder, bInvoiceTo, bOrderSplit, bSingleOrders, dtValutaDate, bSplitPaymentConditions, bAddDeliveryAddresses, oDynAddParams, false);
        }

        /// <summary>
        /// Creates the collective invoices for the orders listed in sMarkedOrders within batch
        /// sBatchID. It marks those source rows, runs the before hook, creates documents in one or
        /// two passes depending on PrePaymentInvoices, then stamps the batch and removes its source
        /// rows. A before or after hook returning false makes the method return the hook's Result
        /// property (false if unset), and in the before case no invoice is created.
        /// </summary>
        public static bool gbCreateCollectiveInvoices(ClientInfo oClientInfo, string sBatchID, string sMarkedOrders, string sXmlOrder, bool bInvoiceTo, bool bOrderSplit, bool bSingleOrders, System.DateTime dtValutaDate, bool bSplitPaymentConditions, bool bAddDeliveryAddresses, DynamicObject oDynAddParams, bool bSplitContactAddress)
        {
            // A missing bag is replaced by an empty one, so PrePaymentInvoices reads as 0 and only
            // regular invoices are created.
            if (oDynAddParams ==null) oDynAddParams = new DynamicObject();
            // Removes the Call and Params wrapper, leaving the bare parameter elements that the
            // hooks receive and the chkPrintBatch and BatchprintID lookups read.
            sXmlOrder = StringFunctions.Replace(sXmlOrder, "<Call><Params>", "", true);      //#ZC2025120857761
            sXmlOrder = StringFunctions.Replace(sXmlOrder, "</Params></Call>", "", true);    //#ZC2025120857761

            // All sources of the batch are unmarked first, so only orders in this call's list end
            // up marked, even if an earlier call marked others.
            DataMethods2.glDBUpdate(oClientInfo,
                "tdCollectiveInvoiceSources", "CreateCollectiveInvoice = 0",
                 "BatchID=" + (DataTypeFunctions.glCInt(sBatchID)).ToString());
            // Each semicolon-separated ID is marked in a separate update; IDs that are not in the
            // batch match no source row and change nothing.
            string[] sAOrders = StringFunctions.Split(sMarkedOrders, ";");
            for (int i = 0; i <= BasicFunctions.UBound(sAOrders); i++)
                DataMethods2.glDBUpdate(oClientInfo,
                    "tdCollectiveInvoiceSources", "CreateCollectiveInvoice = -1", 
                    "BatchID=" + DataTypeFunctions.glCInt(sBatchID).ToString() +
                    " AND OrderID=" + (DataTypeFunctions.glCInt(sAOrders[i])).ToString());

            // This bag is also passed down to mCreateCollectiveInvoices, where the SQL and
            // grouping hooks add Fields, Groups, SQL and DataField_ properties to it.
            DynamicObject oDyn;
            oDyn = new DynamicObject();
            oDyn.set_Prop("BatchID", sBatchID);
            oDyn.set_Prop("MarkedOrders", sMarkedOrders);
            oDyn.set_Prop("XmlParams", sXmlOrder);
            oDyn.set_Prop("InvoiceTo", bInvoiceTo);
            oDyn.set_Prop("SingleOrders", bSingleOrders);
            oDyn.set_Prop("SplitPaymentConditions", bSplitPaymentConditions);
            oDyn.set_Prop("SplitContactAddress", bSplitContactAddress); //#ZC2025120753722
            oDyn.set_Prop("AddDeliveryAddresses", bAddDeliveryAddresses);
            oDyn.set_Prop("PrePaymentInvoices", oDynAddParams.get_lProp("PrePaymentInvoices", 0));
            oDyn.set_Prop("OrderSplit", bOrderSplit);

            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesColInvoices",
                "Create", sBatchID, oDyn))
                return oDyn.get_bProp("Result", false);

            // PrePaymentInvoices 0 runs only the regular pass, 1 only the prepayment pass, and 2
            // runs both; any other value runs neither pass but still closes the batch below.
            var nPrePaymentInvoices=oDynAddParams.get_lProp("PrePaymentInvoices", 0);

            if (nPrePaymentInvoices == 0 || nPrePaymentInvoices == 2)
                mCreateCollectiveInvoices(oClientInfo, sBatchID, sMarkedOrders, sXmlOrder, bInvoiceTo, bOrderSplit, bSingleOrders, dtValutaDate, bSplitPaymentConditions, bAddDeliveryAddresses, oDynAddParams,oDyn, 0, bSplitContactAddress);

            if (nPrePaymentInvoices == 1 || nPrePaymentInvoices == 2)
                mCreateCollectiveInvoices(oClientInfo, sBatchID, sMarkedOrders, sXmlOrder, bInvoiceTo, bOrderSplit, bSingleOrders, dtValutaDate, bSplitPaymentConditions, bAddDeliveryAddresses, oDynAddParams,oDyn, 1, bSplitContactAddress);

            // Both steps run after all passes, so the batch gets its ProcessDate from the booking
            // date and loses every source row, marked or not.
            mSetProcessDateBatches(oClientInfo, sBatchID);
            // Because gbCreateBatchesAndSources excludes orders that appear in any source row,
            // deleting the rows lets unmarked orders be picked up by a later batch run.
            mDeleteSourceRows(oClientInfo, sBatchID);

            if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesColInvoices",
                "Create", sBatchID, oDyn))
                return oDyn.get_bProp("Result", false);

            return true;
        }

        /// <summary>
        /// Groups the marked source rows of a batch and saves one new sales order per group. With
        /// bInvoiceTo it runs two queries: orders with an invoice recipient grouped by recipient,
        /// then orders without one grouped by customer; otherwise one query groups by both. For
        /// each group the GetOrderFromGroupCondition hook may supply the order list before
        /// msGetOrdersFromGroupCondition is asked, and mlSaveSalesOrders creates the document.
        /// </summary>
        private static void mCreateCollectiveInvoices(ClientInfo oClientInfo, string sBatchID, string sMarkedOrders, string sXmlOrder, bool bInvoiceTo, bool bOrderSplit, bool bSingleOrders, System.DateTime dtValutaDate, bool bSplitPaymentConditions, bool bAddDeliveryAddresses, DynamicObject oDynAddParams, DynamicObject oDyn,int lPrepaymentMode, bool bSplitContactAddress)
        {

            string sSourceOrders;
            int lNewOrderID;
            string sSQL;
            Recordset rs;
            string sFields, sGroups;
            // The -1 values, and 0 for the payment condition, mean "no split on this key";
            // msGetOrdersFromGroupCondition skips the matching condition for them.
            int lReferenceOrderID = -1;
            int lOrderID = -1;
            int lPaymentConditionID = 0;
            int lContactID = -1;

            // Prepayment documents are always split by reference order, whatever the caller
            // passed.
            if (lPrepaymentMode == 1)
            {
                bOrderSplit = true;
            }

            if (bInvoiceTo)
            {
                // Currency, invoice recipient and price type always separate groups; each optional
                // flag adds one more column to the grouping key.
                sFields = "so.CurrUnit, so.InvoiceTo, so.PriceType";
                if (bOrderSplit) sFields += ",so.ReferenceOrderID";
                if (bSingleOrders) sFields += ",so.OrderID";
                if (bSplitPaymentConditions) sFields += ",sopay.PaymentCondition";
                // sGroups is copied before the contact column is added, because the grouping needs
                // the bare expression while the select list needs it with an alias.
                sGroups = sFields;
                if (bSplitContactAddress)
                {
                    // The contact of the referenced order is preferred and the order's own contact
                    // is used when the reference has none (0 or no reference order).
                    sFields += ",ISNULL(NULLIF(so2.ContactID,0),so.ContactID) AS ContactID";
                    sGroups += ",ISNULL(NULLIF(so2.ContactID,0),so.ContactID)";
                }

                // The hook may replace the select list, but sGroups is not read back, so extra
                // selected columns must still fit the GROUP BY it builds.
                oDyn.set_Prop("Fields", sFields);
                oDyn.set_Prop("Groups", sGroups);
                if (SysEvents.gbRaiseBeforeEventObject(oClientInfo,
                    "SalesColInvoices",
                    "CreateBatchesAndSourcesCustomerSQL", "", oDyn))
                    sFields = oDyn.get_sProp("Fields","");

                // Only marked sources (CreateCollectiveInvoice=-1) of this batch with an invoice
                // recipient are grouped here; orders without one are handled by the second query.
                sSQL = "SELECT " + sFields +                                                //#ZC2025120753722
                    " FROM tdCollectiveInvoiceSources cs " +
                    " INNER JOIN tdSalesOrders so ON cs.OrderID=so.OrderID" +
                    " LEFT JOIN tdSalesOrderPayments soPay ON so.OrderID=soPay.orderid AND soPay.IsDefault=-1 " +
                    " LEFT JOIN tdSalesOrders so2 ON so.ReferenceOrderID = so2.OrderID " +
                    " WHERE cs.CreateCollectiveInvoice=-1" +
                    "   AND cs.BatchID=" + (DataTypeFunctions.glCInt(sBatchID)).ToString() +
                    "   AND so.InvoiceTo<>0 AND so.InvoiceTo IS NOT NULL " +
                    " GROUP BY " + sGroups;
                //             Ermittlung der Gruppen
                oDyn.set_Prop("SQL", sSQL);
                // The after hook gets the finished statement and may replace it entirely when it
                // returns true.
                if (SysEvents.gbRaiseAfterEventObject(oClientInfo,
                    "SalesColInvoices",
                    "CreateBatchesAndSourcesCustomerSQL", "", oDyn))
                    sSQL = oDyn.get_sProp("SQL","");
                
                rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

                sSourceOrders = "";
                while (!rs.EOF)
                {
                    // The optional keys are read only when their flag is set; otherwise they keep
                    // their "no split" values.
                    if (bOrderSplit) lReferenceOrderID = rs.get_Item("ReferenceOrderID").lValue;
                    if (bSingleOrders) lOrderID = rs.get_Item("OrderID").lValue;
                    if (bSplitPaymentConditions) lPaymentConditionID = rs.get_Item("PaymentCondition").lValue;
                    if (bSplitContactAddress) lContactID = rs.get_Item("ContactID").lValue;
                    // Every column of the group row is exposed to the hook as DataField_ plus the
                    // column name, e.g. DataField_CurrUnit.
                    foreach (Field oField in rs.Fields)
                        oDyn.set_Prop("DataField_" + oField.Name, rs.get_Item(oField.Name).sValue);
                    // A hook returning true decides the group's orders through its sSourceOrders
                    // property; an empty value falls through to the standard query below.
                    if (SysEvents.gbRaiseBeforeEventObject(oClientInfo,
                        "SalesColInvoices",
                        "GetOrderFromGroupCondition", "", oDyn))
                        sSourceOrders = oDyn.get_sProp("sSourceOrders", "");
                    // The DataField_ properties are removed again so the next group's hook call
                    // does not see values from this row.
                    foreach(Field oField in rs.Fields)
                        oDyn.gbRemoveProperty("DataField_" + oField.Name);
                    // CustomerID 0 disables the customer condition, so orders of different
                    // customers billed to the same recipient land in one invoice.
                    if (sSourceOrders.bIsNullOrEmpty())
                        sSourceOrders = msGetOrdersFromGroupCondition(
                            oClientInfo, sBatchID,rs.get_Item("CurrUnit").sValue, 
                            rs.get_Item("PriceType").lValue, 0, rs.get_Item("InvoiceTo").lValue,
                            lReferenceOrderID, lOrderID, lPaymentConditionID, lContactID);
                    // true tells goCreateSalesOrder2 that the group is billed to the invoice
                    // recipient.
                    lNewOrderID = mlSaveSalesOrders(oClientInfo, sSourceOrders, true,
                        DataTypeFunctions.glCInt(sBatchID), bSingleOrders, dtValutaDate, bAddDeliveryAddresses, oDynAddParams, lPrepaymentMode);

                    // A return of 0 means nothing was saved, so no result row and no print job are
                    // created for this group.
                    if (lNewOrderID > 0)
                    {
                        mCreateResultRow(oClientInfo, sBatchID, lNewOrderID);
                        // Print jobs are only queued when the parameters contain chkPrintBatch
                        // with the exact text -1.
                        if (XmlFunctions.gsGetXMLText(sXmlOrder, "chkPrintBatch", "") == "-1")
                            mbCreateBatchPrint(oClientInfo, lNewOrderID, sXmlOrder);
                    }
                    rs.MoveNext();
                }

                // Second pass of the invoice-recipient mode: the same grouping, keyed by customer
                // instead of recipient.
                sFields = "so.CurrUnit, so.CustomerID, so.PriceType";
                if (bOrderSplit) sFields += ",so.ReferenceOrderID";
                if (bSingleOrders) sFields += ",so.OrderID";
                if (bSplitPaymentConditions) sFields += ",sopay.PaymentCondition";
                sGroups = sFields;
                if (bSplitContactAddress)
                {
                    sFields += ",ISNULL(NULLIF(so2.ContactID,0),so.ContactID) AS ContactID";
                    sGroups += ",ISNULL(NULLIF(so2.ContactID,0),so.ContactID)";
                }

                // Only Fields is refreshed for the hook here; the Groups property still holds the
                // first pass's value.
                oDyn.set_Prop("Fields", sFields);
                if (SysEvents.gbRaiseBeforeEventObject(oClientInfo,
                    "SalesColInvoices",
                    "CreateBatchesAndSourcesCustomerSQL", "", oDyn))
                    sFields = oDyn.get_sProp("Fields","");

                // Restricted to marked sources with no invoice recipient (0 or NULL), the
                // complement of the first query.
                sSQL = "SELECT " + sFields +                                                //#ZC2025120753722
                    " FROM tdCollectiveInvoiceSources cs " +
                    " INNER JOIN tdSalesOrders so ON cs.OrderID=so.OrderID" +
                    " LEFT JOIN tdSalesOrderPayments soPay ON so.OrderID=soPay.orderid AND soPay.IsDefault=-1" +
                    " LEFT JOIN tdSalesOrders so2 ON so.ReferenceOrderID = so2.OrderID " +
                    " WHERE cs.CreateCollectiveInvoice=-1" +
                    "   AND cs.BatchID=" + (DataTypeFunctions.glCInt(sBatchID)).ToString() +
                    "   AND (so.InvoiceTo=0 OR so.InvoiceTo IS NULL) " +
                    " GROUP BY " + sGroups;
                oDyn.set_Prop("SQL", sSQL);
                if (SysEvents.gbRaiseAfterEventObject(oClientInfo,
                        "SalesColInvoices",
                        "CreateBatchesAndSourcesCustomerSQL", "", oDyn))
                    sSQL = oDyn.get_sProp("SQL", "");

                rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                sSourceOrders = "";
                while (!rs.EOF)
                {
                    if (bOrderSplit) lReferenceOrderID = rs.get_Item("ReferenceOrderID").lValue;
                    if (bSingleOrders) lOrderID = rs.get_Item("OrderID").lValue;
                    if (bSplitPaymentConditions) lPaymentConditionID = rs.get_Item("PaymentCondition").lValue;
                    if (bSplitContactAddress) lContactID = rs.get_Item("ContactID").lValue;
                    foreach (Field oField in rs.Fields)
                        oDyn.set_Prop("DataField_" + oField.Name, rs.get_Item(oField.Name).sValue);
                    if (SysEvents.gbRaiseBeforeEventObject(oClientInfo,
                        "SalesColInvoices",
                        "GetOrderFromGroupCondition", "", oDyn))
                        sSourceOrders = oDyn.get_sProp("sSourceOrders", "");
                    foreach (Field oField in rs.Fields)
                        oDyn.gbRemoveProperty("DataField_" + oField.Name);
                    // InvoiceTo 0 makes the order query require a missing recipient, keeping these
                    // groups apart from the first pass.
                    if (sSourceOrders.bIsNullOrEmpty())
                        sSourceOrders = msGetOrdersFromGroupCondition(oClientInfo, 
                            sBatchID, rs.get_Item("CurrUnit").sValue,
                            rs.get_Item("PriceType").lValue, rs.get_Item("CustomerID").lValue, 0,
                            lReferenceOrderID, lOrderID, lPaymentConditionID, lContactID);
                    // Still passes true for the invoice-recipient mode, even though these orders
                    // have no recipient.
                    lNewOrderID = mlSaveSalesOrders(oClientInfo, sSourceOrders, true,
                        DataTypeFunctions.glCInt(sBatchID), bSingleOrders, dtValutaDate, bAddDeliveryAddresses,  oDynAddParams, lPrepaymentMode);

                    if (lNewOrderID > 0)
                    {
                        mCreateResultRow(oClientInfo, sBatchID, lNewOrderID);
                        if (XmlFunctions.gsGetXMLText(sXmlOrder, "chkPrintBatch", "") == "-1")
                            mbCreateBatchPrint(oClientInfo, lNewOrderID, sXmlOrder);
                    }
                    rs.MoveNext();
                };
            }
            else
            {
                // Without the invoice-recipient mode both customer and recipient are part of the
                // key, so orders with the same customer but different recipients get separate
                // invoices.
                sFields = "so.CurrUnit, so.InvoiceTo, so.CustomerID, so.PriceType";
                if (bOrderSplit) sFields += ",so.ReferenceOrderID";
                if (bSingleOrders) sFields += ",so.OrderID";
                if (bSplitPaymentConditions) sFields += ",sopay.PaymentCondition";
                sGroups = sFields;
                if (bSplitContactAddress)
                {
                    sFields += ",ISNULL(NULLIF(so2.ContactID,0),so.ContactID) AS ContactID";
                    sGroups += ",ISNULL(NULLIF(so2.ContactID,0),so.ContactID)";
                }

                oDyn.set_Prop("Fields", sFields);
                if (SysEvents.gbRaiseBeforeEventObject(oClientInfo,
                    "SalesColInvoices",
                    "CreateBatchesAndSourcesCustomerSQL", "", oDyn))
                    sFields = oDyn.get_sProp("Fields","");

                // No condition on InvoiceTo here: all marked sources of the batch are grouped in a
                // single query.
                sSQL = "SELECT " + sFields +                                                //#ZC2025120753722
                    " FROM tdCollectiveInvoiceSources cs " +
                    " INNER JOIN tdSalesOrders so ON cs.OrderID=so.OrderID " +
                    " LEFT JOIN tdSalesOrderPayments soPay ON so.OrderID=soPay.orderid AND soPay.IsDefault=-1 " +
                    " LEFT JOIN tdSalesOrders so2 ON so.ReferenceOrderID = so2.OrderID " +
                    " WHERE cs.CreateCollectiveInvoice=-1" +
                    "   AND cs.BatchID=" + (DataTypeFunctions.glCInt(sBatchID)).ToString() +
                    " GROUP BY " + sGroups;
                oDyn.set_Prop("SQL", sSQL);
                if (SysEvents.gbRaiseAfterEventObject(oClientInfo,
                        "SalesColInvoices",
                        "CreateBatchesAndSourcesCustomerSQL", "", oDyn))
                    sSQL = oDyn.get_sProp("SQL", "");

                rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                sSourceOrders = "";
                while (!rs.EOF)
                {
                    if (bOrderSplit) lReferenceOrderID = rs.get_Item("ReferenceOrderID").lValue;
                    if (bSingleOrders) lOrderID = rs.get_Item("OrderID").lValue;
                    if (bSplitPaymentConditions) lPaymentConditionID = rs.get_Item("PaymentCondition").lValue;
                    if (bSplitContactAddress) lContactID = rs.get_Item("ContactID").lValue;
                    foreach (Field oField in rs.Fields)
                        oDyn.set_Prop("DataField_" + oField.Name, rs.get_Item(oField.Name).sValue);
                    if (SysEvents.gbRaiseBeforeEventObject(oClientInfo,
                        "SalesColInvoices",
                        "GetOrderFromGroupCondition", "", oDyn))
                        sSourceOrders = oDyn.get_sProp("sSourceOrders", "");
                    foreach (Field oField in rs.Fields)
                        oDyn.gbRemoveProperty("DataField_" + oField.Name);

                    // Both customer and recipient from the group row are passed, so the order
                    // query matches the same combination the grouping produced.
                    if (sSourceOrders.Length == 0)
                        sSourceOrders = msGetOrdersFromGroupCondition(oClientInfo, sBatchID, rs.get_Item("CurrUnit").sValue, rs.get_Item("PriceType").lValue, rs.get_Item("CustomerID").lValue, rs.get_Item("InvoiceTo").lValue, lReferenceOrderID, lOrderID, lPaymentConditionID, lContactID);

                    // false because in this mode the documents are not redirected to the invoice
                    // recipient.
                    lNewOrderID = mlSaveSalesOrders(oClientInfo, sSourceOrders, false, DataTypeFunctions.glCInt(sBatchID), bSingleOrders, dtValutaDate, bAddDeliveryAddresses, oDynAddParams, lPrepaymentMode);

                    if (lNewOrderID > 0)
                    {
                        mCreateResultRow(oClientInfo, sBatchID, lNewOrderID);
                        if (XmlFunctions.gsGetXMLText(sXmlOrder, "chkPrintBatch", "") == "-1")
                            mbCreateBatchPrint(oClientInfo, lNewOrderID, sXmlOrder);
                    }
                    rs.MoveNext();
                }
            }
        }

        /// <summary>
        /// Queues a new invoice for batch printing and returns whether ToolFunctions.gnAddBatchData
        /// returned a nonzero value. The request is an XML Call/Params document naming the order as
        /// RecordID, the print batch from the BatchprintID parameter, a readable description and
        /// the form from msGetPrintFormID.
        /// </summary>
        static bool mbCreateBatchPrint(ClientInfo oClientInfo, int lOrderID, string sXmlOrder)
        {
            string sRecordID;
            string sBatchID;
            string sDesc, sXML, sFormID;
            int lReturnValue;

            // The order ID is the fallback description if the order row cannot be read.
            string sBatchDataDesc = lOrderID.ToString();

            XmlDocument objXML = new XmlDocument();
            sRecordID = DataTypeFunctions.gsCStr(lOrderID);
            // An empty BatchprintID element is passed on as an empty BatchID element.
            sBatchID = XmlFunctions.gsGetXMLText(sXmlOrder, "BatchprintID");
            Recordset oRs = DataMethods.grsGetDBRecordsetPQ(oClientInfo,
                "OrderTypeDesc, OrderNumber, Matchcode", "tdSalesOrders", "OrderID=@OrderID",
                new QueryParams("OrderID",lOrderID), "", "",PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!oRs.EOF)
            {
                // The description joins order type text, number and matchcode with the current
                // local date and time, for example "Invoice 4711 (SMITH) - " followed by the date
                // and time.
                sBatchDataDesc = oRs.get_Item("OrderTypeDesc").sValue + " " + oRs.get_Item("OrderNumber").sValue + " ("
                                 + oRs.get_Item("Matchcode").sValue + ") - " + System.DateTime.Now.ToShortDateString()
                                 + " " + System.DateTime.Now.ToShortTimeString();
            }

            sXML = "<Call><Params>";
            sXML += "<OrderType>Sales</OrderType>";
            sXML += "<RecordID>" + sRecordID + "</RecordID>";
            sXML += "<BatchID>" + sBatchID + "</BatchID>";
            // Only the description is XML-encoded; the IDs are numeric and the form ID comes from
            // msGetPrintFormID.
            sXML += "<BatchDataDesc>" + XmlFunctions.gsXMLEncode(sBatchDataDesc) + "</BatchDataDesc>";
            sXML += "<FormID>" + msGetPrintFormID(oClientInfo, lOrderID) + "</FormID>";
            sXML += "</Params></Call>";
            objXML.loadXML(sXML);

            // BatchPrint Eintrag hinzufügen
            lReturnValue = ToolFunctions.gnAddBatchData(oClientInfo,
                2, objXML);
            // A zero return from gnAddBatchData is reported as failure; the caller ignores the
            // result.
            if (lReturnValue == 0)
                return false;
            else
                return true;
        }

        /// <summary>
        /// Decides whether an order takes part in the collective invoice run whose allowed types
        /// are listed in sInvoiceValues. The type is taken from the first level that has one: the
        /// order's CollectiveInvoiceTypeOrder, the customer's CollectiveInvoiceType, then the
        /// customer group and its parent groups. The first non-empty type decides; it must equal
        /// one list entry exactly, and if no level has a type the order is rejected.
        /// </summary>
        static bool mbCheckAgainstCollectiveInvoiceTyp(ClientInfo oClientInfo, string sInvoiceValues, int lCustomerID, string sCustomerGroup, int lOrderID)
        {
            // Daten eingrenzen, für die Sammelrechnungstyp gilt
            string sInvoiceValue;
            int i;
            // Example: "A;B" yields the entries "A" and "B"; an order of type "B" matches and one
            // of type "AB" does not.
            string[] sValueTyp = StringFunctions.Split(sInvoiceValues, ";");
            sInvoiceValue = DataMethods.gsGetDBValue(oClientInfo, "CollectiveInvoiceTypeOrder", 
                                                     "tdSalesOrders", "OrderID=" + lOrderID.ToString());
            if (sInvoiceValue.bIsNotNullOrEmpty())
            {
                for (i = 0; i <= BasicFunctions.UBound(sValueTyp); i++)
                {
                    if (sInvoiceValue == sValueTyp[i]) return true;
                }
                return false;
            }
            else
            {
                // Only reached when the order has no type; lCustomerID may be the invoice
                // recipient, depending on the caller's grouping rule.
                sInvoiceValue =
                    DataMethods.gsGetDBValue(oClientInfo, "CollectiveInvoiceType", 
                                             "tdCustomers", "CustomerID=" + lCustomerID.ToString());
                if (sInvoiceValue.bIsNotNullOrEmpty())
                {
                    for (i = 0; i <= BasicFunctions.UBound(sValueTyp); i++)
                    {
                        if (sInvoiceValue == sValueTyp[i]) return true;
                    }
                    return false;
                }
                else
                {
                    // Walks up the group hierarchy until a group with a type is found, the group
                    // name becomes empty, or the root is reached.
                    while(sCustomerGroup.bIsNotNullOrEmpty())
                    {
                        sInvoiceValue = DataMethods.gsGetDBValue(oClientInfo, "CollectiveInvoiceType",
                                                "tdCustomerGroups", "CustomerGroupName=" + sCustomerGroup.gs2Sql());
                        if(sInvoiceValue.bIsNotNullOrEmpty())
                        {
                            break;
                        }
                        var sGroupTree=DataMethods.gsGetDBValue(oClientInfo,
                                       "CustomerGroupTree", "tdCustomerGroups", 
                                       "CustomerGroupName="+ sCustomerGroup.gs2Sql());
                        // Tree paths shorter than ten characters are treated as top level, so the
                        // walk stops without looking for a parent.
                        if (StringFunctions.Len(sGroupTree)<10)
                        {
                            break;
                        }
                        // Drops the last five characters to get the parent's path; a path
                        // "AAAAABBBBB" becomes "AAAAA", which is then looked up by its tree path.
                        sGroupTree=StringFunctions.Left(sGroupTree, StringFunctions.Len(sGroupTree)-5);
                        // If no group has the parent path, the name becomes empty and the loop
                        // ends with no type found.
                        sCustomerGroup=DataMethods.gsGetDBValue(oClientInfo,
                                       "CustomerGroupName", "tdCustomerGroups", 
                                       "CustomerGroupTree=" + sGroupTree.gs2Sql());
                    }
                    if (sInvoiceValue.bIsNotNullOrEmpty())
                    {
                        for (i = 0; i <= BasicFunctions.UBound(sValueTyp); i++)
                        {
                            if (sInvoiceValue == sValueTyp[i]) return true;
                        }
                        return false;
                    }
                    else return false;
                }
            }
        }

        /// <summary>
        /// Writes one group of orders into a batch and returns the batch ID. With lBatchIDNew 0 it
        /// first creates the batch header and uses the new ID; any other value is reused as is, so
        /// callers pass back the returned ID to keep adding to the same batch. Each order ID in the
        /// semicolon list becomes one tdCollectiveInvoiceSources row.
        /// </summary>
        private static int mlCreateBatches(ClientInfo oClientInfo, string sSourceOrders, int lBatchIDNew)
        {
            // Batches anlegen, falls keine vorhanden.
            string[] sOrders;
            string sSQL;
            string sUserName;
            int lRecordCnt;
            string sBatchDesc;
            string sBookingDate;
            int lDivNr;
            string sCustomerName;
            int i;

            if (lBatchIDNew == 0)
            {
                sUserName = oClientInfo.oClientProperties.sCurrentUser;
                sBookingDate = DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.dtBookingDate);
                lDivNr = oClientInfo.oClientProperties.lDivisionNr;
                sCustomerName = User.gsGetUserDesc(oClientInfo);
                // The number of batches this user already has for the booking date, plus one,
                // becomes the counter in the description.
                lRecordCnt = DataMethods.glGetDBCount(oClientInfo, "tdCollectiveInvoiceBatches", //#ZC2024112753935
                    "UserName = " + sUserName.gs2Sql() + " AND CreationDate = " +
                    DataTools.gsDate2Sql(sBookingDate));
                lRecordCnt += 1;
                string sCnt = lRecordCnt.ToString();
                // Pads the counter to three digits: 1 becomes "001", 12 becomes "012", while 1000
                // keeps all four digits.
                for (int l = sCnt.Length; l <= 2; l++) sCnt = "0" + sCnt;

                // The description has the form user description - booking date - counter.
                sBatchDesc = sCustomerName + " - " + sBookingDate + " - " + sCnt;
                lBatchIDNew = RecordID.glGetNextRecordID(oClientInfo, "tdCollectiveInvoiceBatches");

                sSQL = "INSERT INTO tdCollectiveInvoiceBatches (BatchID,UserName,CreationDate,DivisionNr,BatchDesc) " +
                       "VALUES (" + (lBatchIDNew).ToString() + ", " + sUserName.gs2Sql() + ", " + 
                        DataTools.gsDate2Sql(sBookingDate) + ", " + lDivNr.ToString() + ", " + 
                        sBatchDesc.gs2Sql() + ")";
                DataMethods2.glDBExecute(oClientInfo, sSQL);
            };
            // Each entry of the list is inserted as it stands, so the list must contain plain
            // numeric order IDs separated by semicolons.
            sOrders = StringFunctions.Split(sSourceOrders, ";");
            for (i = 0; i <= BasicFunctions.UBound(sOrders); i++)
            {
                sSQL = "INSERT INTO tdCollectiveInvoiceSources (BatchID, OrderID) " +
                    "VALUES (" + (lBatchIDNew).ToString() + ", " + sOrders[i] + ")";
                DataMethods2.glDBExecute(oClientInfo, sSQL);
            };
            return lBatchIDNew;
        }

        /// <summary>
        /// Builds a sales order of the configured collective invoice type from the semicolon list
        /// via goCreateSalesOrder, converts its OrderSumGross with Currencies.gcCurrConvert using
        /// the order's booking date and currency, and returns true when the converted sum is at
        /// least cInvoiceSumGross. Example: a converted sum of 480 against a threshold of 500
        /// returns false, and the caller drops the group.
        /// </summary>
        static bool mbCheckSalesOrdersSum(ClientInfo oClientInfo, string sSourceOrders, decimal cInvoiceSumGross)
        {
            bool retCode = false;                                                       //#ZC2023103020975
            decimal cCollectiveInvoiceSumGross;
            SalesOrder oSalesOrder;

            // The order type comes from the general property SalesCollInvoices_OrderType, with 12
            // when it is not set; mlSaveSalesOrders reads the same property.
            int lOrderType = GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesCollInvoices_OrderType",12);
            oSalesOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, lOrderType, sSourceOrders,0,false);

            cCollectiveInvoiceSumGross = oSalesOrder.oMember.get_cProp("OrderSumGross",0);
            cCollectiveInvoiceSumGross = Currencies.gcCurrConvert(oClientInfo, cCollectiveInvoiceSumGross,
                oSalesOrder.oMember.get_dtProp("BookingDate"), oSalesOrder.oMember.get_sProp("CurrUnit"),0,"",0);
            if (cCollectiveInvoiceSumGross >= cInvoiceSumGross) retCode = true;         //#ZC2023103020975
            return retCode;
        }

        /// <summary>
        /// Returns the semicolon-separated IDs of the marked source orders of the batch that match
        /// one group, sorted by customer number and order number, or an empty string when none
        /// match. Currency and price type are always matched; 0 for customer or payment condition
        /// and -1 for contact, reference order or order ID leave that key unchecked, while an
        /// InvoiceTo of 0 requires orders without a recipient.
        /// </summary>
        private static string msGetOrdersFromGroupCondition(ClientInfo oClientInfo, string sBatchID, string sCurrUnit, int lPriceType, int lCustomerID, int lInvoiceTo, int lReferenceOrderID, int lOrderID, int lPaymentConditionID, int lContactID)
        {
            FastString oStrOrder=new FastString();
            string sSQL;
            Recordset rs;

            sSQL =
                "SELECT so.OrderID " +
                " FROM tdCollectiveInvoiceSources cs " +
                " INNER JOIN tdSalesOrders so ON cs.OrderID=so.OrderID" +
                " LEFT JOIN tdSalesOrderPayments soPay ON so.OrderID=soPay.orderid AND soPay.IsDefault=-1" +
                " LEFT JOIN tdSalesOrders so2 ON so.ReferenceOrderID = so2.OrderID" +
                " WHERE cs.CreateCollectiveInvoice=-1" +
                "   AND cs.BatchID=" + (DataTypeFunctions.glCInt(sBatchID)).ToString() +
                "   AND so.CurrUnit=" + sCurrUnit.gs2Sql() +
                "   AND so.PriceType=" + lPriceType.ToString();
            // A missing default payment counts as payment condition 0.
            if (lPaymentConditionID != 0)
                sSQL += "   AND isNull(sopay.PaymentCondition,0)=" + lPaymentConditionID.ToString();
            // Uses the same contact expression as the grouping query, with NULL mapped to 0 so
            // orders without any contact match a group contact of 0.
            if (lContactID != -1) 
                sSQL += "   AND ISNULL(ISNULL(NULLIF(so2.ContactID,0),so.ContactID),0)=" + lContactID.ToString();
            if (lCustomerID != 0)
                sSQL += "   AND so.CustomerID=" + lCustomerID.ToString();
            if (lInvoiceTo == 0)
                sSQL += " AND (so.InvoiceTo IS NULL OR so.InvoiceTo=0)";
            else sSQL += " AND so.InvoiceTo=" + lInvoiceTo.ToString();
            if (lReferenceOrderID != -1)
                sSQL += "   AND so.ReferenceOrderID=" + lReferenceOrderID.ToString();
            if (lOrderID != -1)
                sSQL += "   AND so.OrderID=" + lOrderID.ToString();
            sSQL += "    ORDER BY so.CustomerNumber, so.OrderNumber";

            DynamicObject oDyn;
            oDyn = new DynamicObject();
            oDyn.set_Prop("BatchID", sBatchID);
            oDyn.set_Prop("CurrUnit", sCurrUnit);
            oDyn.set_Prop("PriceType", lPriceType);
            oDyn.set_Prop("CustomerID", lCustomerID);
            oDyn.set_Prop("InvoiceTo", lInvoiceTo);
            oDyn.set_Prop("ReferenceOrderID", lReferenceOrderID);
            oDyn.set_Prop("OrderID", lOrderID);
            oDyn.set_Prop("PaymentConditionID", lPaymentConditionID);
            oDyn.set_Prop("ContactID", lContactID);
            oDyn.set_Prop("SQL", sSQL);
            // The hook's return value is not checked; SQL is read back from the bag in every case,
            // so a hook can replace the statement by changing that property.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo,
                "SalesColInvoices",
                "GetOrdersFromGroupCondition", "", oDyn);
            sSQL = oDyn.get_sProp("SQL","");
            rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            bool bFirst=true;
            while (!rs.EOF)
            {
                // The separator is only written between IDs, so three rows give "10;11;12".
                if (bFirst)
                {
                    oStrOrder.bAppend(rs.get_Fields("OrderID").lValue);
                    bFirst = false;
                }
                else
                    oStrOrder.bAppend(";" + rs.get_Fields("OrderID").lValue.ToString());
                rs.MoveNext();
            }
            rs.Close();
            rs = null;
            return oStrOrder.sString;
        }

        /// <summary>
        /// Creates and saves one collective invoice from a semicolon list of source orders and
        /// returns the new order ID, or 0 when nothing was saved. It filters the sources by
        /// prepayment mode, builds the order through goCreateSalesOrder2, removes excluded or empty
        /// positions, returns 0 if no regular position is left, applies the single-order type and
        /// state rules, and saves. Hooks before and after the save can change the order type and
        /// see the new ID.
        /// </summary>
        private static int mlSaveSalesOrders(ClientInfo oClientInfo, string sSourceOrders, bool bInvoiceTo, int lBatchID, bool bSingleOrders, System.DateTime dtValutaDate, bool bAddDeliveryAddresses, DynamicObject oDynAddParams, int lPrePaymentType)
        {
            int lNewOrderID;
            SalesOrder oOrder;
            SalesOrderPos oRefPos = null;
            // Default document type read from SalesCollInvoices_OrderType (12 when unset); the
            // SaveSalesOrders before hook can replace it through the OrderType property.
            int lOrderType = GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesCollInvoices_OrderType",12);
            int i;
            string[] sOrders = StringFunctions.Split(sSourceOrders, ";");
            int lSourceOrder;
            bool singleProforma = false;

            DynamicObject addParams = new DynamicObject();
            addParams.set_Prop("OrderType", lOrderType);
            addParams.set_Prop("AddParams", oDynAddParams);
            addParams.set_Prop("SourceOrders", sSourceOrders);
            addParams.set_Prop("BatchID", lBatchID);

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ColInvoices", "SaveSalesOrders", "", addParams);
            lOrderType = addParams.get_lProp("OrderType");

            // Mode 0 keeps only source orders without prepayments; if every order has prepayments
            // nothing is created and 0 is returned.
            if (lPrePaymentType == 0)
            {
                sSourceOrders = "";
                for (i = 0; i <= (sOrders.Length-1); i++)
                {
                    lSourceOrder = DataTypeFunctions.glCInt(sOrders[i]);
                    if (!SalesOrderTools.gbHasPrePayments(oClientInfo, lSourceOrder))
                    {
                        if (sSourceOrders.bIsNotNullOrEmpty()) sSourceOrders += ";";
                        sSourceOrders += lSourceOrder.ToString();
                    }
                }
                if (sSourceOrders.bIsNullOrEmpty()) return 0;
            }
            else if (lPrePaymentType == 1)
            {
                sSourceOrders = "";
                for (i = 0; i <= (sOrders.Length - 1); i++)
                {
                    lSourceOrder = DataTypeFunctions.glCInt(sOrders[i]);
                    // Mode 1 takes only the first source order that has prepayments and stops
                    // there, so this call builds a document from that one order with order type
                    // 25; singleProforma keeps the single-order retyping below from replacing that
                    // type.
                    if (SalesOrderTools.gbHasPrePayments(oClientInfo, lSourceOrder))
                    {
                        if (sSourceOrders.bIsNotNullOrEmpty()) sSourceOrders += ";";
                        sSourceOrders += lSourceOrder.ToString();
                        lOrderType = 25;
                        singleProforma = true;
                        break;
                    }
                }
                if (sSourceOrders.bIsNullOrEmpty()) return 0;
            }

            lNewOrderID = 0;
            // bInvoiceTo and bAddDeliveryAddresses are handed to goCreateSalesOrder2; a null
            // result ends the method with 0.
            oOrder = SalesOrderMethods2.goCreateSalesOrder2(oClientInfo,
                lOrderType, sSourceOrders, 0, false, bInvoiceTo, false, bAddDeliveryAddresses);

            if (oOrder == null) return 0;

            // ColDeliveryClearProject 2 always clears the project and 1 clears it only when the
            // source orders have more than one distinct project; other values keep the project set
            // on the new order.
            int nSetProjectIDIfEqual = GeneralProperties.glGetGeneralProperty(oClientInfo, 
                    "ColDeliveryClearProject", null);
            switch (nSetProjectIDIfEqual)
            {
                case 2: // Leeren

                        oOrder.oMember.set_Prop("ProjectID", 0);
                        break;
                case 1: // Zu erster Rechnung

                        if (sSourceOrders.Length > 0)
                        {
                            // Despite its name, the value is the number of distinct non-null
                            // ProjectIDs; sources with projects 4, 4 and 9 give 2 and clear the
                            // project.
                            var nMaxProjectID = DataMethods.glGetDBValue(oClientInfo,
                                    "COUNT(DISTINCT ProjectID)", "tdSalesOrders",
                                    "OrderID IN (" + sSourceOrders.Replace(";", ",") + ")", 0);
                            if (nMaxProjectID > 1) oOrder.oMember.set_Prop("ProjectID", 0);
                        }
                        break;
            }

            // NoCollectiveInvoicesPos prüfen /ob PosType==1) //#ZC2021112249566
            foreach (SalesOrderPos oPos in oOrder.Positions)                                //#ZC2021112249566
            {                                                                               //#ZC2021112249566
                // Only positions with PosType 1 are checked for exclusion, zero quantity and the
                // NoCollectiveInvoicesPos flag.
                if (oPos.oMember.get_lProp("PosType", 0) == 1)                              //#ZC2021112249566
                {
                    // A source position listed in tdCollectiveInvoiceExcludePos for this batch,
                    // matched through ReferencePosID, is marked deleted on the new order.
                    if (DataMethods.gbDBExists(oClientInfo, "OrderPosID", "tdCollectiveInvoiceExcludePos",//#ZC2021112249566
                        "BatchID=" + lBatchID + " AND OrderPosID="+                         //#ZC2021112249566
                        oPos.oMember.get_lProp("ReferencePosID", 0)))                       //#ZC2021112249566
                        oPos.oMember.set_Prop("PosDeleted", -1);                            //#ZC2021112249566

                    if (oPos.oMember.get_cProp("Quantity", 0)==0)                           //#ZC2025112155084
                        oPos.oMember.set_Prop("PosDeleted",-1);                             //#ZC2025112155084

                    if (oPos.oMember.get_bProp("NoCollectiveInvoicesPos", false))           //#ZC2025120857760
                        oPos.oMember.set_Prop("PosDeleted", -1);                            //#ZC2025120857760
                }                                                                           //#ZC2021112249566
            }                                                                               //#ZC2021112249566

            // PosType="Text" die zu einem gelöschten Pos gehören löschen
            foreach (SalesOrderPos oPos in oOrder.Positions)
            {
                // A position with flag bit 1 opens a pair and one with bit 2 closes it; if only
                // deleted, unflagged positions lie between them, both flagged positions are
                // deleted. Example: an opening position, a deleted position and a closing position
                // lose both flagged positions, while a live position in between clears oRefPos and
                // keeps them.
                if ((oPos.oMember.get_lProp("PositionFlags", 0) & 1) != 0)
                    oRefPos = oPos;
                else if ((oPos.oMember.get_lProp("PositionFlags", 0) & 2) != 0)
                {
                    if (oRefPos != null)
                    {
                        oRefPos.oMember.set_Prop("PosDeleted", -1);
                        oPos.oMember.set_Prop("PosDeleted", -1);
                        oRefPos = null;
                    }
                }
                else
                if (!oPos.oMember.get_bProp("PosDeleted", false))
                    oRefPos = null;
            }

            // Prüfen ob kein Menge > 0
            bool bValue = false;
            foreach(SalesOrderPos oPos in oOrder.Positions)
            {
                // At least one live position with PosType below 4 must remain; otherwise the order
                // is not saved and 0 is returned.
                if (oPos.oMember.get_lProp("PosType", 0) < 4 &&
                     oPos.oMember.get_lProp("PosDeleted", 0)==0)
                {
                    bValue = true;
                    break;
                }
            }
            if (!bValue) return 0;
            // Single-order mode retypes the document to SalesCollInvoices_OrderTypeSingleOrders (1
            // when unset), except for prepayment documents.
            if (!singleProforma && bSingleOrders)
            {
                int lOrderType2 = GeneralProperties.glGetGeneralProperty(oClientInfo,
                    "SalesCollInvoices_OrderTypeSingleOrders",1);
                oOrder.gbInitOrderType(oClientInfo, lOrderType2, false);
                // The manual state starts from the state marked DefaultState; a nonzero default of
                // the new order type overrides it, and a nonzero customer-specific state overrides
                // both.
                oOrder.oMember.set_Prop("ManualOrderState", 
                    DataMethods.glGetDBValue(oClientInfo, "StateID","tdSalesOrderStates",
                    "DefaultState<>0"));
                int nShipmentStateID = DataMethods.glGetDBValue(oClientInfo,
                    "DefaultState", "tdSalesOrderTypes",
                    "OrderType=" + oOrder.oMember.get_lProp("OrderType").ToString());
                if (nShipmentStateID != 0)
                    oOrder.oMember.set_Prop("ManualOrderState", nShipmentStateID);

                int nCustomerStateID = SalesOrderType.glCustomerOrderState(oClientInfo, oOrder.oMember.get_lProp("CustomerID"), 
                    oOrder.oMember.get_lProp("OrderType"));
                if (nCustomerStateID != 0)
                    oOrder.oMember.set_Prop("ManualOrderState", nCustomerStateID);

                //%U_BO_Detailcall "Clear Delivery-Contact`
                // Kontaktzuordnung löschen wenn Auftrag auf den Rechnungsempfänger
                // umgeleitet wird und von verschiedenen Aufträgen stammt.
                // Kunde externe Kontaktpersonend: Es wird die Default-Kontaktperson des Kunden verwendet.
                if (!GeneralProperties.gbGetGeneralProperty(oClientInfo,
                    "Sales_ClearInvoiceContact", false))
                {
                    // Runs only when Sales_ClearInvoiceContact is not set; gbSetContact is called
                    // for the whole order with -1 and true.
                    SalesOrderMethods.gbSetContact(oClientInfo, oOrder, -1, true);
                }
                //%E_BO_Detailcall Clear Delivery-Contact%
            }

            // A valuta date is only set for a valid date, so the dtNull passed by the shorter
            // overloads leaves the order's own value.
            if (DataTypeFunctions.gbDate(dtValutaDate))
                oOrder.oMember.set_Prop("ValutaDate", dtValutaDate);

            // When the reference text is mandatory and empty, "-" is filled in so the save is not
            // blocked by the mandatory field.
            if (GeneralProperties.gbGetGeneralProperty(oClientInfo,
                "Sales_MandatoryFieldReferenceText", false) && 
                oOrder.oMember.get_sProp("ReferenceText", "").bIsNullOrEmpty())
            {
                oOrder.oMember.set_Prop("ReferenceText", "-");
            }
            try
            {
                // An exception during the save is logged with the source order list and leaves
                // lNewOrderID at 0.
                lNewOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true);
            }
            catch
            {
                oClientInfo.LogSysEvent("Error Save CollectiveInvoice: " + sSourceOrders);
            }

            // A failed save adds the order's Message property to the client's error list, which
            // can be empty after an exception.
            if (lNewOrderID == 0)
                oClientInfo.oErrors.bAdd(oOrder.oMember.get_sProp("Message", ""));

            DynamicObject oDyn;
            oDyn = new DynamicObject();
            oDyn.set_Prop("NewOrderID", lNewOrderID);
            // The after hook gets the new ID, or 0 on failure, and its result is ignored.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ColInvoices", "SaveSalesOrders", "", oDyn);
            return lNewOrderID;
        }

        /// <summary>
        /// Sets the batch's ProcessDate to the client's booking date rather than the system date.
        /// </summary>
        private static void mSetProcessDateBatches(ClientInfo oClientInfo, string sBatchID)
        {
            string value;
            string sClause;
            value = "ProcessDate = " + (DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate));
            sClause = "BatchID = " + (DataTypeFunctions.glCInt(sBatchID).ToString());
            DataMethods2.glDBUpdate(oClientInfo, "tdCollectiveInvoiceBatches", value, sClause);
        }

        /// <summary>
        /// Links the batch to one created order in tdCollectiveInvoiceResults; it is called once
        /// per saved group.
        /// </summary>
        private static void mCreateResultRow(ClientInfo oClientInfo, string sBatchID, int lNewOrderID)
        {
            string sSQL = "INSERT INTO tdCollectiveInvoiceResults (BatchID, OrderID) " +
                "VALUES (" + DataTypeFunctions.glCInt(sBatchID).ToString() + ", " + lNewOrderID.ToString() + ")";
            DataMethods2.glDBExecute(oClientInfo, sSQL);
        }

        /// <summary>
        /// Removes every source row of the batch, marked or unmarked, which is why it runs only
        /// after all creation passes.
        /// </summary>
        private static void mDeleteSourceRows(ClientInfo oClientInfo, string sBatchID)
        {
            string sSQL = "BatchID=" + (DataTypeFunctions.glCInt(sBatchID).ToString());
            DataMethods2.glDBDelete(oClientInfo, "tdCollectiveInvoiceSources", sSQL);
        }

        /// <summary>
        /// Returns the form ID to print for the order from ToolFunctions.gsGetFormsToPrint, or an
        /// empty string when no form is found. When the result holds several semicolon-separated
        /// IDs, the first is used, and "1" if that first entry is empty.
        /// </summary>
        private static string msGetPrintFormID(ClientInfo oClientInfo, int lOrderID)
        {
            string sFormIDs;
            string sFormID="";

            //-%U_FormList OrderType`Sales`NoDouble`LanguageSpecific`
            sFormIDs = ToolFunctions.gsGetFormsToPrint(oClientInfo, lOrderID.gsCStr(),
                "Sales",false, ToolFunctions.wfEnumPrintFormTypes.DirectOrServer, true);
            //-%E_FormList%
            if (sFormIDs.bIsNotNullOrEmpty())
                sFormID = sFormIDs.gsCStr();
            // bei Serienbriefen mehr als ein Formular vorhanden. In diesem Fall wird Formular1 verwendet.
            if (StringFunctions.InStr(-1, sFormIDs,";") > 0)
            {
                // Example: "7;9" gives "7", while ";9" gives "1".
                string[] aFormIDs = StringFunctions.Split(sFormIDs, ";");
                if (aFormIDs[0].bIsNotNullOrEmpty())
                    sFormID = aFormIDs[0];
                else sFormID="1";
            }
            return sFormID;
        }
    }
}
