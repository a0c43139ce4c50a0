/*
 * Works out which print forms apply to a sales order, purchase order or reminder, and writes print
 * batches and their entries. gsGetFormsToPrint reads the record's customer or supplier data and
 * tests it against tdPrintVariantsConfig rows through mbCheckCustomer. It returns a
 * semicolon-separated list of form IDs, which gbCreatBatchPrint turns into one tsPrintBatch entry
 * per form through gnAddBatchData. New batch and entry IDs are the table's current maximum plus
 * one. The commit helpers call a per-batch-type IBatchPrintState object named in
 * tsPrintBatchTypes. A second group reads a layout XML of wfSectionRow rows, a wfSectionWidths
 * list and "Name:Value;" tag strings to build width and height expressions that include ColSpan
 * and RowSpan.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.wfIBatchPrintState;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
namespace dorrador.BusinessTasks.PrintServices
{
    /// <summary>
    /// A holder of static helpers with no fields. All state comes from the ClientInfo argument, the
    /// database and the XML documents passed in.
    /// </summary>
    public class ToolFunctions
    {
        /// <summary>
        /// Shortest overload: it includes optional forms, accepts Direct or Server print types and
        /// leaves out smart reports.
        /// </summary>
        public static string gsGetFormsToPrint(ClientInfo oClientInfo, string sRecordID, string sEntity)
        {
            return gsGetFormsToPrint(oClientInfo, sRecordID, sEntity, true);
        }

        /// <summary>
        /// Keeps the optional-forms choice and adds the DirectOrServer print-type default.
        /// </summary>
        public static string gsGetFormsToPrint(ClientInfo oClientInfo, string sRecordID, string sEntity, bool bWithOptionalForms)
        {
            return gsGetFormsToPrint(oClientInfo, sRecordID, sEntity, bWithOptionalForms, wfEnumPrintFormTypes.DirectOrServer);
        }
        /// <summary>
        /// Adds the last default: smart-report rows are skipped unless the full overload is called
        /// with true.
        /// </summary>
        public static string gsGetFormsToPrint(ClientInfo oClientInfo, string sRecordID, string sEntity, bool bWithOptionalForms, wfEnumPrintFormTypes nPrintFormType)
        {
            return gsGetFormsToPrint(oClientInfo, sRecordID, sEntity, bWithOptionalForms, nPrintFormType, false);
        }
        /// <summary>
        /// Collects the record's customer number, group, print group, division, order type and
        /// default collection type, then builds a query over tdPrintVariantsConfig. Each row that
        /// mbCheckCustomer accepts appends its form to the result, in JobID order. For orders, a
        /// customer-level PrintVariants value returns at once. In the Kaufmann edition the list is
        /// replaced by one form chosen from the order type. After-event handlers may rewrite the
        /// final list before it is returned.
        /// </summary>
        public static string gsGetFormsToPrint(ClientInfo oClientInfo, string sRecordID, string sEntity, bool bWithOptionalForms, wfEnumPrintFormTypes nPrintFormType, bool bWithSmartReports)
        {
            // sFormString and sFormInfoText grow as ";entry" pieces, one per matching row. The
            // leading separator is stripped near the end, so both lists stay parallel by position.
            string sEntityType = "", sCustomerNumber = "", sCustomerGroup = "", sFormString = "", sQuery = "";
            int lPrintGroupID = 0, lCurrentPrintGroupID = 0, lCustomerID = 0;
            string sDivisionID = "", sCurrentDivisionID = "", sUser = "";
            int lOrderTypeID = 0, lFormID = 0;
            string sCurrentCustomer = "", sEmail = "", sCollectionType = "", sOrderNumberForPrint = "";
            int lAddressID = 0;
            Recordset oRs;
            string sFormInfoText = "";
            string sFormMail = "";
            string sFormDescription = "";

            // The client's own division is the default. The order cases overwrite it with the
            // order's DivisionNr when the order row exists; the Reminder case keeps it.
            sCurrentDivisionID = DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.lDivisionNr);

            // Any entity other than the listed names leaves sEntityType empty, lOrderTypeID 0 and
            // the customer data empty. Only config rows whose EntityName equals sEntity and whose
            // OrderTypeID is 0 can then match.
            switch (sEntity)
            {
                // Both spellings are normalised to "SalesOrders". The raw sEntity is also kept in
                // the EntityName IN list, so config rows stored under either name are found.
                case "Sales": case "SalesOrders":
                    sEntityType = "SalesOrders";
                    // Fields are read back by position, so indexes 0 to 5 must follow the order of
                    // this field list.
                    FastRecordset oFRs = DataMethods.gfrsGetFastRecordset(oClientInfo,
                        "CustomerNumber,CustomerGroup,CustomerID,OrderType,OrderNumber,DivisionNr", "tdSalesOrders", "OrderID=" + DataTypeFunctions.glCInt(sRecordID), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // When no order row exists, all values keep their defaults. CustomerID 0 then
                    // feeds the address, email and print-group lookups below.
                    if (!oFRs.EOF)
                    {
                        sCustomerNumber = oFRs[0].sValue;
                        sCustomerGroup = oFRs[1].sValue;
                        lCustomerID = oFRs[2].lValue;
                        lOrderTypeID = oFRs[3].lValue;
                        sOrderNumberForPrint = oFRs[4].sValue;
                        sCurrentDivisionID = oFRs[5].sValue;
                    }
                    lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + lCustomerID);
                    sEmail = DataMethods.gsGetDBValue(oClientInfo, "Email", "tdAddresses", "AddressID=" + lAddressID);
                    // The customer's print group is compared with pvc.PrintGroupID in
                    // mbCheckCustomer.
                    lCurrentPrintGroupID = DataMethods.glGetDBValue(oClientInfo, "PrintGroupID", "tdCustomers", "CustomerID=" + DataTypeFunctions.glCInt(lCustomerID));
                    // The collection type comes from the order's payment row flagged IsDefault=-1.
                    // mbCheckCustomer compares it with each config row's CollectionType.
                    sCollectionType = DataMethods.gsGetDBValue(oClientInfo, "CollectionType", "tdSalesOrderPayments",
                        "OrderID=" + DataTypeFunctions.glCInt(sRecordID) + " AND IsDefault=-1");
                    break;
                // Supplier number, group and ID are stored in the customer variables. The rest of
                // the method therefore treats a supplier like a customer, and config number ranges
                // are compared with the supplier number.
                case "Purchase": case "PurchaseOrders":
                    sEntityType = "PurchaseOrders";
                    FastRecordset oPORs = DataMethods.gfrsGetFastRecordset(oClientInfo,
                        "SupplierNumber,SupplierGroup,SupplierID,OrderType,OrderNumber,DivisionNr", "tdPurchaseOrders", "OrderID=" + DataTypeFunctions.glCInt(sRecordID), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (!oPORs.EOF)
                    {
                        sCustomerNumber = oPORs[0].sValue;
                        sCustomerGroup = oPORs[1].sValue;
                        lCustomerID = oPORs[2].lValue;
                        lOrderTypeID = oPORs[3].lValue;
                        sOrderNumberForPrint = oPORs[4].sValue;
                        sCurrentDivisionID = oPORs[5].sValue;
                    }
                    lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdSuppliers", "SupplierID=" + lCustomerID);
                    sEmail = DataMethods.gsGetDBValue(oClientInfo, "Email", "tdAddresses", "AddressID=" + lAddressID);
                    lCurrentPrintGroupID = DataMethods.glGetDBValue(oClientInfo, "PrintGroupID", "tdSuppliers", "SupplierID=" + DataTypeFunctions.glCInt(lCustomerID));
                    sCollectionType = DataMethods.gsGetDBValue(oClientInfo, "CollectionType", "tdPurchaseOrderPayments",
                        "OrderID=" + DataTypeFunctions.glCInt(sRecordID) + " AND IsDefault=-1");
                    break;
                // sRecordID is matched against tdReminderResults.ReminderID. The reminder's
                // LevelID takes the place of the order type, so reminder config rows are keyed by
                // level in OrderTypeID.
                case "Reminder":
                    sEntityType = "Reminder";
                    int batchID = DataTypeFunctions.glCInt(sRecordID);
                    sQuery = "SELECT tdReminderBatches.ProcessDate, tdReminderBatches.UserName, tdCustomers.CustomerID, tdCustomers.CustomerNumber, tdCustomers.CustomerGroup, tdCustomers.PrintGroupID, tdReminderResults.LevelID, " +
                            "Name1, Name2, Street, Street2, Country, PostalCode, City, tdAddresses.FormOfAddress, tdReminderTexts.GeneralFormOfAddress, Title, Prolog, Epilog, " +
                            "tdReminderResults.CurrUnit, tdReminderResults.SumInvoiced-tdReminderResults.SumPayed AS Remainder, " +
                            "CASE WHEN tdReminderResults.SumInterest>0 THEN tdReminderResults.SumInterest ELSE 0 END AS SumInterest, " +
                            "CASE WHEN tdReminderResults.ReminderFee>0 THEN tdReminderResults.ReminderFee ELSE 0 END AS ReminderFee, tdAddresses.Language " +
                            " FROM (((tdReminderResults INNER JOIN tdReminderBatches ON tdReminderResults.BatchID=tdReminderBatches.BatchID) " +
                            "INNER JOIN tdCustomers ON tdCustomers.CustomerID=tdReminderResults.CustomerID) " +
                            "INNER JOIN tdAddresses ON tdAddresses.AddressID=tdCustomers.AddressID) " +
                            "LEFT JOIN tdReminderTexts ON (tdReminderTexts.LevelID=tdReminderResults.LevelID AND tdReminderTexts.Language=tdAddresses.Language)" +
                            " WHERE tdReminderResults.ReminderID=" + batchID;

                    // Only the current row of the result is read. Of the many selected columns,
                    // just the customer number, group, print group, ID and LevelID are used here.
                    Recordset oRRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQuery);
                    sCustomerNumber = oRRs.get_Item("CustomerNumber").sValue;
                    sCustomerGroup = oRRs.get_Item("CustomerGroup").sValue;
                    lCurrentPrintGroupID = oRRs.get_Item("PrintGroupID").lValue;
                    sEmail = "";
                    lCustomerID = oRRs.get_Item("CustomerID").lValue;
                    lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + DataTypeFunctions.gsCStr(lCustomerID));
                    sEmail = DataMethods.gsGetDBValue(oClientInfo, "Email", "tdAddresses", "AddressID=" + DataTypeFunctions.gsCStr(lAddressID));
                    // Assigning the level here makes the later "OrderTypeID=" filter select config
                    // rows by reminder level.
                    lOrderTypeID = DataTypeFunctions.glCInt(oRRs.get_Item("LevelID").lValue);
                    // The recordset is closed as soon as the values are copied, because it is not
                    // needed again.
                    oRRs.Close();
                    break;
            }
            // For orders, a PrintVariants value stored on tdCustomers for this number bypasses the
            // rest of the method. That value is returned as is, without config filtering, the
            // Kaufmann override, the FormsToPrint event or the client value update.
            if (sEntity != "Reminder")
            {
                bool bUseFirstPrintVariant = false;
                string sPrintVariant, sFormName;
                // tdCustomers is queried by CustomerNumber equal to sCustomerNumber, which holds
                // the supplier number for purchase orders. The integer result becomes a string, so
                // a missing or zero variant arrives as "0".
                sPrintVariant = DataTypeFunctions.gsCStr(DataMethods.glGetDBValue(oClientInfo, "PrintVariants", "tdCustomers", "CustomerNumber=" + sCustomerNumber.gs2Sql()));
                sFormName = DataMethods.gsGetDBValue(oClientInfo, "FormDesc", "tdPrintForms", "FormID=" + DataTypeFunctions.glCInt(sPrintVariant));
                bUseFirstPrintVariant = false;
                // "0" is treated as no variant. For example, PrintVariants 12 returns "12" at
                // once, while 0 lets the config lookup run.
                if (sPrintVariant == "0") sPrintVariant = "";
                if (sPrintVariant.bIsNotNullOrEmpty()) bUseFirstPrintVariant = true;
                if (bUseFirstPrintVariant)
                {
                    return sPrintVariant;
                }
            }

            // Turns the requested form type into a PrintType condition. DirectOrServer and any
            // value not listed fall through to "Direct OR Server"; combined members produce OR
            // lists.
            string sPrintType = "";
            if (nPrintFormType == wfEnumPrintFormTypes.EMailAsPDF)
                sPrintType = "PrintType='EmailAsPDF' ";
            else if (nPrintFormType == wfEnumPrintFormTypes.EMailDef)
                sPrintType = "PrintType='EmailDef' ";
            else if (nPrintFormType == wfEnumPrintFormTypes.Direct)
                sPrintType = "PrintType='Direct' ";
            else if (nPrintFormType == wfEnumPrintFormTypes.Server)
                sPrintType = "PrintType='Server' ";
            else if (nPrintFormType == wfEnumPrintFormTypes.Batch)
                sPrintType = "PrintType='Batch' ";
            else if (nPrintFormType == wfEnumPrintFormTypes.DirectOrServerOrBatch)
                sPrintType = "PrintType='Direct' OR PrintType='Server' OR PrintType='Batch'";
            else
                sPrintType = "PrintType='Direct' OR PrintType='Server'";

            // Example for sales order type 3 in division 2: EntityName IN ('SalesOrders','Sales')
            // AND OrderTypeID=3 AND (PrintType='Direct' OR PrintType='Server') AND (f.DivisionNr=2
            // OR f.DivisionNr IS NULL OR f.DivisionNr=0). A form with no division, or division 0,
            // applies to every division.
            sQuery = "EntityName IN (" + sEntityType.gs2Sql() + "," + sEntity.gs2Sql() + ") AND OrderTypeID=" + lOrderTypeID + " AND (" + sPrintType + ") AND (f.DivisionNr=" + DataTypeFunctions.glCInt(sCurrentDivisionID) + " OR f.DivisionNr IS NULL OR f.DivisionNr=0)";
           
            // When optional forms are excluded, a NULL IsOptional counts as not optional, so such
            // rows are kept.
            if (!bWithOptionalForms) sQuery = sQuery.gsClauseAnd("(pvc.IsOptional IS NULL OR pvc.IsOptional=0)");
            // ISNULL treats a missing InActive value as active. Config rows with no matching
            // tdPrintForms row, such as smart-report rows with FormID 0, also pass this filter.
            sQuery = sQuery.gsClauseAnd("ISNULL(f.InActive,0)=0");
            // CustomerFrom and CustomerTo hold customer IDs. They are joined to tdCustomers so
            // mbCheckCustomer can compare customer numbers. ORDER BY JobID fixes the order of
            // forms in the result.
            sQuery = @"SELECT pvc.FormID,pvc.PrintInfoText,pvc.IsNegativ,pvc.UserInitials,pvc.DivisionID,pvc.CustomerGroup,pvc.PrintGroupID, cFrom.CustomerNumber as CustomerNumberFrom,cTo.CustomerNumber as CustomerNumberTo,pvc.CollectionType, pvc.SmartReportID  FROM tdPrintVariantsConfig pvc  LEFT JOIN tdCustomers cFrom ON pvc.CustomerFrom=cFrom.CustomerID  LEFT JOIN tdCustomers cTo ON pvc.CustomerTo=cTo.CustomerID  LEFT JOIN tdPrintForms f ON pvc.FormID=f.FormID WHERE " + sQuery + " ORDER BY JobID";
            oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQuery);

            while (!oRs.EOF)
            {
                // A NULL DivisionID is passed as "0", which mbCheckCustomer treats as no division
                // restriction. The CollectionType and IsNegativ columns decide how the remaining
                // criteria are applied.
                if (mbCheckCustomer(oClientInfo,
                        sCustomerNumber, sCustomerGroup, lCurrentPrintGroupID, sCurrentDivisionID,
                        oRs.get_Fields("CustomerNumberFrom").sValue, oRs.get_Fields("CustomerNumberTo").sValue, oRs.get_Fields("CustomerGroup").sValue, oRs.get_Fields("PrintGroupID").lValue, BasicFunctions.IIf(DataTypeFunctions.IsDBNull(oRs.get_Fields("DivisionID").Value), "0", oRs.get_Fields("DivisionID").sValue),
                        oRs.get_Fields("UserInitials").sValue, oRs.get_Fields("IsNegativ").bValue, oRs.get_Fields("CollectionType").sValue, sCollectionType) == true)
                {
                    // A row with FormID 0 and a SmartReportID is a smart-report entry. It is added
                    // as "SR" plus the ID, for example ";SR7", only when bWithSmartReports is
                    // true; otherwise it is dropped, along with its info text.
                    if (oRs.get_Item("FormID").lValue == 0 && oRs.get_Item("SmartReportID").lValue != 0)
                    {
                        if (bWithSmartReports)
                        {
                            sFormString = sFormString + ";SR" + oRs.get_Item("SmartReportID").sValue;
                            sFormInfoText = sFormInfoText + ";" + oRs.get_Item("PrintInfoText").sValue;
                        }
                    }
                    else
                    {
                        // Every other accepted row appends its FormID as stored. Its PrintInfoText
                        // goes into the same position of the info list.
                        sFormString = sFormString + ";" + oRs.get_Fields("FormID").sValue;
                        sFormInfoText = sFormInfoText + ";" + oRs.get_Fields("PrintInfoText").sValue;
                    }
                }
                oRs.MoveNext();
            }
            // In the Kaufmann edition, the config-derived form list for orders is replaced by one
            // form picked by the order type's StateOutput. The info text built above is kept. For
            // an unknown entity, lStateOutput stays 0.
            if (EditionTools.bKaufmann(oClientInfo) && sEntity != "Reminder")
            {
                int lStateOutput = 0;
                if (sEntityType == "SalesOrders")
                    lStateOutput = DataMethods.glGetDBValue(oClientInfo, "StateOutput", "tdSalesOrderTypes", "OrderType=" + lOrderTypeID);
                else if (sEntityType == "PurchaseOrders")
                    lStateOutput = DataMethods.glGetDBValue(oClientInfo, "StateOutput", "tdPurchaseOrderTypes", "OrderType=" + lOrderTypeID);
                // Negative values are made positive before testing. For example, -6 becomes 6, and
                // 6 & 4 is not zero, so the 'Rechnung' form is chosen. A value of 2 picks
                // 'Lieferschein', and 3 (3 & 4 = 0, not 2) picks 'Auftrag'.
                if (lStateOutput < 0) lStateOutput *= -1;
                if ((lStateOutput & 4) != 0)
                    sFormString = DataMethods.gsGetDBValue(oClientInfo, "FormID", "tdPrintForms", "FormDesc='Rechnung'");
                else if (lStateOutput == 2)
                    sFormString = DataMethods.gsGetDBValue(oClientInfo, "FormID", "tdPrintForms", "FormDesc='Lieferschein'");
                else
                    sFormString = DataMethods.gsGetDBValue(oClientInfo, "FormID", "tdPrintForms", "FormDesc='Auftrag'");
                // The separator is added in front so the strip step below treats this single form
                // like a config-built list.
                sFormString = ";" + sFormString;
            }
            // Mid is 1-based, so starting at position 2 drops the leading separator. For example,
            // ";5;SR7" becomes "5;SR7". A string of length 1 or less is left unchanged.
            if (StringFunctions.Len(sFormString) > 1) sFormString = StringFunctions.Mid(sFormString, 2);
            if (StringFunctions.Len(sFormInfoText) > 1) sFormInfoText = StringFunctions.Mid(sFormInfoText, 2);

            // The lists, entity and record ID are handed to FormsToPrint after-event handlers.
            // Forms and InfoText are read back afterwards, so a handler can add, remove or reorder
            // forms.
            DynamicObject oFormsToPrint = new DynamicObject();
            oFormsToPrint.set_Prop("Forms", sFormString);
            oFormsToPrint.set_Prop("InfoText", sFormInfoText);
            oFormsToPrint.set_Prop("Entity", sEntity);
            oFormsToPrint.set_Prop("RecordID", sRecordID);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "PrintServices", "FormsToPrint", "",
                oFormsToPrint);
            sFormString = oFormsToPrint.get_sProp("Forms", "");
            sFormInfoText = oFormsToPrint.get_sProp("InfoText", "");
            // Only the form list is returned. The matching info texts reach later code through
            // this client value, set on every path except the PrintVariants early return.
            ClientValues.gbSetClientValue(oClientInfo, "PrintVariants_PrintInfoText2", sFormInfoText);

            return sFormString;
        }

        /// <summary>
        /// prüft, ob das aktuelle Formular auf den jeweilgen Kunden gedruckt werden darf
        /// </summary>
        /// <param name="sCurrCustomer">aktueller Kunde, für den überprüft werden soll</param>
        /// <param name="sCustomerNumberFrom">Bereich ab</param>
        /// <param name="sCustomerNumberTo">Bereich bis</param>
        /// <param name="sDivisionID">ZugehörigkeitsID, die von diesem Dokument ausgeschlossen werden soll</param>
        /// <returns>Kunde überprüft: möglich oder nicht möglich</returns>
        private static bool mbCheckCustomer(ClientInfo oClientInfo, string sCurrCustomer, string sCurrCustomerGroup, int lCurrPrintGroupID, string sCurrDivisionID, string sCustomerNumberFrom, string sCustomerNumberTo, string sCustomerGroup, int lPrintGroupID, string sDivisionID, string sUser = "", bool bIsNegativ = false, string sCollectionType = "", string sCurrCollectionType = "")
        {
            // With bIsNegativ false, every criterion that is set must match for the row to apply.
            // With it true, the row is rejected as soon as any set criterion matches, so it
            // applies only to customers outside all of them. Empty criteria, division "0", group
            // "all" and print group 0 or less are ignored in both modes. Customer numbers are
            // compared with String.Compare, which compares text, not numbers: "200" sorts after
            // "1999".
            if (!bIsNegativ)
            {
                // An empty or "0" division on the config row means no division restriction.
                if (sDivisionID.bIsNotNullOrEmpty() && sDivisionID != "0")
                {
                    if (sDivisionID != sCurrDivisionID)
                    {
                        return false;
                    }
                }
                // Lower bound, inclusive: a customer equal to CustomerNumberFrom passes.
                if (sCustomerNumberFrom.bIsNotNullOrEmpty())
                {
                    if (String.Compare(sCurrCustomer, sCustomerNumberFrom) < 0)
                    {
                        return false;
                    }
                }
                // Upper bound, inclusive. For example, with range "1000" to "1999", customer
                // "1500" passes but "200" fails, because it sorts after "1999".
                if (sCustomerNumberTo.bIsNotNullOrEmpty())
                {
                    if (String.Compare(sCurrCustomer, sCustomerNumberTo) > 0)
                    {
                        return false;
                    }
                }
                // The group value "all" works as a wildcard, just like an empty group.
                if (sCustomerGroup.bIsNotNullOrEmpty() &&
                        sCustomerGroup != "all")
                {
                    if (sCurrCustomerGroup != sCustomerGroup)
                    {
                        return false;
                    }
                }
                // Only a positive print group on the config row restricts; 0 or less leaves the
                // row open to every print group.
                if (lPrintGroupID > 0)
                {
                    if (!(lCurrPrintGroupID == lPrintGroupID))
                    {
                        return false;
                    }
                }
                // UserInitials must equal the current user's value exactly.
                if (sUser.bIsNotNullOrEmpty())
                {
                    if (sUser != oClientInfo.oClientProperties.sCurrentUser)
                    {
                        return false;
                    }
                }
                // For reminders the current collection type is always empty. A positive row with a
                // CollectionType therefore never matches a reminder.
                if (sCollectionType.bIsNotNullOrEmpty())
                {
                    if (sCollectionType != sCurrCollectionType)
                    {
                        return false;
                    }
                }
            }
            else
            {
                // Negative mode starts here: each criterion below rejects the row when the
                // customer does match it.
                if (sDivisionID.bIsNotNullOrEmpty() && sDivisionID != "0")
                {
                    if (sDivisionID == sCurrDivisionID)
                    {
                        return false;
                    }
                }
                // With both bounds set, the row is rejected for customers inside the inclusive
                // range. For example, with range "100" to "199", customer "150" is rejected and
                // "250" is kept.
                if (sCustomerNumberFrom.bIsNotNullOrEmpty() && sCustomerNumberTo.bIsNotNullOrEmpty())
                {
                    if (!(String.Compare(sCurrCustomer, sCustomerNumberFrom) < 0 || String.Compare(sCurrCustomer, sCustomerNumberTo) > 0))
                    {
                        return false;
                    }
                }
                else if (sCustomerNumberFrom.bIsNotNullOrEmpty())
                {
                    // With only a lower bound, customers at or above it are rejected, so the row
                    // applies only below the bound.
                    if (!(String.Compare(sCurrCustomer, sCustomerNumberFrom) < 0))
                    {
                        return false;
                    }
                }
                else if (sCustomerNumberTo.bIsNotNullOrEmpty())
                {
                    // With only an upper bound, customers at or below it are rejected, so the row
                    // applies only above the bound.
                    if (!(String.Compare(sCurrCustomer, sCustomerNumberTo) > 0))
                    {
                        return false;
                    }
                }
                if (sCustomerGroup.bIsNotNullOrEmpty() && sCustomerGroup != "all")
                {
                    if (sCurrCustomerGroup == sCustomerGroup)
                    {
                        return false;
                    }
                }
                if (lPrintGroupID > 0)
                {
                    if (lCurrPrintGroupID == lPrintGroupID)
                    {
                        return false;
                    }
                }
                if (sUser.bIsNotNullOrEmpty())
                {
                    if (sUser == oClientInfo.oClientProperties.sCurrentUser)
                    {
                        return false;
                    }
                }
                if (sCollectionType.bIsNotNullOrEmpty())
                {
                    if (sCollectionType == sCurrCollectionType)
                    {
                        return false;
                    }
                }
            }
            // Reached when no check rejected the row. A config row with no criteria set therefore
            // applies to every customer in either mode.
            return true;
        }
        /// <summary>
        /// wartet für eine festgelegte Zeit
        /// </summary>
        /// <param name="sSecToWait">Dauer des Wartens in Sekunden</param>
        /// <returns>es wurde gewartet: ja/nein</returns>
        /// <remarks>gleichbedeutend mit Kaufmann-Funktion "Pause"</remarks>
        public static bool gbWait(ClientInfo oClientInfo, string sSecToWait)
        {
            // Convert.ToInt32 throws on empty or non-numeric text, and Math.Abs turns a negative
            // wait into a positive one. The method always returns true once the wait ends.
            int lSecToWait = Math.Abs(Convert.ToInt32(sSecToWait));
            BasicFunctions.DoEvents(lSecToWait * 1000);
            return true;
        }

        /// <summary>
        /// wartet für eine festgelegte Zeit; wenn bUseSystemDoevents = True, so wird die Systemfunktion DOEVENTS für die angegebene Sekundenzahl (höchstens 60) aufgerufen.
        /// </summary>
        /// <param name="sSecToWait">Dauer des Wartens in Sekunden</param>
        /// <returns>es wurde gewartet: ja/nein</returns>
        /// <remarks>gleichbedeutend mit Kaufmann-Funktion "Pause". Parameter bUseSystemDoevents entscheidet über die Nutzung der .NET 2.0 DOEVENTS-Funktion</remarks>
        public static bool gbWait(ClientInfo oClientInfo, string sSecToWait, bool bUseSystemDoevents)
        {
            // The same conversion as the single-argument overload, so "-5" also waits five
            // seconds.
            int lSecToWait = Math.Abs(Convert.ToInt32(sSecToWait));
            if (bUseSystemDoevents)
            {
                // The loop pumps the Windows Forms message queue with no sleep between calls until
                // the end time. It also stops 60 seconds after the start, so a request for 90
                // seconds returns after about 60.
                DateTime dtCurrentTime = DateTime.Now;
                DateTime dtEndTime;
                DateTime dtNoRespone;
                dtNoRespone = dtCurrentTime.AddSeconds(60);
                dtEndTime = dtCurrentTime.AddSeconds(lSecToWait);
                while (dtCurrentTime < dtEndTime)
                {
                    System.Windows.Forms.Application.DoEvents();
                    dtCurrentTime = DateTime.Now;

                    if (DateTime.Now > dtNoRespone)
                        break;//Nach 60 Sekunden soll raus gesprungen werden.
                }
            }
            else
                BasicFunctions.DoEvents(lSecToWait * 1000);
            // The method returns true on both branches; no failure is reported.
            return true;
        }

        /// <summary>
        /// führt den BatchStateObj-Code aus, der im BatchTyp angegeben ist
        /// </summary>
        /// <param name="sBatchID">Stapelnummer der gerade ausgewerteten Stapelposition</param>
        /// <param name="nBatchTypeID">BatchTypID der gerade ausgewerteten Stapelposition</param>
        /// <param name="sInfoString">Infostring, der als Übergabewer verwendet werden kann</param>
        /// <returns>Ausführung erfolgreich: ja / nein</returns>
        /// <param name="oClientInfo"></param>
        /// <remarks>der BatchStateObj-Code stammt aus tsPrintBatchTypes</remarks>
        public static bool gbCallBatchCommitTask(ClientInfo oClientInfo, string sBatchID, string nBatchTypeID, string sInfoString)
        {
            // Reads BatchCommitPage and BusinessTaskFullName for the batch type from
            // tsPrintBatchTypes and builds the object through CreateObject. The explicit cast
            // throws InvalidCastException if that object does not implement IBatchPrintState.
            IBatchPrintState oBatchStateObj;

            string sBatchCommitPage = StringFunctions.Trim(DataMethods.gsGetDBValue(oClientInfo, "BatchCommitPage", "tsPrintBatchTypes", "BatchTypeID=" + DataTypeFunctions.glCInt(nBatchTypeID)));
            string sBusinessTaskFullName = StringFunctions.Trim(DataMethods.gsGetDBValue(oClientInfo, "BusinessTaskFullName", "tsPrintBatchTypes", "BatchTypeID=" + DataTypeFunctions.glCInt(nBatchTypeID)));
            oBatchStateObj = (IBatchPrintState)BasicFunctions.CreateObject(sBatchCommitPage, sBusinessTaskFullName);

            // A null object is logged with both configured names, and false is returned without
            // calling anything.
            if (oBatchStateObj == null)
            {
                oClientInfo.LogSysEvent("oBatchStateObj Unknown: " + sBatchCommitPage + "::" + sBusinessTaskFullName);
                return false;
            }
            // The batch-level hook gbBatchPrinted decides the result, which is passed through
            // unchanged.
            return oBatchStateObj.gbBatchPrinted(oClientInfo, sBatchID, nBatchTypeID, sInfoString);
        }
        /// <summary>
        /// führt den BatchDataStateObj-Code aus, der im BatchTyp angegeben ist
        /// </summary>
        /// <param name="sBatchDataID">BatchDataID der gerade ausgewerteten Stapelposition</param>
        /// <param name="nBatchTypeID">BatchTypID der gerade ausgewerteten Stapelposition</param>
        /// <param name="sInfoString">Infostring, der als Übergabewer verwendet werden kann</param>
        /// <returns>Ausführung erfolgreich: ja / nein</returns>
        /// <param name="oClientInfo"></param>
        /// <remarks>der BatchDataStateObj-Code stammt aus tsPrintBatchTypes</remarks>
        public static bool gbCallBatchDataCommitTask(ClientInfo oClientInfo, string sBatchDataID, string nBatchTypeID, string sInfoString)
        {
            // Uses the same configured object lookup as gbCallBatchCommitTask, but calls the
            // per-entry hook gbBatchDataPrinted with the entry ID.
            IBatchPrintState oBatchStateObj;

            string sBatchCommitPage = StringFunctions.Trim(DataMethods.gsGetDBValue(oClientInfo, "BatchCommitPage", "tsPrintBatchTypes", "BatchTypeID=" + DataTypeFunctions.glCInt(nBatchTypeID)));
            string sBusinessTaskFullName = StringFunctions.Trim(DataMethods.gsGetDBValue(oClientInfo, "BusinessTaskFullName", "tsPrintBatchTypes", "BatchTypeID=" + DataTypeFunctions.glCInt(nBatchTypeID)));

            oBatchStateObj = (IBatchPrintState)BasicFunctions.CreateObject(sBatchCommitPage, sBusinessTaskFullName);

            if (oBatchStateObj == null)
            {
                oClientInfo.LogSysEvent("oBatchStateObj Unknown: " + sBatchCommitPage + "::" + sBusinessTaskFullName);
                return false;
            }
            return oBatchStateObj.gbBatchDataPrinted(oClientInfo, sBatchDataID, nBatchTypeID, sInfoString);
        }

        /// <summary>
        /// fügt die angegebenen Informationen auf einen Stapel ab
        /// </summary>
        /// <param name="nBatchTypeID">Stapeltyp, wie er in Kaufmann festgelegt ist</param>
        /// <param name="oXML">XML-Document mit den Daten des Stapels</param>
        /// <returns>BatchDataID ist die eindeutige Identifikation der Zusatzinformation, wird im tsPrintBatch als BatchDataID abgelegt</returns>
        /// <param name="oClientInfo"></param>
        public static int gnAddBatchData(ClientInfo oClientInfo, int nBatchTypeID, XmlDocument oXML)
        {
            // Reads the description, batch ID and record ID from the Call/Params XML and inserts
            // one tsPrintBatch row. It returns the new BatchDataID, or 0 when no batch is given or
            // any step throws.
            XmlNode oNode;
            string sQuery = "";
            string sParams = "";
            int lBatchID = 0;
            int lBatchDataID = 0;
            string sDesc = "";
            string sRecordID = "";

            try
            {
                // Batch type 1 reads BatchID from the nested DlgParams node and leaves RecordID
                // empty. Every other type, including 2 from gbCreatBatchPrint, reads BatchID and
                // RecordID directly from Params.
                switch (nBatchTypeID)
                {
                    case 1:
                        // A missing node makes the next member access throw. The catch block below
                        // then logs the error and returns 0.
                        oNode = oXML.selectSingleNode("//Call/Params");
                        sParams = oNode.xml;
                        sDesc = XmlFunctions.gsGetXMLText(sParams, "BatchDataDesc");
                        oNode = oXML.selectSingleNode("//Call/Params/DlgParams");
                        // sParams is overwritten here, so for type 1 the Parameter column stores
                        // only the DlgParams subtree, not the whole Params node.
                        sParams = oNode.xml;
                        lBatchID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "BatchID"));
                        break;
                    default:
                        oNode = oXML.selectSingleNode("//Call/Params");
                        sParams = oNode.xml;
                        sDesc = XmlFunctions.gsGetXMLText(sParams, "BatchDataDesc");
                        lBatchID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "BatchID"));
                        sRecordID = XmlFunctions.gsGetXMLText(sParams, "RecordID");
                        break;
                }


                // A missing or non-numeric BatchID converts to 0. This adds a translated error to
                // oErrors and inserts nothing.
                if (lBatchID == 0)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Hinzufügen zu einem Druckstapel: Kein Stapel angegeben."));
                    return 0;
                }

                // The next entry ID is the table maximum plus one, or 1 for an empty table. For
                // example, a maximum of 41 gives 42.
                if (DataMethods.glGetDBCount(oClientInfo, "tsPrintBatch", "", "*") == 0) lBatchDataID = 1;
                else
                {
                    sQuery = "SELECT max(BatchDataID) as Max FROM tsPrintBatch";
                    Recordset oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQuery);
                    if (!oRs.EOF) lBatchDataID = oRs.get_Fields("Max").lValue + 1;
                    oRs.Close();
                }
                // Placeholders are replaced in turn. Text values go through gsStr2Sql, while
                // numbers are inserted as their text form.
                sQuery = "INSERT tsPrintBatch (BatchID,BatchDataDesc,BatchDataID,DateCreated,UserInitials,Parameter,RecordID) VALUES ($0$,$1$,$2$,$3$,$4$,$5$,$6$)";
                sQuery = StringFunctions.Replace(sQuery, "$0$", lBatchID);
                // The description is cut to its first 100 characters before quoting.
                sQuery = StringFunctions.Replace(sQuery, "$1$", DataTools.gsStr2Sql(StringFunctions.Left(sDesc, 100)));
                sQuery = StringFunctions.Replace(sQuery, "$2$", lBatchDataID);
                // DateCreated is today's date with no time of day.
                sQuery = StringFunctions.Replace(sQuery, "$3$", DataTools.gsDateTime2Sql(System.DateTime.Today));
                sQuery = StringFunctions.Replace(sQuery, "$4$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser));
                sQuery = StringFunctions.Replace(sQuery, "$5$", DataTools.gsStr2Sql(sParams));
                // RecordID is converted with glCInt, and type-1 calls always pass an empty value
                // here.
                sQuery = StringFunctions.Replace(sQuery, "$6$", DataTypeFunctions.glCInt(sRecordID));

                DataMethods2.glDBExecute(oClientInfo, sQuery);
                return lBatchDataID;

            }
            catch (Exception ex)
            {
                // Any exception is logged with its message, and 0 is returned, the same value as
                // the missing-batch case.
                oClientInfo.LogSysEvent("wfApsBatchReporting::gnAddBatchData:" + StringFunctions.vbCrLf() + ex.Message);
                return 0;
            }
        }
        /// <summary>
        /// fügt die erforderlichen Parameter auf einen Stapel ab
        /// </summary>
        /// <param name="lBatchID">Stapelnummer, wie sie in Kaufmann festgelegt ist</param>
        /// <param name="lID">die ID (beispielsweise die ReminderID oder SalesOrderID) zu einem Stapel</param>
        /// <param name="lFormID">die FormulaNr. für den Stapel</param>
        /// <param name="sBatchDataDesc">Stapelbeschreibung</param>
        /// <returns>BatchDataID ist die eindeutige Identifikation der Zusatzinformation, wird im tsPrintBatch als BatchDataID abgelegt</returns>
        /// <param name="oClientInfo"></param>
        public static int gnAddBatchData(ClientInfo oClientInfo, int lBatchID, int lID, int lFormID, string sBatchDataDesc)
        {
            // Overload that marks the entry as a reminder in the OrderType element of the stored
            // parameters.
            string sOrderType = "Reminder";
            return gnAddBatchData(oClientInfo, lBatchID, lID, lFormID, sBatchDataDesc, sOrderType);
        }
        /// <summary>
        /// fügt die erforderlichen Parameter auf einen Stapel ab
        /// </summary>
        /// <param name="lBatchID">Stapelnummer, wie sie in Kaufmann festgelegt ist</param>
        /// <param name="lID">die ID (beispielsweise die ReminderID oder SalesOrderID) zu einem Stapel</param>
        /// <param name="lFormID">die FormulaNr. für den Stapel</param>
        /// <param name="sOrderType">"Reminder" oder "Orders"</param>
        /// <param name="sBatchDataDesc">Stapelbeschreibung</param>
        /// <returns>BatchDataID ist die eindeutige Identifikation der Zusatzinformation, wird im tsPrintBatch als BatchDataID abgelegt</returns>
        /// <param name="oClientInfo"></param>
        public static int gnAddBatchData(ClientInfo oClientInfo, int lBatchID, int lID, int lFormID, string sBatchDataDesc, string sOrderType)
        {
            // Builds the Params XML itself from the IDs and inserts one tsPrintBatch row. It
            // returns the new BatchDataID, or 0 after a logged exception.
            string sQuery;
            string sParams;
            int lBatchDataID = 0;
            Recordset oRs;

            try
            {
                // A form ID of 0 is stored as 1.
                if (lFormID == 0) lFormID = 1;
                // The next entry ID is the table maximum plus one, or 1 for an empty table, as in
                // the XmlDocument overload.
                if (DataMethods.glGetDBCount(oClientInfo, "tsPrintBatch", "", "*") == 0) lBatchDataID = 1;
                else
                {
                    sQuery = "SELECT max(BatchDataID) as Max FROM tsPrintBatch";
                    oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQuery);
                    if (!oRs.EOF) lBatchDataID = oRs.get_Fields("Max").lValue + 1;
                    oRs.Close();
                }
                // Example: ID 17, batch 3, form 5 and "Reminder" give
                // <Params><RecordID>17</RecordID><BatchID>3</BatchID>…<FormID>5</FormID><OrderType>Reminder</OrderType></Params>.
                // gsXmlToQryString later turns each child into a name=value pair.
                sParams = "<Params><RecordID>" + lID + "</RecordID><BatchID>" + lBatchID + "</BatchID><BatchDataDesc><![CDATA[" + sBatchDataDesc + "]]></BatchDataDesc><FormID>" + lFormID + "</FormID><OrderType>" + sOrderType + "</OrderType></Params>";
                sQuery = "INSERT tsPrintBatch (BatchID,BatchDataDesc,BatchDataID,DateCreated,UserInitials,Parameter,RecordID) VALUES ($0$,$1$,$2$,$3$,$4$,$5$,$6$)";
                sQuery = StringFunctions.Replace(sQuery, "$0$", lBatchID);
                // Unlike the XmlDocument overload, the description is stored without truncation.
                sQuery = StringFunctions.Replace(sQuery, "$1$", DataTools.gsStr2Sql(sBatchDataDesc));
                sQuery = StringFunctions.Replace(sQuery, "$2$", lBatchDataID);
                sQuery = StringFunctions.Replace(sQuery, "$3$", DataTools.gsDateTime2Sql(System.DateTime.Today));
                sQuery = StringFunctions.Replace(sQuery, "$4$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser));
                sQuery = StringFunctions.Replace(sQuery, "$5$", DataTools.gsStr2Sql(sParams));
                // The RecordID column receives lID directly, matching the RecordID element in the
                // stored XML.
                sQuery = StringFunctions.Replace(sQuery, "$6$", lID);

                DataMethods2.glDBExecute(oClientInfo, sQuery);
                return lBatchDataID;

            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("wfApsBatchReporting::gnAddBatchData:" + StringFunctions.vbCrLf() + ex.Message);
                return 0;
            }
        }
        /// <summary>
        /// erstellt aus dem angegebenen XML-Code einen Querystring
        /// </summary>
        /// <param name="sBatchDataID">ID des Stapeldatensatzes</param>
        /// <returns>Querystring, der dirkt an Reportaufrufe etc. übergeben werden kann</returns>
        public static string gsXmlToQryString(ClientInfo oClientInfo, string sBatchDataID)
        {
            // Loads an entry's stored Parameter XML and turns each child of its Params node into
            // name=value text, in document order.
            XmlNode oRoot;
            int iDircounter;
            string sQueryString = "";
            XmlDocument oXML = new XmlDocument();

            try
            {
                // "0" or an empty ID returns just "?", with no database access.
                if (sBatchDataID == "0" || sBatchDataID.bIsNullOrEmpty()) return "?";
                oXML.loadXML(DataMethods.gsGetDBValue(oClientInfo, "Parameter", "tsPrintBatch", "BatchDataID=" + DataTypeFunctions.glCInt(sBatchDataID)));
                oRoot = oXML.selectSingleNode("//Params");
                // Example: the Params from gnAddBatchData's numeric overload give
                // "?RecordID=17&BatchID=3&BatchDataDesc=…&FormID=5&OrderType=Reminder". Each value
                // is the node's text.
                for (iDircounter = 0; iDircounter <= oRoot.childNodes().length - 1; iDircounter++)
                    sQueryString = sQueryString + "&" + oRoot.childNodes()[iDircounter].nodeName + "=" + oRoot.childNodes()[iDircounter].text;
                sQueryString = "?" + sQueryString;
                // Every pair is prefixed with "&", so the first one follows "?&". Replacing that
                // pair with "?" fixes the start.
                sQueryString = StringFunctions.Replace(sQueryString, "?&", "?", true);
                return sQueryString;
            }
            catch (Exception ex)
            {
                // On any exception the error is logged and an empty string is returned, which
                // differs from the "?" returned for ID 0.
                oClientInfo.LogSysEvent("wfApsBatchReporting::gsXmlToQryString:" + StringFunctions.vbCrLf() + ex.Message);
                return "";
            }
        }

        /// <summary>
        /// zerlegt das als Parameter übergebene Tagparam "sTagString" in Name-Wert-Paare und liefert die Variablen als String zurück
        /// </summary>
        /// <param name="sTagString">der von einem gleichmäßig aufgebauten String zerlegt werden soll</param>
        /// <param name="sValueName">Name der Variablen, deren Wert zurückgegeben werden soll</param>
        /// <remarks>Achtung: der sValueName ist "case sensitiv"</remarks>
        /// <returns>Wert der Variablen</returns>
        public static string gsGetTagValue(string sTagString, string sValueName)
        {
            // Tag strings hold "Name:Value;" pairs, as gsSetTagValue writes them. The first
            // occurrence of the name as a substring is used, so a name found inside a longer
            // earlier name matches there.
            if (sTagString.bIsNullOrEmpty()) return "";
            int lPos = StringFunctions.InStr(1, sTagString, sValueName, false);
            if (lPos == 0) return "";

            int lStartPos;
            int lEndPos;
            // Start skips the name and its ":" separator; the end is the first ";" after the name.
            // For example, in "ColSpan:2;RowSpan:3;" with "RowSpan": lPos=11, start=19, end=20,
            // length 1, giving "3".
            lStartPos = lPos + StringFunctions.Len(sValueName) + 1;
            lEndPos = StringFunctions.InStr(lPos, sTagString, ";", false);
            int length = lEndPos - lStartPos;
            return StringFunctions.Mid(sTagString, lStartPos, Math.Abs(length));
        }
        /// <summary>
        /// setzt den Wert einer Variablen im übergebenen TagString auf den neuen Wert
        /// </summary>
        /// <param name="sTagString"></param>
        /// <param name="sValueName"></param>
        /// <param name="sValue"></param>
        /// <returns></returns>
        internal static string msSetTagValue(string sTagString, string sValueName, string sValue)
        {
            // Passes its own parameter by ref, so callers need no variable of their own.
            return gsSetTagValue(sTagString, sValueName, ref sValue);
        }
        /// <summary>
        /// setzt den Wert einer Variablen im übergebenen TagString auf den neuen Wert
        /// </summary>
        /// <param name="sTagString"></param>
        /// <param name="sValueName"></param>
        /// <param name="sValue"></param>
        /// <returns></returns>
        public static string gsSetTagValue(string sTagString, string sValueName, ref string sValue)
        {
            // When the name is found, the text between ":" and the next ";" is replaced. Otherwise
            // a new "Name:Value;" pair is appended. The ref argument is only read, never changed.
            int lPos = StringFunctions.InStr(1, sTagString, sValueName, false);
            if (lPos != 0)
            {
                int lStartPos;
                int lEndPos;
                lStartPos = lPos + StringFunctions.Len(sValueName) + 1;
                lEndPos = StringFunctions.InStr(lPos, sTagString, ";", false);

                // For example, setting ColSpan to 4 in "ColSpan:2;": Left(8) gives "ColSpan:",
                // plus "4", plus Mid(10) giving ";", for "ColSpan:4;". Setting RowSpan 3 on ""
                // appends "RowSpan:3;".
                sTagString = StringFunctions.Left(sTagString, lStartPos - 1) + sValue + StringFunctions.Mid(sTagString, lEndPos);
            }
            else sTagString = sTagString + sValueName + ":" + sValue + ";";

            return sTagString;
        }

        /// <summary>
        /// ermittelt aus dem XML-Code die Gesamtbreite eines Objekts
        /// </summary>
        /// <param name="sDesignType">gibt an, ob es sich um eine Abrechnung oder einen Report handelt, ist vom Typ wfEnumIapDesignType, muss noch implementiert werden</param>
        /// <param name="row"></param>
        /// <param name="col"></param>
        /// <returns>Gesamtbreite des Objekts (inklusive Colspan)</returns>
        public static string gsGetColspanWidth(XmlDocument oXML, string sDesignType, int row, int col)
        {
            // The cell's own ColSpan, default 1, sets how many width boxes are joined.
            string sValue = gsGetXMLValue(oXML, "Params", row, col);
            bool bcolspan = false;
            string sColSpan = gsGetTagValue(sValue, "ColSpan");
            if (sColSpan.bIsNullOrEmpty()) sColSpan = "1";
            int lColSpan = DataTypeFunctions.glCInt(sColSpan);
            if (lColSpan > 1) bcolspan = true;

            int lCnt;
            int spanwidth = 0;
            sValue = "";
            string sSpan = "";
            // spanwidth counts the grid columns covered by the cells left of col in the same row,
            // each adding its ColSpan or 1. For example, cells with ColSpan 2 and none before col
            // 3 give spanwidth 3.
            for (lCnt = 1; lCnt <= col - 1; lCnt++)
            {
                sValue = gsGetXMLValue(oXML, "Params", row, lCnt);
                sSpan = gsGetTagValue(sValue, "ColSpan");
                if (sSpan.bIsNotNullOrEmpty())
                    spanwidth = spanwidth + DataTypeFunctions.glCInt(sSpan);
                else
                    spanwidth++;
            }

            string sItemTotalWidth = "";
            string sTagStr;
            int lOverlappedRowSpan = 0;
            // With spanwidth 3 and a ColSpan of 3, width boxes 4 to 6 are read, each shifted by
            // the row-span offset. This yields an expression such as "w4+w5+w6".
            int lRColEnd = spanwidth + lColSpan;

            for (lCnt = spanwidth + 1; lCnt <= lRColEnd; lCnt++)
            {
                // The offset is computed with the same arguments on every pass, so it is the same
                // for each box. It shifts past grid columns held by row-spanning cells from rows
                // above.
                lOverlappedRowSpan = mlGetOverlappedRowSpan(oXML, sDesignType, row, col);
                sTagStr = gsGetWidthBoxValue(oXML, lCnt + lOverlappedRowSpan);
                // Empty width texts are skipped, so no "+" is added for them.
                if (sItemTotalWidth.bIsNotNullOrEmpty() && sTagStr.bIsNotNullOrEmpty()) sItemTotalWidth = sItemTotalWidth + "+";
                if (sTagStr.bIsNotNullOrEmpty()) sItemTotalWidth = sItemTotalWidth + sTagStr;
            }
            return sItemTotalWidth;

        }
        /// <summary>
        /// ermittelt die Summe der Spalten, die von einem Rowspan-Eintrag überlappt werden
        /// </summary>
        /// <param name="sDesignType">bestimmt, ob der Abrechnungs- oder Textdesigner verwendet wird, selzeit noch nicht genutzt</param>
        /// <param name="row">an dieser Stelle startet der RowSpan</param>
        /// <param name="col">an dieser Stelle steht das aktuell ausgewertete Objekt</param>
        public static int mlGetOverlappedRowSpan(XmlDocument oXML, string sDesignType, int row, int col)
        {
            // Sums the column widths of cells in earlier rows whose RowSpan reaches down into row,
            // so later lookups can shift past those grid columns.
            int lRowCnt;
            int lColCnt;
            int lColSpanWidth = 0;
            string sTagStr = "";
            int lRowSpan = 0;
            string sValue = "";
            string sColSpan = "";
            int lColSpan = 0;
            string sKey = "";
            int lEndRow = 0;

            // Row 1 has no rows above it, so nothing can overlap it.
            if (row <= 1) return 0;

            int lMaxCol = glMaxColCount(oXML);

            // Scans cell positions 1 to col in each row above. Each overlapping cell increases
            // col, extending the scan by one position. For example, cell (1,1) with RowSpan 2 and
            // ColSpan 2, queried at (2,1), adds 2, and column 2 is then checked too.
            for (lColCnt = 1; lColCnt <= col; lColCnt++)
            {
                for (lRowCnt = 1; lRowCnt <= row - 1; lRowCnt++)
                {
                    sKey = "_" + lRowCnt + "_" + lColCnt;

                    // Rows with fewer cells are skipped, so short rows do not throw in
                    // gsGetXMLValue.
                    if (gbXMLValueExists(oXML, lRowCnt, lColCnt))
                    {
                        sValue = gsGetXMLValue(oXML, "Params", lRowCnt, lColCnt);
                        sColSpan = gsGetTagValue(sValue, "RowSpan");
                        // A missing RowSpan or "1" means the cell stays in its own row.
                        if (sColSpan.bIsNotNullOrEmpty() && sColSpan != "1")
                        {
                            lRowSpan = DataTypeFunctions.glCInt(sColSpan);
                            // The cell covers rows lRowCnt to lEndRow inclusive. For example,
                            // RowSpan 3 at row 1 ends at row 3, so it overlaps queries for rows 2
                            // and 3.
                            lEndRow = lRowCnt + lRowSpan - 1;
                            if (lEndRow >= row && lRowCnt < row)
                            {
                                sColSpan = gsGetTagValue(sValue, "ColSpan");
                                if (sColSpan.bIsNullOrEmpty()) sColSpan = "1";
                                lColSpan = DataTypeFunctions.glCInt(sColSpan);
                                // Both branches increase col, so a multi-column overlap still
                                // extends the scan by only one position.
                                if (lColSpan > 1)
                                {
                                    lColSpanWidth = lColSpanWidth + lColSpan;
                                    col++;
                                }
                                else
                                {
                                    lColSpanWidth = lColSpanWidth + 1;
                                    col++;
                                }
                            }
                        }
                    }
                }
            }
            return lColSpanWidth;
        }
        /// <summary>
        /// ermittelt aus dem Querystring die Gesamthöhe des Items (inklusive RowSpan)
        /// </summary>
        /// <param name="sDesignType">gibt an, ob es sich um eine Abrechnung oder einen Report handelt, ist vom Typ wfEnumIapDesignType, muss noch implementiert werden</param>
        /// <param name="row"></param>
        /// <param name="col"></param>
        /// <returns>Gesamthöhe des Item-Campos inklusive RowSpan</returns>
        public static string gsGetRowspanHeight(XmlDocument oXML, string sDesignType, int row, int col)
        {
            // Joins, with "+", the Height texts of every row the cell spans, from row to
            // row+RowSpan-1. For example, RowSpan 2 with heights "10" and "12" gives "10+12".
            string sValue = gsGetXMLValue(oXML, "Params", row, col);
            bool browspan = false;
            string sRowSpan = gsGetTagValue(sValue, "RowSpan");
            if (sRowSpan.bIsNullOrEmpty()) sRowSpan = "1";
            int lRowSpan = DataTypeFunctions.glCInt(sRowSpan);

            string sItemTotalHeight = "";
            for (int iCnt = row; iCnt <= row + lRowSpan - 1; iCnt++)
            {
                // The "+" is added before each later row's height is looked up, so a row where no
                // height is found leaves a trailing "+".
                if (sItemTotalHeight.bIsNotNullOrEmpty()) sItemTotalHeight = sItemTotalHeight + "+";
                if (gsGetXMLValue(oXML, "Height", iCnt, col).bIsNotNullOrEmpty()) sItemTotalHeight = sItemTotalHeight + gsGetXMLValue(oXML, "Height", iCnt, col);
                else
                {
                    // When the cell itself has no Height text in that row, the first non-empty
                    // Height among the cells to its left is used instead.
                    for (int indx = 1; indx <= col - 1; indx++)
                    {
                        string Width = gsGetXMLValue(oXML, "Height", iCnt, indx);
                        if (Width.bIsNotNullOrEmpty())
                        {
                            sItemTotalHeight = sItemTotalHeight + Width;
                            break;
                        }

                    }
                }
            }
            return sItemTotalHeight;
        }

        /// <summary>
        /// Counts the child nodes of the nRow-th wfSectionRow in document order, 1-based. It
        /// returns 0 when there are fewer rows.
        /// </summary>
        private static int mnGetColCount(XmlDocument oXML, int nRow)
        {
            int iRow = 0;
            XmlNode oRoot;
            XmlNodeList oNodeList;

            oRoot = oXML.documentElement;

            oNodeList = oRoot.selectNodes("//wfSectionRow");
            foreach (XmlNode oRNode in oNodeList)
            {
                iRow++;
                if (iRow == nRow) return oRNode.childNodes().length;
            }
            return 0;
        }


        /// <summary>
        /// Finds the lRow-th wfSectionRow and its lCol-th child, both 1-based, and returns the text
        /// of that cell's sNode child. It returns "" when the document has no root or the position
        /// is out of range.
        /// </summary>
        public static string gsGetXMLValue(XmlDocument oXML, string sNode, int lRow, int lCol)
        {
            int iRow = 0;
            int iCol = 0;
            XmlNode oRoot;
            XmlNodeList oNodeList;
            XmlNodeList oNodeCellList;
            string sResult = "";
            oRoot = oXML.documentElement;
            if (oRoot == null) return "";
            oNodeList = oRoot.selectNodes("//wfSectionRow");
            foreach (XmlNode oRNode in oNodeList)
            {
                // Rows are counted across every wfSectionRow in the document, because "//"
                // searches all depths.
                iRow++;
                if (iRow == lRow)
                {
                    oNodeCellList = oRNode.childNodes();
                    foreach (XmlNode oCtrlNode in oNodeCellList)
                    {
                        iCol++;
                        if (iCol == lCol)
                        {
                            return oCtrlNode.selectSingleNode(sNode).text;
                        }
                    }
                }
            }
            return "";
        }

        /// <summary>
        /// Walks rows and cells exactly as gsGetXMLValue does. It reports only whether the 1-based
        /// position exists, without reading any child.
        /// </summary>
        public static bool gbXMLValueExists(XmlDocument oXML, int lRow, int lCol)
        {
            int iRow = 0;
            int iCol = 0;
            XmlNode oRoot;
            XmlNodeList oNodeList;
            XmlNodeList oNodeCellList;
            string sResult = "";
            oRoot = oXML.documentElement;
            if (oRoot == null) return false;
            oNodeList = oRoot.selectNodes("//wfSectionRow");
            foreach (XmlNode oRNode in oNodeList)
            {
                iRow++;
                if (iRow == lRow)
                {
                    oNodeCellList = oRNode.childNodes();
                    foreach (XmlNode oCtrlNode in oNodeCellList)
                    {
                        iCol++;
                        if (iCol == lCol)
                        {
                            return true;
                        }
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Returns the child count of the widest wfSectionRow, or 0 when there is no root or there
        /// are no rows.
        /// </summary>
        public static int glMaxColCount(XmlDocument oXML)
        {
            int iRow = 0;
            int itempMaxCol = 0;
            int iMaxCol = 0;
            XmlNode oRoot;
            XmlNodeList oNodeList;
            XmlNodeList oNodeCellList;
            oRoot = oXML.documentElement;
            if (oRoot == null) return 0;
            oNodeList = oRoot.selectNodes("//wfSectionRow");
            foreach (XmlNode oRNode in oNodeList)
            {
                iRow++;
                oNodeCellList = oRNode.childNodes();
                foreach (XmlNode oCtrlNode in oNodeCellList)
                {
                    itempMaxCol++;
                }

                if (itempMaxCol > iMaxCol)
                    iMaxCol = itempMaxCol;

                // The per-row counter is reset so each row is measured on its own.
                itempMaxCol = 0;
            }
            return iMaxCol;
        }

        /// <summary>
        /// Returns the text of the lCol-th child, 1-based, of the first wfSectionWidths node. It
        /// returns "" when lCol is past the last width or there is no root.
        /// </summary>
        public static string gsGetWidthBoxValue(XmlDocument oXML, int lCol)
        {
            int iCol = 0;
            XmlNode oRoot;
            XmlNodeList oNodeCellList;
            oRoot = oXML.documentElement;
            if (oRoot == null) return "";
            oNodeCellList = oRoot.selectSingleNode("//wfSectionWidths").childNodes();
            foreach (XmlNode oCtrlNode in oNodeCellList)
            {
                iCol++;
                if (iCol == lCol)
                    return oCtrlNode.text;
            }
            return "";
        }

        /// <summary>
        /// ermittelt die nächste freie BatchID für einen Stapel
        /// </summary>
        /// <param name="sBatchDesc"></param>
        /// <param name="lBatchTypeID"></param>
        /// <returns></returns>
        public static int glGetNewPrintBatchID(ClientInfo oClientInfo, string sBatchDesc, int lBatchTypeID)
        {
            // Creates the batch with division 0.
            return glGetNewPrintBatchID(oClientInfo, sBatchDesc, lBatchTypeID, 0);
        }
        /// <summary>
        /// ermittelt die nächste freie BatchID für einen Stapel
        /// </summary>
        /// <param name="sBatchDesc"></param>
        /// <param name="lBatchTypeID"></param>
        /// <param name="lDivisionNr">Zugehörigkeit</param>
        /// <returns></returns>
        public static int glGetNewPrintBatchID(ClientInfo oClientInfo, string sBatchDesc, int lBatchTypeID, int lDivisionNr)
        {
            // The next batch ID is the tsPrintBatches maximum plus one, or 1 for an empty table.
            // For example, a maximum of 7 gives 8. The header row is inserted before the ID is
            // returned.
            int iBatchID = 0;
            string sQuery;

            if (DataMethods.glGetDBCount(oClientInfo, "tsPrintBatches", "", "*") == 0) iBatchID = 1;
            else
            {
                sQuery = "SELECT max(BatchID)as maxID FROM tsPrintBatches";
                Recordset oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQuery);
                if (!oRs.EOF) iBatchID = oRs.get_Item("maxID").lValue + 1;
                oRs.Close();

            }

            // DateCreated uses gsDate2Sql with today's date, and the description is quoted through
            // gsStr2Sql.
            sQuery = @"INSERT tsPrintBatches (BatchID,BatchDesc,BatchTypeID, DateCreated, DivisionNr) VALUES (" + DataTypeFunctions.gsCStr(iBatchID) + "," + DataTools.gsStr2Sql(sBatchDesc) + "," + lBatchTypeID + "," + DataTools.gsDate2Sql(System.DateTime.Today) + "," + lDivisionNr + ")";
            DataMethods2.glDBExecute(oClientInfo, sQuery);
            return iBatchID;
        }

      
        /// <summary>
        /// erstellt den Batchdatensatz für den oben festgelegten BatchTyp
        /// </summary>
        /// <param name="lOrderID"></param>
        /// <param name="lBatchPrintID"></param>
        /// <param name="sDesc"></param>
        /// <param name="sType"></param>
        /// <returns></returns>
        /// <param name="oClientInfo"></param>
        public static bool gbCreatBatchPrint(ClientInfo oClientInfo, int lOrderID, int lBatchPrintID, string sDesc, string sType, string sFormInfo = null)
        {
            // Splits the form list on ";" and adds one batch entry per piece. Each entry carries
            // the order ID, batch ID, description, type and that form ID.
            string sOrderID;
            string sBatchPrintID;
            string sRecordXMLData;

            int iID;
            XmlDocument oXML = new XmlDocument();

            sOrderID = DataTypeFunctions.gsCStr(lOrderID);
            sBatchPrintID = DataTypeFunctions.gsCStr(lBatchPrintID);

            // When no list is supplied, it is computed with the default overloads: optional forms
            // included, Direct or Server print types, and no smart reports.
            if (sFormInfo == null) sFormInfo = ToolFunctions.gsGetFormsToPrint(oClientInfo, sOrderID, sType);
            string[] saFormInfo = StringFunctions.Split(sFormInfo, ";");
            for (int iCnt = 0; iCnt <= BasicFunctions.UBound(saFormInfo); iCnt++)
            {
                // The XML follows the Call/Params layout that gnAddBatchData reads for any batch
                // type other than 1.
                sRecordXMLData = "<Call><Params>";
                sRecordXMLData = sRecordXMLData + "<OrderType>" + sType + "</OrderType>";
                sRecordXMLData = sRecordXMLData + "<RecordID>" + sOrderID + "</RecordID>";
                sRecordXMLData = sRecordXMLData + "<BatchID>" + sBatchPrintID + "</BatchID>";
                sRecordXMLData = sRecordXMLData + "<BatchDataDesc><![CDATA[" + sDesc + "]]></BatchDataDesc>";
                sRecordXMLData = sRecordXMLData + "<FormID>" + saFormInfo[iCnt] + "</FormID>";
                sRecordXMLData += "</Params></Call>";

                oXML.loadXML(sRecordXMLData);
                // The same XmlDocument is reloaded on each pass. Batch type 2 takes
                // gnAddBatchData's default branch, which also stores sOrderID in the RecordID
                // column.
                iID = ToolFunctions.gnAddBatchData(oClientInfo, 2, oXML);
            }
            // true is returned regardless of the entry IDs gnAddBatchData returns, including 0.
            return true;
        }

        /// <summary>
        /// Selects which PrintType values the form lookup accepts. DirectOrServer is the default
        /// used by the shorter overloads.
        /// </summary>
        /// <summary>tsPrintBatchTypes.BatchTypeID of a print batch (2: sales order documents).</summary>
        public enum wfEnumPrintOrderTypes
        {
            Sales = 2
        }

        /// <summary>
        /// Each member maps to one PrintType condition in gsGetFormsToPrint. The combined members
        /// become OR lists of Direct, Server and, for DirectOrServerOrBatch, Batch.
        /// </summary>
        public enum wfEnumPrintFormTypes
        {
            /// <summary>
            /// Value 0 is also the fallback for any value not matched explicitly in
            /// gsGetFormsToPrint.
            /// </summary>
            DirectOrServer = 0,
            EMailAsPDF = 1,
            EMailDef = 2,
            Direct = 3,
            Server = 4,
            Batch = 5,
            /// <summary>
            /// The only member that accepts Batch together with Direct and Server.
            /// </summary>
            DirectOrServerOrBatch = 6,
        }

    }
}
