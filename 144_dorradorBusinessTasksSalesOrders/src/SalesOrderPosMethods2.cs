/*
 * Copies, pastes, deletes and creates sales order positions. After each change the order is saved
 * through SalesOrderMethodsT.glSaveSalesOrder, except on the no-save creation path. Copy methods
 * turn positions into XML and store it as a per-client value: one position under
 * SalesOrderPosClipboard, or a <Positions> list under SalesOrderPosClipboard2. The matching paste
 * methods read that value back, rebuild SalesOrderPos objects from the child nodes, clear their
 * source identifiers and insert them into the target order. Events raised through SysEvents let
 * handlers take over a paste, skip the identifier reset, cancel an insert or veto a delete.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

// CLASS: SalesOrderPosMethods2
// model classname: tdSalesOrderPos
namespace dorrador.BusinessTasks.Sales.Orders
{
    /// <summary>
    /// All members are static and keep no state of their own; the client, order and position
    /// objects passed in carry all data between calls.
    /// </summary>
    public class SalesOrderPosMethods2
    {
        /// <summary>
        /// Copies the position at lPosIndex to the single-position clipboard. An index that the
        /// Positions indexer rejects is swallowed, which leaves oPos null, so the method returns
        /// false.
        /// </summary>
        public static bool gbCopyPosClipboard(dorrador.Sys.Data.ClientInfo oClientInfo, string sClientID, SalesOrder oSalesOrder, int lPosIndex)
        {
            SalesOrderPos oPos = null;
            try
            {
                oPos = oSalesOrder.Positions[lPosIndex];
            }
            catch (Exception exc){} // no error
            if (oPos == null) return false;

            // Stamps the owning order's ID on the live position before it is turned into XML, so a
            // later paste can tell whether it goes back into the same order. The property also
            // stays on the position inside oSalesOrder.
            oPos.oMember.set_Prop("OrderID", oSalesOrder.lOrderID);

            // (0) write xml to client
            return dorrador.Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "SalesOrderPosClipboard", oPos.sXml());
        }


        /// <summary>
        /// Same as the index overload but takes the position object directly; a null position
        /// returns false.
        /// </summary>
        public static bool gbCopyPosClipboard(dorrador.Sys.Data.ClientInfo oClientInfo, string sClientID, SalesOrder oSalesOrder, SalesOrderPos oPos)
        {
            if (oPos == null) return false;

            oPos.oMember.set_Prop("OrderID", oSalesOrder.lOrderID);

            // (0) write xml to client
            return dorrador.Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "SalesOrderPosClipboard", oPos.sXml());
        }

        /// <summary>
        /// Defaults bPosCut to false, so the positions count as copied rather than cut.
        /// </summary>
        public static bool gbCopyPosClipboard2(dorrador.Sys.Data.ClientInfo oClientInfo, string sClientID, SalesOrder oSalesOrder, string sOrderPosIDs)
        {
            return gbCopyPosClipboard2(oClientInfo, sClientID, oSalesOrder, sOrderPosIDs, false);
        }

        /// <summary>
        /// Writes every selected position into one &lt;Positions&gt; document for the
        /// multi-position clipboard. bPosCut travels inside each position's XML as tmpPosCut, and
        /// gbPastePosClipboard2 reads it when choosing MainPosID.
        /// </summary>
        public static bool gbCopyPosClipboard2(dorrador.Sys.Data.ClientInfo oClientInfo, string sClientID, SalesOrder oSalesOrder, string sOrderPosIDs, bool bPosCut)
        {
            string sXml = "<Positions>";
            // Wrapping the list in delimiters makes the match exact. For example "12;5" becomes
            // ";12;5;": position 5 searches for ";5;" and is found, while position 1 searches for
            // ";1;" and is not matched by the 12.
            sOrderPosIDs = ";" + sOrderPosIDs + ";";

            foreach (SalesOrderPos oPos in oSalesOrder.Positions)
            {
                // OrderID is stamped on every position of the order, selected or not.
                oPos.oMember.set_Prop("OrderID", oSalesOrder.lOrderID);
                if (StringFunctions.InStr(1, sOrderPosIDs, ";" + oPos.oMember.get_lProp("OrderPosID", 0).ToString() + ";", true) > 0)
                {
                    // tmpPosCut is present only while sXml() runs and is removed right after, so
                    // it ends up in the clipboard XML but not on the live position.
                    oPos.oMember.set_Prop("tmpPosCut", bPosCut);
                    // Positions are appended in the order's collection sequence, not in the
                    // sequence of sOrderPosIDs, and each one is followed by CR LF.
                    sXml += oPos.sXml() + StringFunctions.vbCrLf();
                    oPos.oMember.gbRemoveProperty("tmpPosCut");
                }
            }
            sXml += "</Positions>";

            return dorrador.Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "SalesOrderPosClipboard2", sXml);
        }

        /// <summary>
        /// Rebuilds the single clipboard position, inserts it into oSalesOrder at lPosIndex and
        /// saves the order. It returns false on an empty clipboard, unparsable XML or a Cancel from
        /// the second event; a handler of the first event can end the method with its own Result.
        /// </summary>
        public static bool gbPastePosClipboard(dorrador.Sys.Data.ClientInfo oClientInfo, string sClientID, SalesOrder oSalesOrder, int lPosIndex)
        {
            try
            {
                string sClipBoardXml = dorrador.Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "SalesOrderPosClipboard", "");
                // A missing client value reads as the empty default and returns false without
                // logging.
                if (sClipBoardXml.bIsNullOrEmpty()) return false;

                SalesOrderPos oPos = new SalesOrderPos();

                dorrador.Sys.Xml.XmlDocument oXmlDoc = new dorrador.Sys.Xml.XmlDocument();
                if (oXmlDoc.loadXML(sClipBoardXml) == false)
                {
                    oClientInfo.LogSysEvent("Err: gbPasteClipboard " + oXmlDoc.parseError.reason);
                    return false;
                }

                string sNodeName;
                // Alle Propertys in das globale Objekt Member kopieren
                foreach (XmlNode oNode in oXmlDoc.documentElement.childNodes())
                {
                    sNodeName = oNode.nodeName;
                    // Top-level fields go straight into oMember as text. The combination, variant
                    // and commission sub-collections are skipped here and are built from the same
                    // element by gbInitSubFromXML.
                    if (sNodeName != "tdSalesOrderPosCombinations" && sNodeName != "tdSalesOrderPosVariants" && sNodeName != "tdSalesOrderPosCommissions")
                        oPos.oMember.set_Prop(sNodeName, oNode.text);
                }

                oPos.gbInitSubFromXML(oClientInfo, oXmlDoc.documentElement, true);

                DynamicObject oEventObj = new DynamicObject();
                oEventObj.set_Prop("Pos", oPos);
                oEventObj.set_Prop("Xml", oXmlDoc);
                oEventObj.set_Prop("Order", oSalesOrder);
                // In the first event, handlers see the rebuilt position, the parsed XML and the
                // target order before any identifier is reset. They may set Exit together with
                // Result, or set SkipInitParams to keep the copied identifiers.
                dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPosMethods", "PastePosClipboard", "", oEventObj);

                if (oEventObj.get_bProp("Exit", false) == true) return oEventObj.get_bProp("Result", false);

                // Captured before the reset below, so the second event can still pass the source
                // position's ID as SrcOrderPosID.
                int lSrcOrderPosId = oPos.oMember.get_lProp("OrderPosID", 0);

                if (oEventObj.get_bProp("SkipInitParams", false) == false)
                {
                    // SrcOrder und GetOrder sind verschieden
                    if (oSalesOrder.lOrderID != oPos.oMember.get_lProp("OrderID", 0))
                    {
                        oPos.oMember.set_Prop("MainPosID", 0);  // Die Position muss eine neue Hauptposition sein
                    }
                    else
                    {
                        SalesOrderType oOrderType = new SalesOrderType();
                        oOrderType.gbInit(oClientInfo, oSalesOrder.oMember.get_lProp("OrderType", 0));

                        if (oOrderType.lStateOutput == 1 && oPos.oMember.get_bProp("tmpPosCut", false) == false)
                        {
                            oPos.oMember.set_Prop("MainPosID", 0);  // Die Position muss eine neue Hauptposition sein
                        }
                    }


                    // Clears the identifiers and links copied from the source (reference, stock,
                    // reservation and production, plus the PPS flags), so the pasted position is
                    // not tied to the original's records.
                    oPos.oMember.set_Prop("ReferencePosID", 0);
                    oPos.oMember.set_Prop("OrderPosID", 0);
                    oPos.oMember.set_Prop("MainPosQuantity", 0);
                    oPos.oMember.set_Prop("OrderID", 0);
                    oPos.oMember.set_Prop("StockPosID", 0);
                    oPos.oMember.set_Prop("ReservationPosID", 0);
                    oPos.oMember.set_Prop("ProductionOrderID", 0);
                    oPos.oMember.set_Prop("PPSOrderCreated", 0);
                    oPos.oMember.set_Prop("PPSProposalCreated", 0);

                    // Drops the cut marker so it does not stay on the new position.
                    oPos.oMember.gbRemoveProperty("tmpPosCut");
                }

                oEventObj = new DynamicObject();
                oEventObj.set_Prop("Order", oSalesOrder);
                oEventObj.set_Prop("Pos", oPos);
                oEventObj.set_Prop("PosIndex", lPosIndex);
                oEventObj.set_Prop("SrcOrderPosID", lSrcOrderPosId);
                // The second event is raised under the SalesOrder object name. Setting Cancel
                // returns false before the position is added, so the order is left unchanged and
                // unsaved.
                dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "PastePosClipboard", "", oEventObj);

                if (oEventObj.get_bProp("Cancel", false) == true) return false;

                // The result is true only when glSaveSalesOrder returns a non-zero value.
                oSalesOrder.Positions.bAdd(oPos, lPosIndex);
                return (SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSalesOrder) != 0);
            }
            catch (Exception exc)
            {
                // Errors are logged with the method name and rethrown to the caller.
                oClientInfo.LogSysEvent("Error in gbPastePosClipboard: " + exc.Message);
                throw exc;
            }
        }

        /// <summary>
        /// Try to paste all positions of clipboard (2) at the index of the position lOrderPosID
        /// </summary>
        /// <param name="oClientInfo">ClientInfo used to access global data via appserver</param>
        /// <param name="sClientID">Id of calling client used to access client specific data via appserver</param>
        /// <param name="oSalesOrder">sales order object</param>
        /// <param name="lOrderPosID">orderpos id of the insert position</param>
        /// <returns>true when the order was saved</returns>
        public static bool gbPastePosClipboard2(dorrador.Sys.Data.ClientInfo oClientInfo, string sClientID, SalesOrder oSalesOrder, int lOrderPosID)
        {
            try
            {
                string sClipBoardXml = dorrador.Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "SalesOrderPosClipboard2", "");
                if (sClipBoardXml.bIsNullOrEmpty()) return false;

                SalesOrderPos oPos;

                dorrador.Sys.Xml.XmlDocument oXmlDoc = new dorrador.Sys.Xml.XmlDocument();
                if (oXmlDoc.loadXML(sClipBoardXml) == false)
                {
                    oClientInfo.LogSysEvent("Err: gbPasteClipboard " + oXmlDoc.parseError.reason);
                    return false;
                }

                string sNodeName;
                // lPosIndex becomes the index of the position whose OrderPosID equals lOrderPosID,
                // and the pasted positions are added at that index. It stays -1 when no position
                // matches.
                int lPosIndex = -1;

                for (int i = 0; i <= oSalesOrder.Positions.lCount() - 1; i++)
                {
                    if (oSalesOrder.Positions[i].oMember.get_lProp("OrderPosID", 0) == lOrderPosID)
                    {
                        lPosIndex = i;
                        break;
                    }
                }

                DynamicObject oEventObj = new DynamicObject();
                oEventObj.set_Prop("Xml", oXmlDoc);
                oEventObj.set_Prop("Order", oSalesOrder);
                // The start event runs once, before any position is built. Exit here ends the
                // method with the handler's Result, and nothing is added.
                dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPosMethods", "PastePosClipboard2Start", "", oEventObj);

                if (oEventObj.get_bProp("Exit", false) == true) return oEventObj.get_bProp("Result", false);


                // Each child of <Positions> is one position. It goes through the same rebuild,
                // event, reset and insert steps as gbPastePosClipboard, with an extra NodePos
                // property in its first event.
                foreach (XmlNode oNodePos in oXmlDoc.documentElement.childNodes())
                {
                    oPos = new SalesOrderPos();

                    // Alle Propertys in das globale Objekt Member kopieren
                    foreach (XmlNode oNode in oNodePos.childNodes())
                    {
                        sNodeName = oNode.nodeName;
                        if (sNodeName != "tdSalesOrderPosCombinations" && sNodeName != "tdSalesOrderPosVariants" && sNodeName != "tdSalesOrderPosCommissions")
                            oPos.oMember.set_Prop(sNodeName, oNode.text);
                    }

                    oPos.gbInitSubFromXML(oClientInfo, oNodePos, true);
    
                    oEventObj = new DynamicObject();
                    oEventObj.set_Prop("Pos", oPos);
                    oEventObj.set_Prop("Xml", oXmlDoc);
                    oEventObj.set_Prop("NodePos", oNodePos);
                    oEventObj.set_Prop("Order", oSalesOrder);
                    dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPosMethods", "PastePosClipboard2", "", oEventObj);

                    // Exit here, like Cancel below, leaves the method at once. Positions added in
                    // earlier iterations stay in the in-memory collection, but this method does
                    // not save them.
                    if (oEventObj.get_bProp("Exit", false) == true) return oEventObj.get_bProp("Result", false);
                    int lSrcOrderPosId = oPos.oMember.get_lProp("OrderPosID", 0);

                    if (oEventObj.get_bProp("SkipInitParams", false) == false)
                    {
                        // SrcOrder und GetOrder sind verschieden
                        if (oSalesOrder.lOrderID != oPos.oMember.get_lProp("OrderID", 0))
                        {
                            oPos.oMember.set_Prop("MainPosID", 0);  // Neue Position wird zur Hauptposition
                        }
                        else
                        {
                            SalesOrderType oOrderType = new SalesOrderType();
                            oOrderType.gbInit(oClientInfo, oSalesOrder.oMember.get_lProp("OrderType", 0));

                            // Here tmpPosCut comes from the bPosCut given to gbCopyPosClipboard2,
                            // so cut positions pasted back into their own order keep their
                            // MainPosID.
                            if (oOrderType.lStateOutput == 1 && oPos.oMember.get_bProp("tmpPosCut", false) == false)
                            {
                                oPos.oMember.set_Prop("MainPosID", 0);  // Neue Position wird zur Hauptposition
                            }
                        }

                        oPos.oMember.set_Prop("ReferencePosID", 0);
                        oPos.oMember.set_Prop("OrderPosID", 0);
                        oPos.oMember.set_Prop("MainPosQuantity", 0);
                        oPos.oMember.set_Prop("OrderID", 0);
                        oPos.oMember.set_Prop("StockPosID", 0);
                        oPos.oMember.set_Prop("ReservationPosID", 0);
                        oPos.oMember.set_Prop("ProductionOrderID", 0);
                        oPos.oMember.set_Prop("PPSOrderCreated", 0);
                        oPos.oMember.set_Prop("PPSProposalCreated", 0);

                        oPos.oMember.gbRemoveProperty("tmpPosCut");
                    }

                    oEventObj = new DynamicObject();
                    oEventObj.set_Prop("Order", oSalesOrder);
                    oEventObj.set_Prop("Pos", oPos);
                    oEventObj.set_Prop("PosIndex", lPosIndex);
                    oEventObj.set_Prop("SrcOrderPosID", lSrcOrderPosId);
                    dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "PastePosClipboard", "", oEventObj);

                    if (oEventObj.get_bProp("Cancel", false) == true) return false;
                    oSalesOrder.Positions.bAdd(oPos, lPosIndex);

                    // Advancing the index keeps the clipboard order: with insert index 3, the
                    // pasted positions are added at 3, 4 and 5. At -1, every position is passed
                    // the same -1.
                    if (lPosIndex > -1) lPosIndex++;
                }

                // One save covers all pasted positions.
                return (SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSalesOrder) != 0);
            }
            catch (Exception exc)
            {
                oClientInfo.LogSysEvent("Error in gbPastePosClipboard2: " + exc.Message);
                throw exc;
            }
        }

        /// <summary>
        /// Counts the tdSalesOrderPos children in the multi-position clipboard without changing
        /// anything. An empty value counts as 0; an unparsable one also counts as 0 and is logged.
        /// </summary>
        public static int glPosClipboardCount2(dorrador.Sys.Data.ClientInfo oClientInfo)
        {
            string sClipBoardXml = ClientValues.gsGetClientValue(oClientInfo, "SalesOrderPosClipboard2", "");
            if (sClipBoardXml.bIsNullOrEmpty()) return 0;

            XmlDocument oXmlDoc = new XmlDocument();
            if (oXmlDoc.loadXML(sClipBoardXml) == false)
            {
                oClientInfo.LogSysEvent("Err: gbPasteClipboard " + oXmlDoc.parseError.reason);
                return 0;
            }
                    
            return oXmlDoc.documentElement.selectNodes("tdSalesOrderPos").length;
        }




        /// <summary> 
        /// Try to delete the position at lPosIndex
        /// </summary>
        /// <param name="oClientInfo">ClientInfo used to access global data via appserver</param>
        /// <param name="sClientID">Id of calling client used to access client specific data via appserver</param>
        /// <param name="oSalesOrder">sales order object</param>
        /// <param name="lPosIndex">position index of order</param>
        public static bool gbDeletePos(dorrador.Sys.Data.ClientInfo oClientInfo, string sClientID, SalesOrder oSalesOrder, int lPosIndex)
        {
            SalesOrderPos oPos = null; // Position SalesOrderPos
            DynamicObject oEventObj = new DynamicObject();
            string sError = "";

            // pointer pos
            try
            {
                oPos = oSalesOrder.Positions[lPosIndex];
            }
            catch (Exception exc){} // no error

            // An index that the indexer rejects leaves oPos null and returns false.
            if (oPos == null) return false;

            oEventObj.set_Prop("SalesOrder", oSalesOrder);
            oEventObj.set_Prop("SalesOrderPos", oPos);

            // Both the before and the after Delete events run before anything changes. If either
            // returns false, sError is recorded as an error in oClientInfo.oErrors and the method
            // returns false without marking or saving.
            if (dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPos", "Delete", "", oEventObj, ref sError) == false)
            {
                oClientInfo.oErrors.bAdd(0, sError, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }

            if (dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderPos", "Delete", "", oEventObj, ref sError) == false)
            {
                oClientInfo.oErrors.bAdd(0, sError, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }


            // The position is flagged with PosDeleted -1 rather than removed from the collection,
            // and the save then receives the flagged position.
            oPos.oMember.set_Prop("PosDeleted", -1);

            return (SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSalesOrder) != 0);
        }



        /// <summary>
        /// Try to delete all positions given in sOrderPosIDs (semicolon seperated)
        /// </summary>
        /// <param name="oClientInfo">ClientInfo used to access global data via appserver</param>
        /// <param name="sClientID">Id of calling client used to access client specific data via appserver</param>
        /// <param name="oSalesOrder">sales order object</param>
        /// <param name="sOrderPosIDs">semicolon seperated orderpos ids</param>
        public static bool gbDeletePos2(dorrador.Sys.Data.ClientInfo oClientInfo, string sClientID, SalesOrder oSalesOrder, string sOrderPosIDs)
        {
            DynamicObject oEventObj;
            string sError = "";

            sOrderPosIDs = ";" + sOrderPosIDs + ";";

            // Selection uses the same delimiter match as gbCopyPosClipboard2. A veto on any
            // selected position returns false at once: positions flagged in earlier iterations
            // keep PosDeleted -1 in memory, but the order is not saved.
            foreach (SalesOrderPos oPos in oSalesOrder.Positions)
            {
                if (StringFunctions.InStr(1, sOrderPosIDs, ";" + oPos.oMember.get_lProp("OrderPosID", 0).ToString() + ";", true) > 0)
                {
                    oEventObj = new DynamicObject();
                    oEventObj.set_Prop("SalesOrder", oSalesOrder);
                    oEventObj.set_Prop("SalesOrderPos", oPos);

                    if (dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPos", "Delete", "", oEventObj, ref sError) == false)
                    {
                        oClientInfo.oErrors.bAdd(0, sError, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }

                    if (dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderPos", "Delete", "", oEventObj, ref sError) == false)
                    {
                        oClientInfo.oErrors.bAdd(0, sError, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }

                    oPos.oMember.set_Prop("PosDeleted", -1);
                }
            }

            // Saves once, even when no OrderPosID matched.
            return (SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSalesOrder) != 0);
        }

        /// <summary>
        /// Creates a position of lPosType with only the gbNew defaults, inserts it at lPosIndex and
        /// saves. It skips the product, label and PosNumber handling done by mbNewPos2.
        /// </summary>
        public static bool gbNewPos(dorrador.Sys.Data.ClientInfo oClientInfo, SalesOrder oSalesOrder, int lPosIndex, PublicEnums.wfEnumSalesPosTypes lPosType)
        {
            try
            {            
                SalesOrderPos oSalesPos = new SalesOrderPos();

                oSalesPos.gbNew(oClientInfo, lPosType);
             
                oSalesOrder.Positions.bAdd(oSalesPos, lPosIndex);
                return (SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSalesOrder) != 0);
            }
            catch (Exception exc)
            {
                oClientInfo.LogSysEvent("Error in gbNewPos: " + exc.Message);
                throw exc;
            }
        }

        /// <summary>
        /// Creates and inserts the position without saving; this overload does not hand the new
        /// position back to the caller.
        /// </summary>
        public static bool gbNewPos2NoSave(dorrador.Sys.Data.ClientInfo oClientInfo, SalesOrder oSalesOrder, int lPosIndex, PublicEnums.wfEnumSalesPosTypes lPosType, int lProductID)
        {
            SalesOrderPos oNewSalesPos = null;
            return gbNewPos2NoSave(oClientInfo, oSalesOrder, lPosIndex, lPosType, lProductID, ref oNewSalesPos);            
        }

        /// <summary>
        /// Returns the unsaved position through oNewPos. lNewPos is discarded because mbNewPos2
        /// reads no OrderPosID without a save.
        /// </summary>
        public static bool gbNewPos2NoSave(dorrador.Sys.Data.ClientInfo oClientInfo, SalesOrder oSalesOrder, int lPosIndex, PublicEnums.wfEnumSalesPosTypes lPosType, int lProductID, ref SalesOrderPos oNewPos)
        {
            int lNewPos = 0;
            return mbNewPos2(oClientInfo, oSalesOrder, lPosIndex, lPosType, lProductID, ref lNewPos, ref oNewPos, true);
        }


        /// <summary>
        /// Saving variant; the new OrderPosID is discarded.
        /// </summary>
        public static bool gbNewPos2(dorrador.Sys.Data.ClientInfo oClientInfo, SalesOrder oSalesOrder, int lPosIndex, PublicEnums.wfEnumSalesPosTypes lPosType, int lProductID)
        {
            int lNewPosID = 0;
            return gbNewPos2(oClientInfo, oSalesOrder, lPosIndex, lPosType, lProductID, ref lNewPosID);
        }

        /// <summary>
        /// Saving variant that returns the new OrderPosID through lNewPosID.
        /// </summary>
        public static bool gbNewPos2(dorrador.Sys.Data.ClientInfo oClientInfo, SalesOrder oSalesOrder, int lPosIndex, PublicEnums.wfEnumSalesPosTypes lPosType, int lProductID, ref int lNewPosID)
        {
            SalesOrderPos oNewSalesPos = null;
            return gbNewPos2(oClientInfo, oSalesOrder, lPosIndex, lPosType, lProductID, ref lNewPosID, ref oNewSalesPos);
        }

        /// <summary>
        /// Full saving variant; every gbNewPos2 overload ends here.
        /// </summary>
        public static bool gbNewPos2(dorrador.Sys.Data.ClientInfo oClientInfo, SalesOrder oSalesOrder, int lPosIndex, PublicEnums.wfEnumSalesPosTypes lPosType, int lProductID, ref int lNewPosID, ref SalesOrderPos oNewSalesPos)
        {
            return mbNewPos2(oClientInfo, oSalesOrder, lPosIndex, lPosType, lProductID, ref lNewPosID, ref oNewSalesPos, false);
        }


        /// <summary>
        /// Shared worker for gbNewPos2 and gbNewPos2NoSave. It creates the position, fills it
        /// according to lPosType, inserts it, numbers it and raises NewPos, then either saves or
        /// hands back the unsaved position. Any position type not named below keeps just its gbNew
        /// defaults.
        /// </summary>
        private static bool mbNewPos2(dorrador.Sys.Data.ClientInfo oClientInfo, SalesOrder oSalesOrder, int lPosIndex, PublicEnums.wfEnumSalesPosTypes lPosType, int lProductID, ref int lNewPosID, ref SalesOrderPos oNewSalesPos, bool bNoSave)
        {
            try
            {
                SalesOrderPos oSalesPos = new SalesOrderPos();

                // A false result from gbNew stops the method before anything is added.
                if (oSalesPos.gbNew(oClientInfo, lPosType) == false)
                    return false;

                // Product and alternative positions take lProductID as their product; failing to
                // set it returns false.
                if (lPosType == PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct || lPosType == PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeAlternative)
                {
                    if (SalesOrderPosMethods.gbSetProduct(oClientInfo, oSalesOrder, oSalesPos, lProductID, true) == false)
                        return false;
                }
                else if (lPosType == PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeSum)
                {
                    // Sum and group-title positions take their label from a general property,
                    // translated into the order's Language.
                    string sLabel = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_PosSumText", "");
                    oSalesPos.oMember.set_Prop("Name1", dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, sLabel, oSalesOrder.oMember.get_sProp("Language", "")));

                    // For sum positions, lProductID is passed to gbSetDiscount when non-zero and
                    // is not used as a product.
                    if (lProductID != 0)
                        SalesOrderPosMethods.gbSetDiscount(oClientInfo, oSalesOrder, oSalesPos, lProductID);
                }
                else if (lPosType == PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeGrouptitle)
                {
                    string sLabel = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_PosGroupText", "");
                    oSalesPos.oMember.set_Prop("Name1", dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, sLabel, oSalesOrder.oMember.get_sProp("Language", "")));
                }
                else if (lPosType == PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeManual)
                {
                    // Manual positions ignore lProductID and use the product configured in
                    // Sales_ManualPosProduct; the default of -1 means none is configured, and the
                    // method returns false.
                    lProductID = dorrador.Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Sales_ManualPosProduct", -1);
                    if (lProductID == -1) return false;

                    if (SalesOrderPosMethods.gbSetProduct(oClientInfo, oSalesOrder, oSalesPos, lProductID, true) == false)
                        return false;
                    
                    // Name1 and Name2 are cleared after the product has been set.
                    oSalesPos.oMember.set_Prop("Name1", "");
                    oSalesPos.oMember.set_Prop("Name2", "");
                }


                // Inserted before the number is computed, so gsGetNextPositionNumberPos works on
                // an order that already holds the new position.
                oSalesOrder.Positions.bAdd(oSalesPos, lPosIndex);
                oSalesPos.oMember.set_Prop("PosNumber", oSalesOrder.gsGetNextPositionNumberPos(oClientInfo, oSalesPos));

                DynamicObject oEventObj = new DynamicObject();
                oEventObj.set_Prop("Order", oSalesOrder);
                oEventObj.set_Prop("Pos", oSalesPos);
                oEventObj.set_Prop("PosIndex", lPosIndex);
                // The return value of the NewPos after-event is not checked, so handlers cannot
                // stop the insert here.
                dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "NewPos", "", oEventObj);

                // In no-save mode the position stays inserted but unsaved, and lNewPosID is left
                // untouched.
                if (bNoSave == true)
                {
                    oNewSalesPos = oSalesPos;
                    return true;
                }

                bool bResult = (SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSalesOrder) != 0);

                // OrderPosID is read after the save and returned even when the save reported
                // failure.
                lNewPosID = oSalesPos.oMember.get_lProp("OrderPosID", 0);
                oNewSalesPos = oSalesPos;
                return bResult;
            }
            catch (Exception exc)
            {
                oClientInfo.LogSysEvent("Error in gbNewPos2: " + exc.Message);
                throw exc;
            }
        }


        /// <summary>
        /// Defaults bKeepMainPosID to false, so every pasted position becomes a main position.
        /// </summary>
        public static bool gbPastePosSrcOrder(dorrador.Sys.Data.ClientInfo oClientInfo, SalesOrder oSalesOrder, int lOrderPosID, SalesOrder oSrcOrder, string sSrcPosIDs)
        {
            return gbPastePosSrcOrder(oClientInfo, oSalesOrder, lOrderPosID, oSrcOrder, sSrcPosIDs, false);
        }

        /// <summary>
        /// Copies the selected positions of oSrcOrder into oSalesOrder, placing them after the
        /// position lOrderPosID, then saves. Unlike the clipboard pastes, it works on live order
        /// objects rather than a stored client value.
        /// </summary>
        public static bool gbPastePosSrcOrder(dorrador.Sys.Data.ClientInfo oClientInfo, SalesOrder oSalesOrder, int lOrderPosID, SalesOrder oSrcOrder, string sSrcPosIDs, bool bKeepMainPosID)
        {
            try
            {
                if (bKeepMainPosID == true)
                {
                    // MainPosID is kept only when both orders belong to the same CustomerID;
                    // otherwise the flag is switched off.
                    if (oSalesOrder.oMember.get_lProp("CustomerID", 0) != oSrcOrder.oMember.get_lProp("CustomerID", 0))
                        bKeepMainPosID = false;
                }

                SalesOrderPos oPos;

                // Positions go in after the position with OrderPosID lOrderPosID, at its index
                // plus one. If no position matches, the index stays -1.
                int lPosIndex = -1;
                for (int i = 0; i <= oSalesOrder.Positions.lCount() - 1; i++)
                {
                    if (oSalesOrder.Positions[i].oMember.get_lProp("OrderPosID", 0) == lOrderPosID)
                    {
                        lPosIndex = i + 1;
                        break;
                    }
                }

                sSrcPosIDs = ";" + sSrcPosIDs + ";";
                // Source positions are taken in the source order's sequence and filtered by the
                // same delimiter match, for example ";7;9;".
                foreach (SalesOrderPos oSrcPos in oSrcOrder.Positions)
                {
                    if (StringFunctions.InStr(1, sSrcPosIDs, ";" + oSrcPos.oMember.get_lProp("OrderPosID", 0).ToString() + ";", true) > 0)
                    {
                        oPos = new SalesOrderPos();
                        XmlDocument oXmlDoc = new XmlDocument();
                        // Each source position is copied through an XML round trip of sXml(), the
                        // same format the clipboards use, so the edits below go to the new oPos
                        // object.
                        if (oXmlDoc.loadXML(oSrcPos.sXml()) == false)
                        {
                            oClientInfo.LogSysEvent("Err: gbPastePosSrcOrder " + oXmlDoc.parseError.reason);
                            return false;
                        }

                        string sNodeName;
                        // Alle Propertys in das globale Objekt Member kopieren
                        foreach (XmlNode oNode in oXmlDoc.documentElement.childNodes())
                        {
                            sNodeName = oNode.nodeName;
                            if (sNodeName != "tdSalesOrderPosCombinations" && sNodeName != "tdSalesOrderPosVariants" && sNodeName != "tdSalesOrderPosCommissions")
                                oPos.oMember.set_Prop(sNodeName, oNode.text);
                        }
                        oPos.gbInitSubFromXML(oClientInfo, oXmlDoc.documentElement, true);

                        int lSrcOrderPosId = oPos.oMember.get_lProp("OrderPosID", 0);

                        // Identifiers are cleared as in the clipboard paste. ProductionOrderID and
                        // the PPS flags are left as copied, and no tmpPosCut or order-type check
                        // applies.
                        oPos.oMember.set_Prop("ReferencePosID", 0);
                        oPos.oMember.set_Prop("OrderPosID", 0);
                        oPos.oMember.set_Prop("MainPosQuantity", 0);
                        oPos.oMember.set_Prop("OrderID", 0);
                        oPos.oMember.set_Prop("StockPosID", 0);
                        oPos.oMember.set_Prop("ReservationPosID", 0);

                        if (bKeepMainPosID == false)
                            oPos.oMember.set_Prop("MainPosID", 0);


                        // With bKeepMainPosID, ReferencePosID points at the source position's
                        // OrderPosID. It is read from oSrcPos because oPos's own ID was cleared
                        // above.
                        if (bKeepMainPosID == true) oPos.oMember.set_Prop("ReferencePosID", oSrcPos.oMember.get_lProp("OrderPosID", 0));                                


                        // The delivery date comes from the target order's DeliveryDate, with
                        // DateTime(0) when it is missing.
                        SalesOrderPosMethods.gbSetDeliveryDate(oClientInfo, oSalesOrder, oPos, oSalesOrder.oMember.get_dtProp("DeliveryDate", new DateTime(0)));

                        DynamicObject oEventObj = new DynamicObject();
                        oEventObj.set_Prop("Order", oSalesOrder);
                        oEventObj.set_Prop("Pos", oPos);
                        oEventObj.set_Prop("PosIndex", lPosIndex);
                        oEventObj.set_Prop("SrcOrderPosID", lSrcOrderPosId);
                        // This is the same SalesOrder/PastePosClipboard event as in the clipboard
                        // pastes, so its handlers see pastes from either path.
                        dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "PastePosClipboard", "", oEventObj);

                        // Cancel skips only this position and the loop continues. The index still
                        // advances, so the next position goes one slot further along.
                        if (oEventObj.get_bProp("Cancel", false) == false) oSalesOrder.Positions.bAdd(oPos, lPosIndex);
                        if (lPosIndex > -1) lPosIndex++;
                    }
                }

                // Saves once, even when every position was cancelled or none matched.
                return (SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSalesOrder) != 0);
            }
            catch (Exception exc)
            {
                // Errors are logged with the method name and rethrown.
                oClientInfo.LogSysEvent("Error in gbPastePosSrcOrder: " + exc.Message);
                throw exc;
            }
        }

    }
}
