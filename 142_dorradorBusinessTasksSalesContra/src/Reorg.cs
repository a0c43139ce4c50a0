/*
 * Builds SQL filter text for contract order positions from XML filter parameters. It also rebuilds
 * the product combinations of chosen order positions and records each one in an admin report.
 * gsGetClause starts from a fixed condition over the aliases s, p and a. It then ANDs in division,
 * range, customer-group and product-group conditions read from sXmlParams. glReorgCombinations
 * splits a semicolon-separated list of OrderPosIDs and writes one report header row. For each
 * position it finds, it loads the order, clears its combinations, reapplies the product while
 * keeping unit and quantity, saves the order and writes one report line. It returns the new report
 * ID, or 0 for an empty list.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using static dorrador.Sys.Tools.DataTypeFunctions;

using dorrador.BusinessTasks.Sales.Orders;

namespace dorrador.BusinessTasks.Sales.Contracts
{
    public class Reorg
	{
		/// <summary>
		/// The caller's query must provide the aliases s, p and a. Group names are passed through
		/// gs2Sql before being placed in the text.
		/// </summary>
		public static String gsGetClause(ClientInfo oClientInfo, String sXmlParams) {

			String sClause = "s.OrderType=13 AND p.PosType=1 AND a.ProductType=7 AND (s.OrderState=1 OR s.OrderState=3)";

			// Unless chkAllDivisions reads exactly -1, results are limited to the client's
			// division. An empty or missing checkbox value therefore also applies the limit.
			if (XmlFunctions.gsGetXMLText(sXmlParams, "chkAllDivisions", "") != ("-1")) {
				sClause += " AND s.DivisionNr = " + oClientInfo.oClientProperties.lDivisionNr;

			}


			// The template pairs each XML key with a condition, where $1 marks a text value and
			// $Date$ a date value. The From/To keys give inclusive ranges on customer, matchcode,
			// product, order number and booking date.
			sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML("txtCustomerFromExt:s.CustomerNumber>='$1';txtCustomerToExt:s.CustomerNumber<='$1';txtMatchcodeFrom:s.Matchcode>='$1';txtMatchcodeTo:s.Matchcode<='$1';txtProductFromExt:p.ProductNumber>='$1';txtProductToExt:p.ProductNumber<='$1';txtOrderFromExt:s.OrderNumber>='$1';txtOrderToExt:s.OrderNumber<='$1';txtBookingDateFrom:s.BookingDate>=$Date$;txtBookingDateTo:s.BookingDate<=$Date$;", sXmlParams));

			String sCustomerGroup = XmlFunctions.gsGetXMLText(sXmlParams, "cboCustomerGroup", "");

			if (sCustomerGroup.bIsNotNullOrEmpty()) {

				// Without the sub-group flag, only the exact group matches. With the flag, the
				// stored tree path is used, and the code falls back to the exact match when no
				// path is stored.
				if (XmlFunctions.gsGetXMLText(sXmlParams, "chkCustomerSubGroups", "").bIsNullOrEmpty()) {
					sClause = DataTools.gsClauseAnd(sClause, "s.CustomerGroup=" + sCustomerGroup.gs2Sql());

				} else {

					String sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sCustomerGroup.gs2Sql());

					if (sGroupTree.bIsNotNullOrEmpty()) {
						// A stored path of 01.03, for example, gives LIKE '01.03%'. This matches
						// the group itself and every group whose path starts with it.
						sClause = DataTools.gsClauseAnd(sClause, "s.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");

					} else {
						sClause = DataTools.gsClauseAnd(sClause, "s.CustomerGroup=" + sCustomerGroup.gs2Sql());

					}

				}

			}


			// The variable is reused for the product group. This block repeats the customer-group
			// logic against tdProductGroups and alias a.
			sCustomerGroup = XmlFunctions.gsGetXMLText(sXmlParams, "cboProductGroup", "");

			if (sCustomerGroup.bIsNotNullOrEmpty()) {

				if (XmlFunctions.gsGetXMLText(sXmlParams, "chkProductSubGroups", "").bIsNullOrEmpty()) {
					sClause = DataTools.gsClauseAnd(sClause, "a.ProductGroup=" + sCustomerGroup.gs2Sql());

				} else {

					String sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sCustomerGroup.gs2Sql());

					if (sGroupTree.bIsNotNullOrEmpty()) {
						sClause = DataTools.gsClauseAnd(sClause, "a.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");

					} else {
						sClause = DataTools.gsClauseAnd(sClause, "a.ProductGroup=" + sCustomerGroup.gs2Sql());

					}

				}

			}

			return sClause;

		}


		/// <summary>
		/// Returns the new report ID, or 0 when the list is empty after trimming.
		/// </summary>
		public static int glReorgCombinations(ClientInfo oClientInfo, String sPosIDs) {

			// One leading semicolon is dropped so the list is not treated as non-empty. Empty
			// entries elsewhere are skipped inside the loop.
			if (StringFunctions.Left(sPosIDs, 1) == ";") {
				sPosIDs = StringFunctions.Mid(sPosIDs, 2);
			}

			if (sPosIDs.bIsNullOrEmpty()) {
				return 0;

			} else {
				String[] sPos;
				int i;
				int j;


				// The report ID is taken and the header inserted before any position is processed.
				// The header exists even if no listed position is found.
				int lReportID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderContractsAdminReport");

				int lReportPosID;

				String sUserName = oClientInfo.oClientProperties.sCurrentUser;
				String sBookingDate = gsCStr(oClientInfo.oClientProperties.dtBookingDate);

				String sReportDesc = User.gsGetUserDesc(oClientInfo);

				// The report number counts this user's reports for the booking date and adds one.
				// It is padded to three digits by the loop below, so 4 becomes 004 and 123 stays
				// as is.
				int lReportNr = DataMethods.glGetDBCount(oClientInfo, "tdSalesOrderContractsAdminReport", "UserName = " + sUserName.gs2Sql() + " AND CreationDate = " + DataTools.gsDate2Sql(sBookingDate));
				lReportNr += 1;
				var sReportNr = lReportNr.ToString();

				for (i = sReportNr.Length; i <= 2; i++)
					sReportNr = "0" + sReportNr;

				sReportDesc = sReportDesc + " - " + sBookingDate + " - " + sReportNr;

				String sSQL = "INSERT INTO tdSalesOrderContractsAdminReport(ReportID,ReportDesc,UserName,CreationDate) VALUES( " + lReportID + "," + DataTools.gsStr2Sql(sReportDesc) + "," + (sUserName).gs2Sql() + ", " + DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) + ")";
				DataMethods2.glDBExecute(oClientInfo, sSQL);

				sPos = StringFunctions.Split(sPosIDs, ";");

				for (j = 0; j <= BasicFunctions.UBound(sPos); j++)
				{
					SalesOrderPos oSalesOrderPos = null;

					SalesOrder oSalesOrder = new SalesOrder();
					bool lFound = false;

					int lOrderID = 0;

					// An empty entry keeps lOrderID at 0, so no order is loaded and lFound stays
					// false.
					if (sPos[j].bIsNotNullOrEmpty())
						lOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOrderPos", "OrderPosID=" + glCInt(sPos[j]), 0);


					if (lOrderID != 0)
						if (oSalesOrder.gbLoad(oClientInfo, lOrderID, false))
						{
							// The loaded order's positions are searched for the requested
							// OrderPosID. lFound and oSalesOrderPos are set together so both later
							// blocks can use the same position.
							foreach (SalesOrderPos o in oSalesOrder.Positions)
							{

								if (o.oMember.get_lProp("OrderPosID", 0) == glCInt(sPos[j]))
								{
									lFound = true;
									oSalesOrderPos = o;
									break;
								}
							}
						}

					if (lFound)
					{
						oSalesOrderPos.gClearCombinations();


						// Unit, UnitConversion, Quantity and BaseQuantity are copied into tmp
						// properties before gbSetProduct runs. Copying them back afterwards
						// overwrites whatever that call wrote to these four fields.
						oSalesOrderPos.oMember.set_Prop("tmpUnit", oSalesOrderPos.oMember.get_sProp("Unit", ""));
						oSalesOrderPos.oMember.set_Prop("tmpUnitConversion", oSalesOrderPos.oMember.get_cProp("UnitConversion", 0));
						oSalesOrderPos.oMember.set_Prop("tmpQuantity", oSalesOrderPos.oMember.get_cProp("Quantity", 0));
						oSalesOrderPos.oMember.set_Prop("tmpBaseQuantity", oSalesOrderPos.oMember.get_cProp("BaseQuantity", 0));
						SalesOrderPosMethods.gbSetProduct(oClientInfo, oSalesOrder, oSalesOrderPos, oSalesOrderPos.oMember.get_lProp("ProductID", 0), false);

						oSalesOrderPos.oMember.set_Prop("Unit", oSalesOrderPos.oMember.get_sProp("tmpUnit", ""));
						oSalesOrderPos.oMember.set_Prop("UnitConversion", oSalesOrderPos.oMember.get_cProp("tmpUnitConversion", 0));
						oSalesOrderPos.oMember.set_Prop("Quantity", oSalesOrderPos.oMember.get_cProp("tmpQuantity", 0));
						oSalesOrderPos.oMember.set_Prop("BaseQuantity", oSalesOrderPos.oMember.get_cProp("tmpBaseQuantity", 0));

						// The whole order is saved once per listed position. Several positions of
						// one order therefore load and save that order several times.
						SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSalesOrder, true);
					}


					if (lFound)
					{
						// One report line per found position links the report to the order and
						// position that were rebuilt.
						lReportPosID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderContractsAdminReportPos");
						sSQL = "INSERT INTO tdSalesOrderContractsAdminReportPos(ReportPosID,ReportID,OrderID,OrderPosID) VALUES( " + lReportPosID + "," + lReportID + "," + oSalesOrder.oMember.get_lProp("OrderID", 0) + "," + oSalesOrderPos.oMember.get_lProp("OrderPosID", 0) + ")";
						DataMethods2.glDBExecute(oClientInfo, sSQL);
					}
				}

				return lReportID;
			}

		}

	}

}
