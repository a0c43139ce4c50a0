/*
 * Static helpers for sales orders. They format field and variant values as text, derive the next
 * position number, write an order's address and delivery address back to the address tables, and
 * walk the graph of orders linked by references. They also compute credit limit exposure, trim
 * positions to available stock, and find shipment costs to add a shipment position. Most methods
 * work through DataMethods, DataMethods2 and the order's oMember dynamic properties, and raise
 * SysEvents so handlers can cancel, replace results or rewrite SQL fragments.
 * gbFilterPositionsByStock relies on TempStockQuantity written by gbGetPositionStockQuantities,
 * gbAddShipmentPos reaches prices through gbGetShipmentCosts and gbGetShipmentCostsGlobal, and the
 * session cache holds component stock under CombinationStock and an overflow flag under
 * Sales/References.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using Extensions = dorrador.Sys.Data.Extensions;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Sales.Orders {
    /// <summary>
    /// Holds only static members and the nested filter enum. Nothing is stored on instances, so
    /// every call works only on the ClientInfo and order objects passed to it.
    /// </summary>
    public class SalesOrderTools {

        /// <summary>
        /// Turns a field into display text by its declared type. DBNull gives an empty string,
        /// numbers get the #,##0.00 pattern when they have at most two decimals, dates give text
        /// only when valid, and every other type is XML-encoded. Numeric and date text is not
        /// passed through the XML encoder.
        /// </summary>
        public static string gsFormatFieldValue(dorrador.Sys.Data.Field fld) {

            decimal cValue;
            string sValue = "";

            if (DataTypeFunctions.IsDBNull(fld.Value)) {
                sValue = "";
            }
            else if (fld.Type == DataTypeFunctions.wfEnumDataTypes.wfNumeric) {
                cValue = Convert.ToDecimal(fld.Value);
                // The two-decimal pattern is used only when rounding to two places leaves the
                // value unchanged. Example: 1234.5 prints as 1,234.50 with the culture's
                // separators. 1.234 differs from its rounded 1.23, so gsCStr prints the full value
                // instead of cutting digits.
                if (DataTypeFunctions.gcRound(cValue, 2, DataTypeFunctions.wfEnumRoundMode.wfRoundStandard) == cValue) {
                    sValue = StringFunctions.Format(cValue, "#,##0.00");
                }
                else {
                    sValue = DataTypeFunctions.gsCStr(cValue);
                }
            }
            else if (fld.Type == DataTypeFunctions.wfEnumDataTypes.wfDate) {
                // A date field holding something gbDate rejects leaves sValue empty rather than
                // printing the raw content.
                if (DataTypeFunctions.gbDate(fld.Value)) sValue = DataTypeFunctions.gsCStr(fld.Value);
            }
            else {

                // All remaining types, strings included, go through gsXMLEncode so the text can be
                // embedded in XML output.
                sValue = XmlFunctions.gsXMLEncode(DataTypeFunctions.gsCStr(fld.Value));

            }

            return sValue;

        }

        /// <summary>
        /// Same formatting rules as gsFormatFieldValue, but the type is detected from the runtime
        /// value through glGetDataType instead of from a field definition. Booleans get their own
        /// branch.
        /// </summary>
        public static string gsFormatVariantValue(object vntValue) {

            DataTypeFunctions.wfEnumDataTypes lDataType;
            string sValue = "";

            // DBNull returns at once, so glGetDataType is never asked to classify it.
            if (DataTypeFunctions.IsDBNull(vntValue)) return "";

            lDataType = DataTypeFunctions.glGetDataType(vntValue);

            if (lDataType == DataTypeFunctions.wfEnumDataTypes.wfDate) {
                if (DataTypeFunctions.gbDate(vntValue)) {
                    // The value is turned into text and parsed back with gdtCDate before
                    // formatting, so date-typed values print in the one format gsCStr gives a
                    // DateTime. A date-typed value that fails gbDate falls out of the branch chain
                    // and returns the empty initial sValue.
                    return DataTypeFunctions.gsCStr(DataTypeFunctions.gdtCDate(Convert.ToString(vntValue)));
                }
            }
            else if (vntValue is bool)
                return DataTypeFunctions.gsCStr(vntValue);

            else if (lDataType == DataTypeFunctions.wfEnumDataTypes.wfNumeric) {
                // Booleans return just above and never reach this branch. Example: 7 and 7.5 print
                // as 7.00 and 7.50, while 7.125 fails the two-decimal test and keeps all its
                // digits.
                if (DataTypeFunctions.gcRound(Convert.ToDecimal(vntValue), 2, DataTypeFunctions.wfEnumRoundMode.wfRoundStandard) == Convert.ToDecimal(vntValue)) {
                    sValue = StringFunctions.Format(Convert.ToDecimal(vntValue), "#,##0.00");
                }
                else {
                    sValue = DataTypeFunctions.gsCStr(Convert.ToDecimal(vntValue));
                }
            }
            else {

                // Strings and every other type are XML-encoded, as in gsFormatFieldValue.
                sValue = XmlFunctions.gsXMLEncode(DataTypeFunctions.gsCStr(vntValue));

            }
            return sValue;

        }

        /// <summary>
        /// Overload without a client context. No AfterEvent is raised, so the computed number is
        /// returned unchanged.
        /// </summary>
        public static string gsGetNextPositionNumber(string sPrevNumber) {
            return gsGetNextPositionNumber(null, sPrevNumber);
        }

        /// <summary>
        /// Increments the last run of digits in the previous position number and keeps the text
        /// before and after it. Traced examples: 'A5' gives 'A6', '10' gives '11', '10.2a' gives
        /// '10.3a', and 'ab' with no digits gives 'ab1'. Empty input starts at '1'. With a
        /// ClientInfo, AfterEvent handlers may replace the result through the PosNumber property.
        /// </summary>
        public static string gsGetNextPositionNumber(ClientInfo oClientInfo, string sPrevNumber) {

            string sWork;
            int lCounter;
            char cChar;
            bool bIsNum;
            bool bNum = false;

            string sBase = "";
            string sPost = "";
            string sPos = "";

            sWork = sPrevNumber;

            if (sWork.bIsNotNullOrEmpty()) {

                // Walks from the last character to the first, using the 1-based positions of Len
                // and Mid. Trailing non-digits are therefore collected before the digit run is
                // reached.
                for (lCounter = StringFunctions.Len(sWork); lCounter >= 1; lCounter += -1) {

                    cChar = StringFunctions.Mid(sWork, lCounter, 1).ToCharArray()[0];
                    // Character codes 48 to 57 are the digits '0' to '9'.
                    bIsNum = (cChar >= 48) & (cChar <= 57);

                    if (bIsNum) bNum = true;
                    else {
                        // A non-digit met after at least one digit ends the number. Everything up
                        // to and including that character becomes sBase, and the rest of sWork
                        // (digits plus any blanks) is the part to increment. Example: '10.2a'
                        // stops at '.', giving sBase '10.' and sWork '2 '.
                        if (bNum) {
                            sBase = StringFunctions.Left(sWork, lCounter);
                            sWork = StringFunctions.Mid(sWork, lCounter + 1);
                            break;
                        }
                        else {
                            // Non-digits met before any digit form the trailing text. They are
                            // prepended to sPost, which keeps their original order, and replaced
                            // by a blank in sWork, so the string length and the loop positions
                            // stay valid. Example: for 'ab', sPost becomes 'ab' and sWork two
                            // blanks.
                            sPost = Convert.ToString(cChar) + sPost;
                            sWork = StringFunctions.Left(sWork, lCounter - 1) + " " + StringFunctions.Mid(sWork, lCounter + 1);
                        }
                    }

                }

                if ((sWork.bIsNullOrEmpty()) || (StringFunctions.Trim(sWork).bIsNullOrEmpty())) sPos = sPost + "1";
                else sPos = sBase + Convert.ToString(Convert.ToDouble(sWork) + 1) + sPost;

            }
            else {
                sPos = "1";
            }

            // With a client context the result is offered to AfterEvent handlers, which receive
            // PosNumber and PrevNumber and may overwrite PosNumber. The value read back, with an
            // empty default, replaces the computed one.
            if (oClientInfo != null) {
                DynamicObject oDyn = new DynamicObject();
                oDyn.set_Prop("PosNumber", sPos);
                oDyn.set_Prop("PrevNumber", sPrevNumber);
                dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderTools", "GetNextPositionNumber", "", oDyn);
                sPos = oDyn.get_sProp("PosNumber","");

            }
            return sPos;
        }

        /// <summary>
        /// Writes the order's name, street, country, postal code and city back to the order's
        /// address row, and rebuilds Matchcode when Name1 or City changed. The change is recorded
        /// through the change log or directly in ChangeDate/ChangeUser. If the order carries a
        /// delivery name or street, a matching delivery address linked to the address is ensured,
        /// inserting one when none matches. Returns false only when the order has no AddressID.
        /// </summary>
        public static bool gbUpdateAddressBaseData(ClientInfo oClientInfo, SalesOrder oOrder) {

            int lAddressID;
            int lID;

            string sSql;

            bool bNameChanged = false;
            lAddressID = oOrder.oMember.get_lProp("AddressID", 0);

            if (lAddressID == 0) return false;

            DynamicObject m = oOrder.oMember;

            // Prüfen der Änderung von Name1 und Ort
            string sOldName1 = DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdAddresses", "AddressID=" + lAddressID, "");
            // The old Name1 and City are read before the update so a change can be detected. Only
            // these two fields feed Matchcode.
            string sOldCity = DataMethods.gsGetDBValue(oClientInfo, "City", "tdAddresses", "AddressID=" + lAddressID, "");

            // Decides whether the change log records this update, and so which of the two stamping
            // paths below is taken.
            bool bLogChange = dorrador.BusinessTasks.Base.Updates.General.ChangeLogMethods.gbChangeLogWithValues(oClientInfo, 1000);

            // Die Felder nach einem Update nur prüfen, wenn das Änderungsprotokoll aktiv ist.
            Recordset rsAddrOld = null;
            string sUpdateInfo = null;
            string sFieldList = null;

            // Name1 and City are compared as plain strings, so a change in letter case alone also
            // marks Matchcode for rebuilding.
            if (sOldName1 != m.get_sProp("Name1", "") || sOldCity != m.get_sProp("City", "")) bNameChanged = true;

            // The SET list always overwrites these seven fields, even with empty strings when the
            // order holds no value for them.
            sSql = "Name1 = " + DataTools.gsStr2Sql(m.get_sProp("Name1", ""));
            sSql += ",Name2 = " + DataTools.gsStr2Sql(m.get_sProp("Name2", ""));
            sSql += ",Street = " + DataTools.gsStr2Sql(m.get_sProp("Street", ""));
            sSql += ",Street2 = " + DataTools.gsStr2Sql(m.get_sProp("Street2", ""));
            sSql += ",Country = " + DataTools.gsStr2Sql(m.get_sProp("Country", ""));
            sSql += ",PostalCode = " + DataTools.gsStr2Sql(m.get_sProp("PostalCode", ""));
            sSql += ",City = " + DataTools.gsStr2Sql(m.get_sProp("City", ""));

            // Phone number and e-mail are only written when the order has a value, so an empty
            // value on the order never clears what the address already holds.
            if (oOrder.oMember.get_sProp("PhoneNr", "").bIsNotNullOrEmpty()) sSql += ",PhoneNr = " + DataTools.gsStr2Sql(m.get_sProp("PhoneNr", ""));
            if (oOrder.oMember.get_sProp("EMail", "").bIsNotNullOrEmpty()) sSql += ",EMail = " + DataTools.gsStr2Sql(m.get_sProp("EMail", ""));
            // With the change log active, the old row is read first and the change stamp is held
            // back in sUpdateInfo. It is written later, and only if the change log reports an
            // actual difference.
            if (bLogChange) {

                // The same field list is read before and after the update, so both recordsets have
                // matching columns for the comparison.
                sFieldList = "Name1,Name2,Street,Street2,Country,PostalCode,City,PhoneNr,EMail,Matchcode";
                rsAddrOld = DataMethods.grsGetDBRecordset(oClientInfo, sFieldList, "tdAddresses", "AddressID=" + lAddressID, "");
                sUpdateInfo = "ChangeDate=" + DateTime.Now.gs2Sql(true) + ",ChangeUser=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql();
            }
            else {
                // Without the change log, every call stamps ChangeDate and ChangeUser, whether or
                // not a value actually changed.
                sSql += ",ChangeDate = " + DataTools.gsDateTime2Sql(DateTime.Now);
                sSql += ",ChangeUser = " + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
            }

            if (bNameChanged) {
                // Matchcode is Name1, a comma and City, cut to 50 characters. Example: Name1 'A'
                // and City 'B' give 'A,B'.
                sSql += ",Matchcode=" + DataTools.gsStr2Sql(StringFunctions.Left(m.get_sProp("Name1", "") + "," + m.get_sProp("City", ""),50));
            }

            DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", sSql, "AddressID=" + lAddressID);

            // rsAddrOld is only set on the change-log path, so this block runs only there.
            if (rsAddrOld != null) {
                Recordset rsAddrNew = DataMethods.grsGetDBRecordset(oClientInfo, sFieldList, "tdAddresses", "AddressID=" + lAddressID, "");
                if (!rsAddrNew.EOF) {
                    // sFieldList is cleared so gbWriteChangeLogChange can hand back, through the
                    // ref argument, the fields it found changed. A non-empty result is what
                    // triggers the delayed ChangeDate/ChangeUser update.
                    sFieldList = null;
                    dorrador.BusinessTasks.Base.Updates.General.ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "Addresses", lAddressID.ToString(), "", rsAddrOld, rsAddrNew, oClientInfo.oClientProperties.sCurrentUser, ref sFieldList);
                    if (!string.IsNullOrEmpty(sFieldList)) DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", sUpdateInfo, "AddressID=" + lAddressID);
                }
            }

            // The delivery-address block runs when SAName1 or SAStreet1 has a value.
            if (m.get_sProp("SAName1", "").bIsNotNullOrEmpty() || m.get_sProp("SAStreet1", "").bIsNotNullOrEmpty()) {

                // A missing delivery name falls back to Name1. This writes into the order's own
                // member data, so the caller sees the filled value afterwards.
                if (m.get_sProp("SAName1", "").bIsNullOrEmpty()) m.set_Prop("SAName1", m.get_sProp("Name1", ""));
 
                // Looks for an address already linked to this address in tdDeliveryAddresses whose
                // name, street, country, postal code and city all match the order's delivery
                // fields through gsStr2SqlClause. A new address is created only when none exists,
                // so repeated calls don't pile up identical delivery addresses.
                if (!DataMethods.gbDBExists(oClientInfo, "a.AddressID", "tdDeliveryAddresses da INNER JOIN tdAddresses a ON da.DeliveryAddressID=a.AddressID", 
                    " da.AddressID="+lAddressID+" AND a.Name1" + DataTools.gsStr2SqlClause(m.get_sProp("SAName1", "")) + " AND a.Name2" + DataTools.gsStr2SqlClause(m.get_sProp("SAName2", ""))
                    + " AND a.Street" + DataTools.gsStr2SqlClause(m.get_sProp("SAStreet", "")) + " AND a.Street2" + DataTools.gsStr2SqlClause(m.get_sProp("SAStreet2", ""))
                    + " AND a.Country" + DataTools.gsStr2SqlClause(m.get_sProp("SACountry", "")) + " AND a.PostalCode" + DataTools.gsStr2SqlClause(m.get_sProp("SAPostalCode", ""))
                    + " AND a.City" + DataTools.gsStr2SqlClause(m.get_sProp("SACity", ""))
                    )) {
                    
                    // The new address takes the next record ID and a fresh number from
                    // BaseNumberFormat. Its Matchcode joins SAName1 and SACity with a comma and a
                    // blank, cut to 50 characters, and its Language comes from the order.
                    lID = RecordID.glGetNextRecordID(oClientInfo, "tdAddresses");


                    sSql = "INSERT INTO tdAddresses(AddressID,AddressNumber,Matchcode,Name1,Name2,Street,Street2,Country,PostalCode,City,Language,CreationDate,CreationUser) VALUES("
                    + lID + ", " + DataTools.gsStr2Sql(BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Addresses")) + ", " + DataTools.gsStr2Sql(StringFunctions.Left(m.get_sProp("SAName1", "") + ", " + m.get_sProp("SACity", ""), 50)) + ","
                    + DataTools.gsStr2Sql(m.get_sProp("SAName1", "")) + "," + DataTools.gsStr2Sql(m.get_sProp("SAName2", "")) + "," + DataTools.gsStr2Sql(m.get_sProp("SAStreet", ""))
                    + "," + DataTools.gsStr2Sql(m.get_sProp("SAStreet2", "")) + "," + DataTools.gsStr2Sql(m.get_sProp("SACountry", "")) + "," + DataTools.gsStr2Sql(m.get_sProp("SAPostalCode", "")) + ","
                    + DataTools.gsStr2Sql(m.get_sProp("SACity", "")) + "," + DataTools.gsStr2Sql(m.get_sProp("Language", "")) + ","
                    + DataTools.gsDateTime2Sql(DateTime.Now) + "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + ") ";
                    DataMethods2.glDBExecute(oClientInfo, sSql);

                    // The link row ties the order's address (AddressID) to the new address
                    // (DeliveryAddressID), which is the pair the existence check above joins on.
                    sSql = "INSERT INTO tdDeliveryAddresses(AddressID, DeliveryAddressID)  VALUES (" + lAddressID + ", " + lID + ")";
                    DataMethods2.glDBExecute(oClientInfo, sSql);

                }
            }

            // Returns true whenever an AddressID was present, whether or not a delivery address
            // was inserted.
            return  true;

        }

        /// <summary>
        /// Returns the IDs of all orders linked to lOrderID, itself first, as a comma-separated
        /// string built by mGetAllReferenceOrders. An order ID of 0 gives an empty string.
        /// </summary>
        public static string gsGetAllReferenceOrders(ClientInfo oClientInfo, int lOrderID ) {

            string sOrderIDs = "";

            mGetAllReferenceOrders(oClientInfo, lOrderID, ref sOrderIDs);

            return sOrderIDs;

        }

        /// <summary>
        /// Overload without a central transactor, so only the customer's own orders are counted.
        /// </summary>
        public static decimal gcGetCreditLimitValue(ClientInfo oClientInfo, int lCustomerID, int lOrderID ) {
            return gcGetCreditLimitValue(oClientInfo, lCustomerID, lOrderID, 0);
        }

        /// <summary>
        /// Computes the amount counted against a credit limit as three sums: open items from
        /// accounting, open order value from positions not fully settled, and a correction so the
        /// order being edited counts with its unsaved quantities. With the FMS edition, gross sums
        /// of orders not yet transferred to accounting are added as well. Events let handlers
        /// rewrite the tables and WHERE clause of both order queries.
        /// </summary>
        public static decimal gcGetCreditLimitValue(ClientInfo oClientInfo, int lCustomerID, int lOrderID, int lCentralTransactor ) {

            decimal cOpenItemsValue;
            decimal cOrders = 0M;
            decimal cValuation;
            decimal cQuantity;
            decimal cAvailableQuantity = 0M;
            decimal cDeliveryRemoveQuantity;
            decimal cInvoiceRemoveQuantity;
            decimal cQuantityChange = 0M;
            decimal cDeliveryRemoveChange = 0M;
            decimal cInvoiceRemoveChange = 0M;
            decimal cPos;
            decimal cOrderValue = 0M;

            Recordset rs;
            bool bCompleteRemove;
            int lOrderType;
            int lInvoiceRemove;
            bool bOldCalculation = false;

            bool bThisOrder = false;
            SalesOrder oOrder = null;
            // bThisOrder is true only when lOrderID is non-zero and the order loads. oOrder then
            // supplies the in-memory positions that replace stored values below.
            if (lOrderID != 0) {
                oOrder = new SalesOrder();
                if (oOrder.gbLoad(oClientInfo, lOrderID, false)) bThisOrder = true;
            }
            
            // Klassische Offene-Posten
            cOpenItemsValue = DataMethods.gcGetDBValue(oClientInfo, "SUM(SumInvoicedInternal-SumPayedInternal)", "tdOpenItemsDebtMain", "(Completed=0 AND VatNotDue<>3) AND CustomerID=" + lCustomerID, 0M);
            // Endrechnungsanzahlungen
            cOpenItemsValue += DataMethods.gcGetDBValue(oClientInfo, "SUM(-SumPayedInternal)", "tdOpenItemsDebtMain", "VatNotDue=3 AND CustomerID=" + lCustomerID + " AND NOT EXISTS(SELECT OrderPosID FROM tdSalesOrderPos WHERE PrePaymentOPId=tdOpenItemsDebtMain.OpenItemID)", 0M);

            // The two open-item sums just above are always for lCustomerID alone. The first takes
            // invoiced minus paid for items not completed with VatNotDue other than 3. The second
            // subtracts what was paid on VatNotDue=3 items that no sales order position references
            // through PrePaymentOPId. From here on, a central transactor widens the order queries
            // to every order booked under it.
            string sClauseCustomer = "";
            if (lCentralTransactor == 0) sClauseCustomer = "so.CustomerID=" + lCustomerID; else sClauseCustomer = "(so.CustomerID=" + lCustomerID + " OR so.CentralTransactor=" + lCentralTransactor + ")";

            // Berechnungstyp: 0 = alte Berechnung
            bOldCalculation = GeneralProperties.glGetGeneralProperty(oClientInfo, "CreditLimit_CalcType") == 0;

            // Offene Aufträge
            string sTables = "tdSalesOrderPos sop WITH (NOLOCK)  INNER JOIN tdSalesOrders so WITH (NOLOCK) ON sop.OrderID=so.OrderID  INNER JOIN tdSalesOrderMainPos somp WITH (NOLOCK) ON sop.MainPosID=somp.MainPositionID  AND somp.InitialOrderID=so.OrderID";
            // Open positions are those whose main position has State1 or State2 above State3 and
            // is not completed on both flags. The join on InitialOrderID keeps only rows from the
            // order that created the main position, so a main position continued in follow-up
            // orders counts once.
            string sClause = sClauseCustomer + " AND so.Completed=0  AND (somp.State1>somp.State3 OR somp.State2>somp.State3)  AND (somp.Completed2=0 OR somp.Completed1=0)";

            DynamicObject oDyn = new DynamicObject();
            oDyn.set_Prop("CustomerID", lCustomerID);
            oDyn.set_Prop("OrderID", lOrderID);
            oDyn.set_Prop("CentralTransactor", lCentralTransactor);
            oDyn.set_Prop("Tables", sTables);
            oDyn.set_Prop("Clause", sClause);
            // Handlers of the OpenOrders BeforeEvent receive customer, order, central transactor,
            // Tables and Clause, and may rewrite the last two. The values read back are used as
            // they are.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderToolsGetCreditLimit", "OpenOrders","",oDyn);
            sTables = oDyn.get_sProp("Tables","");
            sClause = oDyn.get_sProp("Clause", "");

            // Rows come sorted by booking date and order ID. The sort does not affect the sum.
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "sop.InternalTurnover,somp.State1,somp.State2,somp.State3,sop.TaxKey,sop.BaseQuantity,so.OrderID,sop.OrderPosID, Completed1", sTables, sClause, "", "so.BookingDate,so.OrderID");

            while (!rs.EOF) {

                // Open quantity per row uses State1 under the old calculation when State1 exceeds
                // State2 and Completed1 is 0, otherwise State2. State3 is then subtracted.
                // Example: State1 10, State2 6, State3 2 gives 8 under the old calculation and 4
                // under the new one.
                if ((bOldCalculation && (rs.get_Item("State1").cValue > rs.get_Item("State2").cValue)) && rs.get_Item("Completed1").lValue == 0) cPos = rs.get_Item("State1").cValue;
                else cPos = rs.get_Item("State2").cValue;

                cPos -= rs.get_Item("State3").cValue;

                // A zero or negative open quantity adds nothing to the sum.
                if (cPos > 0M) {
                    // For the order being checked, price and quantity come from the loaded
                    // position with the same OrderPosID, so unsaved edits count. If no loaded
                    // position matches, the valuation stays 0.
                    if ((rs.get_Item("OrderID").lValue == lOrderID) & bThisOrder) {
                        cValuation = 0;
                        foreach (SalesOrderPos p in oOrder.Positions) {
                            if (p.oMember.get_lProp("OrderPosID", 0) == rs.get_Item("OrderPosID").lValue) {
                                cValuation = p.oMember.get_cProp("InternalTurnover", 0M);
                                cAvailableQuantity = p.oMember.get_cProp("BaseQuantity", 0M);
                                break;
                            }
                        }
                    }
                    else {
                        cValuation = rs.get_Item("InternalTurnover").cValue;
                        cAvailableQuantity = rs.get_Item("BaseQuantity").cValue;
                    }

                    // A base quantity of 0 is treated as 1 to avoid dividing by zero.
                    if (cAvailableQuantity == 0) cAvailableQuantity = 1;
                    // The open quantity is valued as its share of the position's InternalTurnover,
                    // then tax from Tax.gcGetTaxValue2 for its tax key is added. Example:
                    // InternalTurnover 100 for BaseQuantity 10 with 4 open gives 40 before tax.
                    cPos = (cValuation * cPos) / cAvailableQuantity;
                    cPos += Tax.gcGetTaxValue2(oClientInfo, rs.get_Item("TaxKey").lValue, cPos, true);

                }
                else cPos = 0;

                cOrderValue += cPos;
                rs.MoveNext();
            }

            rs.Close();

            // Second part: for the order being edited, works out how far its unsaved changes move
            // the main-position counters, guided by the order type's StateOutput.
            if (lOrderID != 0) {
            // Wenn ein Auftrag vorliegt, dann diesen Auftrag neu berechnen...
                if (bThisOrder) {
                
                    lOrderType = oOrder.oMember.get_lProp("OrderType", 0);
                    // StateOutput is read as a signed bit set. In its absolute value, bit 1
                    // selects the State1 change, bit 2 the State2 change and bit 4 the State3
                    // change, and the sign gives the direction of each change.
                    lInvoiceRemove = DataMethods.glGetDBValue(oClientInfo, "StateOutput", "tdSalesOrderTypes", "OrderType=" + lOrderType, 0);

                    foreach (SalesOrderPos o in oOrder.Positions) {
                        // Only product and calculation-item positions affect the counters.
                        if (((o.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct)) | ((o.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeCalcItem))) {

                            rs =DataMethods.grsGetDBRecordset(oClientInfo, "State1,State2,State3,Completed1,Completed2", "tdSalesOrderMainPos", "MainPositionID=" +
                                o.oMember.get_lProp("MainPosID", 0), "");
                            // A missing main position is treated as all counters at zero and not
                            // completed.
                            if (rs.EOF) {
                                cQuantity = 0;
                                cDeliveryRemoveQuantity = 0;
                                cInvoiceRemoveQuantity = 0;
                                bCompleteRemove = false;
                            }
                            else {
                                cQuantity = rs.get_Item("State1").cValue;
                                cDeliveryRemoveQuantity = rs.get_Item("State2").cValue;
                                cInvoiceRemoveQuantity = rs.get_Item("State3").cValue;
                                bCompleteRemove = rs.get_Item("Completed1").bValue && rs.get_Item("Completed2").bValue;
                            }

                            rs.Close();

                            // The change per position is BaseQuantity minus MainPosQuantity, or
                            // minus MainPosQuantity for a deleted position, times the sign.
                            // Example: StateOutput 2, BaseQuantity 5, MainPosQuantity 3 gives a
                            // State2 change of +2 and leaves the other changes as they were.
                            // Deleting that position instead gives -3.
                            if ((Convert.ToInt32(DataTypeFunctions.Abs(lInvoiceRemove)) & 1) != 0) {

                                if (o.oMember.get_bProp("PosDeleted", false)) cQuantityChange = Math.Sign(lInvoiceRemove) * -(o.oMember.get_cProp("MainPosQuantity", 0M));
                                else cQuantityChange = Math.Sign(lInvoiceRemove) * (o.oMember.get_cProp("BaseQuantity", 0M) - o.oMember.get_cProp("MainPosQuantity", 0M));
                            }

                            if ((Convert.ToInt32(DataTypeFunctions.Abs(lInvoiceRemove)) & 2) != 0) {
                                
                                if (o.oMember.get_bProp("PosDeleted", false) ) cDeliveryRemoveChange = Math.Sign(lInvoiceRemove) * -(o.oMember.get_cProp("MainPosQuantity", 0M));
                                else cDeliveryRemoveChange = Math.Sign(lInvoiceRemove) * (o.oMember.get_cProp("BaseQuantity", 0M) - o.oMember.get_cProp("MainPosQuantity", 0M));
                            }

                            if ((Convert.ToInt32(DataTypeFunctions.Abs(lInvoiceRemove)) & 4) != 0) {
                            
                                if (o.oMember.get_bProp("PosDeleted", false) ) cInvoiceRemoveChange = Math.Sign(lInvoiceRemove) * -(o.oMember.get_cProp("MainPosQuantity", 0M));
                                else cInvoiceRemoveChange = Math.Sign(lInvoiceRemove) * (o.oMember.get_cProp("BaseQuantity", 0M) - o.oMember.get_cProp("MainPosQuantity", 0M));
                            }

                            // cPos ends as the quantity to be valued and stays 0 when none of the
                            // branches applies.
                            cPos = 0M;
                            if (cInvoiceRemoveChange != 0M) {
                                // Equal State2 and State3 changes: the new calculation takes the
                                // whole change. The old one takes only the amount by which the
                                // State2 total after the change exceeds the State1 total after the
                                // change. Example: change 2, State2 9, State1 10 and no State1
                                // change give 1 under the old calculation and 2 under the new.
                                if (cDeliveryRemoveChange == cInvoiceRemoveChange) {
                                    if (bOldCalculation) {
                                        if (cDeliveryRemoveChange + cDeliveryRemoveQuantity > cQuantityChange + cQuantity) cPos = cDeliveryRemoveChange + cDeliveryRemoveQuantity - (cQuantityChange + cQuantity);
                                    }
                                    else
                                        cPos = cDeliveryRemoveChange;
                                }
                                else {

                                    // When the State3 change differs, the part of the new State3
                                    // total above the new State2 total counts, less the old State3
                                    // value, floored at 0. Example: a State3 change of 5 on State3
                                    // 0, with State2 2 and no State2 change, gives 5 - 2 - 0 = 3.
                                    if (cInvoiceRemoveChange + cInvoiceRemoveQuantity > cDeliveryRemoveChange + cDeliveryRemoveQuantity) {
                                        cPos = cInvoiceRemoveChange + cInvoiceRemoveQuantity - (cDeliveryRemoveChange + cDeliveryRemoveQuantity);
                                        cPos -= cInvoiceRemoveQuantity;
                                        if (cPos < 0M)    cPos = 0M;
                                    }
                                }
                            }
                            else if (cDeliveryRemoveChange != 0M) {
                                // Only a State2 change: the same rule as the equal-change case
                                // above.
                                if (bOldCalculation) {
                                    if (cDeliveryRemoveChange + cDeliveryRemoveQuantity > cQuantityChange + cQuantity) cPos = cDeliveryRemoveChange + cDeliveryRemoveQuantity - (cQuantityChange + cQuantity);
                                }
                                else
                                    cPos = cDeliveryRemoveChange;
                            }
                            else if (cQuantityChange != 0M) {
                                // Only a State1 change: counted only under the old calculation.
                                if (bOldCalculation) cPos = cQuantityChange;
                            }

                            // The quantity is valued at InternalTurnover per BaseQuantity of the
                            // loaded position, with 0 treated as 1. Tax is then added and the
                            // result collected in cOrders.
                            if (cPos != 0M) {
                                cValuation = o.oMember.get_cProp("BaseQuantity", 0M);
                                if (cValuation == 0) cValuation = 1;
                                cPos = (o.oMember.get_cProp("InternalTurnover", 0M) * cPos) / cValuation;
                                cPos += Tax.gcGetTaxValue2(oClientInfo, o.oMember.get_lProp("TaxKey", 0), cPos, true);
                                cOrders += cPos;
                            }

                        }

                    }
                }
                
            }

            // Aus WWS2048 Offene-Posten ermitteln wenn FMS aktive - Quelle: Auftrag
            bool bNot2048CreditLimit = GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_ForceOpenItems_FMS");            
            // The third part applies only with the FMS edition and when Sales_ForceOpenItems_FMS
            // is off.
            if ((Sys.Permissions.Editions.gbCheckDBEditions(oClientInfo, "FMS") && !bNot2048CreditLimit)) {

                bool bHideNotTransferedOrders = GeneralProperties.gbGetGeneralProperty(oClientInfo, "CreditLimitHideNotTransferedOrders");

                    // Uses the non-short-circuit '&', so both operands are evaluated. The
                    // division's CreateOpenItemsWithoutFMSTransfer setting and
                    // CreditLimitHideNotTransferedOrders must both be off.
                    if (!DataMethods.gbGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='CreateOpenItemsWithoutFMSTransfer' AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, false) & (!bHideNotTransferedOrders)) {

                    decimal cNotTransferedOrderValue;

                    // The start date is optional. When the property holds no valid date, no lower
                    // bound on OrderDate is added below.
                    DateTime dtOrderFMSStart = DataTypeFunctions.gdtCDate(GeneralProperties.gsGetGeneralProperty(oClientInfo, "CreditLimitNotTransferedOrdersStartDate"));


                    // Selects the customer's or transactor's orders whose type has Fincancials
                    // below 0 and which have no tdTransferAccounting row with ItemType 1 and
                    // TransferStatus 1. OrderState must be above 0.
                    string sClauseOpenFMSOrders= sClauseCustomer + " AND sot.Fincancials<0 AND NOT EXISTS(SELECT * FROM tdTransferAccounting WHERE ItemType=1 AND ItemID=so.OrderID AND TransferStatus=1)";

                    sClauseOpenFMSOrders = sClauseOpenFMSOrders.gsClauseAnd( "so.OrderState>0" );
        
                    if (DataTypeFunctions.gbDate(dtOrderFMSStart)) sClauseOpenFMSOrders = sClauseOpenFMSOrders.gsClauseAnd( "so.OrderDate>="+dtOrderFMSStart.gs2Sql() );

                    sTables = "tdSalesOrders so  INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType";

                    oDyn = new DynamicObject();
                    oDyn.set_Prop("CustomerID", lCustomerID);
                    oDyn.set_Prop("OrderID", lOrderID);
                    oDyn.set_Prop("CentralTransactor", lCentralTransactor);
                    oDyn.set_Prop("Tables", sTables);
                    oDyn.set_Prop("Clause", sClauseOpenFMSOrders);
                    // Handlers of the OrdersWithoutFMSTransfer BeforeEvent may rewrite Tables and
                    // Clause for this query, as for the open-orders query.
                    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderToolsGetCreditLimit", "OrdersWithoutFMSTransfer", "", oDyn);
                    sTables = oDyn.get_sProp("Tables", "");
                    sClauseOpenFMSOrders = oDyn.get_sProp("Clause", "");

                    rs = DataMethods.grsGetDBRecordset(oClientInfo,"so.OrderNumber, so.OrderID, so.Matchcode, so.OrderSumGross, so.CurrUnit, so.CurrRate, so.BookingDate", 
                        sTables, sClauseOpenFMSOrders, "", "so.BookingDate,so.OrderID");

                    // Each order's gross sum is converted through Currencies.gcCurrConvert with
                    // its booking date, currency unit and rate, then added to cOrderValue.
                    while (!rs.EOF) {
                        // Offene Rechnung ohne FMS-Transfer
                        cNotTransferedOrderValue = Currencies.gcCurrConvert(oClientInfo, rs.get_Item("OrderSumGross").cValue, rs.get_Item("BookingDate").dtValue, rs.get_Item("CurrUnit").sValue, rs.get_Item("CurrRate").dValue, "", 0, true);
                        cOrderValue += cNotTransferedOrderValue;
                        rs.MoveNext();
                    }

                    rs.Close();
                    // For the order being checked, its stored gross sum is taken out again and the
                    // loaded order's gross sum added, so the check during entry sees the current
                    // amount. This second query uses the fixed table list, but the clause as
                    // handlers left it.
                    if( lOrderID!=0 ) {
                        sClauseOpenFMSOrders = sClauseOpenFMSOrders.gsClauseAnd( "so.OrderID="+lOrderID );
                        rs = DataMethods.grsGetDBRecordset(oClientInfo, "so.OrderNumber, so.OrderID, so.Matchcode, so.OrderSumGross, so.CurrUnit, so.CurrRate, so.BookingDate", 
                            "tdSalesOrders so  INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType", sClauseOpenFMSOrders, "");
                        if (!rs.EOF) {
                            // Offene Rechnung ohne FMS-Transfer
                            cNotTransferedOrderValue = Currencies.gcCurrConvert(oClientInfo, rs.get_Item("OrderSumGross").cValue, rs.get_Item("BookingDate").dtValue, rs.get_Item("CurrUnit").sValue, rs.get_Item("CurrRate").dValue, "", 0, true);
                            cOrderValue -= cNotTransferedOrderValue;
                            // Diesen Beleg wieder reinrechnen wegen Vergleich in Beleberfassung
                            cNotTransferedOrderValue = Currencies.gcCurrConvert(oClientInfo, oOrder.oMember.get_cProp("OrderSumGross", 0M), oOrder.oMember.get_dtProp("BookingDate", new DateTime(0)), oOrder.oMember.get_sProp("CurrUnit", ""), oOrder.oMember.get_dProp("CurrRate", 0), "", 0, true);
                            cOrderValue += cNotTransferedOrderValue;
                        }
                    }

                }

            }

            // Example: open items 500, order corrections 50 and open order value 300 give 850.
            return cOpenItemsValue + cOrders + cOrderValue;
        }

        /// <summary>
        /// Decides whether a customer, and the central transactor above it, stay within their
        /// credit limits. A BeforeEvent handler may answer instead by setting Checked, Limit, Value
        /// and Result. Otherwise a limit of 0 means no check, and the first exceeded limit returns
        /// false with cLimit and cValue holding the failing pair. On true they hold the last values
        /// read.
        /// </summary>
        public static bool gbCheckCreditLimit(ClientInfo oClientInfo, int lCustomerID, int lOrderID, ref decimal cLimit, ref decimal cValue ) {


            DynamicObject oDyn = new DynamicObject();
            oDyn.set_Prop("CustomerID", lCustomerID);
            oDyn.set_Prop("OrderID", lOrderID);

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderTools", "CheckCreditLimit","",oDyn);

            if (oDyn.get_bProp("Checked", false)) {
                cLimit = oDyn.get_cProp("Limit", 0M);
                cValue = oDyn.get_cProp("Value", 0M);
                return oDyn.get_bProp("Result", false);
            }
            else {
                // Both outputs start at 0, so a customer without a limit and without a transactor
                // reports zeros.
                cLimit = 0M;
                cValue = 0M;
                cLimit = DataMethods.gcGetDBValue(oClientInfo, "CreditLimit", "tdCustomers", "CustomerID=" + lCustomerID, 0M);
                // Example: CreditLimit 1000 and a computed value of 1200 return false at once, and
                // the transactor is not checked.
                if (cLimit != 0M) {
                    cValue = gcGetCreditLimitValue(oClientInfo, lCustomerID, lOrderID);
                    if (cValue > cLimit) return false;
                }

                int lCentralTransactor;
                // The transactor comes from the order when an order ID is given, otherwise from
                // the customer record.
                if (lOrderID != 0)
                    lCentralTransactor = DataMethods.glGetDBValue(oClientInfo, "CentralTransactor", "tdSalesOrders", "OrderID=" + lOrderID, 0);
                else
                    lCentralTransactor = DataMethods.glGetDBValue(oClientInfo, "CentralTransactor", "tdCustomers", "CustomerID=" + lCustomerID, 0);

                if (lCentralTransactor != 0) {
                    // A transactor counts only when its TakeOpenItems flag is set. Otherwise the
                    // transactor check is skipped.
                    bool bTakeOpenItems = DataMethods.gbGetDBValue(oClientInfo, "TakeOpenItems", "tdCentralTransactors", "TransactorID=" + lCentralTransactor, false);
                    if (!bTakeOpenItems) lCentralTransactor = 0;
                }

                if (lCentralTransactor != 0) {
                    // The transactor's limit is the CreditLimit of its TransactorCustomerID. Its
                    // value is computed for that customer with all orders under the transactor
                    // included.
                    int lCentralCustomerID = DataMethods.glGetDBValue(oClientInfo, "TransactorCustomerID", "tdCentralTransactors", "TransactorID=" + lCentralTransactor, 0);
                    cLimit = DataMethods.gcGetDBValue(oClientInfo, "CreditLimit", "tdCustomers", "CustomerID=" + lCentralCustomerID, 0M);
                    if (cLimit != 0M) {
                        cValue = gcGetCreditLimitValue(oClientInfo, lCentralCustomerID, lOrderID, lCentralTransactor);
                        if (cValue > cLimit) return false;
                    }
                }


                return true;
            }


        }

        /// <summary>
        /// true filters with wfFullQuantity and false with wfPartQuantity. wfPartQuantityKeep0 is
        /// only reachable through the enum overload.
        /// </summary>
        public static bool gbFilterPositionsByStock(ClientInfo oClientInfo, SalesOrder oOrder, bool bComplete) {
            if (bComplete) return gbFilterPositionsByStock(oClientInfo, oOrder, wfEnumPositionFilterMethod.wfFullQuantity);
            else return gbFilterPositionsByStock(oClientInfo, oOrder, wfEnumPositionFilterMethod.wfPartQuantity);
        }

        /// <summary>
        /// Trims an order's positions to available stock. gbGetPositionStockQuantities runs first
        /// and leaves TempStockQuantity on each position, -1 meaning no figure, and only positions
        /// with a figure are touched. Nothing is removed from the collection: removal is marked
        /// through PosDeleted, and tmpRemove -1 lets the second pass drop dependent text positions
        /// too. Always returns true.
        /// </summary>
        public static bool gbFilterPositionsByStock(ClientInfo oClientInfo, SalesOrder oOrder, wfEnumPositionFilterMethod lMethod) {

            decimal cStockQuantity;
            decimal cVariantQuantity;
            decimal cBaseQuantity;
            decimal cUnitConversion;

            int lVariantID;
            int lMaxPos;
            int lPos;
            int lCompCounter;

            bool bDelete;

            gbGetPositionStockQuantities(oClientInfo, oOrder);

            foreach (SalesOrderPos p in oOrder.Positions) {

                // tmpRemove is reset on every position so marks from an earlier run don't leak
                // into the second pass.
                p.oMember.set_Prop("tmpRemove", 0);

                cStockQuantity = p.oMember.get_cProp("TempStockQuantity", -1M);

                if (cStockQuantity > -1M) {

                    // wfFullQuantity: a position needing more than the stock is dropped whole.
                    if (lMethod == wfEnumPositionFilterMethod.wfFullQuantity) {

                        if (p.oMember.get_cProp("BaseQuantity", 0M) > cStockQuantity) {
                            p.oMember.set_Prop("PosDeleted", true);
                            p.oMember.set_Prop("tmpRemove", -1);
                        }
                    }
                    else if (cStockQuantity == 0M && lMethod == wfEnumPositionFilterMethod.wfPartQuantity) {
                        // wfPartQuantity with no stock at all drops the position.
                        p.oMember.set_Prop("PosDeleted", true);
                        p.oMember.set_Prop("tmpRemove", -1);

                    }
                    else {

                        // wfPartQuantity with some stock, and wfPartQuantityKeep0 with any stock
                        // including 0, cut BaseQuantity down to the stock instead of deleting.
                        // With Keep0 and no stock, the position stays with BaseQuantity 0.
                        if (p.oMember.get_cProp("BaseQuantity", 0M) > cStockQuantity) {

                            p.oMember.set_Prop("BaseQuantity", cStockQuantity);

                            cBaseQuantity = cStockQuantity;

                            // Quantity stays in the sales unit: BaseQuantity divided by
                            // UnitConversion, where 0 and 1 both mean no conversion. Example:
                            // stock 12 with UnitConversion 6 gives BaseQuantity 12 and Quantity 2.
                            cUnitConversion = p.oMember.get_cProp("UnitConversion", 0M);
                            if (cUnitConversion == 0 || cUnitConversion == 1) {
                            }
                            else {
                                cStockQuantity /= cUnitConversion;
                            }


                            p.oMember.set_Prop("Quantity", cStockQuantity);



                            // When all variants share one main variant, the position-level figure
                            // applies, so the first variant takes the same quantities.
                            lVariantID = mlGetVariantID(oClientInfo, p);

                            // mlGetVariantID returns non-zero only when the position has variants,
                            // so Variants[0] exists here.
                            if (lVariantID != 0) {
                                SalesOrderPosVar v = ((SalesOrderPosVar)p.Variants[0]);

                                v.oMember.set_Prop("Quantity", cStockQuantity);
                                v.oMember.set_Prop("BaseQuantity", cBaseQuantity);
                            }
                            else if ( p.Variants.Count() > 0 ) {

                                // Mixed variants each take their own TempStockQuantity, already
                                // capped at the variant's BaseQuantity by
                                // gbGetPositionStockQuantities. Variants without a figure keep
                                // their quantities.
                                foreach (SalesOrderPosVar vv in p.Variants) {

                                    cVariantQuantity = vv.oMember.get_cProp("TempStockQuantity", -1M);

                                    if (cVariantQuantity > -1M) {

                                        cBaseQuantity = cVariantQuantity;
                                        if (cUnitConversion == 0 || cUnitConversion == 1) {
                                        }
                                        else {
                                            cVariantQuantity /= cUnitConversion;
                                        }

                                        vv.oMember.set_Prop("Quantity", cVariantQuantity);
                                        vv.oMember.set_Prop("BaseQuantity", cBaseQuantity);
                                    }

                                }

                                // Varianten entfernen, wenn die Menge gleich 0 ist
                                lCompCounter = p.Variants.Count();
                                // Removal runs from the last index down, so earlier indices stay
                                // valid after each Remove.
                                for (lMaxPos = (lCompCounter - 1); lMaxPos >= 0; lMaxPos += -1) {
                                    SalesOrderPosVar vvvv = ((SalesOrderPosVar)p.Variants[lMaxPos]);
                                    if (vvvv.oMember.get_cProp("Quantity", 0M) == 0) p.Variants.Remove(lMaxPos);
                                }
                            }


                        }
                    }
                }
            }



            // Second pass in position order. bDelete tells whether the previous position is marked
            // for removal.
            bDelete = false;
            bool bWasShipmentPos = false;
            lMaxPos = oOrder.Positions.lCount() - 1;
            for (lPos = 0; lPos <= lMaxPos; lPos++) {
                SalesOrderPos p = oOrder.Positions[lPos];
                // A text position with DiscountCalcType wfSalesDiscountPosPercentNeg directly
                // after a removed position is removed as well.
                if (bDelete) {
                    if (p.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText) {
                        if (p.oMember.get_lProp("DiscountCalcType", 0) == (int)PublicEnums.wfEnumSalesDiscountCalctypes.wfSalesDiscountPosPercentNeg) {
                            // R4406 Minuspositionen mit SP_KEEP löschen
                            p.oMember.set_Prop("tmpRemove", -1);
                            p.oMember.set_Prop("PosDeleted", true);

                        }

                    }
                }

                // R3368 b) buchhalterische "Drittposition" entfernen
                if (bDelete & bWasShipmentPos && p.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText) {
                    // A text position is also removed when the previous position is removed and
                    // the last kept position before it was a text position. Example: kept text,
                    // removed product, text: the third one goes too.
                    p.oMember.set_Prop("tmpRemove", -1);
                    p.oMember.set_Prop("PosDeleted", true);
                }
                // bDelete follows the mark of the position just handled. A removed text position
                // therefore lets the next text position be removed too, so a run of text positions
                // after a removed one goes together.
                bDelete = p.oMember.get_bProp("tmpRemove", false);
                // bWasShipmentPos only follows kept positions, so it still describes the last kept
                // one while removed positions are passed over.
                if (!bDelete)
                    bWasShipmentPos = p.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText;
            }


            return true;

        }

        /// <summary>
        /// Writes TempStockQuantity on each position, and on variants when figures are per variant,
        /// for gbFilterPositionsByStock to read; -1 means no figure. Stock products get warehouse
        /// stock less optionally locked stock and less reservations. Combination products get the
        /// number of sets their components allow. Always returns true.
        /// </summary>
        public static bool gbGetPositionStockQuantities(ClientInfo oClientInfo, SalesOrder oOrder) {

            decimal cStockQuantity;
            int lProductID;
            int lVariantID;
            int lMainVariantID;
            int lDivisionNr;
            int lPosType;
            int lProductType;

            bool bIsStock;
            bool bIsCombination;
            bool bOK;

            lDivisionNr = oOrder.oMember.get_lProp("DivisionNr", 0);

            foreach (SalesOrderPos p in oOrder.Positions) {

                // Every position starts at -1, so text and other non-product positions keep it.
                p.oMember.set_Prop("TempStockQuantity", -1);

                lPosType = p.oMember.get_lProp("PosType", 0);

                if (lPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct) {

                    lProductID = p.oMember.get_lProp("ProductID", 0);
                    lProductType = p.oMember.get_lProp("ProductType", 0);
                    lVariantID = 0;

                    // The product type decides the path: IsStock for stocked products,
                    // IsCombination for component sets, and neither leaves -1.
                    bIsStock = DataMethods.gbGetDBValue(oClientInfo, "IsStock", "tdProductTypes", "ProductTypeID=" + lProductType, false);
                    if (bIsStock) {
                        // A single shared main variant narrows the stock query to that variant.
                        // Otherwise VariantID 0 is queried.
                        lVariantID = mlGetVariantID(oClientInfo, p);

                        // Aktuellen Lagerbestand zur Variante ermitteln
                        cStockQuantity = DataMethods.gcGetDBValue(oClientInfo, "Stock", "tdProductStockInfo", "DivisionNr=" + lDivisionNr + " AND ProductID=" + lProductID + " AND VariantID=" + lVariantID, 0M);

                        // With SalesShowStockWithoutLocked set, the quantity returned by
                        // gcGetWarehouseStockNoDispo is subtracted.
                        if (dorrador.Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesShowStockWithoutLocked", 0) != 0)
                            cStockQuantity -= dorrador.BusinessTasks.Stock.StockMain.StockProductInfo.gcGetWarehouseStockNoDispo(oClientInfo, lProductID, lVariantID, lDivisionNr);

                        lMainVariantID = 0;
                        if (lVariantID != 0)
                            lMainVariantID = dorrador.BusinessTasks.Stock.StockVariants.StockVariant.glGetMainVariantID(oClientInfo, lProductID, lVariantID);

                        // Reserved quantity for the product and main variant is subtracted, less
                        // reservations of type 3150 held for this position's MainPosID. Example:
                        // 10 in stock and 4 reserved, 3 of them for this MainPosID, gives 10 - (4
                        // - 3) = 9.
                        decimal cAssignedInWarehouse = dorrador.BusinessTasks.Stock.StockReservation.ReservationFunctions.gcAssignedQuantity(oClientInfo, lProductID, lMainVariantID, 0, 0, true, false);

                        if (cAssignedInWarehouse > 0M) {
                            // mit ReservationType = 3150 und OriginalID
                            cAssignedInWarehouse -= dorrador.BusinessTasks.Stock.StockReservation.ReservationFunctions.gcAssignedQuantity(oClientInfo, lProductID, lMainVariantID, 3150, p.oMember.get_lProp("MainPosID", 0), true, false);
                        }
                        cStockQuantity -= cAssignedInWarehouse;

                        // Negative results are clamped to 0.
                        if (cStockQuantity < 0M) cStockQuantity = 0M;

                        p.oMember.set_Prop("TempStockQuantity", cStockQuantity);

                    }
                    else {

                        bIsCombination = DataMethods.gbGetDBValue(oClientInfo, "IsCombination", "tdProductTypes", "ProductTypeID=" + lProductType, false);

                        if (bIsCombination) {
                            cStockQuantity = 0M;
                            // gbGetCombinationsStock is called without reservation hiding. When it
                            // refuses an oversized set it returns 0, which becomes the figure.
                            gbGetCombinationsStock(oClientInfo, oOrder, p, ref cStockQuantity, false);

                            if (cStockQuantity < 0M) cStockQuantity = 0M;

                            p.oMember.set_Prop("TempStockQuantity", cStockQuantity);

                        }
                    }

                    bOK = false;
                    // With no common main variant, the figure is rebuilt per variant. A position
                    // without variants runs no loop and keeps its own figure.
                    if (lVariantID == 0 & bIsStock) {

                        decimal cNewStockQty;
                        cNewStockQty = 0M;
                        // R2457: Summe der Varianten vom Bestand bestimmen, wenn am Hauptprodukt keine Varianten vorhanden sind
                        foreach (SalesOrderPosVar pv in p.Variants) {
                            pv.oMember.set_Prop("TempStockQuantity", -1);

                            // Each variant's stock is read for its main variant. Variants without
                            // one get no figure and add nothing.
                            lVariantID = SalesOrderPosVarTools.glGetMainVariantID(oClientInfo, lProductID, pv.oMember.get_lProp("VariantID", 0));
                            if (lVariantID != 0) {
                                // variantenscharfer Bestand
                                cStockQuantity = DataMethods.gcGetDBValue(oClientInfo, "Stock", "tdProductStockInfo", "DivisionNr=" + lDivisionNr + " AND ProductID=" + lProductID + " AND VariantID=" + lVariantID, 0M);
                                if (dorrador.Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesShowStockWithoutLocked", 0) != 0)
                                    cStockQuantity -= dorrador.BusinessTasks.Stock.StockMain.StockProductInfo.gcGetWarehouseStockNoDispo(oClientInfo, lProductID, lVariantID, lDivisionNr);

                                // Stock is clamped to 0, then capped at the variant's BaseQuantity
                                // so the sum counts only what each variant can use. Example:
                                // variants needing 3 and 5 with stock 10 and 2 give 3 + 2 = 5.
                                if (cStockQuantity < 0M) cStockQuantity = 0M;
                                // Nur ausreichenden Lagerbestand in die Menge umrechnen
                                if (cStockQuantity > pv.oMember.get_cProp("BaseQuantity", 0M)) cStockQuantity = pv.oMember.get_cProp("BaseQuantity", 0M);

                                pv.oMember.set_Prop("TempStockQuantity", cStockQuantity);
                                cNewStockQty += cStockQuantity;
                                bOK = true;
                            }

                        }

                        // The position figure is replaced by the variant sum only when at least
                        // one variant had a main variant.
                        if (bOK) p.oMember.set_Prop("TempStockQuantity", cNewStockQty);


                    }

                }

            }

            return true;
        }

        /// <summary>
        /// Works out how many sets of a combination position component stock allows. Components are
        /// flattened to per-set quantities, each stocked one allows its stock divided by that
        /// quantity, and the smallest is returned in cStock, rounded down to the position's
        /// quantity decimals. Non-stocked components and zero quantities impose no limit. Returns
        /// false with 0 when there are more distinct components than allowed.
        /// </summary>
        public static bool gbGetCombinationsStock(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos, ref decimal cStock, bool bHideReservationStock ) {

            DynamicObject oDyn = new DynamicObject();
            DynamicObjectProperty oProp;
            int lCompCounter;
            int lPropID;
            decimal cQuantity, cNeedQuantity;
            decimal cStockNeed = 0;

            bool bFirst = true;

            int lMaxDispoCombCount;
            bool bIsStock;
            int lComponentType;
            int lDivisionNr = 0;
            bool bHideWithoutLocked;
            bool bEditionOk;
            int lAddressID = 0;


            // oDyn ends with one property per product ID, named by the ID, holding the summed
            // quantity per set.
            mbGetCombinationsPlain(oClientInfo, oPos.Combinations, oDyn, oPos.oMember.get_cProp("BaseQuantity", 0M));

            lMaxDispoCombCount = GeneralProperties.glGetGeneralProperty(oClientInfo, "CombinationsDispoMaxProductCount");
            // 0 in the property means the default limit of 200 distinct components.
            if (lMaxDispoCombCount == 0) lMaxDispoCombCount = 200;
            lCompCounter = oDyn.lPropertyCount;

            //R4288 Zu viele Teile im Bausatz Verfügbarkeitsprüfung nicht mehr möglich
            if (lCompCounter > lMaxDispoCombCount) {
                cStock = 0M;
                return false;
            }

            // Without an order, DivisionNr and AddressID stay 0, so stock is read for division 0
            // and reservations for address 0.
            if (oOrder != null) lDivisionNr = oOrder.oMember.get_lProp("DivisionNr", 0);
            bHideWithoutLocked = dorrador.Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesShowStockWithoutLocked", 0) != 0;
            // Reservation hiding needs both the WWS2048 edition and the caller's
            // bHideReservationStock.
            bEditionOk = dorrador.Sys.Permissions.Editions.gbCheckDBEditions(oClientInfo, "WWS2048");
            if (oOrder != null) lAddressID = oOrder.oMember.get_lProp("AddressID", 0);

            for (int lPos = 0; lPos <= (lCompCounter - 1); lPos++) {

                oProp = oDyn.get_oProperty(lPos);
                // Property names are product IDs as text and are turned back into numbers here.
                lPropID = DataTypeFunctions.glCInt(oProp.sName);
                cQuantity = DataTypeFunctions.gcCCur(oProp.vntValue);

                if (cQuantity > 0) {

                    // Component IsStock and Stock are cached in the session under CombinationStock
                    // by product ID. Later calls in the same session reuse the first figure,
                    // computed with whatever division and reservation settings applied then.
                    if (oClientInfo.oSessionCache.gbExistsValue("CombinationStock", "IsStock", DataTypeFunctions.gsCStr(lPropID))) {
                        bIsStock = DataTypeFunctions.gbCBool(oClientInfo.oSessionCache.glGetValue("CombinationStock", "IsStock", DataTypeFunctions.gsCStr(lPropID), 0));
                        cStock = DataTypeFunctions.gcCCur(oClientInfo.oSessionCache.gvntGetValue("CombinationStock", "Stock", DataTypeFunctions.gsCStr(lPropID), 0));
                    }
                    else {
                        lComponentType = DataMethods.glGetDBValue(oClientInfo, "ProductType", "tdProducts", "ProductID=" + lPropID, 0);

                        bIsStock = DataMethods.glGetDBValue(oClientInfo, "IsStock", "tdProductTypes", "ProductTypeID=" + lComponentType, 0)!=0;

                        if (bIsStock) {
                            // Stock is read for VariantID 0 only; component variants are not
                            // considered.
                            cStock = DataMethods.gcGetDBValue(oClientInfo, "Stock", "tdProductStockInfo", "DivisionNr=" + lDivisionNr + " AND ProductID=" + lPropID + " AND VariantID=" + 0, 0M);

                            if (bHideWithoutLocked) cStock -= dorrador.BusinessTasks.Stock.StockMain.StockProductInfo.gcGetWarehouseStockNoDispo(oClientInfo, lPropID, 0, lDivisionNr);


                            if (bEditionOk && bHideReservationStock) {

                                // Reserved quantity, less reservations of type 1000 for the
                                // order's address and floored at 0, is subtracted.
                                decimal cAssigned = dorrador.BusinessTasks.Stock.StockReservation.ReservationFunctions.gcAssignedQuantity(oClientInfo, lPropID, 0, 0, 0, bHideWithoutLocked, false);

                                cAssigned -= dorrador.BusinessTasks.Stock.StockReservation.ReservationFunctions.gcAssignedQuantity(oClientInfo, lPropID, 0, 1000, lAddressID, bHideWithoutLocked, false);

                                if (cAssigned < 0M) cAssigned = 0M;
                                cStock -= cAssigned;
                            }

                        }

                        // The flag is stored as an integer and read back through gbCBool on later
                        // cache hits.
                        oClientInfo.oSessionCache.gbSetValue("CombinationStock", "IsStock", DataTypeFunctions.gsCStr(lPropID), DataTypeFunctions.glCInt(bIsStock));
                        oClientInfo.oSessionCache.gbSetValue("CombinationStock", "Stock", DataTypeFunctions.gsCStr(lPropID), cStock);
                    }

                    if (bIsStock) {

                        // Example: a component needing 2 per set with stock 7 allows 3.5 sets, and
                        // another needing 1 with stock 5 allows 5, so 3.5 is kept. Negative stock
                        // counts as 0 sets.
                        cNeedQuantity = cStock / cQuantity;
                        if (cNeedQuantity < 0M) cNeedQuantity = 0M;

                        if (bFirst) {
                            cStockNeed = cNeedQuantity;
                            bFirst = false;
                        }
                        else if (cNeedQuantity < cStockNeed) cStockNeed = cNeedQuantity;

                    }
                }
            }


            // Rounds down to the position's quantity decimals. Example: 3.5 with 0 decimals gives 3.
            // If no component is held in stock, the result is 0.
            cStock = DataTypeFunctions.gcRound(cStockNeed, oPos.oMember.get_lProp("QuantityDecimals", 0), DataTypeFunctions.wfEnumRoundMode.wfRoundModeDown);

            return true;

        }

        /// <summary>
        /// Recursively flattens a combination tree into oDyn. Placeholder nodes contribute their
        /// children, and every other node adds BaseQuantityS divided by the position quantity under
        /// its product ID, so a product appearing several times is summed. Example: position
        /// quantity 4 and BaseQuantityS 8 add 2 per set.
        /// </summary>
        private static bool mbGetCombinationsPlain(ClientInfo oClientInfo, Sys.Tools.Collection colCombinations, DynamicObject oDyn, decimal cPosQuantity) {

            // A position quantity of 0 is treated as 1 to avoid dividing by zero.
            if (cPosQuantity == 0) cPosQuantity = 1M;

            foreach (SalesOrderPosComb c in colCombinations) {
                if (c.oMember.get_lProp("CombinationsMark", 0) != (int)PublicEnums.wfEnumSalesCombinationMark.wfSalesCombinationNamePlaceholder) {
                    oDyn.set_Prop(c.oMember.get_sProp("ProductID", ""), oDyn.get_cProp(c.oMember.get_sProp("ProductID", ""), 0M) + (c.oMember.get_cProp("BaseQuantityS", 0M) / cPosQuantity));
                }
                else {
                    // Children of a placeholder are divided by the same position quantity, not by
                    // the placeholder's own quantity.
                    mbGetCombinationsPlain(oClientInfo, c.Combinations, oDyn, cPosQuantity);
                }
            }

            return true;
        }

        /// <summary>
        /// Replaces an order's current content with a stored version and saves it under the same
        /// OrderID; every failure adds to oClientInfo.oErrors and returns false. Both orders are
        /// loaded first and the BeforeEvent may veto. Positions, header fields and payments are
        /// then swapped, the AfterEvent may veto, and the order is saved.
        /// </summary>
        public static bool gbResetOrderVersion(ClientInfo oClientInfo, int lOrderID, int lVersionID) {
            // A zero order or version ID returns false without adding an error.
            if (lOrderID == 0 || lVersionID == 0) return false;

            // Neuen Beleg laden
            SalesOrder oOrder = new SalesOrder();
            if (!oOrder.gbLoad(oClientInfo, lOrderID, false)) {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden des Belegs"));
                return false;
            }

            // Historische Version laden
            SalesOrder oOrderVersion = new SalesOrder();
            if (!oOrderVersion.gbLoadVersion(oClientInfo, lOrderID, lVersionID, false)) {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der Version"));
                return false;
            }

            // Event aufrufen
            DynamicObject oDyn = new DynamicObject();
            oDyn.set_Prop("OrderID", lOrderID);
            oDyn.set_Prop("VersionID", lVersionID);
            string sMsg = "";
            // A handler returning false cancels the reset, and its message becomes the error.
            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "ResetOrderVersion", DataTypeFunctions.gsCStr(lOrderID), oDyn, ref sMsg)) {
                oClientInfo.oErrors.bAdd(0, sMsg);
                return false;
            }

            int i;
            DynamicObjectProperty oProp;

            // Alle Positionen aus dem alten Beleg als gelöscht markieren
            foreach (SalesOrderPos oPos in oOrder.Positions) {
                // Current positions are only marked deleted, so the save removes them while the
                // version's positions are added alongside.
                oPos.oMember.set_Prop("PosDeleted", true);
            }

            // Alle Positionen aus der Version zum Beleg hinzufügen
            foreach (SalesOrderPos oPosVersion in oOrderVersion.Positions) {
                oPosVersion.oMember.set_Prop("MainPosQuantity", 0);
                oOrder.Positions.bAdd(oPosVersion);
            }

            // Alle Felder aus der Version in den Order übernehmen (mit Ausnahme der BelegID)
            for (i = oOrderVersion.oMember.lPropertyCount - 1; i >= 0; i--) {
                // Header properties from the version overwrite same-named ones on the order.
                // OrderID is kept so the save updates the current order, and nameless properties
                // are skipped. Properties present only on the current order stay as they are.
                oProp = oOrderVersion.oMember.get_oProperty(i);
                if (oProp.sName.bIsNotNullOrEmpty()) {
                    if (oProp.sName != "OrderID") {
                        oOrder.oMember.set_Prop(oProp.sName, oProp.vntValue);
                    }
                }
            }

            // Zahlungen aus der Version übernehmen
            oOrder.Payments.bClear();
            // Payments are replaced, not merged.
            foreach (SalesOrderPayment oPayment in oOrderVersion.Payments) {
                oOrder.Payments.bAdd(oPayment);
            }

            // Event aufrufen
            oDyn.set_Prop("SalesOrder", oOrder);
            // The AfterEvent receives the modified, still unsaved order as SalesOrder and may
            // still veto.
            if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "ResetOrderVersion", DataTypeFunctions.gsCStr(lOrderID), oDyn, ref sMsg)) {
                oClientInfo.oErrors.bAdd(0, sMsg);
                return false;
            }

            // Beleg speichern
            int lRes = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder);

            // glSaveSalesOrder returns 0 on failure. The order's Message is added, and a generic
            // error is added only when no error text exists yet, so the caller always has a
            // reason.
            if (lRes == 0) {
                if (Extensions.bIsNotNullOrEmpty(oOrder.oMember.get_sProp("Message", ""))) {
                    oClientInfo.oErrors.bAdd(0, oOrder.oMember.get_sProp("Message", ""));
                }
                if (Extensions.bIsNullOrEmpty(oClientInfo.oErrors.sErrText())) {
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der neuen Version"));
                }
                return false;
            }

            return true;
        }

        /// <summary>
        /// Marks an order completed. Sets OrderCompleted, sets both completed flags on each main
        /// position and deletes its planning rows of type 0; offer types with
        /// SalesOpportunitiesCompleteOppOnOrder set also complete open opportunities. Before the
        /// transaction come the BeforeEvent Cancel, the order state check, the update permission
        /// and the entity write permission. The result is that of the commit.
        /// </summary>
        public static bool gbSetOrderCompleted(ClientInfo oClientInfo, int lOrderID) {

            string sUpdate;
            FastRecordset rs;
            int lSalesOrderMainPos;
            int lOrderType;

            bool bIsOffer;
            int lFinishOpportunityOnComplete;

            DynamicObject oDyn = new DynamicObject();
            oDyn.set_Prop("OrderID", lOrderID);

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderTools", "SetOrderCompleted","",oDyn);

            if (oDyn.get_bProp("Cancel", false)) return false;


            int lOrderState = DataMethods.glGetDBValue(oClientInfo, "OrderState", "tdSalesOrders", "OrderID=" + lOrderID, 0);
            // Only OrderState 1 or 3 is accepted; gsGetOpenOrdersClause treats every other state
            // as open.
            if (lOrderState != 1 && lOrderState != 3) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte verarbeiten Sie den Beleg vor dieser Aktion"));
                return false;
            }

            if (!Sys.Permissions.Permissions.gbCheckDataPermissionUpdate(oClientInfo, "BaseEdit_SalesOrders")) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Sie haben nicht das Recht, Belege zu verändern."));
                return false;
            }

            if (!Sys.Permissions.EntityPermissions.gbGetEntityWritePermission(oClientInfo, "SalesOrders", lOrderID, "")) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Sie haben nicht die Berechtigung, diesen Datensatz zu ändern."));
                return false;
            }

            // All writes below share one transaction. A failed BeginTrans returns false before
            // anything is changed.
            if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo)) return false;

            sUpdate = "OrderID=" + lOrderID;
            DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrders", "OrderCompleted=-1", sUpdate);

            // Den ganzen Auftrag durchgehen...
            rs = DataMethods.gfrsGetFastRecordset(oClientInfo, "MainPosID", "tdSalesOrderPos", "OrderID=" + lOrderID, "", "PosIndex");

            // Positions come sorted by PosIndex. A MainPosID of 0 or below is skipped.
            while (!rs.EOF) {
                lSalesOrderMainPos = rs[0].lValue;
                if (lSalesOrderMainPos > 0) {
                    DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrderMainPos", "Completed1=-1,Completed2=-1", "MainPositionID=" + lSalesOrderMainPos);
                    DataMethods2.glDBDelete(oClientInfo, "tdProductPlanning", "PlanningType=0 AND MainPosID=" + lSalesOrderMainPos);
                }
                rs.MoveNext();
            }

            lOrderType = DataMethods.glGetDBValue(oClientInfo, "OrderType", "tdSalesOrders", "OrderID=" + lOrderID, 0);

            bIsOffer = DataMethods.gbGetDBValue(oClientInfo, "IsOffer", "tdSalesOrderTypes", "OrderType=" + lOrderType, false);

            if (bIsOffer) {

                lFinishOpportunityOnComplete = GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesOpportunitiesCompleteOppOnOrder");
                if (lFinishOpportunityOnComplete != 0) {
                    sUpdate = "OrderID=" + lOrderID + " AND Completed=0";
                    // The property's value itself is written into Completed, so its number sets
                    // the completion state of the opportunities. Only rows with Completed 0
                    // change.
                    DataMethods2.glDBUpdate(oClientInfo, "tdSalesOpportunities", "Completed=" + lFinishOpportunityOnComplete, sUpdate);
                }

            }

            // The AfterEvent runs inside the open transaction, before the commit.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderTools", "SetOrderCompleted", "", oDyn);
            return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);

        }

        /// <summary>
        /// Reopens an order with the same checks as gbSetOrderCompleted. Instead of direct updates,
        /// it loads the whole order, clears OrderCompleted and saves through glSaveSalesOrder. This
        /// method itself does not touch main-position flags, planning rows or opportunities.
        /// </summary>
        public static bool gbSetOrderNonCompleted(ClientInfo oClientInfo, int lOrderID) {

            DynamicObject oDyn = new DynamicObject();
            oDyn.set_Prop("OrderID", lOrderID);

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderTools", "SetOrderNonCompleted","",oDyn);

            if (oDyn.get_bProp("Cancel", false)) return false;


            int lOrderState = DataMethods.glGetDBValue(oClientInfo, "OrderState", "tdSalesOrders", "OrderID=" + lOrderID, 0);

            if (lOrderState != 1 && lOrderState != 3) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte verarbeiten Sie den Beleg vor dieser Aktion"));
                return false;
            }

            if (!Sys.Permissions.Permissions.gbCheckDataPermissionUpdate(oClientInfo, "BaseEdit_SalesOrders")) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Sie haben nicht das Recht, Belege zu verändern."));
                return false;
            }

            if (!Sys.Permissions.EntityPermissions.gbGetEntityWritePermission(oClientInfo, "SalesOrders", lOrderID, "")) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Sie haben nicht die Berechtigung, diesen Datensatz zu ändern."));
                return false;
            }

            SalesOrder oSalesOrder = new SalesOrder();

            if (!oSalesOrder.gbLoad(oClientInfo, lOrderID, false)) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden des Belegs."));
                return false;
            }

            oSalesOrder.oMember.set_Prop("OrderCompleted", 0);

            // A save result of 0 is reported as a failure.
            if (SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSalesOrder) == 0) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern des Belegs."));
                return false;
            }

            return true;

        }

        public static DateTime gdtGetPossibleDeliveryDate(ClientInfo oClientInfo, int lProductID, int lVariantID, decimal cBaseQuantity, DateTime dtStartDate, int lOrderID, int lOrderPosID) {

            SalesOrderPos oPos;
            // With the WWS4 edition and both order and position IDs given, the passed lVariantID
            // is replaced by the common main variant of the stored position, or 0 when its
            // variants differ.
            if (Sys.Permissions.Editions.gbCheckDBEditions(oClientInfo, "WWS4") && lOrderID != 0 && lOrderPosID != 0) {
                oPos = SalesOrderPosMethods.goGetPosition(oClientInfo, lOrderID, lOrderPosID);
                lVariantID = mlGetVariantID(oClientInfo, oPos);
            }

            int lProductType = DataMethods.glGetDBValue(oClientInfo, "ProductType", "tdProducts", "ProductID=" + lProductID);
            bool bIsStock = DataMethods.glGetDBValue(oClientInfo, "IsStock", "tdProductTypes", "ProductTypeID=" + lProductType) != 0;
            bool bIsCombination = DataMethods.glGetDBValue(oClientInfo, "IsCombination", "tdProductTypes", "ProductTypeID=" + lProductType) != 0;

            return DateTime.MinValue;
        }

        /// <summary>
        /// True when an order of the same customer, of a type whose Fincancials is -3, has as its
        /// ReferenceOrderID an initial order of any main position used by this order's positions.
        /// </summary>
        public static bool gbHasPrePayments(ClientInfo oClientInfo, int lOrderID ) {

            string sClause;
            sClause = "sot.Fincancials = -3 AND so.CustomerID=(SELECT CustomerID FROM tdSalesOrders WHERE OrderID=" + lOrderID + ") AND so.ReferenceOrderID IN (SELECT InitialOrderID FROM tdSalesOrderMainPos WHERE MainPositionID IN (SELECT MainPosID FROM tdSalesOrderPos WHERE OrderID=" + lOrderID + "))";
            return DataMethods.gbDBExists(oClientInfo, "so.OrderID", "tdSalesOrders so INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType", sClause);

        }

        /// <summary>
        /// Overload that always replaces an existing shipment position.
        /// </summary>
        public static bool gbAddShipmentPos(ClientInfo oClientInfo, SalesOrder oOrder, ref string sMsg ) {
            return gbAddShipmentPos(oClientInfo, oOrder, ref sMsg, false );
        }

        /// <summary>
        /// Adds a shipment-cost position for the order's ShipmentCondition and saves the order.
        /// Existing shipment positions, and credit-note positions linked to them, are marked
        /// deleted first, unless bOnlyNew finds a live one, which returns true. Events
        /// AddShipmentPos1 and AddShipmentPos may cancel with their own Result and Msg. It returns
        /// false when no condition, cost product, price or successful save is found. sMsg always
        /// carries the outcome text.
        /// </summary>
        public static bool gbAddShipmentPos(ClientInfo oClientInfo, SalesOrder oOrder, ref string sMsg, bool bOnlyNew ) {
 
            bool bMustSave=false;
            int lMainPosID = 0;

            foreach( SalesOrderPos p in oOrder.Positions )  {
                if ((p.oMember.get_lProp("PositionFlags", 0) & (int)PublicEnums.wfEnumSalesPosFlags.wfSalesPosFlagShipmentPos) != 0) {
                    // With bOnlyNew, a shipment position that is not deleted counts as done.
                    // Nothing changes and the call returns true with an informative message.
                    if (bOnlyNew && !(p.oMember.get_bProp("PosDeleted", false))) {
                        sMsg = Dictionary.gsTranslate(oClientInfo, "Es ist bereits eine Versandposition enthalten.");
                        // Position war zwar noch nicht gelöscht, das ist aber für den bOnlyNew - Aufruf ausreichend...
                        return true;
                    }
                        else {
                        // The old shipment position is marked deleted and its MainPosID
                        // remembered, so the new position continues the same main position; with
                        // several old ones the last wins.
                        p.oMember.set_Prop("PosDeleted", -1);
                        lMainPosID = p.oMember.get_lProp("MainPosID", 0);
                        bMustSave = true;

                        // R1752 Wenn es eine Rückgabe zu dieser Versandposition gibt, dieser auch entfernen
                        foreach (SalesOrderPos p2 in oOrder.Positions) {
                            // Credit-note positions whose LinkedRefPosID points to this shipment
                            // position are removed with it.
                            if ((p2.oMember.get_lProp("LinkedRefPosID", 0) == p.oMember.get_lProp("OrderPosID", 0)) 
                                && (p2.oMember.get_lProp("PositionFlags", 0) & (int)PublicEnums.wfEnumSalesPosFlags.wfSalesPosFlagCreditNotePos) != 0) {
                                p2.oMember.set_Prop("PosDeleted", -1);
                            }
                        }
                    
                    }

                }
            }        

            DynamicObject oDyn = new DynamicObject();
            oDyn.set_Prop("Order", oOrder);
            // AddShipmentPos1 runs after old positions are marked but before the condition check,
            // and AddShipmentPos after it. A handler setting Cancel ends the call with its own
            // Result and Msg, and the marks already made stay unsaved on the in-memory order.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderTools", "AddShipmentPos1", "", oDyn);

            if (oDyn.get_bProp("Cancel", false)) {
                sMsg = oDyn.get_sProp("Msg", "");
                return oDyn.get_bProp("Result", false);
            }

            string sShipCondName = oOrder.oMember.get_sProp("ShipmentCondition", "");

            if (sShipCondName.bIsNullOrEmpty()) {
                sMsg = Dictionary.gsTranslate(oClientInfo, "Es wurde keine Versandposition eingefügt, da am Beleg keine Versandart hinterlegt ist.");
                return false;
            }

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderTools", "AddShipmentPos", "", oDyn);

            if (oDyn.get_bProp("Cancel", false)) {
                sMsg = oDyn.get_sProp("Msg", "");
                return oDyn.get_bProp("Result", false);
            }

            // The cost product is the ShipmentCondProductID of the condition. 0 stops with a
            // message naming the condition.
            int lProductID = DataMethods.glGetDBValue(oClientInfo, "ShipmentCondProductID", "tdShipmentConditions", "ShipmentCondName=" + DataTools.gsStr2Sql(sShipCondName), 0);

            if (lProductID == 0) {
                sMsg = Dictionary.gsTranslate(oClientInfo, "Es wurde keine Versandposition eingefügt, da für die Versandart $1 kein Versandkostenartikel hinterlegt ist.");
                sMsg = StringFunctions.Replace(sMsg, "$1", sShipCondName, true);
                return false;
            }

            // A second bOnlyNew test: any live position carrying the cost product counts as an
            // existing shipment position.
            if (bOnlyNew) {
                foreach (SalesOrderPos p in oOrder.Positions) {
                    if (p.oMember.get_lProp("ProductID", 0) == lProductID && !(p.oMember.get_bProp("PosDeleted", false))) {
                        sMsg = Dictionary.gsTranslate(oClientInfo, "Es ist bereits eine Versandposition enthalten.");
                        return true;
                    }
                }
            }

            // R1736 Anpassung der ID des Versandkosten-Artikels aufgrund einer Anpassung der deutschen Umsatzsteuer-Schlüssel 01.01.2014
            int lNewShipmentTaxKey = -1;
            // With SalesRefreshShipmentTaxKey set, the order is recalculated and the tax key with
            // the largest tax base is chosen for the new position.
            bool bNewShipmenttaxCalculation = GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesRefreshShipmentTaxKey");

            // R2291 Neuberechnung aller Positionen und Taxes ausführen
            if (bNewShipmenttaxCalculation) {
                SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder);
                SalesOrderTax oMaxTax = null;

                // Starts below any realistic tax base, so the first tax always wins its
                // comparison. With equal bases the first one stays, since the test is strictly
                // greater.
                decimal cMaxTaxValue = (decimal)-999999999D; //-999.999.999

                foreach (SalesOrderTax oTax in oOrder.Taxes) {
                    if (oTax.cTaxBase > cMaxTaxValue) {
                        oMaxTax = oTax;
                        cMaxTaxValue = oTax.cTaxBase;
                    }
                }

                if (oMaxTax != null) {
                    lNewShipmentTaxKey = oMaxTax.lTaxKey;
                }

            }

            SalesOrderPos oPos = new SalesOrderPos();
            oPos.gbNew(oClientInfo, PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct);

            // Versandkostenartikel können auch variantig sein

            if ( ! SalesOrderPosMethods.gbSetProduct(oClientInfo,oOrder,oPos,lProductID,true) ) {

                sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler beim Setzen des Artikels in die Versandposition.");
                sMsg += oClientInfo.oErrors.sErrText();
                return false;

            }

            // R1736 Die Steuer der Versandkostenposition an die ermittelte Steuer des Belegs anpassen
            if (lNewShipmentTaxKey > -1) {
                // Setting a tax key forces a recalculation before the cost lookup and a save on
                // the zero-price path.
                oPos.oMember.set_Prop("TaxKey", lNewShipmentTaxKey);
                bMustSave = true;
            }
            

            // bMustSave is also set when old shipment positions were marked deleted, so the order
            // sums read by gbGetShipmentCosts are recalculated after the removals.
            if (bMustSave) SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder);

            decimal cShipCosts = 0M;
            decimal cShipValue = 0M;

            if ( ! gbGetShipmentCosts(oClientInfo, oOrder, ref cShipCosts, ref cShipValue, oPos) ) {

                sMsg = Dictionary.gsTranslate(oClientInfo, "Es wurde keine Versandposition eingefügt.");
                sMsg += oClientInfo.oErrors.sErrText();

                return false;
            }

            // R4356 Keine Versandkostenposition einfügen, wenn kein Preis ermittelt wurde
            if (cShipCosts == 0M  && cShipValue == 0M) {
                // A price and purchase value of 0 only gets a position when
                // Sales_AddNullShipmentPos is set. Otherwise pending removals or tax-key changes
                // are still saved before returning false.
                if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_AddNullShipmentPos")) {
                    sMsg = Dictionary.gsTranslate(oClientInfo, "Es wurde keine Versandposition eingefügt, da für die Versandart $1 ein Preis von 0 ermittelt wurde.");
                    sMsg = StringFunctions.Replace(sMsg, "$1", sShipCondName, true);
                    if (bMustSave) SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, false);
                    return false;
                }
            }

            oPos.oMember.set_Prop("ValuationPrice", cShipValue);
            oPos.oMember.set_Prop("Price", cShipCosts);
            // The shipment flag is what the loop at the start of this method looks for on the next
            // call.
            oPos.oMember.set_Prop("PositionFlags", PublicEnums.wfEnumSalesPosFlags.wfSalesPosFlagShipmentPos);
            // The position number continues the order's numbering through the order's own
            // gsGetNextPositionNumber.
            oPos.oMember.set_Prop("PosNumber", oOrder.gsGetNextPositionNumber(oClientInfo));
            oPos.oMember.set_Prop("PriceManual", true);
            // Starts with the MainPosID of the replaced shipment position, or 0 if there was none.
            oPos.oMember.set_Prop("MainPosID", lMainPosID);

            oOrder.Positions.bAdd(oPos);

            // R3918 Hauptposition der Versandposition aus dem Referenzbeleg übernehmen
            if (oOrder.oMember.get_lProp("ReferenceOrderID", 0) != 0) {

                // With a reference order, the MainPosID of its position with the same product and
                // flag bit 8 takes precedence. The query is parameterised through QueryParams.
                string sClause = "OrderID=@OrderID AND ProductID=@ProductID AND (PositionFlags & 8)=8";
                QueryParams oParams = new QueryParams();
                oParams.AddParam("OrderID", oOrder.oMember.get_lProp("ReferenceOrderID", 0));
                oParams.AddParam("ProductID", lProductID);

                int lMainPosID2 = DataMethods.glGetDBValuePQ(oClientInfo, "MainPosID", "tdSalesOrderPos", sClause, oParams, 0);
                if (lMainPosID2 != 0) oPos.oMember.set_Prop("MainPosID", lMainPosID2 );
            }

            // Speichern des Auftrags
            if (SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, false) == 0) {
                sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Versandposition.");
                sMsg += oOrder.oMember.get_sProp("Message", "");
                return false;
            }

            // The success message shows the sales price with two decimals.
            sMsg = Dictionary.gsTranslate(oClientInfo, "Es wurde eine Versandposition mit dem Preis $1 eingefügt.");
            sMsg = StringFunctions.Replace(sMsg, "$1", DataTypeFunctions.gsFormatNumber(cShipCosts,2), true);

            return true;

        }

        /// <summary>
        /// Finds the shipment price (cPrice) and purchase amount (cValue) for an order. Before and
        /// After events may veto with false or supply both values by setting CostSet. Otherwise the
        /// weight or order sums, delivery country and postal code go to gbGetShipmentCostsGlobal.
        /// The price found is then converted from the shipment currency into the order currency.
        /// </summary>
        public static bool gbGetShipmentCosts(ClientInfo oClientInfo, SalesOrder oOrder, ref decimal cPrice, ref decimal cValue, SalesOrderPos oPos) {

            string sShipCurrName = string.Empty ;
            string sShipCondName = oOrder.oMember.get_sProp("ShipmentCondition", "");

            cPrice = 0M;
            cValue = 0M;

            // R3313 Events
            DynamicObject oDyn = new DynamicObject();
            oDyn.set_Prop("SalesOrder", oOrder);
            oDyn.set_Prop("Price", cPrice);
            oDyn.set_Prop("Value", cValue);

            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderTools", "GetShipmentCosts", "", oDyn)) return false;

            // A BeforeEvent handler setting CostSet skips both the table lookup and the currency
            // conversion; its values are taken as they are.
            if (oDyn.get_bProp("CostSet", false)) {
                cPrice = oDyn.get_cProp("Price", 0M);
                cValue = oDyn.get_cProp("Value", 0M);
                return true;
            }

            int lCalculationBase = DataMethods.glGetDBValue(oClientInfo, "CalculationBase", "tdShipmentConditions", "ShipmentCondName=" + DataTools.gsStr2Sql(sShipCondName), 0);
            // CalculationBase 1 makes the tables compare weight. Any other value compares order
            // sums.
            bool bWeight = lCalculationBase == 1;

            decimal cWeightS = oOrder.oMember.get_cProp("WeightSum", 0M);

            decimal cOrderValueGross = oOrder.oMember.get_cProp("OrderSumGross", 0M);

            // The net sum is gross minus the order's TaxSum. Example: gross 119 with tax 19 gives
            // 100.
            decimal cOrderValueNet = oOrder.oMember.get_cProp("OrderSumGross", 0M) - oOrder.oMember.get_cProp("TaxSum", 0M);

            // Delivery country and postal code are preferred, each falling back separately to the
            // main address.
            string sCountry = oOrder.oMember.get_sProp("SACountry", "");
            if (sCountry.bIsNullOrEmpty()) sCountry = oOrder.oMember.get_sProp("Country", "");

            string sPostalCode = oOrder.oMember.get_sProp("SAPostalCode", "");
            if (sPostalCode.bIsNullOrEmpty()) sPostalCode = oOrder.oMember.get_sProp("PostalCode", "");

            bool bUsePrivateAddress = false;

            decimal cExemptAmount = 0M;
            decimal cPrice2 = 0M;

            // Source 1 and address 0 are passed, so the address lookup inside is skipped. The
            // order's PriceType becomes the order price-type flag.
            gbGetShipmentCostsGlobal(oClientInfo, 1, oOrder.oMember.get_sProp("ShipmentCondition", ""), sCountry, sPostalCode, 0, cOrderValueGross, cOrderValueNet, bWeight, cWeightS, oPos.oMember.get_lProp("TaxKey", 0), oOrder.oMember.get_bProp("PriceType", false),
                "", ref cPrice, ref cValue, ref sShipCurrName, ref cExemptAmount, ref cPrice2, ref bUsePrivateAddress, ref bUsePrivateAddress);

            // R3313 Events
            oDyn = new DynamicObject();
            oDyn.set_Prop("SalesOrder", oOrder);
            oDyn.set_Prop("Price", cPrice);
            oDyn.set_Prop("Value", cValue);
            if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderTools", "GetShipmentCosts", "", oDyn)) return false;

            if (oDyn.get_bProp("CostSet", false)) {
                cPrice = oDyn.get_cProp("Price", 0M);
                cValue = oDyn.get_cProp("Value", 0M);
                return true;
            }


            // Without a currency from the tables, the internal currency of the order's booking
            // period is assumed. The price is converted at today's date into the order's currency
            // and rate, while the purchase amount is left unconverted.
            if (sShipCurrName.bIsNullOrEmpty()) sShipCurrName = Currencies.gsCurrUnitInternal(oClientInfo, oOrder.oMember.get_lProp("BookingPeriod", 0));
            cPrice = Currencies.gcCurrConvert(oClientInfo, cPrice, DateTime.Today, sShipCurrName, 0, oOrder.oMember.get_sProp("CurrUnit", ""), oOrder.oMember.get_dProp("CurrRate", 0));

            return true;

        }

        /// <summary>
        /// Overload for callers that don't need the shipment price-type flag; it is discarded.
        /// </summary>
        public static bool gbGetShipmentCostsGlobal(ClientInfo oClientInfo, int lSource, string sShipmentCondName, string sCountry, string sPostalCode, int lAddressID, decimal cSumGross, decimal cSumNet, bool bWeight, decimal cWeightS, int lTaxKey, bool bPriceTypeOrder, string sCartCurrUnit, ref decimal cPrice, ref decimal cValue, ref string sShipCurrUnit, ref decimal cExemptAmount, ref bool bExemptPriceType ) {
            bool dummy = false;
            return gbGetShipmentCostsGlobal(oClientInfo, lSource, sShipmentCondName, sCountry, sPostalCode, lAddressID, cSumGross, cSumNet, bWeight, cWeightS,
                lTaxKey, bPriceTypeOrder, sCartCurrUnit, ref cPrice, ref cValue, ref sShipCurrUnit, ref cExemptAmount, ref bExemptPriceType, ref dummy);
        }
        /// <summary>
        /// Overload for callers that don't need ExemptAmountTo; it is discarded.
        /// </summary>
        public static bool gbGetShipmentCostsGlobal(ClientInfo oClientInfo, int lSource, string sShipmentCondName, string sCountry, string sPostalCode, int lAddressID, decimal cSumGross, decimal cSumNet, bool bWeight, decimal cWeightS, int lTaxKey, bool bPriceTypeOrder, string sCartCurrUnit, ref decimal cPrice, ref decimal cValue, ref string sShipCurrUnit, ref decimal cExemptAmount, ref bool bExemptPriceType, ref bool bShipmentPriceType)
        {
            decimal dummy = 0;
            return gbGetShipmentCostsGlobal(oClientInfo, lSource, sShipmentCondName, sCountry, sPostalCode, lAddressID, cSumGross, cSumNet, bWeight, cWeightS,
                lTaxKey, bPriceTypeOrder, sCartCurrUnit, ref cPrice, ref cValue, ref sShipCurrUnit, ref cExemptAmount, ref dummy, ref bExemptPriceType, ref bShipmentPriceType);
        }

        /// <summary>
        /// Looks up shipment costs in three tiers and uses the first that yields anything:
        /// postal-code zones of the country, the country, then the country group or web-shop
        /// default group. In each tier threshold rows are walked in ascending order and the last
        /// row met wins; a free-shipping amount may then zero the price. Finally the price moves
        /// between gross and net when the price types differ. Always returns true.
        /// </summary>
        public static bool gbGetShipmentCostsGlobal(ClientInfo oClientInfo, int lSource, string sShipmentCondName, string sCountry, string sPostalCode, int lAddressID, decimal cSumGross,
            decimal cSumNet, bool bWeight, decimal cWeightS, int lTaxKey, bool bPriceTypeOrder, string sCartCurrUnit, ref decimal cPrice, ref decimal cValue, 
            ref string sShipCurrUnit, ref decimal cExemptAmount, ref decimal cExemptAmountTo, ref bool bExemptPriceType, ref bool bShipmentPriceType) {

            bShipmentPriceType = false;

            bool bCheck;
            bool bZone = false;
            string sExemptCheck = "";
            Recordset rs;

            // Country or postal code left empty is filled from the address when an AddressID is
            // given. A missing address keeps the empty values.
            if (lAddressID > 0 && (string.IsNullOrEmpty(sCountry) || string.IsNullOrEmpty(sPostalCode)))
            {
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "ad.Country,ad.PostalCode", "tdAddresses ad", "ad.AddressID = " + lAddressID, "");
                if (!rs.EOF)
                {
                    if (string.IsNullOrEmpty(sCountry)) sCountry = rs.get_Item("Country").sValue;
                    if (string.IsNullOrEmpty(sPostalCode)) sPostalCode = rs.get_Item("PostalCode").sValue;
                }

            }
            int lZone = 0;

            // Only the web-shop source sees entries hidden in the portal. Every other source
            // filters them out with HideInPortal = 0.
            if (lSource == (int)PublicEnums.wfEnumShippingInfoSources.wfShippingCostsWebShop) {
                sExemptCheck = "";
            }
            else {
                sExemptCheck=" AND cz.HideInPortal = 0";
            }

            // Lieferzonen prüfen
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "cz.ZoneID,cz.PriceType,cz.ExemptAmount,cz.ExemptAmountTo,cz.ExemptPriceType,c.CurrUnit,czpc.PostalCodeFrom,czpc.PostalCodeTo,COALESCE((TRY_PARSE(czpc.PostalCodeTo AS int) - TRY_PARSE(czpc.PostalCodeFrom AS int)),0) AS Radius",
                "tdShipmentCountryZones cz " +
                " LEFT JOIN tdShipmentCountries c ON cz.ShipmentCondName = c.ShipmentCondName AND cz.CountryID = c.CountryID " +
                " INNER JOIN tdShipmentCountryZonePostalCodes czpc ON cz.ZoneID = czpc.ZoneID ",
                "cz.ShipmentCondName = " + sShipmentCondName.gs2Sql() + " AND cz.CountryID = " + sCountry.gs2Sql() + " AND " + sPostalCode.gs2Sql() + " BETWEEN czpc.PostalCodeFrom  AND czpc.PostalCodeTo" + sExemptCheck,
                "", "Radius"
                );

            // The zone query keeps ranges containing the postal code and sorts by Radius, the
            // numeric width of the range or 0 when either end is not numeric. The first row, the
            // narrowest range, is used. Example: ranges 8000-8999 and 8000-8099 both contain 8050,
            // and the second wins.
            if (!rs.EOF) {

                lZone = rs.get_Item("ZoneID").lValue;
                bShipmentPriceType = rs.get_Item("PriceType").bValue;
                cExemptAmount = rs.get_Item("ExemptAmount").cValue;
                cExemptAmountTo = rs.get_Item("ExemptAmountTo").cValue;
                bExemptPriceType = rs.get_Item("ExemptPriceType").bValue;
                sShipCurrUnit = rs.get_Item("CurrUnit").sValue;

                // With a cart currency, free-shipping amounts are converted at today's rate from
                // the shipment currency into the cart currency; without a shipment currency, the
                // current period's internal currency is used. Prices are not converted here.
                if (sCartCurrUnit != "") {
                    if (sShipCurrUnit == "") sShipCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
                    cExemptAmount = Currencies.gcCurrConvert(oClientInfo, cExemptAmount, DateTime.Today, sShipCurrUnit, 0, sCartCurrUnit, 0);
                    cExemptAmountTo = Currencies.gcCurrConvert(oClientInfo, cExemptAmountTo, DateTime.Today, sShipCurrUnit, 0, sCartCurrUnit, 0);
                }


                // Rows ascend by Quantity, and each row the value passes overwrites the price, so
                // the last passing row wins. The comparison is strict. Example: thresholds 0, 10
                // and 20 with weight 15 pick 10. With weight exactly 10, only 0 passes.
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "Price,PurchaseAmount,Quantity", "tdShipmentCountryZonePrices", "ZoneID=" + lZone, "", "Quantity");
                while (!rs.EOF) {
                    bCheck = false;
                    // Weight takes precedence. Otherwise the shipment price type decides whether
                    // the gross or the net sum is compared.
                    if (bWeight) {
                        if (cWeightS > rs.get_Item("Quantity").cValue) bCheck = true;
                    }
                    else if (bShipmentPriceType) {
                        if (cSumGross > rs.get_Item("Quantity").cValue) bCheck = true;
                    }
                    else if (cSumNet > rs.get_Item("Quantity").cValue) bCheck = true;


                    if (bCheck) {
                        cPrice = rs.get_Item("Price").cValue;
                        cValue = rs.get_Item("PurchaseAmount").cValue;
                    }

                    rs.MoveNext();
                }


                // Preis nach Staffel PLZ-Zone 
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "SalesAmount,PurchaseAmount,ScaleAmount", "tdShipmentCountryZoneScalePrices", "ZoneID=" + lZone, "", "ScaleAmount");
                // Scale prices run after the quantity table and override it whenever a scale row
                // matches. Scales compare with >=, so a value equal to the scale amount counts.
                while (!rs.EOF) {
                    bCheck = false;
                    if (bWeight) {
                        if (cWeightS >= rs.get_Item("ScaleAmount").cValue) bCheck = true;
                    }
                    else if (bShipmentPriceType) {
                        if (cSumGross >= rs.get_Item("ScaleAmount").cValue) bCheck = true;
                    }
                    else if (cSumNet >= rs.get_Item("ScaleAmount").cValue) bCheck = true;


                    if (bCheck) {
                        cPrice = rs.get_Item("SalesAmount").cValue;
                        cValue = rs.get_Item("PurchaseAmount").cValue;
                    }

                    rs.MoveNext();
                }


                // A tier counts as found when it produced a price, a purchase amount or any
                // free-shipping amount. A zone with all zeros falls through to the country tier.
                if ((cPrice != 0M) || (cValue != 0M) || (cExemptAmount != 0M) || (cExemptAmountTo != 0M)) bZone = true;
                // Free shipping: ExemptAmount above 0 makes the price 0 from that sum upward;
                // otherwise ExemptAmountTo above 0 makes it 0 below that sum. ExemptPriceType
                // chooses gross or net. Example: ExemptAmount 100 with a net sum of 120 gives
                // price 0 while the purchase amount stays.
                if (bZone && (cExemptAmount > 0M || cExemptAmountTo > 0M)) {
                    if (bExemptPriceType ) {
                        if (cExemptAmount > 0M) {
                            if (cSumGross >= cExemptAmount) cPrice = 0;
                        }
                        else if (cExemptAmountTo > 0M) {
                            if (cSumGross < cExemptAmountTo) cPrice = 0;
                        }
                    }
                    else {
                        if (cExemptAmount > 0M) {
                            if (cSumNet >= cExemptAmount) cPrice = 0;
                        }
                        else if (cExemptAmountTo > 0M) {
                            if (cSumNet < cExemptAmountTo) cPrice = 0;
                        }
                    }
                }
            }

            if (!bZone) {

                // In this tier the portal filter is written without the cz prefix, and the
                // country-group tier below reuses it.
                if (lSource == (int)PublicEnums.wfEnumShippingInfoSources.wfShippingCostsWebShop) {
                    sExemptCheck="";
                } else {
                    sExemptCheck = " AND HideInPortal = 0";
                }

                // Länder
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "PriceType,ExemptAmount,ExemptAmountTo,ExemptPriceType,CurrUnit", "tdShipmentCountries", "CountryID=" + DataTools.gsStr2Sql(sCountry) + " AND ShipmentCondName=" + DataTools.gsStr2Sql(sShipmentCondName) + sExemptCheck, "");
                // Country settings come from tdShipmentCountries. Their prices come from
                // tdShipmentCountryPrices and tdShipmentCountryScalePrices, walked like the zone
                // tables.
                if (!rs.EOF) {

                    bShipmentPriceType = rs.get_Item("PriceType").bValue;
                    cExemptAmount = rs.get_Item("ExemptAmount").cValue;
                    cExemptAmountTo = rs.get_Item("ExemptAmountTo").cValue;
                    bExemptPriceType = rs.get_Item("ExemptPriceType").bValue;
                    sShipCurrUnit = rs.get_Item("CurrUnit").sValue;

                    if (sCartCurrUnit != "") {
                        if (sShipCurrUnit == "") sShipCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
                        cExemptAmount = Currencies.gcCurrConvert(oClientInfo, cExemptAmount, DateTime.Today, sShipCurrUnit, 0, sCartCurrUnit, 0);
                        cExemptAmountTo = Currencies.gcCurrConvert(oClientInfo, cExemptAmountTo, DateTime.Today, sShipCurrUnit, 0, sCartCurrUnit, 0);
                    }

                    rs = DataMethods.grsGetDBRecordset(oClientInfo, "Price,PurchaseAmount,Quantity", "tdShipmentCountryPrices", "CountryID=" + DataTools.gsStr2Sql(sCountry) + " AND ShipmentCondName=" + DataTools.gsStr2Sql(sShipmentCondName), "", "Quantity");
                    // Unlike the zone table, only the weight comparison is strict here. Gross and
                    // net sums count from the threshold upward.
                    while (!rs.EOF) {
                        bCheck = false;
                        if (bWeight) {
                            if (cWeightS > rs.get_Item("Quantity").cValue) bCheck = true;
                        }
                        else if (bShipmentPriceType) {
                            if (cSumGross >= rs.get_Item("Quantity").cValue) bCheck = true;
                        }
                        else if (cSumNet >= rs.get_Item("Quantity").cValue) bCheck = true;


                        if (bCheck) {
                            cPrice = rs.get_Item("Price").cValue;
                            cValue = rs.get_Item("PurchaseAmount").cValue;
                        }

                        rs.MoveNext();
                    }


                    rs = DataMethods.grsGetDBRecordset(oClientInfo, "SalesAmount,PurchaseAmount,ScaleAmount", "tdShipmentCountryScalePrices", "CountryID=" + DataTools.gsStr2Sql(sCountry) + " AND ShipmentCondName=" + DataTools.gsStr2Sql(sShipmentCondName), "", "ScaleAmount");
                    while (!rs.EOF) {
                        bCheck = false;
                        if (bWeight) {
                            if (cWeightS >= rs.get_Item("ScaleAmount").cValue) bCheck = true;
                        }
                        else if (bShipmentPriceType) {
                            if (cSumGross >= rs.get_Item("ScaleAmount").cValue) bCheck = true;
                        }
                        else if (cSumNet >= rs.get_Item("ScaleAmount").cValue) bCheck = true;


                        if (bCheck) {
                            cPrice = rs.get_Item("SalesAmount").cValue;
                            cValue = rs.get_Item("PurchaseAmount").cValue;
                        }

                        rs.MoveNext();
                    }
                }

                // Found test and free-shipping rule work as in the zone tier.
                if ((cPrice != 0M) || (cValue != 0M) || (cExemptAmount != 0M) || (cExemptAmountTo > 0M)) bZone = true;

                if (bZone && (cExemptAmount > 0M || cExemptAmountTo > 0M)) {
                    if (bExemptPriceType) {

                        if (cExemptAmount > 0M) {
                            if (cSumGross >= cExemptAmount) cPrice = 0;
                        }
                        else if (cExemptAmountTo > 0M) {
                            if (cSumGross < cExemptAmountTo) cPrice = 0;
                        }

                    }
                    else {
                        if (cExemptAmount > 0M) {
                            if (cSumNet >= cExemptAmount) cPrice = 0;
                        }
                        else if (cExemptAmountTo > 0M) {
                            if (cSumNet < cExemptAmountTo) cPrice = 0;
                        }
                    }
                }

            }

            if (!bZone) {

                // The country's CountryGroup selects the tdShipmentCountryGroups row; the group
                // marked Webshopdefault -1 is used when the country has none.
                string sCountryGroup = DataMethods.gsGetDBValue(oClientInfo, "CountryGroup", "tdCountries", "CountryID=" + DataTools.gsStr2Sql(sCountry), "");
                if (sCountryGroup.bIsNullOrEmpty()) sCountryGroup = DataMethods.gsGetDBValue(oClientInfo, "CountryGroupName", "tdCountryGroups", "Webshopdefault=-1", "");
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "PriceType,ExemptAmount,ExemptAmountTo,ExemptPriceType,PurchaseAmount,SalesAmount,CurrUnit", "tdShipmentCountryGroups",
                    "CountryGroupName=" + DataTools.gsStr2Sql(sCountryGroup) + " AND ShipmentCondName=" + DataTools.gsStr2Sql(sShipmentCondName) + sExemptCheck, "");

                // All outputs are reset here, so partial values from the tiers above don't carry
                // into this one.
                bShipmentPriceType = false;

                cPrice = 0M;
                cValue = 0M;
                cExemptAmount = 0M;
                cExemptAmountTo = 0M;
                bExemptPriceType = false;
                sShipCurrUnit = "";

                if (!rs.EOF) {

                    bShipmentPriceType = rs.get_Item("PriceType").bValue;
                    // The group row carries its own base price, which scale rows may then
                    // override.
                    cPrice = rs.get_Item("SalesAmount").cValue;
                    cValue = rs.get_Item("PurchaseAmount").cValue;
                    cExemptAmount = rs.get_Item("ExemptAmount").cValue;
                    cExemptAmountTo = rs.get_Item("ExemptAmountTo").cValue;
                    bExemptPriceType = rs.get_Item("ExemptPriceType").bValue;
                    sShipCurrUnit = rs.get_Item("CurrUnit").sValue;

                    if (sCartCurrUnit != "") {
                        if (sShipCurrUnit == "") sShipCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
                        cExemptAmount = Currencies.gcCurrConvert(oClientInfo, cExemptAmount, DateTime.Today, sShipCurrUnit, 0, sCartCurrUnit, 0);
                        cExemptAmountTo = Currencies.gcCurrConvert(oClientInfo, cExemptAmountTo, DateTime.Today, sShipCurrUnit, 0, sCartCurrUnit, 0);
                    }

                    // Preis nach Staffel Ländergruppe 
                    rs = DataMethods.grsGetDBRecordset(oClientInfo, "SalesAmount,PurchaseAmount,ScaleAmount", "tdShipmentCountryGroupPrices", "CountryGroupName=" + DataTools.gsStr2Sql(sCountryGroup) + " AND ShipmentCondName=" + DataTools.gsStr2Sql(sShipmentCondName), "", "ScaleAmount");

                    while (!rs.EOF) {
                        bCheck = false;
                        if (bWeight) {
                            if (cWeightS >= rs.get_Item("ScaleAmount").cValue) bCheck = true;
                        }
                        else if (bShipmentPriceType) {
                            if (cSumGross >= rs.get_Item("ScaleAmount").cValue) bCheck = true;
                        }
                        else if (cSumNet >= rs.get_Item("ScaleAmount").cValue) bCheck = true;

                        if (bCheck) {
                            cPrice = rs.get_Item("SalesAmount").cValue;
                            cValue = rs.get_Item("PurchaseAmount").cValue;
                        }

                        rs.MoveNext();
                    }

                }

                // Here the free-shipping rule applies without the found test.
                if (cExemptAmount > 0M || cExemptAmountTo > 0M) {
                    if (bExemptPriceType) {
                        if (cExemptAmount > 0M) {
                            if (cSumGross >= cExemptAmount) cPrice = 0;
                        }
                        else if (cExemptAmountTo > 0M) {
                            if (cSumGross < cExemptAmountTo) cPrice = 0;
                        }
                    }
                    else {
                        if (cExemptAmount > 0M) {
                            if (cSumNet >= cExemptAmount) cPrice = 0;
                        }
                        else if (cExemptAmountTo > 0M) {
                            if (cSumNet < cExemptAmountTo) cPrice = 0;
                        }
                    }
                }

            }

            // Currency decimals used to round the tax correction. An empty currency reads the
            // default 0.
            int lDec = DataMethods.glGetDBValue(oClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=" + sShipCurrUnit.gs2Sql(), 0);
            // Price-type conversion: with the order flag off and the shipment flag on, the tax
            // portion is subtracted. With the order flag on and the shipment flag off, it is
            // added. Equal flags leave the price as it is. The tax is first rounded mathematically
            // to the currency decimals.
            if (!bPriceTypeOrder) {
                if (bShipmentPriceType) {
                    decimal cTax = Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cPrice, false);
                    cTax = DataTypeFunctions.gcRound(cTax, lDec, DataTypeFunctions.wfEnumRoundMode.wfRoundMathematical);
                    cPrice -= cTax;
                }
            }
            else {
                if (!bShipmentPriceType) {
                    decimal cTax = Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cPrice, true);
                    cTax = DataTypeFunctions.gcRound(cTax, lDec, DataTypeFunctions.wfEnumRoundMode.wfRoundMathematical);
                    cPrice += cTax;
                }
            }

            return true;
        }

        /// <summary>
        /// Adds a shipment position automatically according to Sales_AutoAddShipmentPos: 0 does
        /// nothing, 2 adds only when none exists, and any other non-zero value replaces an existing
        /// one. Direct-payment types, type initials starting with W, orders whose UserName is
        /// 'Shop' and orders with a reference order are skipped and count as success. The message
        /// from gbAddShipmentPos is dropped.
        /// </summary>
        public static bool gbAutoAddShipmentPos(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderType oType) {

            int lAddShipmentPos;
            lAddShipmentPos = GeneralProperties.glGetGeneralProperty(oClientInfo, "Sales_AutoAddShipmentPos", 0);

            if (lAddShipmentPos == 0) return true;
            if (oType.bDirectPayment) return true;
            if (StringFunctions.Left(oType.sTypeInitials, 1) == "W") return true;
            if (oOrder.oMember.get_sProp("UserName", "") == "Shop") return true;
            if (oOrder.oMember.get_lProp("ReferenceOrderID", 0) != 0) return true;

            string sMsg = "";
            return gbAddShipmentPos(oClientInfo, oOrder, ref sMsg, lAddShipmentPos == 2);

        }

        /// <summary>
        /// Adds to orderIDs the orders whose positions this order's positions reference through
        /// ReferencePosID. This is one level only, lOrderID itself is not added, and 0 does
        /// nothing.
        /// </summary>
        public static void GetReferenceOrdersFromAllPos(ClientInfo oClientInfo, int lOrderID, HashSet<int> orderIDs)
        {
            
            if (lOrderID == 0) return;
            FastRecordset rs = DataMethods.gfrsGetFastRecordset(oClientInfo,"DISTINCT p2.OrderID",
                "tdSalesOrderPos p1 INNER JOIN tdSalesOrderPos p2 ON p1.ReferencePosID=p2.OrderPosID",
                "p1.OrderID=" + lOrderID.ToString());
            while (!rs.EOF)
            {
                orderIDs.Add(rs[0].lValue);
                rs.MoveNext();

            }
        }


        /// <summary>
        /// Overload that keeps offers in the walk.
        /// </summary>
        public static void GetAllReferenceOrders(
            ClientInfo oClientInfo, int lOrderID, HashSet<int> orderIDs)
        {
            GetAllReferenceOrders(oClientInfo, lOrderID, orderIDs, false);
        }

        /// <summary>
        /// Collects into orderIDs every order reachable from lOrderID by depth-first recursion.
        /// Links followed are ReferenceOrderID in both directions, position references in both
        /// directions, and shared main positions. The set is both the result and the cycle guard.
        /// With bExcludeOffers, orders whose type has StateInput 0 or below and StateOutput 0 are
        /// neither added nor followed.
        /// </summary>
        public static void GetAllReferenceOrders(
            ClientInfo oClientInfo, int lOrderID, HashSet<int> orderIDs, bool bExcludeOffers)
        {
            if (lOrderID == 0) return;

            // Orders already seen return before any database lookup.
            if (orderIDs.Contains(lOrderID)) return;

            if (bExcludeOffers)
            {

                int lOrderType;
                lOrderType = DataMethods.glGetDBValue(oClientInfo, "OrderType", "tdSalesOrders", "OrderID=" + lOrderID, 0);

                int lStateI;
                int lStateO;
                lStateI = DataTypeFunctions.glCInt(DataMethods.gsGetDBValueCache(oClientInfo, "StateInput", "tdSalesOrderTypes", "OrderType=" + lOrderType, ""));
                lStateO = DataTypeFunctions.glCInt(DataMethods.gsGetDBValueCache(oClientInfo, "StateOutput", "tdSalesOrderTypes", "OrderType=" + lOrderType, ""));

                // Such an order ends this branch of the walk, so orders reachable only through it
                // are not collected either.
                if (lStateI <= 0 && lStateO == 0)
                {
                    return;
                }

            }

            // The order is added before its neighbours are visited, so a cycle back to it stops at
            // the Contains check.
            if (!orderIDs.Add(lOrderID))
                return;

            // Beyond 1000 IDs, newly added orders are kept but not expanded. Calls still pending
            // in outer frames can add a few more, so the set can end slightly above 1000.
            if (orderIDs.Count > 1000) return;

            int lReferenceOrderID;

            // A ReferenceOrderID of 0 ends that branch at the check at the top.
            lReferenceOrderID = DataMethods.glGetDBValue(oClientInfo, "ReferenceOrderID", "tdSalesOrders", "OrderID=" + lOrderID, 0);
            GetAllReferenceOrders(oClientInfo, lReferenceOrderID, orderIDs, bExcludeOffers);

            // Diesem Beleg zugeordnete Orders
            FastRecordset rs = DataMethods.gfrsGetFastRecordset(oClientInfo, "OrderID", "tdSalesOrders", "ReferenceOrderID=" + lOrderID, "", "");
            while (!rs.EOF)
            {
                GetAllReferenceOrders(oClientInfo, rs[0].lValue, orderIDs, bExcludeOffers);
                rs.MoveNext();

            }

                    // Referenziert dieser Auftrag einen anderen Auftrag.
            rs = DataMethods.gfrsGetFastRecordset(oClientInfo, 
                    "DISTINCT p2.OrderID",
                    "tdSalesOrderPos p1 INNER JOIN tdSalesOrderPos p2 ON p1.OrderPosID=p2.ReferencePosID",
                    "p1.OrderID=" + lOrderID.ToString());
            while (!rs.EOF)
            {
                GetAllReferenceOrders(oClientInfo, rs[0].lValue, orderIDs, bExcludeOffers);
                rs.MoveNext();

            }

            // Referenziert ein Auftrag diesen Auftrag
            rs = DataMethods.gfrsGetFastRecordset(oClientInfo, 
                    "DISTINCT p2.OrderID",
                    "tdSalesOrderPos p1 INNER JOIN tdSalesOrderPos p2 ON p1.ReferencePosID=p2.OrderPosID",
                    "p1.OrderID=" + lOrderID.ToString());
            while (!rs.EOF)
            {
                GetAllReferenceOrders(oClientInfo, rs[0].lValue, orderIDs, bExcludeOffers);
                rs.MoveNext();

            }

            // Ist diesem Auftrag diese Versandposition zugeordnet.
            rs = DataMethods.gfrsGetFastRecordset(oClientInfo, 
                    "DISTINCT p2.OrderID",
                    "tdSalesOrderPos p1 INNER JOIN tdSalesOrderPos p2 ON p1.MainPosID=p2.MainPosID",
                    "p1.OrderID=" + lOrderID.ToString()+" AND p1.MainPosID<>0");
            // This includes the order itself, which returns at once as already seen.
            while (!rs.EOF)
            {
                GetAllReferenceOrders(oClientInfo, rs[0].lValue, orderIDs, bExcludeOffers);
                rs.MoveNext();

            }

        }

        /// <summary>
        /// String-based form of the walk, used by gsGetAllReferenceOrders, following the same links
        /// without the offer filter. IDs are appended to a comma-separated list. When the list
        /// already holds more than 200 entries, the session cache flag
        /// Sales/References/ToManyOrders is set to -1 and the order is neither added nor expanded.
        /// </summary>
        public static void mGetAllReferenceOrders(ClientInfo oClientInfo, int lOrderID, ref string sOrderIDs )  {

            Recordset rs;
            int lReferenceOrderID;

            if (lOrderID == 0) return;

            // Commas are put around both the list and the ID, so 12 is not found inside 112.
            // Example: '5,112' becomes ',5,112,', which does not contain ',12,'.
            if (StringFunctions.InStr(1, "," + sOrderIDs + ",", "," + lOrderID + ",", true) != 0) return;

            string[] sArr = StringFunctions.Split(sOrderIDs, ",");

            // The count is taken before this ID is added, so at most 201 IDs end up in the list.
            // This method never resets the flag.
            if (sArr.Length > 200) {
                oClientInfo.oSessionCache.gbSetValue("Sales", "References", "ToManyOrders", -1);
            }
            else {
                if (sOrderIDs.bIsNotNullOrEmpty()) sOrderIDs += ",";
                sOrderIDs += lOrderID;

                lReferenceOrderID = DataMethods.glGetDBValue(oClientInfo, "ReferenceOrderID", "tdSalesOrders", "OrderID=" + lOrderID, 0);
                mGetAllReferenceOrders(oClientInfo, lReferenceOrderID, ref sOrderIDs);

                // Diesem Beleg zugeordnete Orders
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "OrderID", "tdSalesOrders", "ReferenceOrderID=" + lOrderID, "", "");
                while (!rs.EOF) {
                    mGetAllReferenceOrders(oClientInfo, rs.get_Item("OrderID").lValue, ref sOrderIDs);
                    rs.MoveNext();
                }
                rs.Close();
                // Referenziert dieser Auftrag einen anderen Auftrag.
                rs = DataMethods.grsGetDBRecordset(oClientInfo, 
                        "DISTINCT p2.OrderID",
                        "tdSalesOrderPos p1 INNER JOIN tdSalesOrderPos p2 ON p1.OrderPosID=p2.ReferencePosID", 
                        "p1.OrderID=" + lOrderID.ToString());
                while (!rs.EOF) {
                    mGetAllReferenceOrders(oClientInfo, rs.get_Item("OrderID").lValue, ref sOrderIDs);
                    rs.MoveNext();
                }
                rs.Close();

                // Referenziert ein Auftrag diesen Auftrag
                rs = DataMethods.grsGetDBRecordset(oClientInfo, 
                        "DISTINCT p2.OrderID",
                        "tdSalesOrderPos p1 INNER JOIN tdSalesOrderPos p2 ON p1.ReferencePosID=p2.OrderPosID", 
                        "p1.OrderID="+lOrderID.ToString());
                while (!rs.EOF) {
                    mGetAllReferenceOrders(oClientInfo, rs.get_Item("OrderID").lValue, ref sOrderIDs);
                    rs.MoveNext();
                }
                rs.Close();

                // Ist diesem Auftrag diese Versandposition zugeordnet.
                rs = DataMethods.grsGetDBRecordset(oClientInfo, 
                        "DISTINCT p2.OrderID",
                        "tdSalesOrderPos p1 INNER JOIN tdSalesOrderPos p2 ON p1.MainPosID=p2.MainPosID", 
                        "p1.OrderID="+lOrderID.ToString()+" AND p1.MainPosID<>0");
                while (!rs.EOF) {
                    mGetAllReferenceOrders(oClientInfo, rs.get_Item("OrderID").lValue, ref sOrderIDs);
                    rs.MoveNext();
                }
                rs.Close();

            }

        }

        /// <summary>
        /// Returns the main variant shared by all variants of a position, or 0 when there are none
        /// or they differ. Main variants of 0 before the first non-zero one are passed over; after
        /// that any different value, 0 included, gives 0. Examples: 7,7 gives 7; 0,7 gives 7; 7,0
        /// gives 0; 7,8 gives 0.
        /// </summary>
        private static int mlGetVariantID(ClientInfo oClientInfo, SalesOrderPos oPos)  {
            int lVariantID;
            int lMainVariantID = 0;
            int lProductID;

            // A null position gives 0.
            if (oPos == null) return 0;

            // R1546: Bestandscheck für verkaufsspezifische Varianten
                lProductID = oPos.oMember.get_lProp("ProductID", 0);

                foreach (SalesOrderPosVar v in oPos.Variants) {

                    lVariantID = SalesOrderPosVarTools.glGetMainVariantID(oClientInfo, lProductID, v.oMember.get_lProp("VariantID", 0));

                    if (lMainVariantID == 0) lMainVariantID = lVariantID;
                    
                    if (lMainVariantID != lVariantID) return 0;
                    
                }

                return lMainVariantID;
        }

        /// <summary>
        /// Suggests a MainPosID for a new product position from orders this order already refers
        /// to. Only product positions with a product and no MainPosID, in orders whose input state
        /// is offer, order confirmation or confirmed sales query, qualify; all else returns 0.
        /// Candidates are the header's ReferenceOrderID plus orders of positions referenced by this
        /// order's positions. The newest matching position (highest OrderPosID) for the product
        /// wins.
        /// </summary>
        public static int glGetPossibleReferencePos(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos ) {

            int lStateI;
            string sCandidates;
            string sCandidatesPos;
            int lReferenceID;
            FastRecordset rs;

            if (oPos.oMember.get_lProp("PosType", 0) != (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct) return 0;
            if (oPos.oMember.get_lProp("ProductID", 0) == 0) return 0;
            if (oPos.oMember.get_lProp("MainPosID", 0) != 0) return 0;

            lStateI = DataMethods.glGetDBValue(oClientInfo, "StateInput", "tdSalesOrderTypes", "OrderType=" + oOrder.oMember.get_lProp("OrderType", 0));
            switch (lStateI) {
                case (int)PublicEnums.wfEnumSalesStates.wfSalesStateOffer:
                case (int)PublicEnums.wfEnumSalesStates.wfSalesStateOrderConfirmation:
                case (int)PublicEnums.wfEnumSalesStates.wfSalesStateSalesQueryConfirmed:
                    break;
                default:
                    return 0;
            }

            sCandidates = "";
            sCandidatesPos = "";

            lReferenceID = oOrder.oMember.get_lProp("ReferenceOrderID", 0);

 
            if (lReferenceID != 0) sCandidates = lReferenceID.ToString();

            // Wenn die Position noch nicht zugewiesen ist, aber der Kopf schon. 
            foreach (SalesOrderPos op in oOrder.Positions) {
                if (op.oMember.get_lProp("ReferencePosID", 0) != 0) {
                    if (sCandidatesPos.bIsNotNullOrEmpty()) sCandidatesPos += ",";
                    sCandidatesPos += op.oMember.get_lProp("ReferencePosID", 0);
                }
            }

            if (sCandidatesPos.bIsNotNullOrEmpty()) {

                rs = DataMethods.gfrsGetFastRecordset(oClientInfo, "DISTINCT OrderID", "tdSalesOrderPos", "OrderPosID IN(" + sCandidatesPos + ")", "", "");
                while (!rs.EOF)  {
                    // Comma padding keeps each candidate order listed once and avoids partial
                    // matches between IDs.
                    if (!(","+sCandidates+",").Contains(","+ rs[0].sValue+",") ) {
                        if (sCandidates.bIsNotNullOrEmpty()) sCandidates += ",";
                        sCandidates += rs[0].sValue;
                    }
                rs.MoveNext();    
                }

            }
                
            // No candidate orders means no query and a result of 0.
            if (sCandidates.bIsNullOrEmpty()) return 0;

            rs = DataMethods.gfrsGetFastRecordset(oClientInfo, "MainPosID", "tdSalesOrderPos", "ProductID=" + oPos.oMember.get_lProp("ProductID", 0) + " AND MainPosID<>0 AND OrderID IN (" + sCandidates + ")", "", "OrderPosID DESC");

            if (!rs.EOF) return rs[0].lValue; else return 0;


        }

        /// <summary>
        /// Changes the order's shipment condition. When SalesAddProcurementTime is set and the
        /// type's output state is offer, position delivery dates shift by the difference between
        /// the two conditions' shipment times. The condition is set in every case, and the order is
        /// not saved here.
        /// </summary>
        public static bool gbChangeShipmentCondition(ClientInfo oClientInfo, SalesOrder oSalesOrder, string sShipmentCondition) {

            if (GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesAddProcurementTime") != 0) {

                int lOldShipTime = SalesOrderPosTools.glGetShipmentTimeSales(oClientInfo, oSalesOrder.oMember.get_sProp("ShipmentCondition", ""));
                int lNewShipTime = SalesOrderPosTools.glGetShipmentTimeSales(oClientInfo, sShipmentCondition);
                // Lieferzeit ändern
                int lOutput = DataMethods.glGetDBValue(oClientInfo, "StateOutput", "tdSalesOrderTypes", "OrderType=" + oSalesOrder.oMember.get_lProp("OrderType", 0));
                if (lOutput == (int)PublicEnums.wfEnumSalesStates.wfSalesStateOffer && (lNewShipTime != lOldShipTime)) {
                    foreach (SalesOrderPos p in oSalesOrder.Positions) {
                        // Only position types below wfSalesPosTypeUnknown are shifted.
                        if (p.oMember.get_lProp("PosType", 0) < (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeUnknown) {
                            DateTime dtWork = p.oMember.get_dtProp("DeliveryDate", new DateTime(0));
                            // Example: going from 2 to 5 shipment days moves each delivery date 3
                            // days later, and from 5 to 2 moves it 3 days earlier. A date is never
                            // moved before the order date or the header delivery date.
                            dtWork = dtWork.AddDays(-lOldShipTime + lNewShipTime);
                            if (dtWork < oSalesOrder.oMember.get_dtProp("OrderDate", new DateTime(0))) dtWork = oSalesOrder.oMember.get_dtProp("OrderDate", new DateTime(0));
                            if (dtWork < oSalesOrder.oMember.get_dtProp("DeliveryDate", new DateTime(0))) dtWork = oSalesOrder.oMember.get_dtProp("DeliveryDate", new DateTime(0));

                            SalesOrderPosMethods.gbSetDeliveryDate(oClientInfo, oSalesOrder, p, dtWork);
                        }
                    }
                }
            }
            // Belegdaten ändern
            oSalesOrder.oMember.set_Prop("ShipmentCondition", sShipmentCondition);

            return true;

        }

        /// <summary>
        /// Sets the device on an order and, via SalesOrdersMain_SetDeviceDeliveryAddress, maybe its
        /// delivery address: 1 uses the device's address only when delivery name, street and postal
        /// code are all empty, 2 always uses it, 0 leaves it. The address is the device's
        /// LocationAddressID, otherwise its customer's address. An exception is logged and returns
        /// false, even if the address already changed.
        /// </summary>
        public static bool gbSetDevice(ClientInfo oClientInfo, SalesOrder oSalesOrder, int lDeviceID) {
            try {
                int lProp = GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesOrdersMain_SetDeviceDeliveryAddress", 0);
                // Adresse aus Gerät oder Kundenadresse laden
                if (lProp > 0) {
                    int lAddressID = DataMethods.glGetDBValue(oClientInfo, "LocationAddressID", "tdDevices", "DeviceID=" + lDeviceID);
                    if (lAddressID == 0) lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdDevices d INNER JOIN tdCustomers c on d.CustomerID=c.CustomerID", "DeviceID=" + lDeviceID);
                    // Wenn eine Adresse gefunden wurde, diese Adresse nur dann verwenden, wenn wirklich keine Adresse vorhanden ist
                    if (lAddressID > 0) {
                        if (lProp == 1) {
                            if (oSalesOrder.oMember.get_sProp("SAName1", "") == "" && oSalesOrder.oMember.get_sProp("SAStreet1", "") == "" && oSalesOrder.oMember.get_sProp("SAPostalCode", "") == "")
                                SalesOrderMethods.gbSetDeliveryAddressID(oClientInfo, oSalesOrder, lAddressID);

                        }
                        // In jedem Fall bedingungslos diese Adresse nehmen
                        else if (lProp == 2)
                            SalesOrderMethods.gbSetDeliveryAddressID(oClientInfo, oSalesOrder, lAddressID);

                    }
                }

                // Belegdaten ändern
                oSalesOrder.oMember.set_Prop("DeviceID", lDeviceID);

                return true;
            }
            catch (Exception ex) {
                oClientInfo.LogSysEvent("Fehler beim Setzen eines Gerätes auf VK-Beleg:" + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Builds a WHERE fragment for open sales orders, to be used with tdSalesOrders unaliased
        /// and tdSalesOrderTypes joined as sot. An order is open when it matches any of these:
        /// OrderState neither 1 nor 3; an uncompleted sales query no other order references; an
        /// uncompleted offer whose main position has State1 above State2 and Completed1 0; or
        /// confirmation and warehouse-issue orders with the open quantities described below.
        /// </summary>
        public static string gsGetOpenOrdersClause(ClientInfo oClientInfo ) {

            string sClause;

            // Auftrag
            string sClause1 = "tdSalesOrders.OrderState NOT IN (1,3)";
            // Anfrage
            string sClause2 = "sot.StateInput=" + (int)PublicEnums.wfEnumSalesStates.wfSalesStateSalesQuery;
            sClause2 += "  AND tdSalesOrders.Completed=0 AND tdSalesOrders.OrderCompleted=0 AND tdSalesOrders.OrderCompleted1=0  AND NOT EXISTS(SELECT OrderID FROM tdSalesOrders so2 WHERE so2.ReferenceOrderID=tdSalesOrders.OrderID)";
            // Angebot
            string sClause3 = "sot.StateOutput=" + (int)PublicEnums.wfEnumSalesStates.wfSalesStateOffer;
            sClause3 += "  AND tdSalesOrders.Completed=0 AND tdSalesOrders.OrderCompleted=0 AND tdSalesOrders.OrderCompleted1=0  AND EXISTS(SELECT OrderPosID FROM tdSalesOrderPos sop WITH (NOLOCK) "
            + " INNER JOIN tdSalesOrderMainPos somp WITH (NOLOCK) ON sop.MainPosID=somp.MainPositionID WHERE sop.OrderID=tdSalesOrders.OrderID AND somp.State1>somp.state2 "
            + " AND somp.Completed1=0 )";
            // Auftragsbestätigung, Lagerausbuchung
            string sClause4 = "sot.StateOutput IN (" + (int)PublicEnums.wfEnumSalesStates.wfSalesStateOrderConfirmation + "," + (int)PublicEnums.wfEnumSalesStates.wfSalesStateInventoryIssueWarehouse + ")";
            // A main position here counts as open when State2 exceeds State3 and Completed2 is 0.
            // It does not count when a follow-up position, of a type whose Fincancials is
            // non-zero, references it with at least the same BaseQuantity and is not itself
            // referenced by a further position.
            sClause4 += "  AND tdSalesOrders.Completed=0 AND tdSalesOrders.OrderCompleted=0  AND EXISTS(SELECT OrderPosID FROM tdSalesOrderPos sop WITH (NOLOCK) "
            + " INNER JOIN tdSalesOrderMainPos somp WITH (NOLOCK) ON sop.MainPosID=somp.MainPositionID WHERE sop.OrderID=tdSalesOrders.OrderID AND somp.State2>somp.state3 "
            + " AND somp.Completed2=0  AND  NOT EXISTS(SELECT OrderPosID "
            + " FROM tdSalesOrderPos sop2 WITH (NOLOCK) "
            + " INNER JOIN tdSalesOrders so2 WITH (NOLOCK) ON sop2.OrderID=so2.OrderID "
            + "	INNER JOIN tdSalesOrderTypes sot2 WITH (NOLOCK) ON so2.OrderType=sot2.OrderType "
            + " WHERE sop2.ReferencePosID=sop.OrderPosID AND sop2.BaseQuantity>=sop.BaseQuantity AND sot2.Fincancials<>0 AND NOT EXISTS(SELECT OrderPosID FROM tdSalesOrderPos sop3 WHERE sop3.ReferencePosID=sop2.OrderPosID) ))";

            sClause = "(" + sClause1 + ") OR (" + sClause2 + ") OR (" + sClause3 + ") OR (" + sClause4 + ")";

            // With SalesOrderInfo_OpenOrders67 set, wfSalesStateSalesQueryConfirmedForClient and
            // wfSalesStatePurchaseOrderForClient are added with the same State2-over-State3 test,
            // but without the follow-up check.
            bool bOrderInfo_OpenOrder67 = GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderInfo_OpenOrders67");
            if (bOrderInfo_OpenOrder67) {
                // Subagenturbearbeitung(Anfragebestätigt (Subagentur), Bestellung (Subagentur))
                string sClause5 = "sot.StateOutput IN (" + (int)PublicEnums.wfEnumSalesStates.wfSalesStateSalesQueryConfirmedForClient + "," + (int)PublicEnums.wfEnumSalesStates.wfSalesStatePurchaseOrderForClient + ")";
                sClause5 += "  AND tdSalesOrders.Completed=0 AND tdSalesOrders.OrderCompleted=0  AND EXISTS(SELECT OrderPosID FROM tdSalesOrderPos sop WITH (NOLOCK) "
                + " INNER JOIN tdSalesOrderMainPos somp WITH (NOLOCK) ON sop.MainPosID=somp.MainPositionID WHERE sop.OrderID=tdSalesOrders.OrderID AND somp.State2>somp.state3 "
                + " AND somp.Completed2=0 )";

                sClause = sClause + " OR (" + sClause5 + ")";
            }
            // The whole result is wrapped in parentheses so callers can join it to other
            // conditions with AND.
            sClause="("+sClause+")";
            return sClause;
        }

        public static void gGetPrivateAddressLines(ClientInfo oClientInfo, string sName1, string sName2, string sAddrTitle, string sAddrContactTitle, ref string sLine1, ref string sLine2 ) {

            int lFormat;
            string sTempTitle;
            lFormat = GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesOrders_PrivateAddressFormat", 0);

            if (lFormat == 2) {
                sLine1 = StringFunctions.Left(sName1, 100);
                sLine2 = StringFunctions.Left(sName2, 100);

            }
            else {
                sTempTitle = "";

                // The address title is used only when Name2 is empty.
                if (sName2.bIsNullOrEmpty() && sAddrTitle.bIsNotNullOrEmpty()) {
                    sTempTitle += sAddrTitle + " ";
                }

                // The contact title is resolved to its ContactTitleDesc. An unknown title adds
                // only a blank.
                if (lFormat == 0 && sAddrContactTitle.bIsNotNullOrEmpty()) {
                    sTempTitle += DataMethods.gsGetDBValue(oClientInfo, "ContactTitleDesc", "tdContactTitles", "ContactTitleName=" + sAddrContactTitle.gs2Sql(), "") + " ";
                }

                if (sName2.bIsNotNullOrEmpty()) {
                    sTempTitle += sName2 + " ";
                }

                sTempTitle += sName1;

                sLine1 = StringFunctions.Left(sTempTitle, 100);
                sLine2 = StringFunctions.Mid(sTempTitle, 101);

            }
        }

        /// <summary>
        /// Modes for gbFilterPositionsByStock.
        /// </summary>
        public enum wfEnumPositionFilterMethod
        {
            /// <summary>
            /// Reduce positions to stock, and drop them when there is no stock.
            /// </summary>
            wfPartQuantity = 1,
            /// <summary>
            /// Drop any position that needs more than the stock.
            /// </summary>
            wfFullQuantity,
            /// <summary>
            /// Reduce positions to stock even when it is 0, keeping them with quantity 0.
            /// </summary>
            wfPartQuantityKeep0,
        }
    }
}
