/*
 * Builds a report of purchase orders created from purchase proposals. When chkPositions is set it
 * shows one row per order position, grouped by order; otherwise it shows one row per order. The
 * chkPositions flag switches the header columns, the SQL, the info string and the page count, so
 * they must change together. Orders in OrderState 0 are flagged as needing further editing, and
 * the supplier's minimum order value is checked by loading the order. Each row's amount is
 * converted into the internal currency of the current period at the booking date and written to
 * the Value column.
 */
using dorrador.BusinessTasks.Purchase.Orders;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.PurchaseDispo
{
    public class GeneratedOrders: wfIRptInterface.IRptInterface
    {
        /// <summary>
        /// Loads a whole PurchaseOrder by ID so that gbCheckSupplierMinOrderValue can check it. It
        /// is called once for each order that is checked.
        /// </summary>
        private static PurchaseOrder moLoadOrderHeader(ClientInfo oClientInfo, int lOrderID)
        {
            PurchaseOrder oOrder = new PurchaseOrder();
            oOrder.gbLoad(oClientInfo, lOrderID, true);
            return oOrder;
        }

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams) 
        {
            string sRetVal;
            sRetVal = Dictionary.gsTranslate(oClientInfo, "Generierte Bestellungen");
            return sRetVal;
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString) 
        {
            string sRetVal = "";
            int lBatch;

            // RptGroupValue is used as an OrderID, which matches the RptGroupOrder column of
            // positions mode. When it converts to 0, an empty string is returned.
            lBatch = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));
            if (lBatch != 0)
            {
                sRetVal = DataMethods.gsGetDBValue(oClientInfo, "CreationDate", "tdPurchaseProposalOrders", "OrderID=" + lBatch, "");

                // UserName on tdPurchaseProposalOrders is matched against tsUsers.UserInitials to
                // show the user's name.
                sRetVal = sRetVal + " " + DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsUsers", "UserInitials=" + DataMethods.gsGetDBValue(oClientInfo, "UserName", "tdPurchaseProposalOrders", "OrderID=" + lBatch, "").gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                // The supplier, the order number and the warnings are added only in positions
                // mode.
                if (XmlFunctions.gsGetXMLText(sParams, "chkPositions").bIsNotNullOrEmpty())
                {
                    sRetVal += "$entityPurchaseOrders$";
                    sRetVal = sRetVal + " " + Dictionary.gsTranslate(oClientInfo, "Lieferant") + ":";
                    sRetVal = sRetVal + " " + DataMethods.gsGetDBValue(oClientInfo, "SupplierNumber", "tdPurchaseOrders", "OrderID=" + lBatch, "");
                    sRetVal = sRetVal + " " + DataMethods.gsGetDBValue(oClientInfo, "MatchCode", "tdPurchaseOrders", "OrderID=" + lBatch, "");
                    sRetVal = sRetVal + " " + Dictionary.gsTranslate(oClientInfo, "Beleg") + ":";
                    sRetVal = sRetVal + " " + DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdPurchaseOrders", "OrderID=" + lBatch, "");
                    int orderState;
                    // OrderState 0 marks an order that still needs editing.
                    orderState = DataMethods.glGetDBValue(oClientInfo, "OrderState", "tdPurchaseOrders", "OrderID=" + lBatch, 0);
                    //Achtung: Bestellung muss veredelt werden!
                    if (orderState == 0)
                    {
                        sRetVal = sRetVal + "<br>" + Dictionary.gsTranslate(oClientInfo, "Achtung: Eine Nachbearbeitung ist nötig.");
                        decimal remainingAmount;
                        remainingAmount = default;
                        string minOrderText = "";
                        // Only the boolean result of the check is used. A false result adds the
                        // minimum-order warning.
                        if (PurchaseOrderMethods.gbCheckSupplierMinOrderValue(oClientInfo, moLoadOrderHeader(oClientInfo, lBatch), ref remainingAmount, ref minOrderText) == false)
                            sRetVal = sRetVal + " " + Dictionary.gsTranslate(oClientInfo, "Der Mindestbestellwert des Lieferanten wurde nicht erreicht.");
                    }
                }
            }
            return sRetVal;
        }

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRetVal = new clsRptHeader();

            //Wenn Details angehängt wurde eine andere Aufstellung wählen
            if (XmlFunctions.gsGetXMLText(sParams, "chkPositions").bIsNotNullOrEmpty())
            {
                // The positions columns follow the body's ProductNumber, MatchCode, DeliveryDate,
                // Quantity, Unit, Price and CurrUnit fields, with Value appended below, for eight
                // columns in all.
                oRetVal.gAddItem("50", "Artikelnr.", wfIRptInterface.PublicEnums.wfEnumAligns.taL, "", 0);
                oRetVal.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.taL, "", 0);
                oRetVal.gAddItem("50", "Termin", wfIRptInterface.PublicEnums.wfEnumAligns.taL, "", 0);
                oRetVal.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.taR, "", 0);
                oRetVal.gAddItem("40", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.taL, "", 0);
                oRetVal.gAddItem("50", "Einzelpreis", wfIRptInterface.PublicEnums.wfEnumAligns.taR, "", 0);
                oRetVal.gAddItem("50", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.taL, "", 0);
            }
            else
            {
                // The summary columns follow the body's CreationDate, OrderNumber, SupplierNumber,
                // MatchCode, OrderSumGross and CurrUnit fields, with Value appended below, for
                // seven columns in all.
                oRetVal.gAddItem("50", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.taL, "", 0);
                oRetVal.gAddItem("50", "Belegnummer", wfIRptInterface.PublicEnums.wfEnumAligns.taL, "", 0);
                oRetVal.gAddItem("50", "Lieferant", wfIRptInterface.PublicEnums.wfEnumAligns.taL, "", 0);
                oRetVal.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.taL, "", 0);
                oRetVal.gAddItem("70", "Bruttobetrag", wfIRptInterface.PublicEnums.wfEnumAligns.taR, "", 0);
                oRetVal.gAddItem("50", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.taL, "", 0);
            };

            oRetVal.gbTranslateDescriptions(oClientInfo, "", "*");

            // This column is added after the translation pass. Its caption is translated here and
            // has the internal currency unit of the current period appended in brackets.
            oRetVal.gAddItem("80", Dictionary.gsTranslate(oClientInfo, "Wert") + "(" + Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod) + ")", wfIRptInterface.PublicEnums.wfEnumAligns.taR, "", 0);

            return oRetVal;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage) 
        {
            Recordset rsSource;
            Recordset rsRetVal;
            string sSQL = null;
            string sClause = null;
            int lPageSize;
            string sGroupby;
			string sOrderby;
            decimal dbAmount;
            string sCurrUnit;

			//PageSize auslesen
			lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			//Wenn Details vorhanden sind
			if (XmlFunctions.gsGetXMLText(sParams, "chkPositions").bIsNotNullOrEmpty())
			{
				//SQL zusammenstellen
				//.....SELECT (ohne DISTINCT wegen TEXT/MEMO/IMAGE Feldern)
				sSQL = "SELECT PPO.OrderID AS RptGroupOrder,POP.ProductID AS EntityProducts,POP.ProductNumber,P.MatchCode,POP.DeliveryDate,POP.Quantity,POP.Unit,'' AS Price,PO.CurrUnit,POP.Price [Value],POP.Discount AS HiddenDiscount,POP.PriceUnit AS HiddenPUnit " +
							",po.OrderState as HiddenOrderState " +
                           " FROM tdPurchaseOrders po " +
                           " LEFT JOIN tdPurchaseOrderPos POP ON po.OrderID=pop.OrderID " +
                           " INNER JOIN tdPurchaseProposalOrders PPO ON PO.OrderID=PPO.OrderID " +
                           " LEFT JOIN tdProducts P ON POP.ProductID=P.ProductID ";
			}
			else
			{
				//SQL zusammenstellen
				//.....SELECT (ohne DISTINCT wegen TEXT/MEMO/IMAGE Feldern)
				sSQL = "SELECT PPO.CreationDate, PPO.OrderID AS EntityPurchaseOrders,PO.OrderNumber,PO.SupplierID AS EntitySuppliers,PO.SupplierNumber,PO.MatchCode,PO.OrderSumGross,PO.CurrUnit,PO.OrderSumGross [Value] " +
							",po.OrderState as HiddenOrderState " +
							"FROM tdPurchaseProposalOrders PPO" +
							"  INNER JOIN tdPurchaseOrders PO ON PPO.OrderID = PO.OrderID";
			}

			//.....WHERE
			sClause = msGetClause(oClientInfo, sParams);
			// Both SELECT variants use the PO and PPO aliases, so the same clause fits either
			// query.
			if (sClause.bIsNotNullOrEmpty()) sSQL = sSQL + " WHERE " + sClause;

			//.....GROUP BY/ORDER BY
			if (XmlFunctions.gsGetXMLText(sParams, "chkPositions").bIsNotNullOrEmpty())
			{
				// GROUP BY lists every selected non-aggregate column, so the grouped query is
				// valid. In positions mode it also includes OrderPosID, which keeps each order
				// position as a row of its own.
				sGroupby = "PPO.OrderBatchID" +
							",PPO.OrderID" +
							",POP.ProductNumber" +
							",POP.ProductID" +
							",P.MatchCode,POP.DeliveryDate" +
							",POP.Quantity" +
							",POP.Unit" +
							",PO.SupplierID" +
							",POP.Price" +
							",POP.Discount" +
							",POP.PriceUnit" +
							",PO.CurrUnit" +
							",POP.OrderPosID" +
							", po.OrderState "
							;
				// Keeps each order's positions together and in position order, one group per
				// order.
				sOrderby = "PPO.OrderID, " +
							"POP.OrderPosID "
							;
			}
			else
			{
				sGroupby = "PPO.OrderID" +
							",PO.OrderNumber" +
							",PO.SupplierNumber" +
							",PO.SupplierID" +
							",PO.MatchCode" +
							",PO.OrderSumGross" +
							",PO.CurrUnit" +
							",PPO.CreationDate" +
							",po.OrderState"
							;
				sOrderby = "PO.OrderNumber";
			}

            //SQL anhängen
            sSQL = sSQL + " GROUP BY " + sGroupby;
			sSQL = sSQL + " ORDER BY " + sOrderby;

			//Recordset abfragen
			rsSource = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
            rsRetVal = DataTools.grsCopyRecordset(rsSource);

            //Inhalte anpassen.
            while (rsRetVal.EOF == false)
            {
                // In either mode, dbAmount and sCurrUnit come from the row in the order's own
                // currency. They are converted below and stored in Value.
                if (XmlFunctions.gsGetXMLText(sParams, "chkPositions").bIsNotNullOrEmpty())
                {
                    // The line amount is Quantity / PriceUnit × Price minus the discount percent,
                    // where Value still holds POP.Price at this point. For example, quantity 10,
                    // price unit 100, price 250 and discount 10 give 0.1 × 250 = 25, minus 2.5,
                    // which is 22.5. A price unit of 0 skips the division.
                    dbAmount = rsRetVal.get_Fields("Quantity").cValue;
                    if (rsRetVal.get_Fields("HiddenPUnit").cValue != 0) dbAmount /= rsRetVal.get_Fields("HiddenPUnit").cValue;
                    dbAmount *= rsRetVal.get_Fields("Value").cValue;
                    dbAmount -= dbAmount * rsRetVal.get_Fields("HiddenDiscount").cValue / 100;
                    sCurrUnit = rsRetVal.get_Fields("CurrUnit").sValue;
                }
                else
                {
                    // In summary mode the order's gross sum is taken as it is.
                    dbAmount = rsRetVal.get_Fields("OrderSumGross").cValue;
                    sCurrUnit = rsRetVal.get_Fields("CurrUnit").sValue;
                }

                //Text anpassen (Format und Artikelnummer leeren bei Wiederholdung)
                if (XmlFunctions.gsGetXMLText(sParams, "chkPositions").bIsNotNullOrEmpty())
                {
                    // Price was selected as an empty placeholder. It now receives the unit price
                    // as text, for example 1234.5 becomes "1,234.50", because Value is overwritten
                    // with the converted amount below.
                    rsRetVal.get_Fields("Price").Value = StringFunctions.Format(rsRetVal.get_Fields("Value").cValue, "#,##0.00##");
                    // Positions of orders in state 0 are not shown. The product number becomes
                    // "---", and the short text asks the user to edit the order.
                    if (rsRetVal.get_Item("HiddenOrderState").lValue == 0)
					{
                        rsRetVal.get_Item("ProductNumber").Value = "---";
                        rsRetVal.get_Item("Matchcode").Value = Dictionary.gsTranslate(oClientInfo, "Bitte bearbeiten Sie den Beleg, um die Positionen einzusehen");
					}
                }
				else if (rsRetVal.get_Item("HiddenOrderState").lValue == 0)
				{
                    // In summary mode an order in state 0 gets " (!)" after its number. It also
                    // gets the minimum-order warning after its match code when the supplier's
                    // minimum is not reached.
                    rsRetVal.get_Item("OrderNumber").Value = rsRetVal.get_Item("OrderNumber").sValue + " (!)";
                    decimal remainingAmount;
                    remainingAmount = default;
                    string minOrderText = "";
                    if (PurchaseOrderMethods.gbCheckSupplierMinOrderValue(oClientInfo, moLoadOrderHeader(oClientInfo, rsRetVal.get_Item("EntityPurchaseOrders").lValue), ref remainingAmount, ref minOrderText) == false)
                        rsRetVal.get_Item("Matchcode").Value = rsRetVal.get_Item("Matchcode").sValue + " - "+ Dictionary.gsTranslate(oClientInfo, "Der Mindestbestellwert des Lieferanten wurde nicht erreicht.");
				}

                //Betrag umrechnen
                rsRetVal.get_Fields("Value").Value = Currencies.gcCurrConvert(oClientInfo, dbAmount, oClientInfo.oClientProperties.dtBookingDate, sCurrUnit, 0, Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod), 0);
                rsRetVal.MoveNext();
            }

            // Rewinding is skipped while BOF is still set, as it is for an empty page.
            if (rsRetVal.BOF == false) rsRetVal.MoveFirst();
            return rsRetVal;

        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Counts the rows of the same joins as the body, without GROUP BY, and rounds up to whole
        /// pages. For example, 120 rows at a page size of 50 give (120-1)/50+1 = 3.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lRecCount;
            int lPageSize;

            //Clause ermitteln
            string sClause;
            sClause = msGetClause(oClientInfo, sParams);

            //Datensätze ermitteln
            string sTables;
			if (XmlFunctions.gsGetXMLText(sParams, "chkPositions").bIsNotNullOrEmpty())
			{
				sTables = "tdPurchaseOrders po "
						+ " LEFT JOIN tdPurchaseOrderPos POP ON po.OrderID=pop.OrderID"
						+ "  INNER JOIN tdPurchaseProposalOrders PPO ON PO.OrderID=PPO.OrderID"
						+ "  LEFT JOIN tdProducts P ON POP.ProductID=P.ProductID ";
			}
			else
			{
				// A plain JOIN is an inner join, which matches the FROM of the summary body.
				sTables = "tdPurchaseProposalOrders PPO JOIN tdPurchaseOrders PO ON PPO.OrderID = PO.OrderID";
			}
			lRecCount = DataMethods.glGetDBCount(oClientInfo, sTables, sClause, "*");

            if (lRecCount > 0)
            {
                //PageSize auslesen
                lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                //Datensätze dividieren
                return (lRecCount - 1) / lPageSize + 1;
            }
            else
            {
                return 0;
            }
        }

        /// <summary>
        /// The supplier range is compared on quoted PO.SupplierID values. The date range uses the
        /// $DATE$ and $DATEADD$ placeholders with a strict upper bound. OrderBatchID is compared
        /// without quotes. Both groups of conditions are joined with AND.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";

            //Selektion: Lieferant
            string sParamMapping = "txtSupplierFrom:PO.SupplierID>='$1';" +
                                   "txtSupplierTo:PO.SupplierID<='$1' ;" +
								   "txtCreationDateFrom:PO.OrderDate>=$DATE$;" +
								   "txtCreationDateTo:PO.OrderDate<$DATEADD$"
                                   ;
            sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sParamMapping, sParams));

            //Selektion: Disposition/User
            sParamMapping = "txtDispositionBatch:PPO.OrderBatchID=$1;" +
                            "txtUser:PPO.UserName='$1'"
                            ;
            sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sParamMapping, sParams));

            return sClause;
        }
    }
}
