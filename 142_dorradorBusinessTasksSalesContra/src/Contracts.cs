/*
 * Generates sales orders from active sales contracts, one order per billing interval up to a due
 * date. Each order's quantities or prices are scaled by a time factor, every attempt is logged in
 * tdSalesOrderContractResults, and batch prints are optionally queued. Two entry paths reach the
 * same mlCreateOrders and mlCreateOneOrder chain: the static glCreateContracts handles a whole
 * selection in one call, and the IServerProcess members handle it one contract item at a time.
 * State between the item steps travels only through client values and the oParams object.
 * SysEvents before-events can cancel steps or override dates, factors and form lists throughout.
 */
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Sales.Orders;
using System;
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.PrintServices;

namespace dorrador.BusinessTasks.Sales.Contracts
{
    /// <summary>
    /// The class has no fields. The IServerProcess members hand data to each other through client
    /// values: bGetItemList stores "SalesContractsContractsData", bOpenBatch copies it into
    /// oParams, and each bProcessItem reads it back. "SalesContractsContractsBatchID" is cleared on
    /// open and carried from item to item, so every order created in one run lands in the same
    /// contract batch.
    /// </summary>
    public class Contracts : IServerProcess
    {

        /// <summary>
        /// Builds its own SQL from the filter XML and the ";"-separated contract types, then runs
        /// mlCreateOrders for every matching contract row. The batch ID returned by each call is
        /// fed into the next call, so only the first order created allocates a batch. Returns that
        /// batch ID, or 0 when the XML is invalid or no order was created.
        /// </summary>
        public static int glCreateContracts(ClientInfo oClientInfo, string sXmlOrder, string sTypesValues)
        {
            XmlDocument oXML = new XmlDocument();
            // An unparsable filter XML is logged with the parser's reason and answered with 0,
            // which callers read as "no batch created".
            if (!oXML.loadXML(sXmlOrder))
            {
                oClientInfo.LogSysEvent(StringFunctions.vbCrLf() + "Contracts::gbCreateContracts " + oXML.parseError.reason + StringFunctions.vbCrLf());
                return 0;
            }

		    // The column list matches msGetFields, so rows here have the same shape as in the item
		    // path. The joins are all inner joins, so a contract whose customer has no matching
		    // tdCustomerGroups row, or whose OrderID has no tdSalesOrders row, is never selected.
		    string sFrom = "SELECT " +
			    "tdSalesOrderContracts.ContractID, "  +
			    "tdSalesOrderContracts.CustomerID, "  +
			    "tdSalesOrderContracts.StartDate, "  +
			    "tdSalesOrderContracts.EndDate, "  +
			    "tdSalesOrderContracts.PositionType, "  +
			    "tdSalesOrderContracts.OrderID, "  +
                "tdCustomers.CustomerGroup "  +
                "FROM ((tdSalesOrderContracts " +
                "INNER JOIN tdCustomers ON tdSalesOrderContracts.CustomerID = tdCustomers.CustomerID)" +
                " INNER JOIN tdCustomerGroups ON tdCustomers.CustomerGroup = tdCustomerGroups.CustomerGroupName)" +
                " INNER JOIN tdSalesOrders ON tdSalesOrderContracts.OrderID = tdSalesOrders.OrderID " +
                " WHERE ";
    		                
            // Each fragment appended below starts with "AND " and ends with a space. The fragments
            // are glued together by plain concatenation, so that spacing must be kept.
            string sWhere = " tdSalesOrderContracts.Active=-1 ";
            
		    // txtToDate serves twice: here as an upper bound on the contract start, and later in
		    // mlCreateOrders as the due date. If it is not a date, no start filter is added, but
		    // mlCreateOrders will then create no orders.
		    string sToDate = XmlFunctions.gsGetXMLText(sXmlOrder, "txtToDate");
		    if (DataTypeFunctions.IsDate(sToDate))
                sWhere += "AND tdSalesOrderContracts.StartDate <=" + DataTools.gsDate2Sql(sToDate) + " ";

		    // Every child element of the filter XML's root is inspected. Unknown names fall
		    // through the switch without adding anything.
		    foreach( XmlNode oNode  in oXML.documentElement.childNodes()) {
			    
			    // StringFunctions.Mid with start 4 drops the element name's first three
			    // characters, the same length as prefixes such as "txt" or "chk". For example, an
			    // element named txtCustomerFromExt is handled by the "CustomerFromExt" case.
			    string sName = StringFunctions.Mid(oNode.nodeName, 4);
			    string sValue = oNode.text;

			    switch (sName) {
			    case "CustomerFromExt":
				    if (sValue.bIsNotNullOrEmpty())
					    sWhere += "AND (tdCustomers.CustomerNumber>= " + sValue.gs2Sql() + ") ";
				    break;
			    case "CustomerToExt":
				    if (sValue.bIsNotNullOrEmpty())
					    sWhere += "AND (tdCustomers.CustomerNumber<= " + sValue.gs2Sql() + ") ";
				    break;
			    case "OrderFromExt":
				    if (sValue.bIsNotNullOrEmpty())
					    sWhere += "AND (tdSalesOrders.OrderNumber>= " + sValue.gs2Sql() + ") ";
				    break;
			    case "OrderToExt":
				    if (sValue.bIsNotNullOrEmpty())
					    sWhere += "AND (tdSalesOrders.OrderNumber<= " + sValue.gs2Sql() + ") ";
				    break;
			    // With chkSubGroups empty, only the named group matches. Otherwise the group's
			    // CustomerGroupTree value is looked up, and all groups whose tree starts with it
			    // match through LIKE tree%. If the group has no tree value, the code falls back to
			    // the exact group.
			    case "CustomerGroup": //customer group not empty
				    if(sValue.bIsNotNullOrEmpty()) {
					    string sGroupName = sValue;
					    if (sGroupName.bIsNotNullOrEmpty()) {
                            //no tree number, only the specified customergroup to be used
                            if (XmlFunctions.gsGetXMLText(sXmlOrder, "chkSubGroups").bIsNullOrEmpty())
							    sWhere += "AND (tdCustomers.CustomerGroup=" + sGroupName.gs2Sql() + ") ";
						    else {
							    // The lookup passes "" as the default, so a group name with no
							    // tdCustomerGroups row yields an empty tree and takes the
							    // exact-name branch below.
							    string sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree","tdCustomerGroups",
								    "CustomerGroupName=" + sGroupName.gs2Sql(), "");
                                //there is a tree number, all the child customers are to be considered
							    if (sGroupTree.bIsNotNullOrEmpty())
								    sWhere += "AND (tdCustomers.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " 
									    + (sGroupTree + "%").gs2Sql() + ")) ";
							    else sWhere += "AND (tdCustomers.CustomerGroup=" + sGroupName.gs2Sql() + ") ";
						    }
					    }
				    }
				    break;
			    }
		    
		    }
			
		    // The filter built so far is copied once per contract type. With sTypesValues "A;B",
		    // sWhere becomes the filter AND type A, followed by OR, then the filter again AND type
		    // B. Each type therefore carries the full set of conditions.
		    string sTypeFilter;
		    sTypeFilter = sWhere;
		    string[] sTypes = StringFunctions.Split(sTypesValues, ";");
		    sWhere = "";
		    
		    for (int i=0; i<=sTypes.GetUpperBound(0);i++) {
                if (sWhere.bIsNotNullOrEmpty())
				    sWhere += " OR (" + sTypeFilter + "AND (tdSalesOrderContracts.ContractTypeName= " + sTypes[i].gs2Sql() + ")) ";
			    else
				    sWhere = sTypeFilter + "AND (tdSalesOrderContracts.ContractTypeName= " + sTypes[i].gs2Sql() + ") ";
		    }

		    // Rows are ordered by contract, then customer, then source order, so contracts are
		    // processed in ascending ContractID order.
		    sFrom += sWhere + " ORDER BY " +
			    "tdSalesOrderContracts.ContractID, " +
			    "tdSalesOrderContracts.CustomerID, " +
			    "tdSalesOrderContracts.OrderID ";
    		
            // The statement goes to the database as a complete SQL string through the direct
            // recordset call, unlike the item path, which passes fields, tables and clause
            // separately.
            Recordset rsData = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sFrom);

            // The before-event sees the selected rows, the parsed filter XML and the raw type
            // list. A script can take over the whole run by setting Cancel, and can return its own
            // batch ID in ReturnID.
            DynamicObject oParams = new DynamicObject();
            oParams.set_Prop("rsData", rsData);
            oParams.set_Prop("xmlOrder", oXML);
            oParams.set_Prop("TypeValues", sTypesValues);

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesContracts", "CreateContracts", "", oParams);
            if (oParams.get_bProp("Cancel", false))
                return oParams.get_lProp("ReturnID", 0);

            // This batch ID starts at 0 and is threaded through every mlCreateOrders call.
            // mlBatchIDNew inserts a batch row only while it is still 0.
            int lBatchIDNew = 0;
            DateTime dtEndContract;
            while(!(rsData.EOF))
            {
                // When the contract has no end date, the fixed far-future DateSerial value stands
                // in as the contract end. That value is passed on as dtEndContract for the factor
                // calculation.
                DateTime dtStartDate = rsData.get_Fields("StartDate").dtValue;
                if (DataTypeFunctions.IsDBNull(rsData.get_Fields("EndDate").Value))
                    dtEndContract = DataTypeFunctions.DateSerial(2036, 12, 31);
                else
                    dtEndContract = rsData.get_Fields("EndDate").dtValue;

                // Only result rows with a real order (OrderID<>0) count. Rows logged for failed
                // attempts carry OrderID 0 and never move the start forward, so a failed interval
                // is retried on the next run.
                string sClause = "ContractID = " + rsData.get_Fields("ContractID").lValue + " AND OrderID<>0 ";
			    Recordset rsResult = DataMethods.grsGetDBRecordset(oClientInfo, "EndDate",
				    "tdSalesOrderContractResults", sClause, "", "EndDate DESC");
                // The period starts at the later of the contract start and the day after the last
                // successful result. For example, if the newest result ends on the 31st of a
                // month, generation resumes on the 1st of the next month.
                DateTime dtFirstPeriodStartDate = rsData.get_Fields("StartDate").dtValue;
			    if (!(rsResult.EOF))
                {
                    DateTime dtLastResultEndDate = DataTypeFunctions.DateAdd("d", 1, rsResult.get_Fields("EndDate").dtValue);
                    if (dtLastResultEndDate > dtFirstPeriodStartDate)
                        dtFirstPeriodStartDate = dtLastResultEndDate;
                }
                rsResult.Close();

                DateTime dtEndDate;
                // This is the limit that order intervals must not pass. A missing or invalid end
                // date, judged by gbDate rather than by a DBNull check, becomes the same
                // far-future fallback.
                if (DataTypeFunctions.gbDate(rsData.get_Fields("EndDate").dtValue))
                    dtEndDate = rsData.get_Fields("EndDate").dtValue;
                else
                    dtEndDate = DataTypeFunctions.DateSerial(2036, 12, 31);

                // Pause handling is off in this path: bUsePause is false and no
                // tdSalesOrderContractPauses lookup is made, unlike mlProcessItem.
                lBatchIDNew = mlCreateOrders(oClientInfo, rsData.get_Fields("ContractID").lValue, 
				    rsData.get_Fields("CustomerID").lValue, rsData.get_Fields("OrderID").lValue, 
				    rsData.get_Fields("PositionType").lValue, dtFirstPeriodStartDate, dtEndDate, lBatchIDNew, 
				    sXmlOrder, dtStartDate, dtEndContract,false);

                rsData.MoveNext();
            }

            rsData.Close();
            rsData = null;


    	    return lBatchIDNew;
        }

        /// <summary>
        /// Returns -1 when at least one active contract matching the filter has a contract order
        /// flagged BatchPrint, and 0 otherwise, including on invalid XML. It builds its SQL itself
        /// from the passed type list. The two-argument overload further down does the same check
        /// through msGetClause instead.
        /// </summary>
        public static int glCheckContractOrdersBatchPrint(ClientInfo oClientInfo, string sXmlOrder, string sTypesValues)
        {
        
            XmlDocument oXML = new XmlDocument();

		    if (!oXML.loadXML(sXmlOrder)) {
			    oClientInfo.LogSysEvent(StringFunctions.vbCrLf() + "Contracts::gbCreateContracts " + oXML.parseError.reason + StringFunctions.vbCrLf());
			    return 0;
		    }

            string sFrom = "SELECT " +
				   "tdSalesOrderContracts.ContractID " +
				   "FROM (((tdSalesOrderContracts " +
				   "INNER JOIN tdSalesOrderContractOrders ON tdSalesOrderContracts.ContractID = tdSalesOrderContractOrders.ContractID) " +
				   "INNER JOIN tdCustomers ON tdSalesOrderContracts.CustomerID = tdCustomers.CustomerID) " +
				    "INNER JOIN tdCustomerGroups ON tdCustomers.CustomerGroup = tdCustomerGroups.CustomerGroupName) " +
				    "INNER JOIN tdSalesOrders ON tdSalesOrderContracts.OrderID = tdSalesOrders.OrderID " +
				    "WHERE ";

            // The extra join to tdSalesOrderContractOrders plus the BatchPrint=-1 condition
            // narrows the rows to contracts with at least one batch-print order.
            string sWhere = " tdSalesOrderContracts.Active=-1 " +
                            "AND  tdSalesOrderContractOrders.BatchPrint =-1 ";

            string sToDate = XmlFunctions.gsGetXMLText(sXmlOrder, "txtToDate");
            if (DataTypeFunctions.IsDate(sToDate))
                sWhere += "AND tdSalesOrderContracts.StartDate <=" + DataTools.gsDate2Sql(sToDate) + " ";

            foreach (XmlNode oNode in oXML.documentElement.childNodes())
            {

                string sName = StringFunctions.Mid(oNode.nodeName, 4);
                string sValue = oNode.text;

                switch (sName)
                {
                    case "CustomerFromExt":
                        if (sValue.bIsNotNullOrEmpty())
                            sWhere += "AND (tdCustomers.CustomerNumber>= " + sValue.gs2Sql() + ") ";
                        break;
                    case "CustomerToExt":
                        if (sValue.bIsNotNullOrEmpty())
                            sWhere += "AND (tdCustomers.CustomerNumber<= " + sValue.gs2Sql() + ") ";
                        break;
                    case "OrderFromExt":
                        if (sValue.bIsNotNullOrEmpty())
                            sWhere += "AND (tdSalesOrders.OrderNumber>= " + sValue.gs2Sql() + ") ";
                        break;
                    case "OrderToExt":
                        if (sValue.bIsNotNullOrEmpty())
                            sWhere += "AND (tdSalesOrders.OrderNumber<= " + sValue.gs2Sql() + ") ";
                        break;
                    case "CustomerGroup": //customer group not empty
                        if (sValue.bIsNotNullOrEmpty())
                        {
                            string sGroupName = sValue;
                            if (sGroupName.bIsNotNullOrEmpty())
                            {
                                //no tree number, only the specified customergroup to be used
                                if (XmlFunctions.gsGetXMLText(sXmlOrder, "chkSubGroups").bIsNullOrEmpty())
                                    sWhere += "AND (tdCustomers.CustomerGroup=" + sGroupName.gs2Sql() + ") ";
                                else
                                {
                                    string sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups",
                                        "CustomerGroupName=" + sGroupName.gs2Sql(), "");
                                    //there is a tree number, all the child customers are to be considered
                                    if (sGroupTree.bIsNotNullOrEmpty())
                                        sWhere += "AND (tdCustomers.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE "
                                            + (sGroupTree + "%").gs2Sql() + ")) ";
                                    else sWhere += "AND (tdCustomers.CustomerGroup=" + sGroupName.gs2Sql() + ") ";
                                }
                            }
                        }
                        break;
                }

            }

            // The filter is repeated once per contract type, in the same way as in
            // glCreateContracts, so a contract matches when its ContractTypeName is any of the
            // listed types.
            string sTypeFilter;
            sTypeFilter = sWhere;
            string[] sTypes = StringFunctions.Split(sTypesValues, ";");
            sWhere = "";

            for (int i = 0; i <= sTypes.GetUpperBound(0); i++)
            {
                if (sWhere.bIsNotNullOrEmpty())
                    sWhere += " OR " + sTypeFilter + "AND (tdSalesOrderContracts.ContractTypeName= " +
                        sTypes[i].gs2Sql() + ") ";
                else
                    sWhere = sTypeFilter + "AND (tdSalesOrderContracts.ContractTypeName= " +
                        sTypes[i].gs2Sql() + ") ";
            }

            sFrom += sWhere;

            // Only the existence of one row matters; the row's content is never read.
            Recordset rsData = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sFrom);
            int lRecordFound = 0;
		    if (!rsData.EOF)
			    lRecordFound = -1;

    		
		    rsData.Close();
		    rsData = null;

		    return lRecordFound;

        }


        /// <summary>
        /// Starts an item run. It takes an exclusive system lock named "SalesContractsCreate" so
        /// that only one run can proceed at a time. If the lock is refused, the lock message is
        /// reported as an error and false is returned before anything else changes.
        /// </summary>
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            //lock process
            string sMessage = string.Empty;
            if (!SysLocks.gbSetSysLock(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumSysLockTypes.wfSysLockTypeExclusive,
                "SalesContractsCreate", "*", ref sMessage))
            {

                oClientInfo.oErrors.bAdd(sMessage);
                return false;
            }


            // Both client values are cleared so that a new run neither reuses the previous run's
            // batch ID nor reads its stale contract rows.
            ClientValues.gbClearClientValue(oClientInfo, "SalesContractsContractsBatchID");
            ClientValues.gbClearClientValue(oClientInfo, "SalesContractsContractsData");

            // set global property for DueDate
            int lDeliveryDateType = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboDeliveryDateType"));
            // The delivery-date choice is stored as a general property. mlCreateOneOrder itself
            // reads cboDeliveryDateType from the XML it receives.
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "SalesContractsCreateDeliveryDateType", lDeliveryDateType);

            return true;
        }

        /// <summary>
        /// Selects the contracts for the run and returns their IDs in sItemList, joined by ";". The
        /// full rows are stored as XML in the client value "SalesContractsContractsData" for
        /// bOpenBatch and mlProcessItem to read. Returns false when the filter or type list is
        /// empty, when an event rejects the run, or when an error occurs.
        /// </summary>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {

            try
            {
                string sTypesValues = String.Empty;
                // The type list comes from the TypesValues element of sParams. If that element is
                // missing, sTypesValues stays empty and the method stops here with false.
                string sClause = msGetClause(oClientInfo, sParams, ref sTypesValues,false);
                if (string.IsNullOrEmpty(sClause) || string.IsNullOrEmpty(sTypesValues))
                    return false;

                // The recordset is read from the data source with the shared field, table and
                // order helpers, so the XML stored below has the same columns that mlProcessItem
                // looks up by name.
                Recordset rsData = (DataMethods.grsGetDBRecordset(oClientInfo, msGetFields(),
                   msGetTables(), sClause, "", msGetOrder(), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));

                DynamicObject oParams = new DynamicObject();
                oParams.set_Prop("rsData", rsData);
                oParams.set_Prop("xmlOrder", sParams);
                oParams.set_Prop("TypeValues", sTypesValues);

                // The same before-event is raised twice. The first raise honours Cancel and stores
                // the script's ReturnID as the run's batch ID, then returns true with an empty
                // item list. The second raise also carries XmlValues and honours DoCancel,
                // reporting the script's Msg as an error.
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesContracts", "CreateContracts", "", oParams);
                if (oParams.get_bProp("Cancel", false))
                {
                    ClientValues.gbSetClientValue(oClientInfo, "SalesContractsContractsBatchID", oParams.get_lProp("ReturnID", 0));
                    return true;
                }

                oParams.set_Prop("XmlValues", sParams);
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesContracts", "CreateContracts", "", oParams);
                if (oParams.get_bProp("DoCancel", false))
                {
                    oClientInfo.oErrors.bAdd(0, oParams.get_sProp("Msg"), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                // If the rows cannot be saved to the client value, there would be nothing for the
                // later steps to read, so the run stops here.
                if (!ClientValues.gbSetClientValue(oClientInfo, "SalesContractsContractsData",
                    DataTools.gsRecordset2Xml(rsData,false)))
                    return false;

                // The cursor is moved back to the first row before the IDs are collected.
                rsData.MoveFirst();
                bool bFirst = false;
                FastString oFastString = new FastString();
                while (!(rsData.EOF))
                {
                    if (bFirst) oFastString.bAppend(";");
                    else bFirst = true;

                    // Column 0 is tdSalesOrderContracts.ContractID, the first entry in
                    // msGetFields. Each item ID is therefore a ContractID, which mlProcessItem
                    // converts back with glCInt.
                    oFastString.bAppend(rsData.get_Item(0).sValue);
                    rsData.MoveNext();
                }

                sItemList = oFastString.sString;

            }
            catch (Exception e)
            {

                // Any exception is reported to the user as one translated message, and its text is
                // written to the system log.
                string sErrorMessage = Dictionary.gsTranslate(oClientInfo, "Fehler bei bGetItemList.");
                oClientInfo.oErrors.bAdd(0, sErrorMessage, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                oClientInfo.LogSysEvent(sErrorMessage + ":" + e.Message);
                return false;

            }


            return true;
        }

        //Open a new process.
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {

            // Copies the contract rows that bGetItemList stored into the batch parameters.
            // mlProcessItem reads them from oParams, not from the client value. If bGetItemList
            // has not run, the copy is an empty string and every item is then logged as a parse
            // failure.
            oParams.set_Prop("SalesContractsContractsData",
                ClientValues.gsGetClientValue(oClientInfo, "SalesContractsContractsData", ""));
                        
            return true;
        }

        /// <summary>
        /// Finds the first RECORD element, at any depth below an element, whose ContractID child
        /// equals the given ID. This depends on the layout that gsRecordset2Xml produces. Returns
        /// null when no record has that ID.
        /// </summary>
        private XmlNode moGetRecordNode(int lContractID, XmlDocument oDocument)
        {
            return (oDocument.selectSingleNode("//*/RECORD[ContractID=" + lContractID + "]"));

        }

        /// <summary>
        /// Returns the text of the named child of the record, or an empty string when the child is
        /// absent. Callers therefore get "" for NULL columns that the XML leaves out.
        /// </summary>
        private string msGetNodeValue(XmlNode oRecordNode, string sName)
        {
            XmlNode oNode = oRecordNode.selectSingleNode(sName);
            if (oNode == null)
                return String.Empty;

            return oNode.text;
        }

        /// <summary>
        /// Processes one contract item. It looks the contract up in the stored XML, resumes after
        /// its last successful result, shifts the period around pauses, and calls mlCreateOrders
        /// with the run's batch ID. Returns the batch ID from mlCreateOrders, or 0 when the XML or
        /// the record is missing.
        /// </summary>
        private int mlProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams,
            string sItemID)
        {

            string sContractsData = oParams.get_sProp("SalesContractsContractsData", "");
            int lBatchIDNew = 0;
                     
            XmlDocument oContractsData = new XmlDocument();
            if (oContractsData.loadXML(sContractsData))
            {
                // The item ID is the ContractID text produced by bGetItemList.
                int lContractID= DataTypeFunctions.glCInt(sItemID);
                XmlNode oNode = moGetRecordNode(lContractID, oContractsData);

                if (oNode != null)
                {

                    int lCustomerID = DataTypeFunctions.glCInt(msGetNodeValue(oNode, "CustomerID"));
                    int lOrderID = DataTypeFunctions.glCInt(msGetNodeValue(oNode, "OrderID"));
                    int lPosType = DataTypeFunctions.glCInt(msGetNodeValue(oNode, "PositionType"));

                    // Both dates are kept as text first so that an empty or invalid end date can
                    // be spotted. Such an end falls back to the far-future DateSerial value, as in
                    // glCreateContracts.
                    string sContractStartDate = msGetNodeValue(oNode, "StartDate");
                    string sContractEndDate = msGetNodeValue(oNode, "EndDate");

                    DateTime dtContractStarDate = DataTypeFunctions.gdtCDate(sContractStartDate);
                    DateTime dtContractEndDate;
                    if (string.IsNullOrEmpty(sContractEndDate) || !DataTypeFunctions.IsDate(sContractEndDate))
                        dtContractEndDate = DataTypeFunctions.DateSerial(2036, 12, 31);
                    else
                        dtContractEndDate = DataTypeFunctions.gdtCDate(sContractEndDate);
                    // Unlike glCreateContracts, the order period here ends at the contract end.
                    // The pause loop below may then pull that end earlier.
                    DateTime dtEndDate = dtContractEndDate;
                    DateTime dtStartDate = DataTypeFunctions.gdtCDate(sContractStartDate);

                    // Reads the newest successful result, the same way glCreateContracts does. If
                    // it ended on the 9th and the contract started earlier, the next period starts
                    // on the 10th.
                    FastRecordset frsResult = DataMethods.gfrsGetFastRecordset(oClientInfo, "EndDate",
                        "tdSalesOrderContractResults", "ContractID = " + lContractID + " AND OrderID<>0 ", "", "EndDate DESC");

                    if (!(frsResult.EOF))
                    {
                        DateTime datLastResultEndDate = DataTypeFunctions.DateAdd("d", 1, frsResult[0].dtValue);
                        if (datLastResultEndDate > dtStartDate)
                            dtStartDate = datLastResultEndDate;
                    }

                    // bProcessItem saves the batch ID that mlCreateOrders returns, so the second
                    // and later items reuse the batch that the first order created.
                    int lBatchID = ClientValues.glGetClientValue(oClientInfo, "SalesContractsContractsBatchID", 0);

                    // Passed as bUsePause to mdGetFactor, where together with SplitOrders -1 it
                    // forces the day-based formula path for the shortened period.
                    bool bEndDateIsPause = false;

                    // Runs at most five rounds, so chains of adjacent or overlapping pauses are
                    // resolved only up to that depth. A round that changes nothing ends the loop
                    // early.
                    for (int i = 0; i < 5; i++)
                    {
                        bool bFound = false;
                        // A pause that covers the start date moves the start to the day after the
                        // pause. For example, a start on the 10th inside a pause from the 5th to
                        // the 12th moves to the 13th.
                        string sClause = "ContractID=" + lContractID;
                        sClause = sClause.gsClauseAnd("DateFrom<=" + dtStartDate.gs2Sql());
                        sClause = sClause.gsClauseAnd("DateTo>" + dtStartDate.gs2Sql());
                        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "DateFrom,DateTo", "tdSalesOrderContractPauses", sClause);
                        if (!rs.EOF)
                        {
                            dtStartDate = rs.get_Item("DateTo").dtValue.AddDays(1);
                            bEndDateIsPause = true;
                            bFound = true;
                        }

                        // A pause that covers the end date moves the end to that pause's DateFrom.
                        // The recordset is not ordered, so if several pauses qualify, the first
                        // row returned wins.
                        sClause = "ContractID=" + lContractID;
                        sClause = sClause.gsClauseAnd("DateFrom<=" + dtEndDate.gs2Sql());
                        sClause = sClause.gsClauseAnd("DateTo>" + dtEndDate.gs2Sql());
                        rs = DataMethods.grsGetDBRecordset(oClientInfo, "DateFrom,DateTo", "tdSalesOrderContractPauses", sClause);
                        if (!rs.EOF)
                        {
                            dtEndDate = rs.get_Item("DateFrom").dtValue;
                            bEndDateIsPause = true;
                            bFound = true;
                        }

                        // A pause lying strictly inside the period ends the period on the day
                        // before that pause, taking the earliest such pause by DateFrom. The next
                        // round then tests the shortened period again.
                        sClause = "ContractID=" + lContractID;
                        sClause = sClause.gsClauseAnd("DateFrom>" + dtStartDate.gs2Sql());
                        sClause = sClause.gsClauseAnd("DateTo<" + dtEndDate.gs2Sql());
                        rs = DataMethods.grsGetDBRecordset(oClientInfo, "DateFrom,DateTo", "tdSalesOrderContractPauses", sClause, "","DateFrom");
                        if (!rs.EOF)
                        {
                            dtEndDate = rs.get_Item("DateFrom").dtValue.AddDays(-1);
                            bEndDateIsPause = true;
                            bFound = true;
                        }

                        if (!bFound) break;
                    }
                    
                    // The contract's own start and end dates go along separately from the adjusted
                    // period, so mdGetFactor can tell whether the period touches the contract
                    // bounds.
                    lBatchIDNew = mlCreateOrders(oClientInfo, lContractID,
                        lCustomerID, lOrderID,
                        lPosType, dtStartDate, dtEndDate, lBatchID, sParams,
                        dtContractStarDate, dtContractEndDate, bEndDateIsPause);
                }
                else
                    oClientInfo.LogSysEvent(StringFunctions.vbCrLf() + "Contracts::moGetRecordNode parseError" + StringFunctions.vbCrLf());
            }
            else
                oClientInfo.LogSysEvent(StringFunctions.vbCrLf() + "Contracts::mbProcessItem " + oContractsData.parseError.reason + StringFunctions.vbCrLf());

            return lBatchIDNew;
        
        }

        /// <summary>
        /// Framework entry point for one item. It delegates to mlProcessItem and stores any
        /// non-zero batch ID in the client value. An exception is reported as an error and returns
        /// false for that item.
        /// </summary>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams,
            DynamicObject oParams, string sItemID)
        {

            try
            {
                int lBatchIDNew = mlProcessItem(oClientInfo, sParams, oParams, sItemID);

                // A 0 result leaves the stored batch ID unchanged, so a failed item does not make
                // later items start a new batch.
                if (lBatchIDNew != 0)
                    ClientValues.gbSetClientValue(oClientInfo, "SalesContractsContractsBatchID", lBatchIDNew);

            }
            catch (Exception e)
            {

                string sErrorMessage = Dictionary.gsTranslate(oClientInfo, "Fehler bei OpenServerProcess.");
                oClientInfo.oErrors.bAdd(0, sErrorMessage, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                oClientInfo.LogSysEvent(sErrorMessage + ":" + e.Message);
                return false;

            }

            return true;

        }


        //Closes a process.
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {

            // No per-batch cleanup is done; the client values live until the next
            // bOpenServerProcess clears them.
            return true;

        }

        /// <summary>
        /// Releases the lock taken in bOpenServerProcess. It does this whether or not the run was
        /// cancelled.
        /// </summary>
        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {

            SysLocks.gReleaseSysLock(oClientInfo, "SalesContractsCreate", "*");

            return true;
        }

        /// <summary>
        /// Same columns as the SELECT in glCreateContracts. mlProcessItem reads CustomerID,
        /// OrderID, PositionType, StartDate and EndDate from the stored XML by these names.
        /// </summary>
        private string msGetFields()
        {
            return "tdSalesOrderContracts.ContractID, "
                + "tdSalesOrderContracts.CustomerID, "
                + "tdSalesOrderContracts.StartDate, "
                + "tdSalesOrderContracts.EndDate, "
                + "tdSalesOrderContracts.PositionType, "
                + "tdSalesOrderContracts.OrderID, "
                + "tdCustomers.CustomerGroup ";
        }

        /// <summary>
        /// Same inner joins as glCreateContracts, without the parentheses, so contracts lacking a
        /// group row or a source order are excluded here too.
        /// </summary>
        private static string msGetTables()
        {
            return "tdSalesOrderContracts "
                      + "INNER JOIN tdCustomers ON tdSalesOrderContracts.CustomerID = tdCustomers.CustomerID "
                      + "INNER JOIN tdCustomerGroups ON tdCustomers.CustomerGroup = tdCustomerGroups.CustomerGroupName "
                      + "INNER JOIN tdSalesOrders ON tdSalesOrderContracts.OrderID = tdSalesOrders.OrderID";
        }

        /// <summary>
        /// Builds a WHERE clause from the filter XML, covering active flag, start date bound,
        /// customer and order number ranges, customer group, and contract types. It also returns
        /// the type list through sTypesValues. An invalid XML yields "", which every caller treats
        /// as failure. bCheckContractOrdersBatchPrint adds a condition on
        /// tdSalesOrderContractOrders, so the caller must join that table.
        /// </summary>
        private static string msGetClause(ClientInfo oClientInfo, string sParams, ref string sTypesValues, bool bCheckContractOrdersBatchPrint)
        {
            //Check xml
            XmlDocument oXML = new XmlDocument();
            if (!oXML.loadXML(sParams))
            {
                oClientInfo.LogSysEvent(StringFunctions.vbCrLf() + "Contracts::msGetClause " + oXML.parseError.reason + StringFunctions.vbCrLf());
                return string.Empty;
            }

            // Unlike the hand-built strings in the static methods, the clause starts without a
            // leading space, and each condition adds its own " AND ".
            string sClause = "tdSalesOrderContracts.Active=-1";
            if (bCheckContractOrdersBatchPrint)
                sClause += " AND tdSalesOrderContractOrders.BatchPrint =-1";

            //DateTo filter
            string sToDate = XmlFunctions.gsGetXMLText(sParams , "txtToDate");
            // gsClauseAnd is used for the start-date bound. All later conditions are appended
            // directly with " AND ".
            if (DataTypeFunctions.IsDate(sToDate))
                sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrderContracts.StartDate <=" + DataTools.gsDate2Sql(sToDate));

            //From/To filters
            foreach (XmlNode oNode in oXML.documentElement.childNodes())
            {

                // Same three-character name prefix handling as in glCreateContracts.
                string sName = StringFunctions.Mid(oNode.nodeName, 4);
                string sValue = oNode.text;

                switch (sName)
                {
                    case "CustomerFromExt":
                        if (sValue.bIsNotNullOrEmpty())
                            sClause += " AND tdCustomers.CustomerNumber>=" + sValue.gs2Sql();
                        break;
                    case "CustomerToExt":
                        if (sValue.bIsNotNullOrEmpty())
                            sClause += " AND tdCustomers.CustomerNumber<=" + sValue.gs2Sql();
                        break;
                    case "OrderFromExt":
                        if (sValue.bIsNotNullOrEmpty())
                            sClause += " AND tdSalesOrders.OrderNumber>=" + sValue.gs2Sql();
                        break;
                    case "OrderToExt":
                        if (sValue.bIsNotNullOrEmpty())
                            sClause += " AND tdSalesOrders.OrderNumber<=" + sValue.gs2Sql();
                        break;
                    case "CustomerGroup": //customer group not empty
                        if (sValue.bIsNotNullOrEmpty())
                        {
                            string sGroupName = sValue;
                            if (sGroupName.bIsNotNullOrEmpty())
                            {
                                //no tree number, only the specified customergroup to be used
                                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
                                    sClause += " AND tdCustomers.CustomerGroup=" + sGroupName.gs2Sql();
                                else
                                {
                                    // The group's tree value decides between the exact group and
                                    // all groups whose tree starts with it. An unknown group
                                    // yields "" and falls back to the exact name.
                                    string sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sGroupName.gs2Sql(), "");
                                    //there is a tree number, all the child customers are to be considered
                                    if (sGroupTree.bIsNotNullOrEmpty())
                                        sClause += " AND tdCustomers.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE "
                                            + (sGroupTree + "%").gs2Sql() + ") ";
                                    else
                                        sClause += " AND tdCustomers.CustomerGroup=" + sGroupName.gs2Sql();
                                }
                            }

                        }
                        break;
                }

            }

            // The types come from the TypesValues element and are XML-encoded before they are
            // split and quoted into SQL. If the element is missing, the value passed in is split
            // instead.
            string sTypeFilter = string.Empty;
            XmlNode oTypesValuesNode = oXML.documentElement.selectSingleNode("TypesValues");
            if (oTypesValuesNode != null)
                sTypesValues = XmlFunctions.gsXMLEncode(oTypesValuesNode.text);

            // Each type gets its own parenthesised copy of the clause, and the copies are joined
            // by OR. With types "A;B" the result is ((clause AND type='A') OR (clause AND
            // type='B')), and the outer parentheses keep the OR grouped when a caller combines it
            // further.
            string[] sTypes = StringFunctions.Split(sTypesValues, ";");
            for (int i = 0; i <= sTypes.GetUpperBound(0); i++)
            {
                if (i == 0)
                    sTypeFilter = "(" + sClause
                        + " AND tdSalesOrderContracts.ContractTypeName=" + sTypes[i].gs2Sql() + ")";
                else
                    sTypeFilter += " OR (" + sClause
                        + " AND tdSalesOrderContracts.ContractTypeName=" + sTypes[i].gs2Sql() + ")";

            }

            return "(" + sTypeFilter + ")";
        }


        /// <summary>
        /// Same ordering as glCreateContracts, so item lists come out in ascending ContractID
        /// order.
        /// </summary>
        private string msGetOrder()
        {
            return "tdSalesOrderContracts.ContractID, " +
                "tdSalesOrderContracts.CustomerID, " +
                "tdSalesOrderContracts.OrderID ";
        }


        /// <summary>
        /// Returns -1 when any matching active contract has a contract order flagged BatchPrint,
        /// and 0 otherwise, including on invalid XML. The contract types are read from the
        /// TypesValues element of the filter XML.
        /// </summary>
        public static int glCheckContractOrdersBatchPrint(ClientInfo oClientInfo, string sXmlOrder)
        {
            string sTypesValues = string.Empty;
            string sWhere = msGetClause(oClientInfo, sXmlOrder, ref sTypesValues, true);
            if (string.IsNullOrEmpty(sWhere))
                return 0;

            // The join to tdSalesOrderContractOrders is needed because msGetClause was called with
            // the BatchPrint condition, which refers to that table.
            string sFrom = msGetTables()
                          + " INNER JOIN tdSalesOrderContractOrders ON tdSalesOrderContracts.ContractID = tdSalesOrderContractOrders.ContractID";

            Recordset rsData = DataMethods.grsGetDBRecordset(oClientInfo, "tdSalesOrderContracts.ContractID", sFrom, sWhere);
            int lRecordFound = 0;
            if (!rsData.EOF)
                lRecordFound = -1;


            rsData.Close();
            rsData = null;

            return lRecordFound;

        }


        /// <summary>
        /// Creates the orders for one contract. For each contract order row and its term, it walks
        /// consecutive intervals from dtStartDate and creates an order for each interval that is
        /// due by txtToDate and lies inside dtEndDate. It returns the batch ID, which is created by
        /// mlBatchIDNew with the first order. It returns 0 when an event script vetoes a step, and
        /// returns the incoming ID unchanged when the due date is invalid.
        /// </summary>
        private static int mlCreateOrders(ClientInfo oClientInfo, int lContractID, int lCustomerID, int lOrderID, int lPosType, 
            DateTime dtStartDate, DateTime dtEndDate, int lBatchIDNew, string sXmlOrder, DateTime dtStartContract, 
            DateTime dtEndContract, bool bUsePause)
        {
            // get all necessary information for order to create all orders for Contract
            string sDueDate = XmlFunctions.gsGetXMLText(sXmlOrder, "txtToDate");
            // A missing or invalid due date creates nothing and leaves the caller's batch ID
            // untouched.
            if (!DataTypeFunctions.IsDate(sDueDate))
            { // if DueDate is not valid no orders can be created
                return lBatchIDNew;
            }
            DateTime datDueDate = DataTypeFunctions.gdtCDate(sDueDate);
            // Each contract order is joined to its term, which supplies the interval length
            // (IntervallValue), its unit (IntervallType 0 to 5, in the same order as the
            // mdtGetEndDate switch), and the StandardIntervall and SplitOrders flags.
            string sFrom = "SELECT tdSalesOrderContractOrders.ContractOrderID, " +
                "tdSalesOrderContractOrders.OrderType, " +
                "tdSalesOrderContractOrders.DueDateFirst, " +
                "tdSalesOrderContractOrders.BatchPrint, " +
                "tdSalesOrderContractOrders.PrintQuantity, " +
                "tdSalesOrderContractTerms.IntervallValue, " +
                "tdSalesOrderContractTerms.IntervallType, " +
                "tdSalesOrderContractTerms.StandardIntervall, " +
                "tdSalesOrderContractTerms.SplitOrders " +
                "FROM tdSalesOrderContractOrders " +
                "INNER JOIN tdSalesOrderContractTerms ON tdSalesOrderContractOrders.ContractTermID = tdSalesOrderContractTerms.TermID " +
                "WHERE tdSalesOrderContractOrders.ContractID = " + lContractID.ToString();
            Recordset rsContractOrders = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sFrom);
            string sMessage = "";
            // Holds the end of the previous interval, so that the next interval of the same
            // contract order starts on the following day.
            DateTime dtIntervallEndDate = DateTime.MinValue;

            while (!(rsContractOrders.EOF))
            {
                // The GetNewStartDate event may supply TempStartDate to replace the computed first
                // interval start, and ValueOrders to replace the number of intervals to try. If
                // the event returns false, the whole contract stops with 0.
                DynamicObject oProps = new DynamicObject();
                oProps.set_Prop("StartDate", dtStartDate);
                oProps.set_Prop("IntervallType", rsContractOrders.get_Fields("IntervallType").lValue);
                oProps.set_Prop("StandardIntervall", rsContractOrders.get_Fields("StandardIntervall").lValue);
                oProps.set_Prop("SplitOrders", rsContractOrders.get_Fields("SplitOrders").lValue);
                oProps.set_Prop("DueDate", sDueDate);
                oProps.set_Prop("IntervallValue", rsContractOrders.get_Fields("IntervallValue").lValue);
                oProps.set_Prop("ContractID", lContractID);
                oProps.set_Prop("OrderType", rsContractOrders.get_Item("OrderType").lValue);

                if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Contracts", "GetNewStartDate", "", oProps, ref sMessage))
                {
                    oClientInfo.oErrors.bAdd(0, sMessage, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return 0;
                }

                DateTime dtIntervallStartDate;
                // Without an override, standard intervals that are not split are aligned to the
                // calendar start of their unit, for example the first of the month for monthly
                // terms.
                if (oProps.bPropExists("TempStartDate"))
                    dtIntervallStartDate = oProps.get_dtProp("TempStartDate", new DateTime(0));
                else
                    dtIntervallStartDate = mdtGetNewStartDate(dtStartDate, rsContractOrders.get_Fields("IntervallType").lValue, rsContractOrders.get_Fields("StandardIntervall").lValue, rsContractOrders.get_Fields("SplitOrders").lValue);


                int lCheck;
                // lCheck caps the number of intervals tried. The break conditions below usually
                // end the loop earlier.
                if (oProps.bPropExists("ValueOrders"))
                    lCheck = oProps.get_lProp("ValueOrders", 0);
                else
                    lCheck = mlCheckTimeRange(dtIntervallStartDate, sDueDate, rsContractOrders.get_Fields("IntervallValue").lValue, rsContractOrders.get_Fields("IntervallType").lValue);

                for (int i = 1; i <= lCheck; i++)
                {
                    DateTime dtStarDate;
                    // The first interval starts at the aligned start. Each later one starts on the
                    // day after the previous interval end, so intervals never overlap or leave
                    // gaps.
                    if (i == 1)
                        dtStarDate = dtIntervallStartDate;
                    else
                        dtStarDate = DataTypeFunctions.DateAdd("d", 1, dtIntervallEndDate);

                    oProps = new DynamicObject();
                    oProps.set_Prop("IntervallStartDate", dtStarDate);
                    oProps.set_Prop("IntervallValue", rsContractOrders.get_Fields("IntervallValue").lValue);
                    oProps.set_Prop("IntervallType", rsContractOrders.get_Fields("IntervallType").lValue);
                    oProps.set_Prop("StandardIntervall", rsContractOrders.get_Fields("StandardIntervall").lValue);
                    oProps.set_Prop("SplitOrders", rsContractOrders.get_Fields("SplitOrders").lValue);
                    oProps.set_Prop("EndDate", dtEndDate);
                    oProps.set_Prop("ContractID", lContractID);
                    oProps.set_Prop("DueDate", sDueDate);
                    oProps.set_Prop("OrderType", rsContractOrders.get_Item("OrderType").lValue);

                    // The GetEndDate event may supply IntervallEndDate and a changed
                    // IntervallStartDate. Otherwise mdtGetEndDate works out the end from the term
                    // and clips it to the period end where splitting applies.
                    if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Contracts", "GetEndDate", "", oProps, ref sMessage))
                    {
                        oClientInfo.oErrors.bAdd(0, sMessage, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        return 0;
                    }

                    if (oProps.bPropExists("IntervallEndDate"))
                    {
                        dtIntervallEndDate = oProps.get_dtProp("IntervallEndDate", new DateTime(0));
                        dtStarDate = oProps.get_dtProp("IntervallStartDate", new DateTime(0));
                    }
                    else
                        dtIntervallEndDate = mdtGetEndDate(dtStarDate, rsContractOrders.get_Fields("IntervallValue").lValue,
                            rsContractOrders.get_Fields("IntervallType").lValue, rsContractOrders.get_Fields("StandardIntervall").lValue,
                            rsContractOrders.get_Fields("SplitOrders").lValue, dtEndDate);

                    // check DueDate against the IntervallStart and IntervallEnde to determine
                    // if an order will be created
                    Boolean bDoCreate;
                    // With DueDateFirst -1 the contract bills in advance: an interval is ordered
                    // once the due date reaches its start. Otherwise it bills in arrears and waits
                    // until the due date reaches the interval end. For a monthly interval from the
                    // 1st to the 30th and a due date of the 15th, only advance billing creates the
                    // order.
                    if (rsContractOrders.get_Fields("DueDateFirst").lValue == -1)
                    {
                        if (datDueDate >= dtStarDate)
                            bDoCreate = true;
                        else
                            bDoCreate = false;
                    }
                    else
                    {
                        if (datDueDate >= dtIntervallEndDate)
                            bDoCreate = true;
                        else
                            bDoCreate = false;
                    }

                    // An interval that would end before it starts, or that starts after the period
                    // end, is never ordered, whatever its due status.
                    if (dtStarDate > dtIntervallEndDate)
                        bDoCreate = false;
                    if (dtStarDate > dtEndDate)
                        bDoCreate = false;

                    if (bDoCreate)
                    {

                        // The batch row is inserted only when the first order is actually about to
                        // be created, so runs that create nothing leave no empty batch.
                        if (lBatchIDNew == 0)
                            lBatchIDNew = mlBatchIDNew(oClientInfo, sDueDate);

                        int lNewOrderID = mlCreateOneOrder(oClientInfo, rsContractOrders.get_Fields("OrderType").lValue,
                           lContractID, lCustomerID,
                            lOrderID, dtStarDate, dtIntervallEndDate, lBatchIDNew,
                            lPosType, rsContractOrders.get_Fields("IntervallType").lValue, rsContractOrders.get_Fields("StandardIntervall").lValue,
                            rsContractOrders.get_Fields("SplitOrders").lValue,
                            sXmlOrder, dtStartContract, dtEndContract, bUsePause);

                        // mlCreateOneOrder returns 0 on failure or veto. That ends the remaining
                        // intervals of this contract order only, and processing moves on to the
                        // next contract order row.
                        if (lNewOrderID == 0) //cancle
                            break;

                        // -1 means an event script rejected the order without saving it, so there
                        // is nothing to print.
                        if (lNewOrderID != -1) //oderheader not created (script in orderheader)
                        {
                            if (rsContractOrders.get_Fields("BatchPrint").lValue == -1)
                                mbCreatBatchPrint(oClientInfo, lNewOrderID, sXmlOrder,
                                    rsContractOrders.get_Item("PrintQuantity").lValue);
                        }
                    }

                    // The walk stops after the first interval that ends past the due date, starts
                    // past its own end, starts past the period end, or ends past the period end.
                    // Continuing would only produce intervals that cannot be ordered.
                    if (dtIntervallEndDate > datDueDate)
                        break;

                    if (dtStarDate > dtIntervallEndDate)
                        break;

                    if (dtStarDate > dtEndDate)
                        break;

                    if (dtEndDate < dtIntervallEndDate)
                        break;
                }
                
                rsContractOrders.MoveNext();

            }



            rsContractOrders.Close();
            rsContractOrders = null;

            return lBatchIDNew;

        }


        /// <summary>
        /// Queues batch print jobs for a new order: lPrintQuantity copies, with at least one, of
        /// each form chosen for it. Forms are looked up in three tries, each used only when the
        /// previous one returned nothing. The BatchPrint event may then replace the ";"-separated
        /// form list. Always returns true.
        /// </summary>
        private static bool mbCreatBatchPrint(ClientInfo oClientInfo, int lOrderID, string sXmlOrder, int lPrintQuantity)
        {

            string sRecordID, sBatchID, sDesc, sType;
            int lJobNr;
            XmlDocument oXML = new XmlDocument();
            string sFormIDUser;
            string[] sFormsUser;
            DynamicObject oParams = new DynamicObject();

            // A print quantity of zero or less is raised to 1, so a flagged order is always
            // printed at least once.
            if (lPrintQuantity < 1)
                lPrintQuantity = 1;

            sRecordID = DataTypeFunctions.gsCStr(lOrderID);
            // BatchprintID and txtBatchDataDesc come from the run's XML, so all jobs of one run
            // share the batch print ID.
            sBatchID = XmlFunctions.gsGetXMLText(sXmlOrder, "BatchprintID", "");
            sDesc = XmlFunctions.gsGetXMLText(sXmlOrder, "txtBatchDataDesc", "");

            // The three lookups differ only in the boolean flag and in the form-type filter, which
            // widens from DirectOrServer to DirectOrServerOrBatch in the last try.
            sFormIDUser = ToolFunctions.gsGetFormsToPrint(oClientInfo, sRecordID, "Sales", false,
                ToolFunctions.wfEnumPrintFormTypes.DirectOrServer, true);

            if (sFormIDUser.bIsNullOrEmpty())
            {
                sFormIDUser = ToolFunctions.gsGetFormsToPrint(oClientInfo, sRecordID, "Sales",
                    true, ToolFunctions.wfEnumPrintFormTypes.DirectOrServer, true);
            }

            if (sFormIDUser.bIsNullOrEmpty())
            {
                sFormIDUser = ToolFunctions.gsGetFormsToPrint(oClientInfo, sRecordID, "Sales",
                    true, ToolFunctions.wfEnumPrintFormTypes.DirectOrServerOrBatch, true);
            }

            oParams.set_Prop("OrderID", lOrderID);
            oParams.set_Prop("FormIDs", sFormIDUser);
            // The event receives the chosen form IDs and can overwrite FormIDs. The value read
            // back is what actually gets printed.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesContracts", "BatchPrint", "", oParams);

            sFormIDUser = oParams.get_sProp("FormIDs");

            sFormsUser = StringFunctions.Split(sFormIDUser, ";");

            // The order's type description and number are read again for every form and appended
            // to the batch description. For example, "Run" becomes "Run <OrderTypeDesc>
            // <OrderNumber> ".
            for (int i = 0; i <= sFormsUser.GetUpperBound(0); i++)
            {
                sType = sDesc;

                FastRecordset frsData = DataMethods.gfrsGetFastRecordset(oClientInfo, "OrderTypeDesc,OrderNumber", "tdSalesOrders",
                    "OrderID=" + lOrderID, "", "");
                if (!frsData.EOF)
                    sType = sType + " " + frsData[0].sValue + " " + frsData[1].sValue + " ";

                // Only the description is XML-encoded; the other values are inserted into the call
                // XML as they are.
                string sParams = "<Call><Params>";
                sParams += "<OrderType>Sales</OrderType>";
                sParams += "<RecordID>" + sRecordID + "</RecordID>";
                sParams += "<BatchID>" + sBatchID + "</BatchID>";
                sParams += "<BatchDataDesc>" + XmlFunctions.gsXMLEncode(sType) + "</BatchDataDesc>";
                sParams += "<FormID>" + sFormsUser[i] + "</FormID>";

                sParams += "</Params></Call>";
                oXML.loadXML(sParams);
                // The same call document is submitted once per copy, so each copy becomes its own
                // batch job.
                for (int j = 1; j <= lPrintQuantity; j++)
                    lJobNr = ToolFunctions.gnAddBatchData(oClientInfo, 2, oXML);
            }

            return true;

        }


        /// <summary>
        /// Aligns a period start to the calendar start of its interval unit, but only when
        /// StandardIntervall is set (non-zero) and SplitOrders is not -1. In every other case,
        /// including an unknown type, the start is returned unchanged or DateTime.MinValue is
        /// returned.
        /// </summary>
        private static DateTime mdtGetNewStartDate(DateTime dtStartDate, int lType, int lStandard, int lSpilt)
        {
            DateTime dtResult=DateTime.MinValue;

            // A non-standard interval or a split one keeps the exact start, so the first order
            // covers a part period beginning on the real start day.
            if (lStandard == 0)
                dtResult = dtStartDate;
            else
                if (lSpilt == -1)
                    dtResult = dtStartDate;
                else
                    switch (lType)
                    {
                        case 0:
                            dtResult = dtStartDate;
                            break;
                        // Weekly: moves back WeekDay minus 1 days, so a date whose WeekDay is 1
                        // stays put and one whose WeekDay is 4 moves back 3 days.
                        case 1:
                            dtResult = DataTypeFunctions.DateAdd("d",
                                -DataTypeFunctions.WeekDay(dtStartDate) + 1, dtStartDate);
                            break;
                        // Monthly aligns to day 1 of the month.
                        case 2:
                            dtResult = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtStartDate),
                                DataTypeFunctions.Month(dtStartDate), 1);
                            break;
                        // Quarterly aligns to the first day of the quarter; see
                        // mdtQuarterFirstDay.
                        case 3:
                            dtResult = mdtQuarterFirstDay(dtStartDate);
                            break;
                        // Half-yearly aligns to the 1st of month 1 for dates before the 1st of
                        // month 7, and to the 1st of month 7 otherwise. Yearly, below, always
                        // aligns to the 1st of month 1.
                        case 4:
                            if (dtStartDate < DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtStartDate), 7, 1))
                                dtResult = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtStartDate), 1, 1);
                            else
                                dtResult = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtStartDate), 7, 1);
                            break;
                        case 5:
                            dtResult = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtStartDate), 1, 1);
                            break;
                    }

            return dtResult;
        }

        /// <summary>
        /// Inserts a new tdSalesOrderContractBatches row for the current user, booking date,
        /// division and due date, and returns its record ID. The description reads "&lt;user
        /// desc&gt; - &lt;booking date&gt; - &lt;sequence&gt;", where the sequence counts that
        /// user's batches on that booking date.
        /// </summary>
        private static int mlBatchIDNew(ClientInfo oClientInfo, string sDueDate)
        {

            int lContractBatchID;
            string sSQl, sBatchText;
            int lBatchNr;

            string sUser = oClientInfo.oClientProperties.sCurrentUser;
            string sDateOfBatch;
            string sUserDesc;
            sDateOfBatch = DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.dtBookingDate);

            int lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;

            sUserDesc = User.gsGetUserDesc(oClientInfo);

            // The sequence is the number of existing batches for this user and date plus 1, so the
            // third batch of the day gets 3.
            lBatchNr = DataMethods.glGetDBCount(oClientInfo, "tdSalesOrderContractBatches",
                "UserName = " + sUser.gs2Sql() + " AND CreationDate = " + DataTools.gsDate2Sql(sDateOfBatch));
            lBatchNr += 1;

            sBatchText = DataTypeFunctions.gsCStr(lBatchNr);

            // Left-pads the sequence with zeros to at least three characters: "5" becomes "005"
            // and "12" becomes "012", while "123" or longer is left as it is.
            for (int i = StringFunctions.Len(sBatchText); i <= 2; i++)
                sBatchText = "0" + sBatchText;

            sBatchText = sUserDesc + " - " + sDateOfBatch + " - " + sBatchText;

            // The primary key comes from the record ID service before the INSERT, and the same ID
            // is returned to callers as the batch ID.
            lContractBatchID = DataTypeFunctions.glCInt(RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderContractBatches"));

            sSQl = "INSERT INTO tdSalesOrderContractBatches "
                + "(ContractBatchID,UserName,CreationDate,DueDate,DivisionNr,BatchDesc) VALUES ("
                                    + lContractBatchID + ", " + sUser.gs2Sql() + ", " + DataTools.gsDate2Sql(sDateOfBatch) 
                                    + ", " + DataTools.gsDate2Sql(sDueDate) + ", " + lDivisionNr
                                    + ", " + sBatchText.gs2Sql() + ")";

            DataMethods2.glDBExecute(oClientInfo, sSQl);

            return lContractBatchID;
        }

        /// <summary>
        /// Returns how many intervals to try: the number of whole units between the start and the
        /// due date, plus 1. Monthly terms starting in month 3 with a due date in month 5 give
        /// DateDiff 2, so 3 intervals. lValue is not used, and an unknown type yields 1.
        /// </summary>
        private static int mlCheckTimeRange(DateTime dtStartDate, string sDueDate, int lValue, int lType)
        {
            int lCheck = 0;
            DateTime datDueDate = DataTypeFunctions.gdtCDate(sDueDate);
            switch (lType)
            {
                case 0:
                    lCheck = DataTypeFunctions.DateDiff("d", dtStartDate, datDueDate);
                    break;
                case 1:
                    lCheck = DataTypeFunctions.DateDiff("ww", dtStartDate, datDueDate);
                    break;
                case 2:
                    lCheck = DataTypeFunctions.DateDiff("m", dtStartDate, datDueDate);
                    break;
                case 3:
                    lCheck = DataTypeFunctions.DateDiff("q", dtStartDate, datDueDate);
                    break;
                // Half-years are counted as quarters halved and converted with glCInt. For
                // example, 4 quarters gives 2, so 3 intervals are tried. A negative quarter count
                // is left unhalved.
                case 4:
                    lCheck = DataTypeFunctions.DateDiff("q", dtStartDate, datDueDate);
                    if (lCheck > 0)
                        lCheck = DataTypeFunctions.glCInt(lCheck / 2.0);
                    break;
                case 5:
                    lCheck = DataTypeFunctions.DateDiff("yyyy", dtStartDate, datDueDate);
                    break;
            }
            // The +1 covers the interval that contains the due date itself, so a due date inside
            // the first interval still allows one order.
            return lCheck + 1;
        }

        /// <summary>
        /// Returns the end of an interval that starts at dtStartDate. Non-standard terms run lValue
        /// units from the start and end one day earlier. Standard terms end at the calendar end of
        /// the unit that contains the start. In both cases, SplitOrders -1 clips the result to
        /// dtEndDateContract, which is the order period end passed in by mlCreateOrders.
        /// </summary>
        private static DateTime mdtGetEndDate(DateTime dtStartDate, int lValue, int lType, int lStandard, int lSplit, DateTime dtEndDateContract)
        {
            DateTime dtEndDateUsed = DateTime.MinValue;
            DateTime datResultDate = DateTime.MinValue;

            // This raw end is one full term after the start, and only the non-standard branch uses
            // it. Monthly with lValue 1 from the 17th gives the 17th of the next month.
            switch (lType)
            {
                case 0:
                    dtEndDateUsed = DataTypeFunctions.DateAdd("d", lValue, dtStartDate);
                    break;
                case 1:
                    dtEndDateUsed = DataTypeFunctions.DateAdd("ww", lValue, dtStartDate);
                    break;
                case 2:
                    dtEndDateUsed = DataTypeFunctions.DateAdd("m", lValue, dtStartDate);
                    break;
                case 3:
                    dtEndDateUsed = DataTypeFunctions.DateAdd("q", lValue, dtStartDate);
                    break;
                case 4:
                    dtEndDateUsed = DataTypeFunctions.DateAdd("q", lValue * 2, dtStartDate);
                    break;
                case 5:
                    dtEndDateUsed = DataTypeFunctions.DateAdd("yyyy", lValue, dtStartDate);
                    break;

            }


            if (lStandard == 0) // for nonstandard a "last-date" lasts one day
            {
                // Without splitting, the interval ends the day before the raw end, for example the
                // 16th of the next month. With splitting, an earlier period end wins instead.
                if (lSplit == 0)
                    datResultDate = DataTypeFunctions.DateAdd("d", -1, dtEndDateUsed);
                else
                    if (dtEndDateContract < dtEndDateUsed)
                        datResultDate = dtEndDateContract;
                    else
                        datResultDate = DataTypeFunctions.DateAdd("d", -1, dtEndDateUsed);
            }
            else
            {
                // Standard intervals ignore lValue and end at the calendar boundary. A daily
                // interval ends on its start day.
                switch (lType)
                {
                    case 0:
                        datResultDate = dtStartDate;
                        break;
                    // Weekly: adds 7 minus WeekDay days, which reaches the date whose WeekDay is
                    // 7. For example, WeekDay 3 adds 4 days.
                    case 1:
                        datResultDate = DataTypeFunctions.DateAdd("d",
                            7 - DataTypeFunctions.WeekDay(dtStartDate), dtStartDate);
                        break;
                    // Asks DateSerial for day 0 of the following month. Like VB's DateSerial, this
                    // gives the last day of the start month, and month 13 carries into the next
                    // year.
                    case 2:
                        datResultDate = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtStartDate),
                            DataTypeFunctions.Month(dtStartDate) + 1, 0);
                        break;
                    case 3:
                        datResultDate = mdtQuarterLastDay(dtStartDate);
                        break;
                    // Half-yearly ends on the 30th of month 6 for starts up to that day, and on
                    // the 31st of month 12 otherwise.
                    case 4:
                        if (dtStartDate <= DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtStartDate), 6, 30))
                            datResultDate = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtStartDate), 6, 30);
                        else
                            datResultDate = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtStartDate), 12, 31);
                        break;
                    case 5:
                        datResultDate = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtStartDate), 12, 31);
                        break;

                }
                // With SplitOrders -1 a standard interval is shortened to the period end, so the
                // last order covers only the remaining part.
                if (lSplit == -1)
                {
                    if (dtEndDateContract < datResultDate)
                        datResultDate = dtEndDateContract;
                }

            }

            return datResultDate;
        }

        /// <summary>
        /// Creates and saves one sales order for an interval. The source order is copied, the
        /// contract customer is applied unless PreserveCustomer is set, and the contract settings
        /// are restored as the XML checkboxes direct. Quantities or prices are scaled by the time
        /// factor before saving, and the outcome is logged. Returns the new order ID, -1 when a
        /// CreateOrder script sets RejectOrder (nothing saved), or 0 on an invalid due date, a
        /// period error or an event veto.
        /// </summary>
        private static int mlCreateOneOrder(ClientInfo oClientInfo, int lOrderType, int lContractID, int lCustomerID,
            int lOrderID, DateTime dtStartDate, DateTime dtEndDate, int lBatchIDNew, int lPosType, int lType, int lStandard,
            int lSplit, string sXmlOrder, DateTime dtStartContract, DateTime dtEndContract, bool bUsePause)
        {
            string sDueDate = XmlFunctions.gsGetXMLText(sXmlOrder, "txtToDate");

            int lPaymentCondition = 0, lBankDataID=0;

            string sErrorMessage = "";

            if (!DataTypeFunctions.IsDate(sDueDate))
            {
                return 0;
            }

            // PreserveCustomer keeps the source order's customer. It skips gbSetCustomer and the
            // contact copy further down.
            bool bKeepCustomer = DataMethods.gbGetDBValue(oClientInfo, "PreserveCustomer", "tdSalesOrderContracts", 
                "ContractID=" + lContractID.ToString(),false);

            //create only header only to get the settings
            SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder2(oClientInfo, lOrderType, DataTypeFunctions.gsCStr(lOrderID), 0, true, false,
                bKeepCustomer);
                
			// These header values are captured before any customer change, because gbSetCustomer
			// can overwrite them with the new customer's defaults. The checks below decide which
			// of them to put back.
			string sShipment = oOrder.oMember.get_sProp("ShipmentCondition", "");
			string sDelivery = oOrder.oMember.get_sProp("DeliveryCondition", "");
			int lTypePriceSave = oOrder.oMember.get_lProp("PriceType", 0);
			string sCurrUnit = oOrder.oMember.get_sProp("CurrUnit"); 
			int lOrderRepresentativeID = oOrder.oMember.get_lProp("RepresentativeID", 0);
			string sOrderRepresentativeGroup = oOrder.oMember.get_sProp("RepresentativeGroup", "");
			int lOrderContactID = oOrder.oMember.get_lProp("ContactID", 0);
            string sCurrUnitInternal;
            string sCurrUnitNew;

            // The source order's first payment supplies the payment condition and bank data to
            // restore later. If the order has no payments, both stay 0.
            if (oOrder.Payments.lCount() > 0)
            {
                lPaymentCondition = oOrder.Payments[0].oMember.get_lProp("PaymentCondition", 0);
                lBankDataID = oOrder.Payments[0].oMember.get_lProp("BankDataID", 0);
            }


            // Header and footer texts are saved first. After the customer change they are put back
            // only where the change left them empty, unless the SalesContractsNoDefaultTexts
            // property is set.
            if (!bKeepCustomer)
            {
                //Save the generated values before changing the customer
                bool bNoDefaultTexts = GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesContractsNoDefaultTexts", false);
                string sHeaderText = oOrder.oMember.get_sProp("HeaderText", "");
                string sFooterText = oOrder.oMember.get_sProp("FooterText", "");
                
                //To ensure the prices are recalculated according to the customer details change being made use 
                //the gbSetCustomer instead of setting the prope. Remenber to set the pricetype after the change is done.
                SalesOrderMethods.gbSetCustomer(oClientInfo, oOrder, lCustomerID);
                if (!bNoDefaultTexts)
                {
                    //restoring generated values
                    if ((oOrder.oMember.get_sProp("HeaderText", "").bIsNullOrEmpty()))
                        oOrder.oMember.set_Prop("HeaderText", sHeaderText);
                    if ((oOrder.oMember.get_sProp("FooterText", "").bIsNullOrEmpty()))
                        oOrder.oMember.set_Prop("FooterText", sFooterText);
                }
            }

			// calculation basis PriceType may be changed in set customer, so
			// be sure to change it to the particular prices of contract
			int lTypePrice = oOrder.oMember.get_lProp("PriceType", 0);
			// The customer-derived price type is kept in lTypePrice, and the order is set back to
			// the source order's type. Only chkPriceType "-1" switches it to the customer's type,
			// through gbChangePriceType.
			oOrder.oMember.set_Prop("PriceType", lTypePriceSave);
			sCurrUnitInternal = Currencies.gsCurrUnitInternal(oClientInfo); //-1 system currency

            sCurrUnitNew = oOrder.oMember.get_sProp("CurrUnit");
			// The check compares the currency after the customer change with the source currency,
			// and the source currency with the internal one. When either differs, CurrUnit is
			// reset to the source value and gbChangeCurrency is called with the customer-derived
			// currency.
			if (sCurrUnitNew != sCurrUnit || sCurrUnit != sCurrUnitInternal) {
				oOrder.oMember.set_Prop("CurrUnit", sCurrUnit);
				SalesOrderMethods.gbChangeCurrency(oClientInfo, oOrder, sCurrUnitNew);
			}
            
             //use shipping conditions from contract, if they are not set in wfxsales
			string sShipmentCheck = XmlFunctions.gsGetXMLText(sXmlOrder, "chkShipmentCondition");
			// Any value other than "-1", including an empty one, restores the source order's
			// shipment and delivery conditions. The other "-1" checks below follow the same
			// pattern.
			if (sShipmentCheck != "-1")
            {
				oOrder.oMember.set_Prop("ShipmentCondition", sShipment);
				oOrder.oMember.set_Prop("DeliveryCondition", sDelivery);
			}   
            string sPricetype = XmlFunctions.gsGetXMLText(sXmlOrder, "chkPriceType");
			if (sPricetype == "-1")
				SalesOrderMethods.gbChangePriceType(oClientInfo, oOrder, lTypePrice);

			string sCheckCurr;
            sCheckCurr = XmlFunctions.gsGetXMLText(sXmlOrder, "chkCurrency");
            // Unless chkCurrency is "-1", the order is converted back to the source currency
            // whenever the currency and source currency checks above still see a difference.
            if (sCheckCurr != "-1")
            {
				sCurrUnitNew = oOrder.oMember.get_sProp("CurrUnit");
				if (sCurrUnitNew != sCurrUnit || sCurrUnit != sCurrUnitInternal)
					SalesOrderMethods.gbChangeCurrency(oClientInfo, oOrder, sCurrUnit);
			}
			// use payment-term from contract, if they are not set in wfxsales
			string sPaymentCheck = XmlFunctions.gsGetXMLText(sXmlOrder, "chkPaymentCondition");
			// The source payment condition is applied through gbSetPayment. Its bank data is
			// copied onto the first payment only when there is a value and a payment line exists.
			if (sPaymentCheck != "-1"){
				SalesOrderMethods.gbSetPayment(oClientInfo, oOrder, lPaymentCondition);
                if (lBankDataID!=0 && oOrder.Payments.lCount()>0)
                    oOrder.Payments[0].oMember.set_Prop("BankDataID", lBankDataID);
			}

			// check copy representative
			string sRepresentative; 
			sRepresentative = XmlFunctions.gsGetXMLText(sXmlOrder, "chkRepresentative");
			if (sRepresentative != "-1") {   //even if the value is blank, update the representative!
				oOrder.oMember.set_Prop("RepresentativeID", lOrderRepresentativeID);
				oOrder.oMember.set_Prop("RepresentativeGroup", sOrderRepresentativeGroup);
			}

            // check copy contact
			string sContact;
			sContact = XmlFunctions.gsGetXMLText(sXmlOrder, "chkContact");
            // The source contact is kept only when the customer was replaced, the source order had
            // a contact, and that contact's address is the one the new order now carries. For a
            // preserved customer the contact is already in place.
            if (sContact != "-1" && lOrderContactID!=0 && !bKeepCustomer){
                int lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdContacts", "ContactID=" + lOrderContactID.ToString(), 0);

				if (lAddressID == oOrder.oMember.get_lProp("AddressID", 0))
					SalesOrderMethods.gbSetContact(oClientInfo, oOrder, lOrderContactID, false);
			}

            // check append headertext
            string sHeadText;
            // The contract's AddHeadText has its placeholders filled in, then is appended after
            // the existing header text. A line break goes in between only when a header text is
            // already present.
            sHeadText = DataMethods.gsGetDBValue(oClientInfo, "AddHeadText", "tdSalesOrderContracts", 
                "ContractID=" + lContractID.ToString());
			if (sHeadText.bIsNotNullOrEmpty()) {

				sHeadText = msReplaceContractPlaceholders(oClientInfo,sHeadText,lContractID,sDueDate,dtStartDate,dtEndDate);
			
				// The header text is read again on each line because the previous line may have
				// just changed it.
				if (!(oOrder.oMember.get_sProp("HeaderText", "").bIsNullOrEmpty()))
					oOrder.oMember.set_Prop("HeaderText", oOrder.oMember.get_sProp("HeaderText") + StringFunctions.vbCrLf());

				oOrder.oMember.set_Prop("HeaderText", oOrder.oMember.get_sProp("HeaderText") + sHeadText);
			}


         
			string sRefText;
			// The reference text has its placeholders filled in the same way and is cut to its
			// first 100 characters.
			sRefText = DataMethods.gsGetDBValue(oClientInfo, "OrderReferenceText", "tdSalesOrderContracts", 
                "ContractID=" + lContractID.ToString());
			if (sRefText.bIsNotNullOrEmpty()) {

				sRefText = msReplaceContractPlaceholders(oClientInfo, sRefText, lContractID, sDueDate, dtStartDate, dtEndDate);
			
				oOrder.oMember.set_Prop("ReferenceText", StringFunctions.Left(sRefText, 100));
			}

            // Both interval dates must fall inside the period that glDate2Period maps them to.
            // Otherwise the fiscal years are missing, and the error is reported and logged with
            // OrderID 0. That OrderID 0 keeps later runs restarting from the same interval.
            int lPeriodStart = Period.glDate2Period(oClientInfo, dtStartDate);

            DateTime dtPeriodStart = Period.gdtPeriod2Date(oClientInfo, lPeriodStart, true);
            DateTime dtPeriodEnd = Period.gdtPeriod2Date(oClientInfo, lPeriodStart, false);
            if (dtStartDate < dtPeriodStart || dtStartDate > dtPeriodEnd){
                sErrorMessage = Dictionary.gsTranslate(oClientInfo, "Für das Startdatum $1 konnte keine gültige Periode ermittelt werden. Bitte prüfen Sie die Geschäftsjahre");
                sErrorMessage= StringFunctions.Replace(sErrorMessage, "$1",dtStartDate.ToShortDateString());
			    oClientInfo.oErrors.bAdd(0, sErrorMessage, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                mLogResult(oClientInfo, lBatchIDNew, lContractID, 0, dtStartDate, dtEndDate, sErrorMessage);
				return 0;
			}

            int lPeriodEnd = Period.glDate2Period(oClientInfo, dtEndDate);
            dtPeriodStart = Period.gdtPeriod2Date(oClientInfo, lPeriodEnd, true);
            dtPeriodEnd = Period.gdtPeriod2Date(oClientInfo, lPeriodEnd, false);
            if (dtEndDate < dtPeriodStart || dtEndDate > dtPeriodEnd){
                sErrorMessage = Dictionary.gsTranslate(oClientInfo, "Für das Enddatum $1 konnte keine gültige Periode ermittelt werden. Bitte prüfen Sie die Geschäftsjahre");
                sErrorMessage = StringFunctions.Replace(sErrorMessage, "$1", dtEndDate.ToShortDateString());
			    oClientInfo.oErrors.bAdd(0, sErrorMessage, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                mLogResult(oClientInfo, lBatchIDNew, lContractID, 0, dtStartDate, dtEndDate, sErrorMessage);
				return 0;
			}

			// check if start date and end date are in other fiscal periods
			if (lPeriodStart != lPeriodEnd) {
				// An interval that spans two fiscal periods is marked with its first and last
				// period on the order.
				oOrder.oMember.set_Prop("PeriodAdjustmentFrom", lPeriodStart);
				oOrder.oMember.set_Prop("PeriodAdjustmentTo", lPeriodEnd);
			}
	
			// cboDeliveryDateType 1 uses the interval start and 2 uses the interval end. Any other
			// value keeps the order's BookingDate as the delivery date.
			int lDeliveryDateType = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sXmlOrder, "cboDeliveryDateType"));

            DateTime dtDeliveryDate = oOrder.oMember.get_dtProp("BookingDate", new DateTime(0));

			if(lDeliveryDateType == 1)// Startdatum
				dtDeliveryDate = dtStartDate;

			if(lDeliveryDateType == 2)  // Enddatum
				dtDeliveryDate = dtEndDate;

			oOrder.oMember.set_Prop("DeliveryDate", dtDeliveryDate);

			// ValutaDate is first cleared and then set only when txtValutaDate is a valid date.
			// The source order's value is never carried over.
			oOrder.oMember.set_Prop("ValutaDate", "");

			DateTime dtValutaDate;
			dtValutaDate = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sXmlOrder, "txtValutaDate"));
			if (DataTypeFunctions.gbDate(dtValutaDate))
				oOrder.oMember.set_Prop("ValutaDate", dtValutaDate);

			oOrder.Positions.bRemove(0); 
 
            int lCalcMode;
            // FactorCalcMode 0 scales quantities, and any other value scales prices.
            lCalcMode = DataMethods.glGetDBValue(oClientInfo, "FactorCalcMode", "tdSalesOrderContracts", 
                "ContractID=" + lContractID.ToString());

			// The currency is read again after all the changes above, because price rounding
			// further down must use the order's final currency.
			sCurrUnit = oOrder.oMember.get_sProp("CurrUnit");

            // The GetFactor event receives every input of mdGetFactor plus the contract's source
            // order and XML. It may return its own Factor, and a false return stops this order
            // with 0.
            DynamicObject oManualFactor = new DynamicObject();
            oManualFactor.set_Prop("StartDate", dtStartDate);
            oManualFactor.set_Prop("EndDate", dtEndDate);
            oManualFactor.set_Prop("PosType", lPosType);
            oManualFactor.set_Prop("Standard",lStandard);
            oManualFactor.set_Prop("Split", lSplit);
            oManualFactor.set_Prop("Type", lType);
            oManualFactor.set_Prop("StartContract", dtStartContract);
            oManualFactor.set_Prop("EndContract", dtEndContract);
            oManualFactor.set_Prop("ContractID", lContractID);
            oManualFactor.set_Prop("FactorCalcMode", lCalcMode);
            oManualFactor.set_Prop("SourceOrder", lOrderID);
            oManualFactor.set_Prop("XmlOrder", sXmlOrder);

            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Contracts", "GetFactor", "", oManualFactor, ref sErrorMessage))
            {
                oClientInfo.oErrors.bAdd(0, sErrorMessage, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }


            double dblFactor;
            // A script-supplied Factor takes precedence, even when it is 0, because only its
            // existence is checked.
            if (oManualFactor.bPropExists("Factor"))
                dblFactor = oManualFactor.get_dProp("Factor",0);
            else
                dblFactor = mdGetFactor(oClientInfo, dtStartDate, dtEndDate, lPosType, lStandard,
                    lSplit, lType, dtStartContract, dtEndContract,bUsePause);

            // The order is saved with the four-eye principle unless the SalesContracts_NoFinalSave
            // property is set.
            bool bUse4EyePrinciple = true;
            if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesContracts_NoFinalSave", false))
                bUse4EyePrinciple = false;

			// Quantities round up by default. Business rounding is used only for quantity scaling
			// with the SalesContractQuantityRoundModeBusiness property set. Price scaling always
			// rounds in business mode.
			DataTypeFunctions.wfEnumRoundMode enmRoundMode = DataTypeFunctions.wfEnumRoundMode.wfRoundModeUp;
			if (lCalcMode == 0) { //if calculation of change is done by period, use settings

				bool bRoundCalcModeQuantity;
				bRoundCalcModeQuantity = GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesContractQuantityRoundModeBusiness", false);
				if (bRoundCalcModeQuantity)
					enmRoundMode = DataTypeFunctions.wfEnumRoundMode.wfRoundModeBusiness;
			}

            foreach (SalesOrderPos oPos in oOrder.Positions)
            {
                lPosType = oPos.oMember.get_lProp("PosType", 0);
                // Deleted positions are left untouched. All others get a new delivery date, but
                // only product, manual and additional positions are scaled.
                if (oPos.oMember.get_lProp("PosDeleted",0) == 0)
                {

                    if ((lPosType == (int)dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct) ||
                        (lPosType == (int)dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeManual) ||
                        (lPosType == (int)dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeAdditional))
                    {

                        // change positon price
                        if (lCalcMode == 0)
                        { // change quantities 
                            // The quantity is multiplied by the factor and rounded to the
                            // position's QuantityDecimals. For example, 10 units with factor 0.5
                            // become 5, and 3 units with factor 1.5 round up from 4.5 to 5 at zero
                            // decimals.
                            oPos.oMember.set_Prop("Quantity", DataTypeFunctions.gcRound(
                                DataTypeFunctions.gcCCur(oPos.oMember.get_dProp("Quantity", 0.0) * dblFactor), 
                                oPos.oMember.get_lProp("QuantityDecimals", 0), enmRoundMode));

                            // BaseQuantity is recomputed from the new quantity times
                            // UnitConversion so that both stay consistent. Variants get the same
                            // treatment, using the parent position's decimals and conversion.
                            oPos.oMember.set_Prop("BaseQuantity",
                                oPos.oMember.get_cProp("Quantity", Decimal.Zero) * oPos.oMember.get_cProp("UnitConversion", Decimal.Zero));

                            foreach (SalesOrderPosVar oVar in oPos.Variants)
                            {
                                oVar.oMember.set_Prop("Quantity", DataTypeFunctions.gcRound(
                                    DataTypeFunctions.gcCCur(oVar.oMember.get_dProp("Quantity",  0.0)* dblFactor), 
                                    oPos.oMember.get_lProp("QuantityDecimals",0), enmRoundMode));
                                oVar.oMember.set_Prop("BaseQuantity",
                                    oVar.oMember.get_cProp("Quantity", Decimal.Zero) * oPos.oMember.get_cProp("UnitConversion", Decimal.Zero));
                            }
                        }
                        else
                        { // change prices						
                            // The price is scaled through double arithmetic. It is then rounded to
                            // the currency's precision when PriceDecimals is -1, and otherwise to
                            // PriceDecimals places with business rounding.
                            decimal cPrice = oPos.oMember.get_cProp("Price", Decimal.Zero);
                            cPrice = DataTypeFunctions.gcCCur((double)cPrice * dblFactor);

                            if (oPos.oMember.get_lProp("PriceDecimals", 0) == -1)// curr
                                cPrice = Currencies.gcCurrRound(oClientInfo, cPrice, sCurrUnit);
                            else
                                cPrice = DataTypeFunctions.gcRound(cPrice, oPos.oMember.get_lProp("PriceDecimals", 0), 
                                    DataTypeFunctions.wfEnumRoundMode.wfRoundModeBusiness);

                            oPos.oMember.set_Prop("Price", cPrice);
                        }
                    }
                    
                    // The position's previous delivery date is kept in Original_DeliveryDate
                    // before it is overwritten with the order's delivery date.
                    oPos.oMember.set_Prop("Original_DeliveryDate", oPos.oMember.get_dtProp("DeliveryDate",new DateTime(0)));
                    SalesOrderPosMethods.gbSetDeliveryDate(oClientInfo, oOrder, oPos, dtDeliveryDate);
                }
            }

            // The same property object goes on to the CreateOrder events, now carrying the built
            // order, the batch and the factor that was used. Scripts can still change the order
            // before it is saved.
            oManualFactor.set_Prop("Order", oOrder);
            oManualFactor.set_Prop("ContractID", lContractID);
            oManualFactor.set_Prop("BatchIDNew", lBatchIDNew);
            oManualFactor.set_Prop("StartDate", dtStartDate);
            oManualFactor.set_Prop("EndDate", dtEndDate);
            oManualFactor.set_Prop("Factor", dblFactor);
            oManualFactor.set_Prop("FactorCalcMode", lCalcMode);
            oManualFactor.set_Prop("BatchprintID", XmlFunctions.gsGetXMLText(sXmlOrder, "BatchprintID", ""));

            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Contracts", "CreateOrder", "", oManualFactor, ref sErrorMessage))
            {
                oClientInfo.oErrors.bAdd(0, sErrorMessage, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }

            // A rejected order returns -1 before saving, so no result row is logged and a later
            // run will try this interval again.
            if (oManualFactor.get_bProp("RejectOrder", false))
                return -1;

            // The save result message is taken from the order's Message property and written into
            // the result row together with the new ID.
            int lNewOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, bUse4EyePrinciple);
            string sResult = oOrder.oMember.get_sProp("Message", "");

            mLogResult(oClientInfo, lBatchIDNew, lContractID, lNewOrderID, dtStartDate, dtEndDate, sResult);

            // If the after-event fails, the method returns 0 even though the order is already
            // saved and logged. That return also ends the caller's interval loop for this contract
            // order.
            if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "Contracts", "CreateOrder", "", oManualFactor, ref sErrorMessage))
            {
                oClientInfo.oErrors.bAdd(0, sErrorMessage, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }

            return lNewOrderID;
        }

        /// <summary>
        /// Writes one row to tdSalesOrderContractResults. The run start filters on
        /// OrderID&lt;&gt;0, so only rows with a real order move later runs forward; rows written
        /// with OrderID 0 carry error text only.
        /// </summary>
        private static void mLogResult(ClientInfo oClientInfo, int lBatchIDNew, int lContractID, int lNewOrderID, DateTime dtStartDate, DateTime dtEndDate,
            string sErrorText)
        {
            // The primary key is fetched from the record ID service first and inserted explicitly.
            int lNewID = DataTypeFunctions.glCInt(RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderContractResults"));

            string sSQL = "INSERT INTO tdSalesOrderContractResults "
                + "(ContractBatchID, ContractID, OrderID, StartDate, EndDate, ContractResultsID, ErrorText) VALUES ("
                + lBatchIDNew + ", " + lContractID + ", " + lNewOrderID
                + ", " + DataTools.gsDateTime2Sql(dtStartDate) + ", " + DataTools.gsDateTime2Sql(dtEndDate) + ", "
                + lNewID + ", " + DataTools.gsStr2Sql(sErrorText) + ")";

            DataMethods2.glDBExecute(oClientInfo, sSQL);

        }

        /// <summary>
        /// Fills contract placeholders in a text: $1 is the due-date text, $2 and $3 are the
        /// interval start and end, $4 is the contract number, and $5 and $6 are the contract's
        /// stored start and end dates. The database is read only when $4, $5 or $6 actually appear.
        /// </summary>
        private static string msReplaceContractPlaceholders(ClientInfo oClientInfo, string sText, int lContractID, 
            string sDueDate, DateTime dtStartDate, DateTime dtEndDate)
        {
            // $1 is inserted exactly as the txtToDate text arrived, not reformatted like the other
            // dates.
            sText = StringFunctions.Replace(sText, "$1", sDueDate); 
            sText = StringFunctions.Replace(sText, "$2", dtStartDate.ToShortDateString());
	        sText = StringFunctions.Replace(sText, "$3", dtEndDate.ToShortDateString());

            if (StringFunctions.InStr(-1, sText, "$4", true)>0) {
                string sContractNr;
                sContractNr = DataMethods.gsGetDBValue(oClientInfo, "ContractNumber", "tdSalesOrderContracts",
                    "ContractID=" + lContractID.ToString());
                sText = StringFunctions.Replace(sText, "$4", sContractNr);
            }


	        // A stored contract date that is not a valid date is replaced with an empty string
	        // rather than a placeholder value.
	        if (StringFunctions.InStr(-1, sText, "$5", true) > 0) {
                DateTime dtDateVal = DataMethods.gdtGetDBValue(oClientInfo, "StartDate", "tdSalesOrderContracts",
                    "ContractID=" + lContractID.ToString());
		        string sDate = "";
                if (DataTypeFunctions.gbDate(dtDateVal))
                    sDate = dtDateVal.ToShortDateString();

		        sText = StringFunctions.Replace(sText, "$5", sDate);
            }


	        if (StringFunctions.InStr(-1, sText, "$6", true) > 0) {
                DateTime dtDateVal = DataMethods.gdtGetDBValue(oClientInfo, "EndDate", "tdSalesOrderContracts",
                    "ContractID=" + lContractID.ToString());
		        string sDate = "";
                if (DataTypeFunctions.gbDate(dtDateVal))
                    sDate = dtDateVal.ToShortDateString();

		        sText = StringFunctions.Replace(sText, "$6", sDate);
            }

            return sText;
        }
        
        /// <summary>
        /// Works out the multiplier that turns a per-unit position amount into the amount for the
        /// interval. The interval unit and the position unit (PosType 0 to 5, the same order as the
        /// interval types) decide which count is used and what it is divided by. When
        /// SalesContracts_DayInMonth is set, a day-based position (PosType 0) always uses the exact
        /// inclusive day count. An unknown type combination yields 0.
        /// </summary>
        private static Double mdGetFactor(ClientInfo oClientInfo, DateTime dtStartDate, DateTime dtEndDate,
            int lPosType, int lStandard, int lSplit, int lIntervallType, DateTime dtStartContract,
            DateTime dtEndContract, bool bUsePause)
        {
            bool bStartEqual = false;
            bool bEndEqual = false;
            bool bFormular = false;
            double dblFactor = 0;

            // Matching exact dates against the contract bounds tells the first and last part
            // periods apart from full middle intervals.
            if (dtStartDate == dtStartContract) bStartEqual = true;
            if (dtEndDate == dtEndContract) bEndEqual = true;
            // With C# precedence this reads: SplitOrders -1 AND ((StandardIntervall -1 AND start
            // equals contract start) OR end equals contract end OR pause). Without splitting, the
            // formula path is never taken.
            if (lSplit == -1 && lStandard == -1 & bStartEqual | bEndEqual | bUsePause)
                bFormular = true;

            // The formula path, used for part periods, counts days for daily, weekly and monthly
            // intervals. It counts "mm" DateDiff plus 1 for quarterly, half-yearly and yearly
            // intervals.
            if (bFormular)
            {
                int lCount;
                switch (lIntervallType)
                {
                    case 0:
                        // Days are counted inclusively. A 45-day period gives 45/30 = 1.5 for a
                        // monthly position and 45/7 for a weekly one.
                        lCount = DataTypeFunctions.DateDiff("d", dtStartDate, dtEndDate) + 1;

                        switch (lPosType)
                        {
                            case 0:
                                dblFactor = lCount;
                                break;
                            case 1:
                                dblFactor = lCount / 7.0;
                                break;
                            case 2:
                                dblFactor = lCount / 30.0;
                                break;
                            case 3:
                                dblFactor = lCount / 91.0;
                                break;
                            case 4:
                                dblFactor = lCount / 182.0;
                                break;
                            case 5:
                                dblFactor = lCount / 365.0;
                                break;
                        }
                        break;
                    case 1:
                        lCount = DataTypeFunctions.DateDiff("d", dtStartDate, dtEndDate) + 1;

                        switch (lPosType)
                        {
                            case 0:
                                dblFactor = lCount;
                                break;
                            case 1:
                                dblFactor = lCount / 7.0;
                                break;
                            case 2:
                                dblFactor = lCount / 30.0;
                                break;
                            case 3:
                                dblFactor = lCount / 91.0;
                                break;
                            case 4:
                                dblFactor = lCount / 182.0;
                                break;
                            case 5:
                                dblFactor = lCount / 365.0;
                                break;
                        }
                        break;
                    case 2:
                        lCount = DataTypeFunctions.DateDiff("d", dtStartDate, dtEndDate) + 1;

                        switch (lPosType)
                        {
                            case 0:
                                dblFactor = lCount;
                                // For a daily position within one "mm" DateDiff unit, a 31-day
                                // count is capped at 30.
                                if ((DataTypeFunctions.DateDiff("mm", dtStartDate, dtEndDate) == 0) && (dblFactor == 31))
                                    dblFactor = 30;
                                break;
                            case 1:
                                dblFactor = lCount / 7.0;
                                break;
                            // Monthly positions on monthly terms get fixed values instead of
                            // days/30. A period from the 1st up to the day before the same date
                            // next month gives exactly 1, which avoids 31/30 = 1.033. Starting on
                            // the 1st and ending on the 14th or 15th gives 0.5.
                            case 2:
                                dblFactor = lCount / 30.0;
                                // For monthlypayments make a special calculation.
                                if (dtStartDate.Day == 1)
                                {
                                    if (dtEndDate ==
                                        DataTypeFunctions.DateAdd("d", -1,
                                        DataTypeFunctions.DateAdd("m", 1, dtStartDate)))
                                        dblFactor = 1;
                                    else if (dtEndDate.Day == 14 || dtEndDate.Day == 15)
                                        dblFactor = 0.5;
                                }
                                else if (dtStartDate.Day == 15 || dtStartDate.Day == 16)
                                {
                                    // Starting on the 15th or 16th and ending on the last day of
                                    // that month, the day before the 1st of the next month, also
                                    // gives 0.5.
                                    if (dtEndDate == DataTypeFunctions.DateAdd("d", -1,
                                        DataTypeFunctions.DateAdd("m", 1, DataTypeFunctions.DateSerial(dtStartDate.Year, dtStartDate.Month, 1))))
                                        dblFactor = 0.5;
                                }
                                break;
                            case 3:
                                dblFactor = lCount / 91.0;
                                break;
                            case 4:
                                dblFactor = lCount / 182.0;
                                break;
                            case 5:
                                dblFactor = lCount / 365.0;
                                break;
                        }
                        break;
                    case 3:
                        // For quarterly and longer terms, the formula path counts units of the
                        // "mm" DateDiff interval. With a count of 3, a quarterly position (PosType
                        // 3) gets 1, a yearly position (PosType 5) gets 0.25, and a daily one gets
                        // 90.
                        lCount = DataTypeFunctions.DateDiff("mm", dtStartDate, dtEndDate) + 1;

                        switch (lPosType)
                        {
                            case 0:
                                dblFactor = 30 * lCount;
                                break;
                            case 1:
                                dblFactor = 4 * lCount;
                                break;
                            case 2:
                                dblFactor = lCount;
                                break;
                            case 3:
                                dblFactor = lCount / 3.0;
                                break;
                            case 4:
                                dblFactor = lCount / 6.0;
                                break;
                            case 5:
                                dblFactor = lCount / 12.0;
                                break;
                        }
                        break;
                    case 4:
                        lCount = DataTypeFunctions.DateDiff("mm", dtStartDate, dtEndDate) + 1;

                        switch (lPosType)
                        {
                            case 0:
                                dblFactor = 30 * lCount;
                                break;
                            case 1:
                                dblFactor = 4 * lCount;
                                break;
                            case 2:
                                dblFactor = lCount;
                                break;
                            case 3:
                                dblFactor = lCount / 3.0;
                                break;
                            case 4:
                                dblFactor = lCount / 6.0;
                                break;
                            case 5:
                                dblFactor = lCount / 12.0;
                                break;
                        }
                        break;
                    case 5:
                        lCount = DataTypeFunctions.DateDiff("mm", dtStartDate, dtEndDate) + 1;

                        switch (lPosType)
                        {
                            case 0:
                                dblFactor = 30 * lCount;
                                break;
                            case 1:
                                dblFactor = 4 * lCount;
                                break;
                            case 2:
                                dblFactor = lCount;
                                break;
                            case 3:
                                dblFactor = lCount / 3.0;
                                break;
                            case 4:
                                dblFactor = lCount / 6.0;
                                break;
                            case 5:
                                dblFactor = lCount / 12.0;
                                break;
                        }
                        break;
                }

                // For day-based positions with the SalesContracts_DayInMonth property set, the
                // exact inclusive day count replaces whatever the switch produced.
                if ((lPosType == 0) && (GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesContracts_DayInMonth", false)))
                    dblFactor = DataTypeFunctions.DateDiff("d", dtStartDate, dtEndDate) + 1;
            }
            else
            {
                // The full-interval path counts whole units of the term itself and converts them
                // with fixed ratios, such as 7 days or 4 weeks per month, 13 weeks per quarter and
                // 365 days per year.
                int lCount;
                switch (lIntervallType)
                {
                    case 0:
                        lCount = DataTypeFunctions.DateDiff("d", dtStartDate, dtEndDate) + 1;

                        switch (lPosType)
                        {
                            case 0:
                                dblFactor = lCount;
                                break;
                            case 1:
                                dblFactor = lCount / 7.0;
                                break;
                            case 2:
                                dblFactor = lCount / 30.0;
                                break;
                            case 3:
                                dblFactor = lCount / 91.0;
                                break;
                            case 4:
                                dblFactor = lCount / 182.0;
                                break;
                            case 5:
                                dblFactor = lCount / 365.0;
                                break;

                        }
                        break;
                    case 1:
                        // Weekly terms count intervals of the "w" DateDiff interval plus 1. A
                        // daily position then gets 7 per unit and a monthly one gets 1/4 per unit.
                        lCount = DataTypeFunctions.DateDiff("w", dtStartDate, dtEndDate) + 1;

                        switch (lPosType)
                        {
                            case 0:
                                dblFactor = 7 * lCount;
                                break;
                            case 1:
                                dblFactor = lCount;
                                break;
                            case 2:
                                dblFactor = lCount / 4.0;
                                break;
                            case 3:
                                dblFactor = lCount / 13.0;
                                break;
                            case 4:
                                dblFactor = lCount / 26.0;
                                break;
                            case 5:
                                dblFactor = lCount / 52.0;
                                break;
                        }
                        break;
                    case 2:
                        lCount = DataTypeFunctions.DateDiff("mm", dtStartDate, dtEndDate) + 1;

                        switch (lPosType)
                        {
                            case 0:
                                dblFactor = 30 * lCount;
                                break;
                            case 1:
                                dblFactor = 4 * lCount;
                                break;
                            case 2:
                                dblFactor = lCount;
                                break;
                            case 3:
                                dblFactor = lCount / 3.0;
                                break;
                            case 4:
                                dblFactor = lCount / 6.0;
                                break;
                            case 5:
                                dblFactor = lCount / 12.0;
                                break;
                        }
                        break;
                    case 3:
                        // Quarterly terms turn the "mm" count plus 1 into quarters with glCInt. A
                        // count of 3 gives 1 quarter, which a daily position turns into 91 and a
                        // monthly position into 3.
                        lCount = DataTypeFunctions.DateDiff("mm", dtStartDate, dtEndDate) + 1;
                        lCount = DataTypeFunctions.glCInt(lCount / 3.0);
                        switch (lPosType)
                        {
                            case 0:
                                dblFactor = 91 * lCount;
                                break;
                            case 1:
                                dblFactor = 13 * lCount;
                                break;
                            case 2:
                                dblFactor = 3 * lCount;
                                break;
                            case 3:
                                dblFactor = lCount;
                                break;
                            case 4:
                                dblFactor = lCount / 2.0;
                                break;
                            case 5:
                                dblFactor = lCount / 4.0;
                                break;

                        }
                        break;
                    case 4:
                        // Half-yearly terms divide the count by 6 the same way. A count of 6 gives
                        // 1, which a daily position turns into 182 and a quarterly one into 2.
                        lCount = DataTypeFunctions.DateDiff("mm", dtStartDate, dtEndDate) + 1;
                        lCount = DataTypeFunctions.glCInt(lCount / 6.0);
                        switch (lPosType)
                        {
                            case 0:
                                dblFactor = 182 * lCount;
                                break;
                            case 1:
                                dblFactor = 26 * lCount;
                                break;
                            case 2:
                                dblFactor = 6 * lCount;
                                break;
                            case 3:
                                dblFactor = 2 * lCount;
                                break;
                            case 4:
                                dblFactor = lCount;
                                break;
                            case 5:
                                dblFactor = lCount / 2.0;
                                break;

                        }
                        break;
                    case 5:
                        // Yearly terms divide the count by 12. A count of 12 gives 1, which a
                        // daily position turns into 365 and a monthly one into 12.
                        lCount = DataTypeFunctions.DateDiff("mm", dtStartDate, dtEndDate) + 1;
                        lCount = DataTypeFunctions.glCInt(lCount / 12.0);
                        switch (lPosType)
                        {
                            case 0:
                                dblFactor = 365 * lCount;
                                break;
                            case 1:
                                dblFactor = 52 * lCount;
                                break;
                            case 2:
                                dblFactor = 12 * lCount;
                                break;
                            case 3:
                                dblFactor = 4 * lCount;
                                break;
                            case 4:
                                dblFactor = 2 * lCount;
                                break;
                            case 5:
                                dblFactor = lCount;
                                break;
                        }
                        break;
                }
                // The same override as on the formula path: day-based positions use the exact
                // inclusive day count when the property is set.
                if ((lPosType == 0) && (GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesContracts_DayInMonth", false)))
                    dblFactor = DataTypeFunctions.DateDiff("d", dtStartDate, dtEndDate) + 1;
            }


            return dblFactor;
        }
        
        /// <summary>
        /// Returns the first day of the date's quarter. For month 8: (8-1)/3 = 2.33, Fix gives 2,
        /// and 2*3+1 = 7, so the result is the 1st of month 7.
        /// </summary>
        private static DateTime mdtQuarterFirstDay(DateTime datDateIn)
        {
            double dblIndex = (DataTypeFunctions.Month(datDateIn) - 1) / 3.0;
            dblIndex = DataTypeFunctions.Fix(dblIndex);

            return DataTypeFunctions.DateSerial(DataTypeFunctions.Year(datDateIn),
                DataTypeFunctions.glCInt(dblIndex) * 3 + 1, 1);
        }

        /// <summary>
        /// Uses the same quarter index as mdtQuarterFirstDay, then asks DateSerial for day 0 of the
        /// month after the quarter. For month 8 that is month 2*3+4 = 10, whose day 0 gives the
        /// last day of month 9. For month 11 the index is 3, so the month is 13, which carries into
        /// the next year.
        /// </summary>
        private static DateTime mdtQuarterLastDay(DateTime datDateIn)
        {
            double dblIndex = (DataTypeFunctions.Month(datDateIn) - 1) / 3.0;
            dblIndex = DataTypeFunctions.Fix(dblIndex);


            return DataTypeFunctions.DateSerial(DataTypeFunctions.Year(datDateIn),
                DataTypeFunctions.glCInt(dblIndex) * 3 + 4, 0);
        }




    }
}
