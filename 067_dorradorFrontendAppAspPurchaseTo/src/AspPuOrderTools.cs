/*
 * Turns a posted XML order form into a purchase order object, and lists the purchase order types a
 * user may create. goGetPurchaseOrderFromForm parses the XML and either loads the order named by
 * txtOrderID or starts a new one. It then walks the root's child elements, writing header fields
 * to the order and routing position fields by their row suffix to a matching or newly appended
 * position. Positions are then renumbered, and mSwitchProp may swap the address fields.
 * gbGetOrderTypeContext reads order types from tdPurchaseOrderTypes, filters them by permission,
 * edition and optionally a fast-order preference checked by mbCheckAllowedOrderTypes, and returns
 * them as parallel semicolon lists.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using BT = dorrador.BusinessTasks;

namespace dorrador.FrontendApp.AspPurchaseTools
{
    public class AspPuOrderTools
    {
        public static BT.Purchase.Orders.PurchaseOrder goGetPurchaseOrderFromForm(ClientInfo oClientInfo, string sXmlOrderForm)
        {
            var oXml = new Sys.Xml.XmlDocument();
            // On a parse failure the reason is logged and null is returned, so callers must handle
            // a null order.
            if (!oXml.loadXML(sXmlOrderForm))
            {
                oClientInfo.LogSysEvent(StringFunctions.vbCrLf() + "gsXmlGetPurchaseOrderFromForm: " + oXml.parseError.reason + StringFunctions.vbCrLf());
                return null;
            }

            // A missing txtOrderID element or a value of 0 means a new, unsaved order is built.
            int lOrderID = 0;
            Sys.Xml.XmlNode myNode = oXml.documentElement.selectSingleNode("txtOrderID");
            if (myNode != null)
                lOrderID = DataTypeFunctions.glCInt(myNode.text);
                
            BT.Purchase.Orders.PurchaseOrder oOrder;
            if (lOrderID != 0)
            {
                oOrder = new BT.Purchase.Orders.PurchaseOrder();
                oOrder.gbLoad(oClientInfo, lOrderID);

                // Credit card data is applied only to a loaded order; the text must hold at least
                // five semicolon-separated fields, and the third is converted to an integer.
                Sys.Xml.XmlNode oCCNode = oXml.documentElement.selectSingleNode("txtinfoCreditCard");
                if (oCCNode != null)
                {
                    if (oCCNode.text.bIsNotNullOrEmpty())
                    {
                        string[] sCCProps = StringFunctions.Split(oCCNode.text, ";");
                        oOrder.Payments.gbSetCreditCard(oClientInfo, sCCProps[0], sCCProps[1], DataTypeFunctions.glCInt(sCCProps[2]), sCCProps[3], sCCProps[4]);
                    }
                }
            }
            else
                oOrder = new BT.Purchase.Orders.PurchaseOrder();

            int lPosNr;
            BT.Purchase.Orders.PurchaseOrderPos oCurrentPos = null;
            Sys.Xml.XmlNodeList oXmlNodeList = oXml.documentElement.childNodes();
            var elementEnum = ((System.Collections.IEnumerable)oXmlNodeList).GetEnumerator();
            while (elementEnum.MoveNext())
            {
                var oChildNode = (Sys.Xml.XmlNode)elementEnum.Current;
                // Names not starting with TXTPOS in any case are header fields; names starting
                // with TXTPOSTAL are also header fields, so txtPostalCode is not parsed as a
                // position field.
                if (StringFunctions.UCase(StringFunctions.Left(oChildNode.nodeName, 6)) != "TXTPOS" || StringFunctions.UCase(StringFunctions.Left(oChildNode.nodeName, 9)) == "TXTPOSTAL")
                {
                    // Strips the txt prefix, so txtCity becomes the column City.
                    string sColumnName = StringFunctions.Mid(oChildNode.nodeName, 4);
                    // BookingDate follows OrderDate only while the two are still equal; this runs
                    // before OrderDate is overwritten on the next line, so the comparison sees the
                    // old values.
                    if (sColumnName == "OrderDate")
                        if (oOrder.oMember.get_dtProp("OrderDate") == oOrder.oMember.get_dtProp("BookingDate"))
                            oOrder.oMember.set_Prop("BookingDate", oChildNode.text);
                    oOrder.oMember.set_Prop(sColumnName, oChildNode.text);
                }
                else
                {
                    // Example: txtPosProduct_R2Ext becomes Product_R2Ext, loses the Ext suffix to
                    // give Product_R2, then yields row number 2 and column Product.
                    var sColumnName = StringFunctions.Mid(oChildNode.nodeName, 7);
                    if (StringFunctions.UCase(StringFunctions.Right(sColumnName, 3)) == "EXT")
                        sColumnName = StringFunctions.Left(sColumnName, StringFunctions.Len(sColumnName) - 3);
                    lPosNr = DataTypeFunctions.glCInt(StringFunctions.Mid(sColumnName, StringFunctions.InStr(1, sColumnName, "_R", true) + 2));
                    sColumnName = StringFunctions.Left(sColumnName, StringFunctions.InStr(1, sColumnName, "_R", true) - 1);
                    int lPosPosID = 0;
                    int lPosPosType = 0;
                    int lOrderPosID = 0;
                    // Sibling fields of the same row identify the position; a missing element
                    // throws on .text, the exception is swallowed, and the value stays 0.
                    try { lPosPosID = DataTypeFunctions.glCInt(oXml.documentElement.selectSingleNode("txtPosProductID_R" + lPosNr.ToString()).text); } catch { }
                    try { lPosPosType = DataTypeFunctions.glCInt(oXml.documentElement.selectSingleNode("txtPosPosType_R" + lPosNr.ToString()).text); } catch { }
                    try { lOrderPosID = DataTypeFunctions.glCInt(oXml.documentElement.selectSingleNode("txtPosOrderPosID_R" + lPosNr.ToString()).text); } catch { }

                    // A row's fields are applied only when it has a product ID or a position type
                    // other than 0, 1 or 3; otherwise every field of that row is ignored.
                    if (lPosPosID != 0 || (lPosPosType != 0 && lPosPosType != 1 && lPosPosType != 3))
                    {
                        switch (StringFunctions.UCase(sColumnName))
                        {
                            case "PRODUCT":
                                // The Ext check uses the original node name, because the suffix
                                // was already removed from sColumnName.
                                if (StringFunctions.UCase(StringFunctions.Right(oChildNode.nodeName, 3)) == "EXT")
                                    sColumnName = "ProductNumber";
                                else
                                    sColumnName = "ProductID";
                                break;
                            case "NAME":
                                sColumnName = "Name1";
                                break;
                            case "NAMEA":
                                sColumnName = "Name2";
                                break;
                        }

                        bool bPosFound = false;
                        // The position is looked up again for every field element, so each field
                        // reaches the position whose OrderPosID equals its row's txtPosOrderPosID
                        // value. When nothing matches, a new position is appended.
                        foreach (BT.Purchase.Orders.PurchaseOrderPos oPos in oOrder.Positions)
                        {
                            if (oPos.oMember.get_lProp("OrderPosID") == lOrderPosID)
                            {
                                bPosFound = true;
                                oCurrentPos = oPos;
                                break;
                            }
                        }
                        if (!bPosFound)
                        {
                            oCurrentPos = new BT.Purchase.Orders.PurchaseOrderPos();
                            oOrder.Positions.bAdd(oCurrentPos);
                        }

                        // OrderPosID is only used for matching and is never written from the form.
                        if (sColumnName != "OrderPosID")
                        {
                            if (sColumnName == "DeliveryDate")
                            {
                                DateTime dtDeliveryDate;
                                // A delivery value beginning with kw in any case takes a different
                                // conversion path when delivery weeks are shown.
                                bool bDeliveryWeek_KalenderWeek = StringFunctions.LCase(StringFunctions.Left(oChildNode.text, 2)) == "kw";
                                // In week mode both conversions are shifted by four days; without
                                // it the text is converted directly as a date.
                                if (oOrder.oMember.get_bProp("ShowDeliveryWeek"))
                                {
                                    if (bDeliveryWeek_KalenderWeek)
                                    {
                                        dtDeliveryDate = Sys.Main.BaseNumberFormat.gdtCalcDateEx(oClientInfo, oChildNode.text).AddDays(4);
                                    }
                                    else
                                    {
                                        dtDeliveryDate = DataTypeFunctions.gdtWeekToDate(oChildNode.text).AddDays(4);
                                    }
                                }
                                else
                                {
                                    dtDeliveryDate = Sys.Main.BaseNumberFormat.gdtCalcDateEx(oClientInfo, oChildNode.text);
                                }

                                // gbSetDeliveryDate is called only when the converted date differs
                                // from the position's current one.
                                if (dtDeliveryDate != oCurrentPos.oMember.get_dtProp("DeliveryDate"))
                                    BT.Purchase.Orders.PurchaseOrderPosMethods.gbSetDeliveryDate(oClientInfo, oOrder, oCurrentPos, dtDeliveryDate);
                            }
                            else if (sColumnName == "Price")
                            {
                                // The raw text is stored first so that get_cProp can read it back
                                // as a currency value for rounding.
                                oCurrentPos.oMember.set_Prop(sColumnName, oChildNode.text);
                                // The decimal count comes from tdCurrencies, looked up by the
                                // order's CurrUnit.
                                int lDecimals = DataMethods.glGetDBValue(oClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=" + DataTools.gsStr2Sql(oOrder.oMember.get_sProp("CurrUnit")), 2, PublicEnums.wfEnumDataSources.wfDataSourceData);
                                // PriceDecimals of -1 means the currency's decimals are used; for
                                // example, with two currency decimals a price of 12.345 is rounded
                                // to two places.
                                if (oCurrentPos.oMember.get_lProp("PriceDecimals") == -1)
                                    oCurrentPos.oMember.set_Prop("Price", DataTypeFunctions.gcRound(oCurrentPos.oMember.get_cProp("Price"), lDecimals));
                                else
                                    oCurrentPos.oMember.set_Prop("Price", DataTypeFunctions.gcRound(oCurrentPos.oMember.get_cProp("Price"), oCurrentPos.oMember.get_lProp("PriceDecimals")));
                            }
                            else
                                oCurrentPos.oMember.set_Prop(sColumnName, oChildNode.text);
                        }
                    }
                }
            }
            // PosIndex is renumbered 1..n in collection order, so appended positions come after
            // the loaded ones.
            lPosNr = 1;
            foreach (BT.Purchase.Orders.PurchaseOrderPos oPos in oOrder.Positions)
            {
                oPos.oMember.set_Prop("PosIndex", lPosNr);
                lPosNr++;
            }

            // A nonzero SwitchDeliveryAddress swaps seven address fields with their SA
            // counterparts after all form values are applied.
            if (oOrder.oMember.get_lProp("SwitchDeliveryAddress") != 0)
            {
                mSwitchProp(oOrder, "Name1", "SAName1");
                mSwitchProp(oOrder, "Name2", "SAName2");
                mSwitchProp(oOrder, "Street", "SAStreet");
                mSwitchProp(oOrder, "Street2", "SAStreet2");
                mSwitchProp(oOrder, "PostalCode", "SAPostalCode");
                mSwitchProp(oOrder, "City", "SACity");
                mSwitchProp(oOrder, "Country", "SACountry");
            }

            return oOrder;
        }

        /// <summary>
        /// Without the fast-order check, every type that passes the permission and edition checks
        /// is returned.
        /// </summary>
        public static bool gbGetOrderTypeContext(ClientInfo oClientInfo, ref string sOrderTypes, ref string sOrderDesc)
        {
            return gbGetOrderTypeContext(oClientInfo, ref sOrderTypes, ref sOrderDesc, false);
        }

        /// <summary>
        /// Fills sOrderTypes and sOrderDesc with matching semicolon lists in MenuPosition order;
        /// returns true on success, and on failure logs the error and rethrows.
        /// </summary>
        public static bool gbGetOrderTypeContext(ClientInfo oClientInfo, ref string sOrderTypes, ref string sOrderDesc, bool bCheckFastOrders)
        {
            string sUserOrderTypes = "";
            string sUserOrderNames = "";

            Sys.Data.Recordset oRS;

            try
            {
                string sAllowedOrders;
                if (bCheckFastOrders)
                {
                    // If the settings preference does not come back as -1, the current user's own
                    // fast-order type list is read; otherwise the list stored under "*" is used.
                    var sHelperUser = "*";
                    bool bSettingsUserFound = false;
                    if (Sys.Main.User.glGetUserPreference(oClientInfo, "PurchaseOrdersFastOrders_Settings", false, false, 0, "*") != -1)
                    {
                        sHelperUser = oClientInfo.oClientProperties.sCurrentUser;
                        bSettingsUserFound = true;
                    }

                    sAllowedOrders = Sys.Main.User.gsGetUserPreference(oClientInfo, "PurchaseOrdersFastOrders_OrderTypes", false, false, "", sHelperUser, bSettingsUserFound);
                }
                else
                    sAllowedOrders = "-1"; //alle

                int lMenuGroup = 0;

                // Only types with CreateInDialog set and MenuPosition of 0 or more are read,
                // narrowed further by the entity permission clause.
                var sFilter = "CreateInDialog<>0 And MenuPosition>-1";
                sFilter = DataTools.gsClauseAnd(sFilter, EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PurchaseOrderTypes"));
                oRS = DataMethods.grsGetDBRecordset(oClientInfo, "OrderType,TypeDesc,MenuPosition,Edition", "tdPurchaseOrderTypes", sFilter, "", "MenuPosition", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!oRS.EOF)
                {
                    if (Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, oRS.get_Fields("Edition").sValue) && mbCheckAllowedOrderTypes(oRS.get_Fields("OrderType").sValue, sAllowedOrders))
                    {
                        // Menu groups are MenuPosition divided by 10 with integer division. A
                        // group change adds an extra empty entry as a separator: positions 5, 12
                        // and 15 for types A, B and C give A;;B;C. A first type in group 1 gives
                        // ;;A.
                        if (lMenuGroup != oRS.get_Fields("Menuposition").lValue / 10)
                        {
                            sUserOrderTypes += ";";
                            sUserOrderNames += ";";
                            lMenuGroup = oRS.get_Fields("Menuposition").lValue / 10;
                        }

                        // The descriptions list gets the same separators, so both lists keep the
                        // same entry count and order.
                        if (sUserOrderTypes.bIsNotNullOrEmpty())
                        {
                            sUserOrderTypes += ";";
                            sUserOrderNames += ";";
                        }
                        sUserOrderTypes += oRS.get_Fields("OrderType").sValue;
                        sUserOrderNames += oRS.get_Fields("TypeDesc").sValue;
                    }
                    oRS.MoveNext();
                }
                oRS.Close();
                oRS = null;
                sOrderTypes = sUserOrderTypes;
                sOrderDesc = sUserOrderNames;
                return true;
            }
            catch (System.Exception Exception)
            {
                oClientInfo.LogSysEvent("Error in gbGetOrderTypeContext: " + Exception.Message);
                throw Exception;
            }
        }


        /// <summary>
        /// Swaps two order properties through a temporary value, keeping whatever type get_vntProp
        /// returns.
        /// </summary>
        static void mSwitchProp(dorrador.BusinessTasks.Purchase.Orders.PurchaseOrder oPurchaseOrder, string sProp1, string sProp2)
        {
            var helper = oPurchaseOrder.oMember.get_vntProp(sProp1);
            oPurchaseOrder.oMember.set_Prop(sProp1, oPurchaseOrder.oMember.get_vntProp(sProp2));
            oPurchaseOrder.oMember.set_Prop(sProp2, helper);
        }

        static bool mbCheckAllowedOrderTypes(string sType, string sAllowedOrders)
        {
            if (sAllowedOrders == "-1")
                return true;

            // Both strings are wrapped in semicolons so only whole entries match: type 1 against
            // allowed list 10;20 gives ;1; inside ;10;20;, which is not found.
            if (StringFunctions.InStr(1, ";" + sAllowedOrders + ";", ";" + sType + ";", true) != 0)
                return true;
            
            return false;
        }
    }
}
