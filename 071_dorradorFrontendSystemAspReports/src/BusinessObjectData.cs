/*
 * Supplies the report engine with data for sales and purchase orders: oRsGetData maps an object
 * name to a recordset builder, and gbGetFields lists the columns a report can bind, with
 * descriptions. Each builder reads txtOrderID from the XML parameters and loads the order through
 * glReadSalesOrder or glReadPurchaseOrder. The loaded order and its ID are cached in
 * oReport.oUserParams, so header, positions, taxes and payments of one order share a single loaded
 * object. Recordsets take their shape from empty table queries plus attribute columns and are
 * filled from the in-memory order rather than from stored rows. Object names without a built-in
 * case are handed to add-ins through SysEvents.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using System;
using System.Collections.Generic;
using System.Linq;

namespace dorrador.FrontendSystem.AspReports
{
    /// <summary>
    /// Holds no state of its own: everything kept between calls lives in the SmartReport's
    /// oUserParams, under CurrentSalesOrderID/CurrentSalesOrder and
    /// CurrentPurchaseOrderID/CurrentPurchaseOrder.
    /// </summary>
    internal class BusinessObjectData
    {
        /// <summary>
        /// Same as the five-argument overload with lRowCount 0, which the position builders treat
        /// as no row limit.
        /// </summary>
        public static Recordset oRsGetData(ClientInfo oClientInfo, string sObjectName, string sParams, SmartReport oReport)
        {
            return oRsGetData(oClientInfo, sObjectName, sParams, oReport, 0);
        }

        /// <summary>
        /// Dispatches on the object name. lRowCount reaches only the position builders, and add-ins
        /// through the event parameters. Returns null, with an error added to oClientInfo.oErrors,
        /// when nothing serves the name.
        /// </summary>
        public static Recordset oRsGetData(ClientInfo oClientInfo, string sObjectName, string sParams, SmartReport oReport, int lRowCount)
        {
            // sObjectName.LCase() is matched against the lowercase labels below; any other name
            // falls through to the add-in event.
            switch (sObjectName.LCase())
            {
                case "salesorder":
                    return oRsGetSalesOrder(oClientInfo, sParams, oReport);
                case "salesorderpos":
                    return oRsGetSalesOrderPositions(oClientInfo, sParams, oReport, lRowCount);
                case "salesordertax":
                    return oRsGetSalesOrderTaxes(oClientInfo, sParams, oReport);
                case "salesorderpayment":
                    return oRsGetSalesOrderPayments(oClientInfo, sParams, oReport);
                case "purchaseorder":
                    return oRsGetPurchaseOrder(oClientInfo, sParams, oReport);
                case "purchaseorderpos":
                    return oRsGetPurchaseOrderPositions(oClientInfo, sParams, oReport, lRowCount);
                case "purchaseordertax":
                    return oRsGetPurchaseOrderTaxes(oClientInfo, sParams, oReport);
                case "purchaseorderpayment":
                    return oRsGetPurchaseOrderPayments(oClientInfo, sParams, oReport);
                default:
                    // für alle anderen Objekte, die von Addins zur Verfügung gestellt werden
                    DynamicObject oPara = new DynamicObject();
                    // Add-in handlers receive the report, the object name as the caller passed it,
                    // the raw XML parameters and the row limit. They return their result in the
                    // Recordset property of this same object.
                    oPara.set_Prop("Report", oReport);
                    oPara.set_Prop("BusinessObjectName", sObjectName);
                    oPara.set_Prop("XMLParams", sParams);
                    oPara.set_Prop("RowCount", lRowCount);
                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "SmartReport", "GetBusinessObjectData", sObjectName, oPara);
                    // A handler that sets nothing leaves this null, which is reported below as an
                    // unknown object name.
                    object oRet = oPara.get_oProp("Recordset");

                    if (oRet != null)
                        return (Recordset)oRet;
                    else
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Datenermittlung: Unbekannter Objektname"));
                        return null;
                    }
            }
        }

        /// <summary>
        /// Builds two parallel lists, sIDs and sDescs, with every entry prefixed by ';'. Table
        /// fields come first, sorted by description, then attribute fields, then licensed custom
        /// fields. Example: fields A and B described as Zeta and Alpha give sIDs ';B;A' and sDescs
        /// ';Alpha;Zeta'. Returns false only when neither the before-event nor the switch supplies
        /// a table.
        /// </summary>
        public static bool gbGetFields(ClientInfo oClientInfo, string sObjectName, ref string sIDs, ref string sDescs)
        {
            string sTable = string.Empty;
            int lEntityID = 0;
            string sFields = string.Empty;
            string sOrderBy = string.Empty;
            string sGroupBy = string.Empty;

            DynamicObject oPara = new DynamicObject();
            oPara.set_Prop("ObjectName", sObjectName);
            oPara.set_Prop("IDs", sIDs);
            oPara.set_Prop("Descs", sDescs);
            // The before-event may supply Table, Fields, GroupBy, OrderBy, EntityID and even a
            // different ObjectName, and everything below uses the values read back here. A handler
            // that sets Table therefore bypasses the built-in switch, and its EntityID decides
            // whether attributes are listed.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SmartReport", "GetBusinessObjectFields", sObjectName, oPara);
            sIDs = oPara.get_sProp("IDs");
            sDescs = oPara.get_sProp("Descs");
            sTable = oPara.get_sProp("Table");
            sFields = oPara.get_sProp("Fields");
            sGroupBy = oPara.get_sProp("GroupBy");
            sOrderBy = oPara.get_sProp("OrderBy");
            lEntityID = oPara.get_lProp("EntityID");
            sObjectName = oPara.get_sProp("ObjectName");

            // An empty field list means all columns of the table.
            if (string.IsNullOrEmpty(sFields)) sFields = "*";

            // Reached only when no handler named a table. The entity IDs set here are the same
            // ones the record builders pass to mAddAttrFields, so the Attribute_ IDs listed here
            // match the columns those recordsets carry.
            if (string.IsNullOrWhiteSpace(sTable))
            {

                switch (sObjectName.LCase())
                {
                    case "salesorder":
                        sTable = "tdSalesOrders";
                        lEntityID = 3000;
                        break;
                    case "salesorderpos":
                        sTable = "tdSalesOrderPos";
                        lEntityID = 3100;
                        break;
                    case "salesordertax":
                        sTable = "tdSalesOrderTaxes";
                        // Mirrors the extra CurrUnit column that oRsGetSalesOrderTaxes adds, so
                        // the field list matches the recordset the report receives. Tax and
                        // payment objects get no entity ID and so no attribute fields.
                        sFields += ",'' AS CurrUnit";
                        break;
                    case "salesorderpayment":
                        sTable = "tdSalesOrderPayments";
                        break;
                    case "purchaseorder":
                        sTable = "tdPurchaseOrders";
                        lEntityID = 4000;
                        break;
                    case "purchaseorderpos":
                        sTable = "tdPurchaseOrderPos";
                        lEntityID = 4100;
                        break;
                    case "purchaseordertax":
                        sTable = "tdPurchaseOrderTaxes";
                        // Same CurrUnit column that oRsGetPurchaseOrderTaxes adds.
                        sFields += ",'' AS CurrUnit";
                        break;
                    case "purchaseorderpayment":
                        sTable = "tdPurchaseOrderPayments";
                        break;
                    default:
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Feldermittlung: Unbekannter Objektname"));
                        return false;
                }
            }


            FastString osIDs = new FastString();
            FastString osDescs = new FastString();
            Dictionary<string, string> odDict = new Dictionary<string, string>();

            // The condition 1=2 matches no rows, so this query yields only the column structure of
            // the table, join expression or grouped select.
            Recordset rsList = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTable, "1=2", sGroupBy, sOrderBy);
            string sFieldDesc = string.Empty;

            foreach (Field fld in rsList.Fields)
            {
                sFieldDesc = fld.Name;
                // Dictionary descriptions are looked up only for plain table names. A field name
                // over 100 characters, a table expression over 50 characters, or one containing '
                // join ' keeps the raw field name as its description.
                if (fld.Name.Length <= 100 && sTable.Length <= 50 && !sTable.ToLower().Contains(" join "))
                    sFieldDesc = Dictionary.gsGetDBFieldDescription(oClientInfo, fld.Name, "", sTable);
                // Keys are field names; if the query returned the same name twice, odDict.Add
                // would throw.
                odDict.Add(fld.Name, sFieldDesc);
            }

            // Sortieren
            foreach (var DictItem in odDict.OrderBy(o => o.Value))
            {
                // Entries are sorted by description, not by field name. The ';' prefix makes both
                // strings start with a separator and keeps their entries index-aligned.
                osIDs.bAppend(";" + DictItem.Key);
                osDescs.bAppend(";" + DictItem.Value);
            }

            // Attribute
            if (lEntityID > 0)
            {
                // The translated prefix plus a space marks attribute descriptions so they stand
                // apart from table fields.
                string sAttrPrefix = Dictionary.gsTranslate(oClientInfo, "Kennz.") + " ";
                // Lists the attributes linked through tdAttributeTargets to this entity ID,
                // ordered by their description. They are appended after the sorted table fields
                // rather than merged into them.
                rsList = DataMethods.grsGetDBRecordset(oClientInfo, "a.AttributeName, a.AttributeDesc", "tdAttributes a INNER JOIN tdAttributeTargets at ON a.AttributeName=at.AttributeName AND at.AttributeEntity=" + lEntityID.ToString(), "", "", "a.AttributeDesc");
                while (!rsList.EOF)
                {
                    osIDs.bAppend(";Attribute_" + rsList[0].sValue);
                    // Semicolons inside an attribute description become commas, because ';'
                    // separates the entries of sDescs.
                    osDescs.bAppend(";" + sAttrPrefix + rsList[1].sValue.Replace(";", ","));
                    rsList.MoveNext();
                }
            }

            // Kundenerweiterungen
            rsList = DataMethods.grsGetDBRecordset(oClientInfo, "FieldName, FieldDesc, Edition, PartnerID, ModuleID", "tdSmartReportCustomFields", "DataSourceType=4 AND DataSource=" + sObjectName.gs2Sql(), "", "FieldDesc");
            while (!rsList.EOF)
            {
                // A custom field is listed only when its edition passes the database edition check
                // and its partner module is available. Otherwise it is skipped, but the cursor
                // still advances.
                if (Sys.Permissions.Editions.gbCheckDBEditions(oClientInfo, rsList["Edition"].sValue) && Sys.Permissions.AddInModules.gbModuleAvailable(oClientInfo, rsList["PartnerID"].sValue, rsList["ModuleID"].sValue))
                {
                    // Custom field IDs get the CF_ prefix, and their descriptions go through
                    // translation.
                    osIDs.bAppend(";CF_" + rsList[0].sValue);
                    osDescs.bAppend(";" + Dictionary.gsTranslate(oClientInfo, rsList[1].sValue));
                }
                rsList.MoveNext();
            }



            // The builders are handed to the after-event before their text is read into sIDs and
            // sDescs.
            oPara.set_Prop("osIDs", osIDs);
            oPara.set_Prop("osDescs", osDescs);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SmartReport", "GetBusinessObjectFields", sObjectName, oPara);

            sIDs = osIDs.sString;
            sDescs = osDescs.sString;

            return true;
        }


        /// <summary>
        /// Loads the sales order named by txtOrderID, applies report-specific footer texts and
        /// optional combination resolution, raises the ReadSalesOrder extension event, and caches
        /// the order in oReport.oUserParams. Returns the order ID, or 0 after adding an error when
        /// the ID is missing or the load fails.
        /// </summary>
        public static int glReadSalesOrder(ClientInfo oClientInfo, string sParams, SmartReport oReport)
        {
            // Any value that glCInt turns into 0 counts as a missing ID.
            int lOrderID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtOrderID", ""));

            if (lOrderID == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Parameter-Übergabe: Beleg-ID fehlt"));
                return 0;
            }

            // Cache hit: the footer changes, combination resolution and extension event below ran
            // when this order was first read. Returning early keeps them from being applied again
            // to the same object when header, positions, taxes and payments are requested one
            // after another.
            if (oReport.oUserParams.get_lProp("CurrentSalesOrderID") == lOrderID)
                return lOrderID;

            dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder = new dorrador.BusinessTasks.Sales.Orders.SalesOrder();

            // A failed load leaves the cache untouched, so any order cached earlier stays in
            // oUserParams.
            if (!oOrder.gbLoad(oClientInfo, lOrderID))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden des Belegs") + ": " + lOrderID.ToString());
                return 0;
            }

            string sAddFooterTextPre = "";
            string sAddFooterText = "";
            bool bResolveCombinations = false;

            DynamicObject oMember = oOrder.oMember;
            // Settings come from tdSmartReportDocuments rows matching this report, the order's
            // division and the order's language, and only the first matching row is read. With no
            // row, all three settings keep their defaults. Unlike the purchase path, there is no
            // fallback to division 0.
            string sFilter = "SmartReportID=" + oReport.lReportID.ToString() + " AND DivisionNr=" + oMember.get_lProp("DivisionNr").ToString() + " AND LanguageID=" + oMember.get_sProp("Language").gs2Sql();
            Recordset rsREx = DataMethods.grsGetDBRecordset(oClientInfo, "AddFooterTextPre,AddFooterText,ResolveCombinations", "tdSmartReportDocuments", sFilter, "");
            if (rsREx.EOF == false)
            {
                sAddFooterTextPre = rsREx["AddFooterTextPre"].sValue;
                sAddFooterText = rsREx["AddFooterText"].sValue;
                bResolveCombinations = rsREx["ResolveCombinations"].bValue;
            }
            // The prefix goes in front of the existing footer, with a line break only when a
            // footer exists. Example: footer X, prefix P and suffix S give P, break, X, break, S.
            // With an empty footer the result is P, break, S.
            if (sAddFooterTextPre.bIsNotNullOrEmpty())
            {
                string sFooterText = oMember.get_sProp("FooterText");
                if (sFooterText.bIsNotNullOrEmpty())
                    sAddFooterTextPre += StringFunctions.vbCrLf();
                oMember.set_Prop("FooterText", sAddFooterTextPre + sFooterText);
            }

            // The footer is read again so the suffix lands after any prefix just added.
            if (sAddFooterText.bIsNotNullOrEmpty())
            {
                string sFooterText = oMember.get_sProp("FooterText");
                if (sFooterText.bIsNotNullOrEmpty())
                    sFooterText += StringFunctions.vbCrLf();
                oMember.set_Prop("FooterText", sFooterText + sAddFooterText);
            }

            // Whatever gbResolveCombinations changes in the order happens before caching, so every
            // builder that reads the cached order sees it.
            if (bResolveCombinations)
            {
                dorrador.BusinessTasks.Sales.Orders.SalesOrderPosMethods.gbResolveCombinations(oClientInfo, oOrder, true);
            }


            // allow extensions
            DynamicObject oPara = new DynamicObject();
            oPara.set_Prop("Order", oOrder);
            oPara.set_Prop("SmartReportID", oReport.lReportID);
            oPara.set_Prop("SmartReport", oReport);
            // Raised before the order is cached, so it runs once per newly loaded order and not on
            // cache hits.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SmartReport_BusinessObject", "ReadSalesOrder", "", oPara);


            // ID and object are stored together: the read methods compare against the ID, and the
            // builders take the object.
            oReport.oUserParams.set_Prop("CurrentSalesOrderID", lOrderID);
            oReport.oUserParams.set_Prop("CurrentSalesOrder", oOrder);
            return lOrderID;
        }

        /// <summary>
        /// Returns a one-row recordset of the order header. The empty tdSalesOrders structure is
        /// extended by attribute columns for entity 3000 and filled from oOrder.oMember by
        /// gbFillRecordSet.
        /// </summary>
        public static Recordset oRsGetSalesOrder(ClientInfo oClientInfo, string sParams, SmartReport oReport)
        {
            int lOrderID = glReadSalesOrder(oClientInfo, sParams, oReport);

            if (lOrderID == 0)
                return null;

            dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder = (dorrador.BusinessTasks.Sales.Orders.SalesOrder)oReport.oUserParams.get_oProp("CurrentSalesOrder");

            if (oOrder == null)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Öffnen des Belegs") + ": " + lOrderID.ToString());
                return null;
            }

            // The report prints in the order's language, the same value used to pick the footer
            // settings.
            oReport.sPrintLanguage = oOrder.oMember.get_sProp("Language");

            Recordset rsOrder = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrders", "1=2");
            // Attribute columns are added to the empty structure before the row is created and
            // filled.
            mAddAttrFields(oClientInfo, rsOrder, 3000);
            rsOrder.AddNew();
            DynamicObjectTools.gbFillRecordSet(oOrder.oMember, rsOrder);
            return rsOrder;
        }

        public static Recordset oRsGetSalesOrderPositions(ClientInfo oClientInfo, string sParams, SmartReport oReport)
        {
            return oRsGetSalesOrderPositions(oClientInfo, sParams, oReport, 0);
        }

        /// <summary>
        /// Lists the printable positions of the sales order. When txtOrderID is absent, no read
        /// happens and the sales order cached by an earlier call is used. If nothing is cached, the
        /// error reports ID 0.
        /// </summary>
        public static Recordset oRsGetSalesOrderPositions(ClientInfo oClientInfo, string sParams, SmartReport oReport, int lRowCount)
        {
            int lOrderID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtOrderID", ""));

            if (lOrderID != 0)
            {
                // With an ID present the normal read runs; it is a cache hit when the header was
                // already built for the same order.
                lOrderID = glReadSalesOrder(oClientInfo, sParams, oReport);
                if (lOrderID == 0)
                    return null;
            }

            dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder = (dorrador.BusinessTasks.Sales.Orders.SalesOrder)oReport.oUserParams.get_oProp("CurrentSalesOrder");


            if (oOrder == null)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Öffnen des Belegs") + ": " + lOrderID.ToString());
                return null;
            }

            // The extra oPosObject column carries the position object itself next to its stored
            // fields. Attribute columns for entity 3100 are added before any row.
            Recordset rsPos = DataMethods.grsGetDBRecordset(oClientInfo, "*, '' AS oPosObject", "tdSalesOrderPos", "1=2");
            mAddAttrFields(oClientInfo, rsPos, 3100);

            int j = 0;
            foreach (dorrador.BusinessTasks.Sales.Orders.SalesOrderPos oPos in oOrder.Positions)
            {
                // An lRowCount of 0 or below means no limit, and only exported positions count
                // toward it. Example: lRowCount 2 with positions deleted, A, internal, B, C yields
                // rows A and B.
                if (lRowCount > 0 && j >= lRowCount)
                    break;

                // Deleted and internal positions are skipped; a missing flag reads as false.
                if (!(oPos.oMember.get_bProp("PosDeleted", false) || oPos.oMember.get_bProp("IsInternalPos", false)))
                {
                    rsPos.AddNew();
                    DynamicObjectTools.gbFillRecordSet(oPos.oMember, rsPos);
                    // wichtig für ggf. nachzuladende Artikelstammdaten über MasterItemData
                    rsPos["oPosObject"].Value = oPos;
                    j += 1;
                }
            }
            // Leaves the cursor on the first row for the report.
            rsPos.MoveFirst();
            return rsPos;
        }

        /// <summary>
        /// Uses the same order lookup and cached-order fallback as the positions builder.
        /// </summary>
        public static Recordset oRsGetSalesOrderTaxes(ClientInfo oClientInfo, string sParams, SmartReport oReport)
        {
            int lOrderID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtOrderID", ""));

            if (lOrderID != 0)
            {
                lOrderID = glReadSalesOrder(oClientInfo, sParams, oReport);
                if (lOrderID == 0)
                    return null;
            }

            dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder = (dorrador.BusinessTasks.Sales.Orders.SalesOrder)oReport.oUserParams.get_oProp("CurrentSalesOrder");


            if (oOrder == null)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Öffnen des Belegs") + ": " + lOrderID.ToString());
                return null;
            }

            // Tax rows are set field by field from oOrder.Taxes instead of from a member object.
            // Every row also gets the order ID and the header's currency unit in the added
            // CurrUnit column.
            Recordset rSet = DataMethods.grsGetDBRecordset(oClientInfo, "*,'' AS CurrUnit", "tdSalesOrderTaxes", "1=2");

            foreach (dorrador.BusinessTasks.Sales.Orders.SalesOrderTax oTax in oOrder.Taxes)
            {
                rSet.AddNew();
                rSet["TaxKey"].Value = oTax.lTaxKey;
                rSet["TaxBase"].Value = oTax.cTaxBase;
                rSet["TaxRate"].Value = oTax.cTaxRate;
                rSet["TaxValue"].Value = oTax.cTaxValue;
                rSet["OrderID"].Value = oOrder.lOrderID;
                rSet["CurrUnit"].Value = oOrder.oMember.get_sProp("CurrUnit");
            }
            rSet.MoveFirst();
            return rSet;
        }

        /// <summary>
        /// Uses the same order lookup and cached-order fallback as the positions builder.
        /// </summary>
        public static Recordset oRsGetSalesOrderPayments(ClientInfo oClientInfo, string sParams, SmartReport oReport)
        {
            int lOrderID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtOrderID", ""));

            if (lOrderID != 0)
            {
                lOrderID = glReadSalesOrder(oClientInfo, sParams, oReport);
                if (lOrderID == 0)
                    return null;
            }

            dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder = (dorrador.BusinessTasks.Sales.Orders.SalesOrder)oReport.oUserParams.get_oProp("CurrentSalesOrder");


            if (oOrder == null)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Öffnen des Belegs") + ": " + lOrderID.ToString());
                return null;
            }

            // One row per entry of oOrder.Payments, filled from its member object, with no row
            // limit or filtering, unlike positions.
            Recordset rSet = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrderPayments", "1=2");

            foreach (dorrador.BusinessTasks.Sales.Orders.SalesOrderPayment oTA in oOrder.Payments)
            {
                rSet.AddNew();
                DynamicObjectTools.gbFillRecordSet(oTA.oMember, rSet);
            }
            rSet.MoveFirst();
            return rSet;
        }



        /// <summary>
        /// Purchase counterpart of glReadSalesOrder, with its own cache keys, so a sales and a
        /// purchase order can be cached side by side. It differs in looking up each footer text
        /// separately with a fallback to division 0, and it has no combination resolution.
        /// </summary>
        private static int glReadPurchaseOrder(ClientInfo oClientInfo, string sParams, SmartReport oReport)
        {
            int lOrderID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtOrderID", ""));

            if (lOrderID == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Parameter-Übergabe: Beleg-ID fehlt"));
                return 0;
            }

            if (oReport.oUserParams.get_lProp("CurrentPurchaseOrderID") == lOrderID)
                return lOrderID;

            dorrador.BusinessTasks.Purchase.Orders.PurchaseOrder oOrder = new dorrador.BusinessTasks.Purchase.Orders.PurchaseOrder();

            if (!oOrder.gbLoad(oClientInfo, lOrderID))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden des Belegs") + ": " + lOrderID.ToString());
                return 0;
            }

            DynamicObject oMember = oOrder.oMember;
            // The base filter covers report and language; the division is added separately for
            // each lookup below.
            string sWhere = "SmartReportID=" + oReport.lReportID.ToString() + " AND LanguageID=" + oMember.get_sProp("Language").gs2Sql();
            // Each text is first looked up for the order's division, and a null or empty result
            // falls back to the division 0 row. Example: if division 2 has only a prefix and
            // division 0 has both, the prefix comes from division 2 and the suffix from division
            // 0.
            string sAddFooterTextPre = DataMethods.gsGetDBValue(oClientInfo, "AddFooterTextPre", "tdSmartReportDocuments", sWhere.gsClauseAnd("DivisionNr=" + oMember.get_lProp("DivisionNr").ToString()));
            if (sAddFooterTextPre.bIsNullOrEmpty())
                sAddFooterTextPre = DataMethods.gsGetDBValue(oClientInfo, "AddFooterTextPre", "tdSmartReportDocuments", sWhere.gsClauseAnd("DivisionNr=0"));
            string sAddFooterText = DataMethods.gsGetDBValue(oClientInfo, "AddFooterText", "tdSmartReportDocuments", sWhere.gsClauseAnd("DivisionNr=" + oMember.get_lProp("DivisionNr").ToString()));
            if (sAddFooterText.bIsNullOrEmpty())
                sAddFooterText = DataMethods.gsGetDBValue(oClientInfo, "AddFooterText", "tdSmartReportDocuments", sWhere.gsClauseAnd("DivisionNr=0"));

            // Joins prefix and suffix with the footer in the same way as the sales path.
            if (sAddFooterTextPre.bIsNotNullOrEmpty())
            {
                string sText = oMember.get_sProp("FooterText");
                if (sText.bIsNotNullOrEmpty())
                    sAddFooterTextPre += StringFunctions.vbCrLf();
                oMember.set_Prop("FooterText", sAddFooterTextPre + sText);
            }

            if (sAddFooterText.bIsNotNullOrEmpty())
            {
                string sFooterText = oMember.get_sProp("FooterText");
                if (sFooterText.bIsNotNullOrEmpty())
                    sFooterText += StringFunctions.vbCrLf();
                oMember.set_Prop("FooterText", sFooterText + sAddFooterText);
            }

            DynamicObject oPara = new DynamicObject();
            oPara.set_Prop("Order", oOrder);
            oPara.set_Prop("SmartReportID", oReport.lReportID);
            oPara.set_Prop("SmartReport", oReport);
            // Raised before caching, so only on the first read of each purchase order.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SmartReport_BusinessObject", "ReadPurchaseOrder", "", oPara);

            oReport.oUserParams.set_Prop("CurrentPurchaseOrderID", lOrderID);
            oReport.oUserParams.set_Prop("CurrentPurchaseOrder", oOrder);
            return lOrderID;
        }


        /// <summary>
        /// Returns a one-row header recordset for the purchase order, with attribute columns for
        /// entity 4000, and sets the print language from the order.
        /// </summary>
        public static Recordset oRsGetPurchaseOrder(ClientInfo oClientInfo, string sParams, SmartReport oReport)
        {
            int lOrderID = glReadPurchaseOrder(oClientInfo, sParams, oReport);

            if (lOrderID == 0)
                return null;

            dorrador.BusinessTasks.Purchase.Orders.PurchaseOrder oOrder = (dorrador.BusinessTasks.Purchase.Orders.PurchaseOrder)oReport.oUserParams.get_oProp("CurrentPurchaseOrder");


            if (oOrder == null)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Öffnen des Belegs") + ": " + lOrderID.ToString());
                return null;
            }

            oReport.sPrintLanguage = oOrder.oMember.get_sProp("Language");

            Recordset rsOrder = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPurchaseOrders", "1=2");
            mAddAttrFields(oClientInfo, rsOrder, 4000);
            rsOrder.AddNew();
            DynamicObjectTools.gbFillRecordSet(oOrder.oMember, rsOrder);
            return rsOrder;
        }

        public static Recordset oRsGetPurchaseOrderPositions(ClientInfo oClientInfo, string sParams, SmartReport oReport)
        {
            return oRsGetPurchaseOrderPositions(oClientInfo, sParams, oReport, 0);
        }

        /// <summary>
        /// Same filtering, row limit and cached-order fallback as the sales positions, using entity
        /// 4100 and the cached purchase order.
        /// </summary>
        public static Recordset oRsGetPurchaseOrderPositions(ClientInfo oClientInfo, string sParams, SmartReport oReport, int lRowCount)
        {
            int lOrderID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtOrderID", ""));

            if (lOrderID != 0)
            {
                lOrderID = glReadPurchaseOrder(oClientInfo, sParams, oReport);
                if (lOrderID == 0)
                    return null;
            }

            dorrador.BusinessTasks.Purchase.Orders.PurchaseOrder oOrder = (dorrador.BusinessTasks.Purchase.Orders.PurchaseOrder)oReport.oUserParams.get_oProp("CurrentPurchaseOrder");


            if (oOrder == null)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Öffnen des Belegs") + ": " + lOrderID.ToString());
                return null;
            }

            Recordset rsPos = DataMethods.grsGetDBRecordset(oClientInfo, "*, '' AS oPosObject", "tdPurchaseOrderPos", "1=2");
            mAddAttrFields(oClientInfo, rsPos, 4100);

            int j = 0;
            foreach (dorrador.BusinessTasks.Purchase.Orders.PurchaseOrderPos oPos in oOrder.Positions)
            {
                if (lRowCount > 0 && j >= lRowCount)
                    break;

                if (!(oPos.oMember.get_bProp("PosDeleted", false) || oPos.oMember.get_bProp("IsInternalPos", false)))
                {
                    rsPos.AddNew();
                    DynamicObjectTools.gbFillRecordSet(oPos.oMember, rsPos);
                    // wichtig für ggf. nachzuladende Artikelstammdaten über MasterItemData
                    rsPos["oPosObject"].Value = oPos;
                    j += 1;
                }
            }
            rsPos.MoveFirst();
            return rsPos;
        }

        /// <summary>
        /// Builds tax rows like the sales version, copying the order ID and the header's CurrUnit
        /// into each row.
        /// </summary>
        public static Recordset oRsGetPurchaseOrderTaxes(ClientInfo oClientInfo, string sParams, SmartReport oReport)
        {
            int lOrderID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtOrderID", ""));

            if (lOrderID != 0)
            {
                lOrderID = glReadPurchaseOrder(oClientInfo, sParams, oReport);
                if (lOrderID == 0)
                    return null;
            }

            dorrador.BusinessTasks.Purchase.Orders.PurchaseOrder oOrder = (dorrador.BusinessTasks.Purchase.Orders.PurchaseOrder)oReport.oUserParams.get_oProp("CurrentPurchaseOrder");


            if (oOrder == null)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Öffnen des Belegs") + ": " + lOrderID.ToString());
                return null;
            }

            Recordset rSet = DataMethods.grsGetDBRecordset(oClientInfo, "*,'' AS CurrUnit", "tdPurchaseOrderTaxes", "1=2");

            foreach (dorrador.BusinessTasks.Purchase.Orders.PurchaseOrderTax oTax in oOrder.Taxes)
            {
                rSet.AddNew();
                rSet["TaxKey"].Value = oTax.lTaxKey;
                rSet["TaxBase"].Value = oTax.cTaxBase;
                rSet["TaxRate"].Value = oTax.cTaxRate;
                rSet["TaxValue"].Value = oTax.cTaxValue;
                rSet["OrderID"].Value = oOrder.lOrderID;
                rSet["CurrUnit"].Value = oOrder.oMember.get_sProp("CurrUnit");
            }
            rSet.MoveFirst();
            return rSet;
        }

        /// <summary>
        /// One row per purchase payment, filled from its member object, with the same order lookup
        /// as the other builders.
        /// </summary>
        public static Recordset oRsGetPurchaseOrderPayments(ClientInfo oClientInfo, string sParams, SmartReport oReport)
        {
            int lOrderID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtOrderID", ""));

            if (lOrderID != 0)
            {
                lOrderID = glReadPurchaseOrder(oClientInfo, sParams, oReport);
                if (lOrderID == 0)
                    return null;
            }

            dorrador.BusinessTasks.Purchase.Orders.PurchaseOrder oOrder = (dorrador.BusinessTasks.Purchase.Orders.PurchaseOrder)oReport.oUserParams.get_oProp("CurrentPurchaseOrder");


            if (oOrder == null)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Öffnen des Belegs") + ": " + lOrderID.ToString());
                return null;
            }

            Recordset rSet = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPurchaseOrderPayments", "1=2");

            foreach (dorrador.BusinessTasks.Purchase.Orders.PurchaseOrderPayment oTA in oOrder.Payments)
            {
                rSet.AddNew();
                DynamicObjectTools.gbFillRecordSet(oTA.oMember, rSet);
            }
            rSet.MoveFirst();
            return rSet;
        }

        /// <summary>
        /// Adds one string column of length 255, named Attribute_ plus the attribute name, for each
        /// attribute linked to the entity ID. The callers invoke it on the empty structure before
        /// adding rows, and gbGetFields lists the same names as selectable IDs.
        /// </summary>
        private static void mAddAttrFields(ClientInfo oClientInfo, Recordset rs, int lEntityID)
        {
            Recordset rsAttribs = DataMethods.grsGetDBRecordset(oClientInfo, "a.AttributeName", "tdAttributes a INNER JOIN tdAttributeTargets at ON a.AttributeName=at.AttributeName AND at.AttributeEntity=" + lEntityID.ToString(), "", "");
            while (!rsAttribs.EOF)
            {
                Field fld = new Field(rs, -1, "Attribute_" + rsAttribs[0].sValue, 255, DataTypeFunctions.wfEnumDataTypes.wfDataTypeString);
                rs.AddField(fld);
                rsAttribs.MoveNext();
            }
        }
    }
}
