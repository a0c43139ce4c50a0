/*
 * Builds purchase proposals as a batched server process: it selects the products that need
 * ordering, runs a per-product proposal step for each one, and reports a result message to the
 * client. bGetItemList reads the dialog XML into a ProposalParams object and builds a SQL
 * condition from fixed rules, dialog filters, the fast-mode choice, permissions and events. It
 * returns the matching product IDs as a semicolon-separated list, creates a proposal batch for
 * them and persists the params with bSave. bOpenBatch reads the persisted params back with bLoad
 * and puts the object on oParams under "PropParams", where bProcessItem and bCloseBatch pick it
 * up. bCloseServerProcess loads the params once more and turns the product and component counters
 * into the "CreatePurchaseProposalsResult" client value.
 */
using System;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Purchase.Proposals
{
	/// <summary>
	/// Implements IServerProcess, so each public method returns true to let the process go on;
	/// bGetItemList is the only method here that can return false.
	/// </summary>
	public class ServerProcess : IServerProcess
	{
        /// <summary>
        /// Needs no setup when the process starts, so it only returns true.
        /// </summary>
        public bool bOpenServerProcess(ClientInfo oClientInfo
                                      ,string sParams
                                      )
        {
            return true;
        }


        /// <summary>
        /// Loads the persisted ProposalParams for this client and hands the same object to later
        /// steps through oParams, so bProcessItem and bCloseBatch share it instead of reloading it
        /// per item.
        /// </summary>
        public bool bOpenBatch(ClientInfo oClientInfo
                              ,string sParams
                              ,DynamicObject oParams
                              )
        {
            var oPropParams = new ProposalParams();
            oPropParams.bLoad(oClientInfo);

            //der Parametersatz wird im StartParams-Objekt an den Clienten zurückgegeben und steht der Prozedur bProcessItem() zur Verfügung
            oParams.set_Prop("PropParams", oPropParams); 
            return true;
        }


        /// <summary>
        /// Produces the work list for the batch, as semicolon-separated ProductIDs in sItemList,
        /// and creates the proposal batch those products are proposed into.
        /// </summary>
        public bool bGetItemList(ClientInfo oClientInfo
                                ,string sParams
                                ,ref string sItemList
                                )
        {
            string sClause;
            string sProductClause;
            Recordset rsProducts;
            // Stays 0 when no products match, and the events below then receive BatchID 0.
            int lBatchID = 0;
            FastString osbItemList = new FastString();
            bool bFirst;

            // Dialog values with defaults applied; see moGetParams for the aggregate and date
            // fallbacks.
            var oPropParams = moGetParams(oClientInfo, sParams);


            //Zu berücksichtigende Mengentypen
            //an einem Einkauf interessierte Artikel
            string sField = "PurchaseProposalType";
            DynamicObject oMsg = new DynamicObject();
            oMsg.set_Prop("FieldProposalType", sField);
            if (SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PurchaseProposals", "GetPurchaseProposalType", "", oMsg))
                sField = oMsg.get_sProp("FieldProposalType");
            sClause = sField + ">0";


            //Bedingungen aus dem Dialog holen
            sProductClause = msGetProductClause(oClientInfo, sParams);
            if (sProductClause.bIsNotNullOrEmpty())
                sClause = sClause + " AND (" + sProductClause + ")";


            //nur einkaufbare Artikel
            sClause = sClause + " AND tdProductTypes.IsCombination=0";
            sClause = sClause + " AND (tdProductTypes.IsPurchase<>0 OR tdProductTypes.IsResourceList<>0)";
            sClause = sClause + " AND tdProducts.InActive=0";
            sClause = DataTools.gsClauseAnd(sClause, "(tdProductStates.PurchaseOrderLock IS NULL OR tdProductStates.PurchaseOrderLock=0)");


            //PPSOrderID
            if (oPropParams.lPPSOrderID > 0)
                sClause = DataTools.gsClauseAnd(sClause, "EXISTS(SELECT ReferenceKeyID FROM tdPPSOrderPositions pop INNER JOIN tdComponentPosTypes cpt ON pop.ComponentPosTypeID=cpt.ComponentPosTypeID WHERE PPSOrderID=" + oPropParams.lPPSOrderID.ToString() + " AND StockCheck<>0 AND tdProducts.ProductID=ReferenceKeyID)");

            //PPSOrderIDs
            if (string.IsNullOrEmpty(oPropParams.sPPSOrderIDs) == false)
            {
                // Each entry is parsed to int and written back with ToString, so only plain
                // numbers reach the IN list and unparsable parts are dropped. For example, "12;
                // x,7" becomes "12,7". If nothing parses, "0" keeps the IN list from being empty.
                var asPPSOrderIDs = new System.Collections.Generic.List<string>();
                foreach (string sOrderID in oPropParams.sPPSOrderIDs.Split(';', ','))
                {
                    int lOrderID;
                    if (int.TryParse(sOrderID.Trim(), out lOrderID))
                        asPPSOrderIDs.Add(lOrderID.ToString());
                }
                string sOrderIDList = asPPSOrderIDs.Count > 0 ? string.Join(",", asPPSOrderIDs) : "0";
                sClause = DataTools.gsClauseAnd(sClause, "EXISTS(SELECT ReferenceKeyID FROM tdPPSOrderPositions pop INNER JOIN tdComponentPosTypes cpt ON pop.ComponentPosTypeID=cpt.ComponentPosTypeID WHERE PPSOrderID IN (" + sOrderIDList + ") AND StockCheck<>0 AND tdProducts.ProductID=ReferenceKeyID)");
            }

            //FastMode einbeziehen bzw. Vorher-Kompatibilität sicherstellen
            if (oPropParams.lFastMode == 0 && oPropParams.bFastMode == true)
                //Vorher-Kompatibilität sicherstellen
                oPropParams.lFastMode = -1;
            // In the normal plan a product qualifies through a quantity-type value above 2, a
            // product-level or per-stock notification, any planning row, or a negative stock
            // entry.
            if (oPropParams.lFastMode == -1)
                //normaler Plan
                sClause = DataTools.gsClauseAnd(sClause, "("
                                                       + "tdProducts." + sField + ">2 "
                                                       + " OR tdProducts.StockNotification>0 "
                                                       + " OR EXISTS(SELECT ProductID FROM tdProductStockNotifications pn WHERE pn.ProductID=tdProducts.ProductID AND pn.StockNotification>0) "
                                                       + " OR EXISTS(SELECT ProductID FROM tdProductPlanning p WHERE p.ProductID=tdProducts.ProductID)"
                                                       + " OR EXISTS(SELECT ProductID FROM tdProductStockInfo pi WHERE pi.ProductID=tdProducts.ProductID AND pi.Stock<0)"
                                                       + ")"
                                               );
            else if (oPropParams.lFastMode == 1)
                //schneller Plan: Nur Dispopositionen berücksichtigen
                sClause = DataTools.gsClauseAnd(sClause, "("
                                                       + " EXISTS(SELECT ProductID FROM tdProductPlanning p WHERE p.ProductID=tdProducts.ProductID AND p.Quantity>0)"
                                                       + ")"
                                               );
            else if (oPropParams.lFastMode == 2)
                //schneller Plan: Nur Minimaldisposition
                sClause = DataTools.gsClauseAnd(sClause, "("
                                                       + " tdProducts.StockNotification>0 "
                                                       + " OR EXISTS(SELECT ProductID FROM tdProductStockNotifications pn WHERE pn.ProductID=tdProducts.ProductID AND pn.StockNotification>0) "
                                                       + ")"
                                               );

            //Artikel nach Hand- und Kleinteile einschränken
            sClause = sClause.gsClauseAnd(EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products"));

            //über Event den generierten Kriterienkatalog manipulieren lassen
            oMsg = new DynamicObject();
            oMsg.set_Prop("Params", sParams);
            oMsg.set_Prop("PropParams", oPropParams);
            oMsg.set_Prop("Clause", sClause);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "PurchaseProposalsServerProcess", "GetItemListClause", "", oMsg);
            sClause = oMsg.get_sProp("Clause");

            //ProductRecordset öffnen (nach den eingeschränkten Artikeln)
            rsProducts = DataMethods.grsGetDBRecordset(oClientInfo,
                                                        "ProductID",
                                                        "tdProducts WITH (NOLOCK) " +
                                                        " INNER JOIN tdProductTypes WITH (NOLOCK) ON tdProducts.ProductType=tdProductTypes.ProductTypeID" +
                                                        " LEFT JOIN tdProductStates WITH (NOLOCK) ON tdProducts.ProductState=tdProductStates.StateID",
                                                        sClause,
                                                        "",
                                                        "");
            // The separator goes before every ID except the first. IDs 5, 9 and 12 give "5;9;12",
            // and no rows give an empty string.
            bFirst = true;
            while (rsProducts.EOF == false)
            {
                if (bFirst == false)
                    //Trennzeichen setzen
                    osbItemList.bAppend(";");
                else
                    bFirst = false;
                osbItemList.bAppend(rsProducts[0].sValue);
                rsProducts.MoveNext();
            }
            sItemList = osbItemList.sString;


            //Vorbereitung (z. B. Löschen von Altdaten)
            oMsg = new DynamicObject();
            oMsg.set_Prop("ItemList", sItemList);
            oMsg.set_Prop("BatchID", lBatchID);
            oMsg.set_Prop("Params", sParams);
            oMsg.set_Prop("PropParams", oPropParams);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "PurchaseProposals", "GetItemList1", "", oMsg);
            sItemList = oMsg.get_sProp("ItemList");


            //Dispostapel erzeugen
            if (sItemList.bIsNotNullOrEmpty())
            {
                if (oPropParams.lProjectID != 0)
                    lBatchID = ProposalBatches.glCreateProposalBatch(oClientInfo, 4, oPropParams.lProjectID);
                else if (oPropParams.lPPSOrderID != 0)
                    lBatchID = ProposalBatches.glCreateProposalBatch(oClientInfo, 3, oPropParams.lPPSOrderID);
                else
                    lBatchID = ProposalBatches.glCreateProposalBatch(oClientInfo, 1, 0);

                // A failed batch creation is reported in the client's error list and the method
                // returns false before the params are saved.
                if (lBatchID == 0)
                {
                    oClientInfo.oErrors.bAdd(0, "Fehler beim Erzeugen des Dispostapels", "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                // The all-divisions choice is written onto the new batch row as -1.
                if (oPropParams.bAllDivisions != false)
                    DataMethods2.glDBUpdate(oClientInfo, "tdPurchaseProposalBatches", "AllDivisions=-1", "BatchID=" + lBatchID.ToString());

                // The batch ID is kept in the params, so bSave persists it and bProcessItem reads
                // it as oPropParams.lProposalBatch.
                oPropParams.lProposalBatch = lBatchID;
            }
            // Saved even for an empty list, so the later bLoad calls read the values from this
            // dialog run.
            oPropParams.bSave(oClientInfo);


            //Abschluss
            oMsg = new DynamicObject();
            oMsg.set_Prop("ItemList", sItemList);
            oMsg.set_Prop("BatchID", lBatchID);
            oMsg.set_Prop("Params", sParams);
            oMsg.set_Prop("PropParams", oPropParams);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "PurchaseProposals", "GetItemList", "", oMsg);
            sItemList = oMsg.get_sProp("ItemList");


            return true;
        }


        /// <summary>
        /// Proposes one product: sItemID is one entry of the list from bGetItemList, converted with
        /// glCInt. The result of mbProposeProduct is not checked, so the process always goes on to
        /// the next item.
        /// </summary>
        public bool bProcessItem(ClientInfo oClientInfo
                                ,string sParams
                                ,DynamicObject oParams//Parameter der Batchstart
                                ,string sItemID//die zu bearbeitende ID (ReferenceKeyID)
                                )
        {
            var oPropParams = (ProposalParams)oParams.get_vntProp("PropParams", null);

            PurchaseProposals.mbProposeProduct(oClientInfo, oPropParams, sItemID.glCInt(), oPropParams.lProposalBatch);

            return true;
        }


        /// <summary>
        /// Persists the shared params object as it stands after item processing, so
        /// bCloseServerProcess, which reloads with bLoad, works from that state.
        /// </summary>
        public bool bCloseBatch(ClientInfo oClientInfo
                               ,string sParams
                               ,DynamicObject oParams
                               )
        {
            var oPropParams = (ProposalParams)oParams.get_vntProp("PropParams", null);

            oPropParams.bSave(oClientInfo);

            return true;
        }


        /// <summary>
        /// Builds the user-facing outcome from the persisted counters lProducts and lComponents. It
        /// stores it as "ERROR$;$message" or "OK$;$batch$;$products$;$components$;$message" in the
        /// client value "CreatePurchaseProposalsResult".
        /// </summary>
        public bool bCloseServerProcess(ClientInfo oClientInfo
                                       ,string sParams
                                       ,bool bCancel
                                       )
        {
            var oPropParams = new ProposalParams();
            // The texts are picked by index below: 0 for nothing created, 2 for products only, 3
            // and 5 for the PPS breakdown, and 4 for products and components without that
            // breakdown. $1, $2 and $3 are replaced with counts.
            string[] asMessages = { "Aufgrund der gewählten Einschränkungen konnte kein Bestellbedarf ermittelt werden!"
                                    , "Interner Fehler"
                                    , "Es wurden $1 Bestellvorschläge erzeugt."
                                    , "Es wurden $1 Bestellvorschläge und $2 Fertigungsdispositionen erzeugt."
                                    , "Es wurden $1 Bestellvorschläge und $2 Fertigungsaufträge erzeugt."
                                    , "Es wurden $1 Bestellvorschläge, $2 Fertigungsdispositionen und $3 Fertigungsaufträge erzeugt."
            };
            // Translates all entries in one call before any index is chosen.
            Dictionary.gbTranslateArray(oClientInfo, ref asMessages);

            oPropParams.bLoad(oClientInfo);
            string sMsg;
            DynamicObject oMsg = new DynamicObject();

            // A zero sum of products and components counts as no demand found. The event may still
            // reword the message before it is stored with the ERROR prefix.
            if (oPropParams.lProducts + oPropParams.lComponents == 0)
            {
                //es wurden keine Dispositionen und Aufträge erzeugt
                oMsg.set_Prop("Params", oPropParams);
                sMsg = asMessages[0];
                oMsg.set_Prop("Msg", sMsg);
                SysEvents.gbRaiseAfterEventObject(oClientInfo, "PurchaseProposal", "CloseServerProcess", "", oMsg);
                sMsg = oMsg.get_sProp("Msg");
                ClientValues.gbSetClientValue(oClientInfo, "CreatePurchaseProposalsResult", "ERROR$;$" + sMsg);
                // A batch that received no products is deleted, and its ID is cleared in the
                // loaded object.
                if (oPropParams.lProducts == 0 && oPropParams.lProposalBatch != 0)
                {
                    //Leeren Bedarfsstapel aufräumen
                    ProposalBatches.gbDeleteProposalBatch(oClientInfo, oPropParams.lProposalBatch);
                    oPropParams.lProposalBatch = 0;
                }
                return true;
            }
            else
            {
                // Runs before the OK value is built, so a run that created only components reports
                // batch 0.
                if (oPropParams.lProducts == 0 && oPropParams.lProposalBatch != 0)
                {
                    //Leeren Bedarfsstapel aufräumen
                    ProposalBatches.gbDeleteProposalBatch(oClientInfo, oPropParams.lProposalBatch);
                    oPropParams.lProposalBatch = 0;
                }
                // With the "PPS" edition, the newest lComponents PPS proposals of the current user
                // (page 1, CreationDate descending) are split into orders and plans. A row counts
                // as an order when its PPSOrderID is above 0 and as a plan otherwise. For example,
                // lComponents 3 with order IDs 0, 41 and 0 gives 2 plans and 1 order, which
                // selects message 5.
                if (Editions.gbCheckDBEditions(oClientInfo, "PPS") && oPropParams.lComponents > 0)
                {
                    //es wurden Dispositionen und Aufträge erzeugt
                    sMsg = asMessages[3];

                    int lOrders = 0;
                    int lPlans = 0;
                    var rsProposals = DataMethods.grsGetDBRecordsetPage(oClientInfo, 1, oPropParams.lComponents, "pp.PPSProposalID,PPSOrderID"
                                                                      , "tdPPSProposals pp LEFT JOIN tdPPSProposalOrders ppo ON pp.PPSProposalID=ppo.PPSProposalID"
                                                                      , "CreationUser=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql(), "", "CreationDate DESC"
                                                                      , dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    while (!rsProposals.EOF)
                    {
                        if (rsProposals["PPSOrderID"].lValue > 0)
                            ++lOrders;
                        else
                            ++lPlans;
                        rsProposals.MoveNext();
                    }
                    // $2 is filled with lPlans here, so the later replacement of $2 with
                    // lComponents finds nothing left to replace in messages 3 and 5.
                    if (lOrders > 0)
                        sMsg = asMessages[5];
                    sMsg = StringFunctions.Replace(sMsg, "$2", lPlans);
                    sMsg = StringFunctions.Replace(sMsg, "$3", lOrders);
                }
                else if (oPropParams.lComponents > 0)
                {
                    //es wurden Bestellvorschläge und Aufträge erzeugt
                    sMsg = asMessages[4];
                }
                else
                    sMsg = asMessages[2];

                // $1 is always the product count. $2 becomes the component count only where it is
                // still present, as in messages 4 and 2.
                sMsg = StringFunctions.Replace(sMsg, "$1", oPropParams.lProducts);
                sMsg = StringFunctions.Replace(sMsg, "$2", oPropParams.lComponents);

                oMsg.set_Prop("Params", oPropParams);
                oMsg.set_Prop("Msg", sMsg);
                SysEvents.gbRaiseAfterEventObject(oClientInfo, "PurchaseProposal", "CloseServerProcess", "", oMsg);
                sMsg = oMsg.get_sProp("Msg");
                // Example: batch 17, 5 products and 2 components give "OK$;$17$;$5$;$2$;$"
                // followed by the message.
                ClientValues.gbSetClientValue(oClientInfo, "CreatePurchaseProposalsResult", "OK$;$" + oPropParams.lProposalBatch.ToString()
                                                                                          + "$;$" + oPropParams.lProducts.ToString() + "$;$" + oPropParams.lComponents.ToString() + "$;$" + sMsg);
            }

            return true;
        }


        /// <summary>
        /// Die Methode liefert die SQL-Syntax für die Abfrage der Artikel zurück
        /// </summary>
        /// <param name="sParams">die Dialogparameter</param>
        private string msGetProductClause(ClientInfo oClientInfo
                                         ,string sParams
                                         )
        {
            string sClause = "";
            string sValue = "";
            string sProductClaus = "";

            var oDomDoc = new XmlDocument();
            if (oDomDoc.loadXML(sParams) == false)
                return "";
            XmlNode oParam = oDomDoc.documentElement;

            //von bis Artikelnummer
            sValue = "";
            try
            {
                sValue = oParam.selectSingleNode("txtProductFromExt").text;
            }
            catch
            {
            }
            // The third gsClauseAnd argument adds the condition only when it is true. Values go
            // through gs2Sql before they are put into the SQL text.
            sProductClaus = DataTools.gsClauseAnd(sProductClaus, "ProductNumber>=" + sValue.gs2Sql(), sValue.bIsNotNullOrEmpty());
            sValue = "";
            try
            {
                sValue = oParam.selectSingleNode("txtProductToExt").text;
            }
            catch
            {
            }
            sProductClaus = DataTools.gsClauseAnd(sProductClaus, "ProductNumber<=" + sValue.gs2Sql(), sValue.bIsNotNullOrEmpty());



            //von bis Lieferant
            sValue = "";
            try
            {
                sValue = oParam.selectSingleNode("txtSupplierFromExt").text;
            }
            catch
            {
            }
            // Supplier bounds are collected apart from the product criteria because they are
            // applied through a subquery on tdSuppliers and matched against MainSupplier.
            sClause = DataTools.gsClauseAnd(sClause, "SupplierNumber>=" + sValue.gs2Sql(), sValue.bIsNotNullOrEmpty());
            sValue = "";
            try
            {
                sValue = oParam.selectSingleNode("txtSupplierToExt").text;
            }
            catch
            {
            }
            sClause = DataTools.gsClauseAnd(sClause, "SupplierNumber<=" + sValue.gs2Sql(), sValue.bIsNotNullOrEmpty());
            if (sClause.bIsNotNullOrEmpty())
            {
                //Bedingungen auf Lieferant umsetzen
                sClause = "MainSupplier IN (SELECT SupplierID FROM tdSuppliers WHERE " + sClause + ")";
                sProductClaus = DataTools.gsClauseAnd(sProductClaus, sClause);
            }


            //Unterprodukte der Artikelgruppe mitnehmen
            sValue = "";
            // The value stays in sValue for the product group block. Only emptiness is checked
            // there, so any non-empty text selects the subtree match.
            try
            {
                sValue = oParam.selectSingleNode("chkSubGroups").text;
            }
            catch
            {
            }


            //Artikelgruppe
            string sProductGroupTree = "";
            string sProductGroup = "";
            try
            {
                sProductGroup = oParam.selectSingleNode("cboProductGroup").text;
            }
            catch
            {
            }
            if (sProductGroup.bIsNotNullOrEmpty())
            {
                if (sValue.bIsNullOrEmpty())
                    sProductClaus = DataTools.gsClauseAnd(sProductClaus, "ProductGroup=" + sProductGroup.gs2Sql());
                else
                {
                    // The group's ProductGroupTree is used as a LIKE prefix. A tree value "T"
                    // gives "T%", which matches the group itself and every group whose tree starts
                    // with it. Without a tree value, the exact group is matched.
                    sProductGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql());
                    if (sProductGroupTree.bIsNotNullOrEmpty())
                        sProductClaus = DataTools.gsClauseAnd(sProductClaus, "ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sProductGroupTree + "%").gs2Sql() + ")");
                    else
                        //erst mal Angaben ohne Bäume überprüfen
                        sProductClaus = DataTools.gsClauseAnd(sProductClaus, "ProductGroup=" + sProductGroup.gs2Sql());
                }
            }



            //Nur Artikel "im Säckchen"
            sValue = "";
            try
            {
                sValue = oParam.selectSingleNode("txtComponent").text;
            }
            catch
            {
            }
            // The component ID is converted with glCInt. Products qualify when they are referenced
            // by that component with Status 1, through position type 2 or through a fixed
            // reference of position type 1.
            if (sValue.bIsNotNullOrEmpty())
                sProductClaus = DataTools.gsClauseAnd(sProductClaus, "ProductID IN("
                                                                     + "SELECT cp.ReferenceKeyID " +
                                                                     " FROM tdComponentPos cp INNER JOIN tdComponents c ON cp.ComponentID=c.ComponentID" +
                                                                     " WHERE c.ComponentID=" + sValue.glCInt() +
                                                                        " AND c.Status=1 " +
                                                                        " AND (cp.ComponentPosTypeID=2 OR (cp.ComponentPosTypeID=1 AND cp.ReferenceIsFixed=-1))" +
                                                                    ")"
                                                     );


            sValue = "";
            try
            {
                sValue = oParam.selectSingleNode("cboProductProposalFlag").text;
            }
            catch
            {
            }
            // ProposalFlag is compared as a quoted string, and only when a value was chosen.
            sProductClaus = DataTools.gsClauseAnd(sProductClaus, "tdProducts.ProposalFlag=" + DataTools.gsStr2Sql(sValue), sValue.bIsNotNullOrEmpty());



            //Nach Hersteller einschränken
            sValue = "";
            try
            {
                sValue = oParam.selectSingleNode("txtManufacturer").text;
            }
            catch
            {
            }
            // The manufacturer filter applies only when the text converts to a non-zero integer.
            sProductClaus = DataTools.gsClauseAnd(sProductClaus, "tdProducts.ManufacturerID=" + sValue.glCInt(), sValue.glCInt() != 0);



            //Nur Baugruppen
            sValue = "";
            try
            {
                sValue = oParam.selectSingleNode("chkOnlyComponents").text;
            }
            catch
            {
            }
            // Only the exact text "-1" enables this filter. It keeps resource-list types that are
            // not proposed as plain products.
            if (sValue == "-1")
            {
                sProductClaus = DataTools.gsClauseAnd(sProductClaus, "ProductType IN (SELECT ProductTypeID FROM tdProductTypes WHERE IsResourceList<>0)");
                sProductClaus = DataTools.gsClauseAnd(sProductClaus, "ProposeAsProduct=0");
            }



            //Stückliste
            sValue = "";
            try
            {
                sValue = oParam.selectSingleNode("txtPPSConfigID").text;
            }
            catch
            {
            }
            // Keeps products that have a component with Status 1 based on the given PPS
            // configuration template, converted with glCInt.
            if (sValue.bIsNotNullOrEmpty())
                sProductClaus = DataTools.gsClauseAnd(sProductClaus, "EXISTS(SELECT ComponentID FROM tdComponents WHERE tdProducts.ProductID=tdComponents.ProductID AND Status=1 AND PPSConfigTemplateID=" + sValue.glCInt().ToString() + ")");


            return sProductClaus;
        }


        /// <summary>
        /// Die Methode liest die Parameter des StartParams-Objekts aus
        /// </summary>
        /// <param name="sParams">die Dialogparameter</param>
        private ProposalParams moGetParams(ClientInfo oClientInfo
                                          ,string sParams
                                          )
        {
            var oDomDoc = new XmlDocument();
            if (oDomDoc.loadXML(sParams) == false)
                return null;
            XmlNode oParam = oDomDoc.documentElement;
            ProposalParams oPropParams = new ProposalParams();
            string sValue = "";

            //Termine
            try
            {
                sValue = oParam.selectSingleNode("txtDispositionTo").text;
            }
            catch
            {
            }
            // An empty date leaves the default in place, and the check at the end replaces any
            // non-date value.
            if (sValue.bIsNotNullOrEmpty())
                oPropParams.dtProposalTo = sValue.gdtCDate();

            //Vorschlagsart
            sValue = "";
            try
            {
                sValue = oParam.selectSingleNode("cboGroup").text;
            }
            catch
            {
            }
            // The dialog number is cast straight to the aggregate enum. "None" is turned into
            // daily at the end, so it never reaches the caller.
            if (sValue.bIsNotNullOrEmpty())
                oPropParams.lAggregate = (PublicEnums.wfEnumPurchaseProposalAggregates)sValue.glCInt();
            else
                oPropParams.lAggregate = PublicEnums.wfEnumPurchaseProposalAggregates.wfPurchaseProposalAggregateNone;


            //Wochentag
            sValue = "";
            try
            {
                sValue = oParam.selectSingleNode("cboWeekly").text;
            }
            catch
            {
            }
            if (sValue.bIsNotNullOrEmpty())
                oPropParams.lAggregateWeekday = (PublicEnums.wfEnumPurchaseProposalWeekdays)sValue.glCInt();


            //Frozen
            sValue = "";
            try
            {
                sValue = oParam.selectSingleNode("txtWaitingPeriod").text;
            }
            catch
            {
            }
            // Values above 999 are set to 100, so 1500 becomes 100 while 999 stays 999.
            if (sValue.bIsNotNullOrEmpty())
            {
                oPropParams.lSecureDays = sValue.glCInt();
                if (oPropParams.lSecureDays > 999)
                    oPropParams.lSecureDays = 100;
            }


            //ProjektID
            sValue = "";
            try
            {
                sValue = oParam.selectSingleNode("txtProjectID").text;
            }
            catch
            {
            }
            if (sValue.bIsNotNullOrEmpty())
                oPropParams.lProjectID = sValue.glCInt();


            //PPSOrderID
            sValue = "";
            try
            {
                sValue = oParam.selectSingleNode("txtPPSOrderID").text;
            }
            catch
            {
            }
            if (sValue.bIsNotNullOrEmpty())
                oPropParams.lPPSOrderID = sValue.glCInt();


            //PPSOrderIDs
            sValue = "";
            try
            {
                sValue = oParam.selectSingleNode("txtPPSOrderIDs").text;
            }
            catch
            {
            }
            // Stored as raw text; bGetItemList splits and checks the individual IDs.
            if (sValue.bIsNotNullOrEmpty())
                oPropParams.sPPSOrderIDs = sValue;


            //alle DIvisionen berücksichtigen
            sValue = "";
            try
            {
                sValue = oParam.selectSingleNode("chkAllDivisions").text;
            }
            catch
            {
            }
            // The preference is stored as the integer form of the parsed boolean, not as the raw
            // text.
            oPropParams.bAllDivisions = sValue.gbCBool();
            User.gbSetUserPreference(oClientInfo, "PurchaseProposals_AllDivisions", sValue.gbCBool().glCInt());


            //Modus
            sValue = "";
            try
            {
                sValue = oParam.selectSingleNode("cboFastMode").text;
            }
            catch
            {
            }
            // The number is taken as given; bGetItemList decides which values restrict the
            // selection.
            oPropParams.lFastMode = sValue.glCInt();
            User.gbSetUserPreference(oClientInfo, "PurchaseProposals_FastMode", sValue.glCInt());


            if (oPropParams.lAggregate == PublicEnums.wfEnumPurchaseProposalAggregates.wfPurchaseProposalAggregateNone)
                oPropParams.lAggregate = PublicEnums.wfEnumPurchaseProposalAggregates.wfPurchaseProposalAggregateDaily;
            // Without a valid end date, proposals run up to five years after the client's booking
            // date.
            if (DataTypeFunctions.gbDate(oPropParams.dtProposalTo) == false)
                oPropParams.dtProposalTo = DataTypeFunctions.DateAdd("yyyy", 5, oClientInfo.oClientProperties.dtBookingDate);


            return oPropParams;
        }

    }
}
