/*
 * Rebuilds a sales order from a posted XML form, lists the order types a dialog may offer, maps a
 * form row on a page to a position index, and finds the customer or prospect who receives an
 * order. goGetSalesOrderFromForm loads the stored order when the form carries a nonzero
 * txtOrderID, then walks every child element of the form. Header fields are written straight to
 * the order, while row fields are routed to a position matched by OrderPosID, or to a newly
 * appended one. After the walk, positions are renumbered and the address fields may be swapped
 * with their SA counterparts.
 */
using dorrador.BusinessTasks;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.FrontendApp.AspSalesTools
{
	public class AspSalesOrderTools
	{
		public static SalesOrder goGetSalesOrderFromForm(ClientInfo oClientInfo, string sXmlOrderForm)
		{
			XmlDocument sXmlOrderFormDoc = new XmlDocument();

			// On a parse failure the reason is logged and null is returned, so callers must handle
			// a null order.
			if (sXmlOrderFormDoc.loadXML(sXmlOrderForm) == false)
			{
				oClientInfo.LogSysEvent("\r\n" + "gsXmlGetSalesOrderFromForm: " + sXmlOrderFormDoc.parseError.reason + "\r\n");
				return null;
			}

			int lOrderID = 0;
			// A missing txtOrderID, or a value that converts to 0, means the form describes a new,
			// unsaved order.
			XmlNode orderID = sXmlOrderFormDoc.documentElement.selectSingleNode("txtOrderID");
			if (orderID != null)
				lOrderID = orderID.text.glCInt();

			SalesOrder oOrder = new SalesOrder();

			if (lOrderID != 0)
			{
				// The stored order is loaded before any form value is applied, so form fields
				// overwrite stored values and fields absent from the form keep what was stored.
				oOrder.gbLoad(oClientInfo, lOrderID);

				// Kreditkartendaten übernehmen
				XmlNode infoCreditCard = sXmlOrderFormDoc.documentElement.selectSingleNode("txtinfoCreditCard");
				if (infoCreditCard != null)
				{
					if (infoCreditCard.text.bIsNotNullOrEmpty())
					{
						// The card data is one semicolon-separated string; fewer than six parts
						// are ignored without notice, and the third part is converted to an
						// integer.
						string[] aValues = infoCreditCard.text.Split(';');

						if (aValues.Length >= 6)
							oOrder.Payments.gbSetCreditCard(oClientInfo, aValues[0], aValues[1], aValues[2].glCInt(), aValues[3], aValues[4], aValues[5]);
					}
				}
			}
			else 
				oOrder = new SalesOrder();

			var sXmlOrderFormChildNodes = sXmlOrderFormDoc.documentElement.childNodes();
			foreach (XmlNode orderNode in sXmlOrderFormChildNodes)
			{
				string sProp = string.Empty;

				// Names starting with TXTPOS are position fields, except TXTPOSTAL…, which would
				// otherwise catch txtPostalCode; header names lose their three-character prefix,
				// so txtOrderDate becomes OrderDate.
				if (orderNode.nodeName.Left(6).UCase() != "TXTPOS" || orderNode.nodeName.Left(9).UCase() == "TXTPOSTAL")
				{
					sProp = orderNode.nodeName.Mid(3 + 1);

					// The comparison runs before OrderDate is overwritten: a booking date that
					// equalled the old order date follows the new one, while a booking date that
					// differed is left alone.
					if (sProp == "OrderDate")
					{
						//übereinstimmung?
						if (oOrder.oMember.get_dtProp("OrderDate") == oOrder.oMember.get_dtProp("BookingDate"))
							oOrder.oMember.set_Prop("BookingDate", orderNode.text);
					}
					oOrder.oMember.set_Prop(sProp, orderNode.text);
				}
				else
				{
					// Trace for txtPosQuantity_R3: dropping txtPos gives Quantity_R3; InStr finds
					// _R at 9, so Mid(11) yields index 3 and Left(8) yields Quantity. A trailing
					// Ext is stripped first, so txtPosProduct_R2Ext becomes Product, row 2.
					sProp = orderNode.nodeName.Mid(6 + 1);
					if (StringFunctions.Right(sProp, 3).UCase() == "EXT")
						sProp = sProp.Left(sProp.Len() - 3);
					int lOrderPosIndex = sProp.Mid(sProp.InStr("_R") + 2).glCInt();
					sProp = sProp.Left(sProp.InStr("_R") - 1);

					int lAddProductID = 0, lAddPosType = 0, lOrderPosID = 0;
					// A missing sibling node throws on .text; the empty catch leaves the value at
					// 0.
					try { lAddProductID = sXmlOrderFormDoc.documentElement.selectSingleNode("txtPosProductID_R" + lOrderPosIndex.ToString()).text.glCInt(); }
					catch { }
					try { lAddPosType = sXmlOrderFormDoc.documentElement.selectSingleNode("txtPosPosType_R" + lOrderPosIndex.ToString()).text.glCInt(); }
					catch { }
					try { lOrderPosID = sXmlOrderFormDoc.documentElement.selectSingleNode("txtPosOrderPosID_R" + lOrderPosIndex.ToString()).text.glCInt(); }
					catch { }


					// A row is taken only if it has a product ID or a position type other than 0,
					// 1 or 3, so blank rows of those types add nothing.
					if (lAddProductID != 0 || !(lAddPosType == 0 || lAddPosType == 1 || lAddPosType == 3))
					{
						switch (sProp.UCase())
						{
							// The Ext suffix is read from the original node name because it was
							// already cut from sProp: with Ext the form holds a product number,
							// otherwise an ID.
							case "PRODUCT":
								if (StringFunctions.Right(orderNode.nodeName, 3).UCase() == "EXT")
									sProp = "ProductNumber";
								else
									sProp = "ProductID";
								break;
							case "NAME":
								sProp = "Name1";
								break;
							case "NAMEA":
								sProp = "Name2";
								break;
						}

						bool
							bNew = false;
						SalesOrderPos oOrderPos = null;
						// Every field of a row runs this search again and lands on the position
						// whose OrderPosID equals the row's txtPosOrderPosID; only when none
						// matches is a new position appended.
						foreach (SalesOrderPos oOrderPos1 in oOrder.Positions)
						{
							if (oOrderPos1.oMember.get_lProp("OrderPosID") == lOrderPosID)
							{
								bNew = true;
								oOrderPos = oOrderPos1;
								break;
							}
						}

						if (!bNew)
						{
							oOrderPos = new SalesOrderPos();
							oOrder.Positions.bAdd(oOrderPos);
						}

						// OrderPosID only identifies the row and is never written as a property.
						if (sProp != "OrderPosID")
						{
							if (sProp == "DeliveryDate")
							{
								DateTime dtDeliveryDate;

								// With ShowDeliveryWeek set, text without a "kw" prefix is read as
								// a week; text with the prefix, or any text when the flag is off,
								// goes through the general date parser. The position is updated
								// only when the date actually changes.
								bool bKW = orderNode.text.Left(2).LCase() == "kw";
								if (oOrder.oMember.get_bProp("ShowDeliveryWeek") == true && bKW == false)
								{
									dtDeliveryDate = DataTypeFunctions.gdtWeekToDate(orderNode.text);
								}
								else
								{
									dtDeliveryDate = BaseNumberFormat.gdtCalcDateEx(oClientInfo, orderNode.text);
								}

								if (dtDeliveryDate != oOrderPos.oMember.get_dtProp("DeliveryDate"))
									SalesOrderPosMethods.gbSetDeliveryDate(oClientInfo, oOrder, oOrderPos, dtDeliveryDate);
							}
							else if (sProp == "Price")
							{
								//Evtl. auf Positionspreis umrechnen/werden und Preis runden
								//-> Umrechnung von % auf Wert
								oOrderPos.oMember.set_Prop(sProp, orderNode.text);

								// The raw text is stored first. For order types with lFincancials
								// -3, a trailing % is applied to the OrderSum of the reference
								// order: 10% of 500 gives 50. If that sum is not positive, the raw
								// text stays.
								if (StringFunctions.Right(orderNode.text, 1) == "%")
								{
									SalesOrderType oOrderType = new SalesOrderType();
									oOrderType.gbInit(oClientInfo, oOrder.oMember.get_lProp("OrderType"));

									if (oOrderType.lFincancials == -3)
									{
										decimal cAmount = DataMethods.gcGetDBValue(oClientInfo,
															"OrderSum",
															"tdSalesOrders",
															"OrderID=" + oOrder.oMember.get_lProp("ReferenceOrderID").ToString(), 0,
															PublicEnums.wfEnumDataSources.wfDataSourceData);

										if (cAmount > 0)
										{
											oOrderPos.oMember.set_Prop("Price",
												orderNode.text.Left(orderNode.text.Len() - 1).gcCCur() * cAmount / 100);
										}
									}
								}

								// The currency's decimals default to 2 when the order's CurrUnit
								// has no row.
								int lCurrDecimals = DataMethods.glGetDBValue(oClientInfo, "CurrDecimals", "tdCurrencies",
											  "CurrUnit=" + DataTools.gsStr2Sql(oOrder.oMember.get_sProp("CurrUnit", "")),
											  2, PublicEnums.wfEnumDataSources.wfDataSourceData);

								// PriceDecimals -1 means the currency's decimals are used;
								// otherwise the position's own count applies. Both paths round up.
								if (oOrderPos.oMember.get_lProp("PriceDecimals", 0) == -1)
									oOrderPos.oMember.set_Prop("Price", DataTypeFunctions.gcRound(oOrderPos.oMember.get_cProp("Price", 0.0m), (short)lCurrDecimals, DataTypeFunctions.wfEnumRoundMode.wfRoundModeUp));
								else
									oOrderPos.oMember.set_Prop("Price", DataTypeFunctions.gcRound(oOrderPos.oMember.get_cProp("Price", 0.0m), (short)oOrderPos.oMember.get_lProp("PriceDecimals", 0), DataTypeFunctions.wfEnumRoundMode.wfRoundModeUp));
							}
							else
								oOrderPos.oMember.set_Prop(sProp, orderNode.text);
						}
					}
				}
			}

			//neu durchnummerieren
			int j = 0;
			// PosIndex is renumbered from 0 in collection order, which also covers positions
			// appended above.
			foreach (SalesOrderPos item in oOrder.Positions)
			{
				item.oMember.set_Prop("PosIndex", j);
				j++;
			}

			//Adresse nachinterpretieren
			if (oOrder.oMember.get_lProp("SwitchDeliveryAddress", 0) != 0)
			{
				// Each pair is swapped, so running this twice restores the original values.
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
		/// Swaps two order properties through a temporary value; a missing property is read as
		/// null.
		/// </summary>
		private static void mSwitchProp(SalesOrder oSalesOrder, string sProp1, string sProp2)
		{
			//Addresse nachinterpretieren
			object vntValue = oSalesOrder.oMember.get_vntProp(sProp1, null);
			oSalesOrder.oMember.set_Prop(sProp1, oSalesOrder.oMember.get_vntProp(sProp2, null));
			oSalesOrder.oMember.set_Prop(sProp2, vntValue);
		}


		public static bool gbGetOrderTypeContext(
			ClientInfo oClientInfo,
			ref string sOrderTypes,
			ref string sOrderDesc)
		{
			// Without the fast-order filter every type is allowed ("-1").
			return gbGetOrderTypeContext(oClientInfo, ref sOrderTypes, ref sOrderDesc, false);
		}

		public static bool gbGetOrderTypeContext(
			ClientInfo oClientInfo,
			ref string sOrderTypes,
			ref string sOrderDesc,
			bool bCheckFastOrders)
		{
			Recordset oRs;
			string sTypes = "";
			string sDesc = "";
			int lLastMenuPosPart = 0;

			try
			{
				string sAllowedOrders;

				// The personal fast-order list of the current user is used unless the global
				// Settings preference is -1; in that case the global "*" list applies.
				if (bCheckFastOrders == true)
				{
					string sUserID = "*";
					bool bIsPersonalSetting = false;
					//globaler Wert
					if (User.glGetUserPreference(oClientInfo, "SalesOrdersFastOrders_Settings", false, false, 0, "*") != -1)
					{
						//persönlicher Wert
						sUserID = oClientInfo.oClientProperties.sCurrentUser;
						bIsPersonalSetting = true;
					}
					sAllowedOrders = User.gsGetUserPreference(oClientInfo, "SalesOrdersFastOrders_OrderTypes", false, false, "", sUserID, bIsPersonalSetting);
				}
				else
					sAllowedOrders = "-1"; // alle

				// Only types creatable in a dialog with a MenuPosition of 0 or more qualify,
				// further narrowed by the entity permission clause and sorted by MenuPosition.
				string sWhere = "CreateInDialog<>0 And MenuPosition>-1";
				sWhere = sWhere.gsClauseAnd(EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "SalesOrderTypes", ""));

				oRs = DataMethods.grsGetDBRecordset(oClientInfo, "OrderType,TypeDesc,MenuPosition,Edition", "tdSalesOrderTypes", sWhere, "", "MenuPosition", PublicEnums.wfEnumDataSources.wfDataSourceData);

				while (oRs.EOF == false)
				{
					if (Editions.gbCheckUserEditions(oClientInfo, oRs.get_Fields("Edition").sValue) == true)
					{
						if (mbCheckAllowedOrderTypes(oRs.get_Fields("OrderType").sValue, sAllowedOrders) == true)
						{
							//Trennzeichen zwischen Gruppen einfügen
							if (lLastMenuPosPart != oRs.get_Fields("Menuposition").lValue / 10)
							{
								// A change of MenuPosition/10 inserts an extra empty entry as a
								// group marker. Positions 5, 12, 15 and 31 give A;;B;C;;D. A first
								// position of 12 gives ;;B, because the initial group is 0.
								sTypes += ";";
								sDesc += ";";
								lLastMenuPosPart = oRs.get_Fields("Menuposition").lValue / 10;
							}

							// Separates entries only once something has been added, so a list
							// starting in group 0 has no leading separator.
							if (sTypes.bIsNotNullOrEmpty())
							{
								sTypes += ";";
								sDesc += ";";
							}

							sTypes += oRs.get_Fields("OrderType").sValue;
							sDesc += oRs.get_Fields("TypeDesc").sValue;
						}
					}
					oRs.MoveNext();
				}

				oRs.Close();
				oRs = null;

				// The ref outputs change only on success; on an exception the error is logged and
				// rethrown, leaving them untouched.
				sOrderTypes = sTypes;
				sOrderDesc = sDesc;

				return true;
			}
			catch (Exception E)
			{
				oClientInfo.LogSysEvent("Error in gbGetOrderTypeContext: " + E.Message);
				throw E;
			}
		}

		private static bool mbCheckAllowedOrderTypes(string sType, string sAllowedOrders)
		{
			// Wrapping both sides in semicolons matches whole entries only, so type 1 does not
			// match a list "12;3".
			if (sAllowedOrders == "-1")
				return true;
			else if (StringFunctions.InStr(1, ";" + sAllowedOrders + ";", ";" + sType + ";", true) != 0)
				return true;
			else
				return false;
		}


		/// <summary>
		/// Converts a row on a page of 10 rows into an index in Positions, skipping deleted and
		/// additional positions. Row 2 on page 3 starts at 22, and each skipped position before it
		/// adds one. Because lPageIndex grows, the loop also scans further.
		/// </summary>
		public static int glGetPosIndex(ClientInfo oClientInfo, SalesOrder oSalesOrder, int lFormIndex, int lPage)
		{
			SalesOrderPos oOrderPos;
			int lPageIndex;
			if (lPage > 1)
				lPageIndex = lFormIndex + (lPage - 1) * 10;
			else
				lPageIndex = lFormIndex;

			int lItemIndex;
			int lLastIndex = oSalesOrder.Positions.lCount() - 1;
			for (lItemIndex = 0; lItemIndex <= lLastIndex; lItemIndex++)
			{
				if (lItemIndex > lPageIndex)
				{
					break;
				}

				oOrderPos = oSalesOrder.Positions[lItemIndex];
				//inkl. gelöschter
				if (oOrderPos.oMember.get_bProp("PosDeleted", false) || oOrderPos.oMember.get_bProp("IsAdditional", false))
					lPageIndex++;
			}

			return lPageIndex;

		}

		/// <summary>
		/// ermittelt Anhand der Vorgabe in den Kategorien ID und Adress ID den Empfänger der Auftrages. 
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lAddressID"></param>
		/// <param name="lOrderType"></param>
		/// <param name="lCustomerID"></param>
		/// <param name="lProspectID"></param>
		/// <returns></returns>
		public static bool gbGetOrderReceiver(ClientInfo oClientInfo, int lAddressID, int lOrderType, ref int lCustomerID, ref int lProspectID)
		{
			int lDBCount;

			// Customers are counted with the optional Inactive filter, but the ID lookup below
			// always requires InActive=0.
			string sClause = "AddressID=" + lAddressID.ToString();
			if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderReceiverInaktivFilter", false) == true)
				sClause = sClause.gsClauseAnd("Inactive=0");

			//Aufträge nur für normale Kunden
			lDBCount = DataMethods.glGetDBCount(oClientInfo, "tdCustomers", sClause);

			// Exactly one customer returns its ID. If that lookup yields 0, control reaches the
			// next check and returns false.
			if (lDBCount == 1)
			{
				lCustomerID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdCustomers", "AddressID=" + lAddressID.ToString() + " And InActive=0", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (lCustomerID != 0)
					return true;
			}

			// Prospects are considered only when no customer matches the address at all.
			if (lDBCount > 0)
				// bereits bestehender Kunde gefunden, aber mehr als ein vollwertiger kunde -> Empfänger nicht zu ermtteln -> fehler
				return false;

			//Aufträge für andere Adressinhalte (z.B. Interessenten)
			sClause = "AddressID=" + lAddressID.ToString();
			// Prospects may receive only order types flagged IsOffer, and exactly one prospect
			// must match.
			bool bOfferOnly = DataMethods.glGetDBValue(oClientInfo, "IsOffer", "tdSalesOrderTypes", "OrderType=" + lOrderType.ToString(),
				 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;

			if (bOfferOnly == true)
			{
				lDBCount = DataMethods.glGetDBCount(oClientInfo, "tdProspects", sClause);

				if (lDBCount == 1)
				{
					lProspectID = DataMethods.glGetDBValue(oClientInfo, "ProspectID", "tdProspects", sClause, 0,
																 PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (lProspectID != 0)
						return true;
				}
			}

			return false;
		}

	}
}
