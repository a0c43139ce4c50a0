/*
 * Runs a server batch that recalculates components with a chosen calculation scheme and writes the
 * results as purchase prices, valuation prices and price-list scale prices. Every public method
 * parses the same XML parameter string on its own and reads its values from the DlgParams node, so
 * the class keeps no fields and no state between calls. bOpenServerProcess only checks that
 * something to change and a scheme were chosen. bGetItemList turns the filter fields into a
 * semicolon-separated list of ComponentID values, and bProcessItem takes one such ID, calculates
 * it and writes its prices. The private helpers create missing stock-info rows and insert or
 * update single price-list scale rows.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Data;
using dorrador.Sys.Errors;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Sales.Prices;
using static dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Calculation.Calculation
{
	/// <summary>
	/// Batch-Prozess für die Komponenten-Massenänderung
	/// </summary>
	public class ComponentBatchCalc : IServerProcess
	{
		/// <summary>
		/// Prozess wird initialisiert
		/// </summary>
		/// <param name="oClientInfo">Die ClientInfo</param>
		/// <param name="sParams">Parameter des Prozesses</param>
		/// <returns>Prozess wird ausgeführt</returns>
		public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
		{		
			// Checks only the dialog parameters; nothing is read from or written to the database
			// here, and each failure adds a translated message to oClientInfo.oErrors and returns
			// false.
			XmlNode oNode;
			XmlDocument oDoc = new XmlDocument();
			int lResult;

			// A parse failure appends the parser's reason and a line break to the translated
			// message.
			if(!oDoc.loadXML(sParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,
					"Fehler beim Lesen der Parameter") + oDoc.parseError.reason + 
					StringFunctions.vbCrLf());

				return false;
			}
			
			// The // path finds DlgParams at any depth; all further fields are read as child
			// elements of that node.
			oNode=oDoc.selectSingleNode("//DlgParams");

			if(oNode==null)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Fehler beim Auswerten der Parameter"));
				return false;
			}

			// lResult is reused: first for the purchase price flag, later for the scheme ID.
			lResult=DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oNode,"chkCalcEK",""));
			int lCalcEK2=DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oNode,"chkCalcEK2",""));
			int lPriceList=DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oNode,"txtPriceList",""));

			// At least one target must be chosen: purchase price, second purchase price or a price
			// list. For example chkCalcEK=0, chkCalcEK2=0 and txtPriceList=0 give the message and
			// false; any non-zero value among the three passes.
			if(lResult==0 && lCalcEK2==0 && lPriceList==0)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,
					"Bitte wählen Sie die zu ändernden Daten aus."));
				return false;
			}

			//Kalkulationsschema ausgewählt?
			lResult=DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oNode,"cboCalculationSchemeID",""));

			// bProcessItem repeats this scheme check for each item.
			if(lResult==0)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,
					"Bitte wählen Sie das Kalkulationsschema aus."));
				return false;
			}

			return true;
		}

		/// <summary>
		/// Liste der zu behandelten Elemente wird erstellt
		/// </summary>
		/// <param name="oClientInfo">ClientInfo</param>
		/// <param name="sParams">Parameter des Prozesses</param>
		/// <param name="sItemList">Trennzeichengetrennte Liste der zu behandelnden Elemente</param>
		/// <returns>alles OK?</returns>
		public bool bGetItemList(ClientInfo oClientInfo, string sParams,ref string sItemList)
		{
			// Builds a query over components with Status 1 joined to their products and returns
			// their ComponentIDs; the parameter node is located the same way as in
			// bOpenServerProcess.
			XmlNode oNode;
			XmlDocument oDoc = new XmlDocument();
			string sFrom;
			string sWhere;

			FastRecordset rs;
			int i;
			FastString fsResult;
			string sValue;

			if(!oDoc.loadXML(sParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,
					"Fehler beim Lesen der Parameter") + oDoc.parseError.reason + 
					StringFunctions.vbCrLf());

				return false;
			}
			
			oNode=oDoc.selectSingleNode("//DlgParams");

			if(oNode==null)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Fehler beim Auswerten der Parameter"));
				return false;
			}

			// Each filter is added with gsClauseAnd only when its field has a value, so an empty
			// dialog selects every component with Status 1.
			sFrom="tdProducts p "+
				" INNER JOIN tdComponents c ON p.ProductID=c.ProductID";

			sWhere="c.Status=1";

			// Product number bounds are inclusive and compared as quoted values via gsStr2Sql.
			sValue=XmlFunctions.gsGetXMLSubNodeText(oNode,"txtProductFromExt","");
			if(sValue.bIsNotNullOrEmpty())
				sWhere=DataTools.gsClauseAnd(sWhere,"p.ProductNumber>=" + DataTools.gsStr2Sql(sValue));
			
			sValue=XmlFunctions.gsGetXMLSubNodeText(oNode,"txtProductToExt","");
			if(sValue.bIsNotNullOrEmpty())
				sWhere=DataTools.gsClauseAnd(sWhere,"p.ProductNumber<=" + DataTools.gsStr2Sql(sValue));
			
			sValue=XmlFunctions.gsGetXMLSubNodeText(oNode,"cboProposalFlag","");
			if(sValue.bIsNotNullOrEmpty())
				sWhere=DataTools.gsClauseAnd(sWhere,"p.ProposalFlag=" + DataTools.gsStr2Sql(sValue));

			string sChooseList = "";
			string sGroup="";

			// The product group and the subgroup flag are read with gsGetXMLText from the whole
			// parameter string, not from oNode.
			sGroup= XmlFunctions.gsGetXMLText(sParams,"cboProductGroup","");

			if(sGroup.bIsNotNullOrEmpty())
			{
				// Without the subgroup flag only the exact group matches. With it, the group's
				// ProductGroupTree value T is looked up and every group whose tree value begins
				// with T is taken, the group itself included.
				if(XmlFunctions.gsGetXMLText(sParams,"chkSubGroups","").bIsNullOrEmpty())
					sChooseList = "ProductGroup=" + DataTools.gsStr2Sql(sGroup);
				else
				{
					string sProductGroupTree=DataMethods.gsGetDBValue(oClientInfo,"ProductGroupTree","tdProductGroups",
						"ProductGroupName=" + DataTools.gsStr2Sql(sGroup),"",wfEnumDataSources.wfDataSourceData);

					// If the group has no tree value, the filter falls back to the exact group
					// name.
					if (sProductGroupTree.bIsNotNullOrEmpty())
						sChooseList = "ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups " +
						"WHERE ProductGroupTree LIKE " + DataTools.gsStr2Sql(sProductGroupTree + "%") + ")";
					else
						sChooseList = "ProductGroup=" + DataTools.gsStr2Sql(sGroup);
				}

			}


				

			if(sChooseList.bIsNotNullOrEmpty())
				sWhere=DataTools.gsClauseAnd(sWhere,sChooseList);
				

			//Preisliste

			sValue= XmlFunctions.gsGetXMLSubNodeText(oNode,"chkUsePriceListProducts","");
			
			// Restricting to products already on the price list needs both the check box and a
			// non-zero txtPriceList; with ID 0 the check box has no effect.
			if(DataTypeFunctions.gbCBool(sValue))
			{
				int lPriceListID=DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oNode,"txtPriceList",""));
				if (lPriceListID!=0)
					sWhere=DataTools.gsClauseAnd(sWhere," EXISTS(SELECT ProductID FROM tdPriceListProducts plp "+
						"WHERE plp.ProductID=p.ProductID AND plp.PriceListID=" + lPriceListID.ToString()  +")");

			}
			

			// IDs are joined with ';' and no separator at either end, e.g. rows 5, 9 and 12 give
			// '5;9;12'; no rows give an empty list and the method still returns true.
			fsResult = new FastString();			
				
			i=0;
			rs= DataMethods.gfrsGetFastRecordset(oClientInfo, "c.ComponentID", sFrom,sWhere,"","", wfEnumDataSources.wfDataSourceData);
			while(!rs.EOF)
			{
				if(i>0)
					fsResult.bAppend(";");

				fsResult.bAppend(rs[0].lValue);
				rs.MoveNext();
				i++;
			}

			sItemList=fsResult.sString;
			return true;
		}

		/// <summary>
		/// Ein Element wird bearbeitet
		/// </summary>
		/// <param name="oClientInfo">Die ClientInfo</param>
		/// <param name="sParams">Parameter des Prozesses</param>
		/// <param name="oParams">Variables Object zum Austausch von zusätzlichen Informationen</param>
		/// <param name="sItemID">Die ID des zu behandelnden Elementes</param>
		/// <returns>alles OK?</returns>
		public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams,string sItemID)
		{
			// Handles one component: it loads the scheme, calculates the component for the chosen
			// quantity, then writes purchase prices and price-list prices for the component's
			// product and variant as the flags ask. The parameters are parsed again for every
			// item.
			XmlNode oNode;
			XmlDocument oDoc = new XmlDocument();
		
			if(!oDoc.loadXML(sParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Fehler beim Lesen der Parameter")
					+ oDoc.parseError.reason +  StringFunctions.vbCrLf());
				return false;
			}
			
			oNode=oDoc.selectSingleNode("//DlgParams");

			if(oNode==null)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Fehler beim Auswerten der Parameter"));
				return false;
			}

			CalculationDefinition oCalcObj=new CalculationDefinition();

			int lCalculationSchemeID=DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oNode,"cboCalculationSchemeID",""));

			if(lCalculationSchemeID==0)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Bitte wählen Sie das Kalkulationsschema aus."));
				return false;
			}

			int lCalculationVersionID=DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oNode,"cboVersionID",""));
			
			int lThresholdPriceListID=DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oNode,"txtThresholdPriceList",""));
			
			// gbLoad gets the scheme and the version from the dialog; the version ID is passed on
			// even when it converts to 0.
			oCalcObj.gbLoad(oClientInfo,lCalculationSchemeID,lCalculationVersionID);

			// The component's product and variant are the keys for every update below.
			Recordset rs=DataMethods.grsGetDBRecordset(oClientInfo,"ProductID,VariantID","tdComponents","ComponentID=" + DataTypeFunctions.glCInt(sItemID).ToString(),"","",
				wfEnumDataSources.wfDataSourceData);

			int lProductID=rs["ProductID"].lValue;
			int lVariantID=rs["VariantID"].lValue;

			// With chkUseProposalQuantity exactly '-1' the product's ProposalQuantity is used and
			// a zero there falls back to txtQuantity; otherwise txtQuantity is used. A remaining
			// zero becomes 1, so the divisions by cQuantity below never divide by zero. Example:
			// ProposalQuantity 0 and an empty txtQuantity give 1.
			decimal cQuantity;

			if(XmlFunctions.gsGetXMLSubNodeText(oNode,"chkUseProposalQuantity","")=="-1")
			{
				cQuantity=DataMethods.gcGetDBValue(oClientInfo,"ProposalQuantity","tdProducts","ProductID=" + lProductID.ToString(),Decimal.Zero,wfEnumDataSources.wfDataSourceData);
					
				if(cQuantity==Decimal.Zero)
				{
					cQuantity=DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oNode,"txtQuantity",""));
				}
			}
			else
			{
				cQuantity=DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oNode,"txtQuantity",""));
			}
			
			if(cQuantity==Decimal.Zero)
			{
				cQuantity=Decimal.One;
			}

			// The component is initialised with quantity 1 and the dissolve flag; the chosen
			// quantity is applied only by gbCalculate.
			bool bDissolve=DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oNode,"chkDissolve",""));
			
			if(!CalculationMethods.gbInitComponent(oClientInfo,oCalcObj,
				DataTypeFunctions.glCInt(sItemID),Decimal.One,bDissolve))				
				return false;
		

			// A failed calculation returns false for this item before any price is written.
			if(!oCalcObj.gbCalculate(oClientInfo,cQuantity))
				return false;

			// RevenueBase and DivisionDependency are read from the product. lUpdateDivision comes
			// from the same DivisionDependency column; -1 there means the client's current
			// division is used instead.
			int lRevenueBase=DataMethods.glGetDBValue(oClientInfo,"RevenueBase","tdProducts","ProductID=" + lProductID.ToString(),0,wfEnumDataSources.wfDataSourceData);
			int lDivisionDependency=DataMethods.glGetDBValue(oClientInfo,"DivisionDependency","tdProducts","ProductID=" + lProductID.ToString(),0,wfEnumDataSources.wfDataSourceData);;
			int lUpdateDivision=DataMethods.glGetDBValue(oClientInfo,"DivisionDependency","tdProducts","ProductID=" + lProductID.ToString(),0,wfEnumDataSources.wfDataSourceData);;
			
			if(lUpdateDivision==-1)
				lUpdateDivision=oClientInfo.oClientProperties.lDivisionNr;

			bool bCalcEK=DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oNode,"chkCalcEK",""));
			bool bCalcEK2=DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oNode,"chkCalcEK2",""));
			
			// Purchase prices are written only when at least one of the two flags is set; the
			// stock-info rows are prepared once for both.
			if(bCalcEK || bCalcEK2)
			{
				// Products without VariantPrices keep their prices on variant 0. lVariantID stays
				// changed for the rest of the method, so price-list rows below are also written
				// for variant 0, but only when a purchase flag was set.
				if(!DataMethods.gbGetDBValue(oClientInfo,"VariantPrices","tdProducts","ProductID=" + lProductID.ToString(),false,wfEnumDataSources.wfDataSourceData))
					lVariantID=0;
				
				try
				{
					// Creates the stock-info rows that the updates below target; an exception here
					// is logged and processing of the item continues.
					mCheckProductStockInfo(oClientInfo,lProductID,lVariantID,lUpdateDivision);
				}
				catch(Exception oExc)
				{
					oClientInfo.LogSysEvent(oExc.ToString());
				}

				if(bCalcEK)
				{
					// Each position flagged CalcEK1 writes its price to the same rows, so with
					// several flagged positions the last one written remains.
					foreach(CalculationPos oPos in oCalcObj.oPositions)
					{
						if(oPos.oMembers.get_lProp("CalcEK1",0)==DataTypeFunctions.glTrueStateDB)
						{
							// The calculation keeps totals per quantity under the key 'Quantity'
							// plus the quantity's text; dividing by the quantity gives the unit
							// price. Example: quantity 10 and a stored 250 give 25. A missing key
							// yields 0.
							decimal cPrice=oPos.oMembers.get_cProp("Quantity" + cQuantity.ToString(),Decimal.Zero) / cQuantity;
							
							// The threshold price list is applied only when one is given and the
							// general property CalcUseThresholdEK is on.
							if(lThresholdPriceListID>0 && GeneralProperties.gbGetGeneralProperty(oClientInfo,"CalcUseThresholdEK",false))
								cPrice=ThresholdPrices.gcGetThresholdPrice(oClientInfo,lThresholdPriceListID,cPrice);
							
							// Updates the row of the product's update division and also the row of
							// the client's current division.
							DataMethods2.glDBUpdate(oClientInfo,"tdProductStockInfo","CalcPurchasePrice = " 
								+ DataTypeFunctions.Str(cPrice),"ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString() +
								" AND (DivisionNr=" + lUpdateDivision.ToString() + " OR DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + ")");

							// For RevenueBase 5 the purchase price also becomes the valuation
							// price of the update division, and of the product itself when
							// DivisionDependency is 0.
							if(lRevenueBase==5)
							{
								DataMethods2.glDBUpdate(oClientInfo,"tdProductStockInfo","ValuationPrice = " 
									+ DataTypeFunctions.Str(cPrice),"ProductID=" + lProductID.ToString() + " AND VariantID=" 
									+ lVariantID.ToString() + " AND DivisionNr=" + lUpdateDivision.ToString());

								if(lDivisionDependency==0)
									DataMethods2.glDBUpdate(oClientInfo,"tdProducts","ValuationPrice = " 
										+ DataTypeFunctions.Str(cPrice),"ProductID=" + lProductID.ToString());

							}
						}

					}

				}

				if(bCalcEK2)
				{
					// Same steps as for the first purchase price, with flag CalcEK2, column
					// CalcPurchasePrice2 and RevenueBase 8 for the valuation price.
					foreach(CalculationPos oPos in oCalcObj.oPositions)
					{
						if(oPos.oMembers.get_lProp("CalcEK2",0)==DataTypeFunctions.glTrueStateDB)
						{
							decimal cPrice=oPos.oMembers.get_cProp("Quantity" + cQuantity.ToString(),Decimal.Zero) / cQuantity;
							
							if(lThresholdPriceListID>0 && GeneralProperties.gbGetGeneralProperty(oClientInfo,"CalcUseThresholdEK",false))
								cPrice=ThresholdPrices.gcGetThresholdPrice(oClientInfo,lThresholdPriceListID,cPrice);

							DataMethods2.glDBUpdate(oClientInfo,"tdProductStockInfo","CalcPurchasePrice2 = " 
								+ DataTypeFunctions.Str(cPrice),
								"ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString() +" AND (DivisionNr=" + lUpdateDivision.ToString() + " OR DivisionNr=" 
								+ oClientInfo.oClientProperties.lDivisionNr.ToString() + ")");

							if(lRevenueBase==8)
							{
								DataMethods2.glDBUpdate(oClientInfo,"tdProductStockInfo","ValuationPrice = " 
									+ DataTypeFunctions.Str(cPrice),"ProductID=" + lProductID.ToString() + " AND VariantID=" 
									+ lVariantID.ToString() + " AND DivisionNr=" + lUpdateDivision.ToString());

								if(lDivisionDependency==0)
									DataMethods2.glDBUpdate(oClientInfo,"tdProducts","ValuationPrice = " 
										+ DataTypeFunctions.Str(cPrice),"ProductID=" + lProductID.ToString());
							}

						}

					}

				}
			

			}

			CalculationPos oPos2C=null;
				
			// The price-list part runs whether or not a purchase flag is set and starts from the
			// calculation already done for cQuantity.
			int lPriceListID=DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oNode,"txtPriceList",""));

			if(lPriceListID!=0)
			{
				
				// With chkOverwriteScale every existing scale row for this product, list and
				// variant is deleted first, so only the quantities written below remain. The
				// delete happens before the price list itself is looked up.
				bool bOverWrite=DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oNode,"chkOverwriteScale",""));

				if(bOverWrite)
					DataMethods2.glDBDelete(oClientInfo,"tdPriceListProducts","ProductID=" + lProductID.ToString() 
						+ " AND PriceListID=" + lPriceListID.ToString() + " AND VariantID=" + lVariantID.ToString());

				rs=DataMethods.grsGetDBRecordset(oClientInfo,"CurrUnit, PriceType","tdPriceLists","PriceListID=" + lPriceListID.ToString(),"","",
					wfEnumDataSources.wfDataSourceData);

				// An unknown price list ends the item successfully without writing prices.
				if(rs.EOF)
					return true;

				int lPriceType=rs["PriceType"].lValue;
				string sCurrUnit=rs["CurrUnit"].sValue;
					
				// PriceType 0 takes the first position flagged PriceListPriceNet, any other type
				// the first flagged PriceListPrice; only that one position supplies the prices.
				foreach(CalculationPos oPos in oCalcObj.oPositions)
				{
					if(lPriceType==0)
					{
						if(oPos.oMembers.get_lProp("PriceListPriceNet",0)==DataTypeFunctions.glTrueStateDB)
						{
							oPos2C=oPos;
							break;
						}
							
					}
					else
					{
						if(oPos.oMembers.get_lProp("PriceListPrice",0)==DataTypeFunctions.glTrueStateDB)
						{
							oPos2C=oPos;
							break;
						}
					}						
				}

				//Position zur Übernahme der Preise wurde nicht gefunden
				if(oPos2C==null)										
					return true;


				// Up to three further scale quantities; a value not greater than zero is skipped.
				decimal cQuantity2=DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oNode,"txtQuantity2",""));
				decimal cQuantity3=DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oNode,"txtQuantity3",""));
				decimal cQuantity4=DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oNode,"txtQuantity4",""));
					
				// The base price is written as the scale row with quantity 0, taken from the
				// calculation for cQuantity, which is already at least 1 here.
				decimal cPrice=oPos2C.oMembers.get_cProp("Quantity" + cQuantity.ToString(),Decimal.Zero) / cQuantity ;

				if(cQuantity==Decimal.Zero)
					cQuantity=Decimal.One;

				mSetPriceListPrice(oClientInfo,lPriceListID,lProductID,lVariantID,Decimal.Zero,cPrice,sCurrUnit,lThresholdPriceListID);

				// Each scale quantity recalculates the whole object for that quantity before its
				// key is read; e.g. txtQuantity2=100 and a stored 450 under 'Quantity100' give a
				// scale price of 4.5.
				if(cQuantity2>Decimal.Zero)
				{
					oCalcObj.gbCalculate(oClientInfo,cQuantity2);

					decimal cPrice2=oPos2C.oMembers.get_cProp("Quantity" + cQuantity2.ToString(),Decimal.Zero) / cQuantity2 ;

					mSetPriceListPrice(oClientInfo,lPriceListID,lProductID,lVariantID,cQuantity2,cPrice2,sCurrUnit,lThresholdPriceListID);

				}

				if(cQuantity3>Decimal.Zero)
				{
					oCalcObj.gbCalculate(oClientInfo,cQuantity3);
					decimal cPrice3=oPos2C.oMembers.get_cProp("Quantity" + cQuantity3.ToString(),Decimal.Zero) / cQuantity3 ;

					mSetPriceListPrice(oClientInfo,lPriceListID,lProductID,lVariantID,cQuantity3,cPrice3,sCurrUnit,lThresholdPriceListID);
				}

				if(cQuantity4>Decimal.Zero)
				{
					oCalcObj.gbCalculate(oClientInfo,cQuantity4);
					decimal cPrice4=oPos2C.oMembers.get_cProp("Quantity" + cQuantity4.ToString(),Decimal.Zero) / cQuantity4 ;
					
					mSetPriceListPrice(oClientInfo,lPriceListID,lProductID,lVariantID,cQuantity4,cPrice4,sCurrUnit,lThresholdPriceListID);

				}

			}
			

			return true;
		}

		private void mSetPriceListPrice(ClientInfo oClientInfo,int lPriceListID,int lProductID,int lVariantID,decimal cQuantity,decimal cPrice,string sCurrUnit,int lThresholdID)
		{

			// Writes one scale price: the price goes through gcCurrConvert with the booking date
			// and the list's currency unit, then through the threshold list when lThresholdID is
			// positive. Unlike the purchase prices, this step does not read CalcUseThresholdEK.
			int lPriceID;

			decimal cResult=cPrice;

			cResult=Currencies.gcCurrConvert(oClientInfo,cResult,oClientInfo.oClientProperties.dtBookingDate,
				sCurrUnit,0.0,"",0.0,true);

			if(lThresholdID>0)
				cResult=ThresholdPrices.gcGetThresholdPrice(oClientInfo,lThresholdID,cResult);

			string sTable="tdPriceListProducts";
			string sWhere="ProductID=" + lProductID.ToString() + " AND PriceListID=" + lPriceListID.ToString()
				+ " AND VariantID=" + lVariantID.ToString() + " AND Quantity=" + DataTypeFunctions.Str(cQuantity);
			
			// A row is identified by product, list, variant and quantity; an existing row gets
			// only its Price updated, otherwise a new row is inserted with the next PriceID from
			// RecordID.
			lPriceID= DataMethods.glGetDBValue(oClientInfo,"PriceID",sTable,sWhere,0,wfEnumDataSources.wfDataSourceData);

			if(lPriceID!=0)
			{
				DataMethods2.glDBUpdate(oClientInfo,sTable,"Price=" + DataTypeFunctions.Str(cResult),
					"PriceID=" + lPriceID.ToString());
			}
			else
			{
				lPriceID= RecordID.glGetNextRecordID(oClientInfo,"tdPriceListProducts");
				string sSql="INSERT tdPriceListProducts(PriceID,PriceListID,ProductID,Quantity,Price,VariantID) VALUES(" + lPriceID.ToString() + ", "+ lPriceListID.ToString() + 
					", " + lProductID.ToString() + ", " + DataTypeFunctions.Str(cQuantity) + 
					", " + DataTypeFunctions.Str(cResult) + ", " + lVariantID.ToString() + ")";

				DataMethods2.glDBExecute(oClientInfo,sSql);
			}

		}

		/// <summary>
		/// Der Prozess wird gestartet
		/// </summary>
		/// <param name="oClientInfo">Die ClientInfo</param>
		/// <param name="sParams">Parameter des Prozesses</param>
		/// <param name="oParams">Variables Object zum Austausch von zusätzlichen Informationen</param>
		/// <returns>alles OK?</returns>
		public bool bOpenBatch(ClientInfo oClientInfo,string sParams,DynamicObject oParams)
		{
			// Nothing to prepare; opening the batch always succeeds.
			return true;
		}

		
		/// <summary>
		/// Abschließende Arbeiten
		/// </summary>
		/// <param name="oClientInfo">Die ClientInfo</param>
		/// <param name="sParams">Parameter des Prozesses</param>
		/// <param name="oParams">Variables Object zum Austausch von zusätzlichen Informationen</param>
		/// <returns>alles OK?</returns>
		public bool bCloseBatch(ClientInfo oClientInfo,string sParams,DynamicObject oParams)
		{
			// No closing work; always returns true.
			return true;
		}

		/// <summary>
		/// Abschließende Arbeiten
		/// </summary>
		/// <param name="oClientInfo">Die ClientInfo</param>		
		/// <param name="sParams">Parameter des Prozesses</param>
		/// <param name="bCancel">Der Prozess wurde vom Owner abgebrochen</param>
		/// <returns>ok?</returns>
		public bool bCloseServerProcess(ClientInfo oClientInfo,string sParams, bool bCancel)
		{
			// bCancel is not read; closing always returns true.
			return true;
		}

		private void mCheckProductStockInfo(ClientInfo oClientInfo,int lProductID,
			int lVariantID,int lDivision)
		{
			
			// Ensures two rows in tdProductStockInfo, one for division 0 and one for lDivision,
			// each inserted with only its key columns when missing. When lDivision is 0 the second
			// check finds the row from the first, so no duplicate is inserted.
			string sWhere="ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString() +
				" AND DivisionNr=0";

			if(!DataMethods.gbDBExists(oClientInfo,"ProductID","tdProductStockInfo",sWhere,wfEnumDataSources.wfDataSourceData))
			{
				string sSQL="INSERT INTO tdProductStockInfo(ProductID,VariantID,DivisionNr)  VALUES(" + 
					lProductID.ToString() + ", " + lVariantID.ToString() + ", 0)";
				DataMethods2.glDBExecute(oClientInfo,sSQL);
			}

			sWhere="ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString() +
				" AND DivisionNr=" + lDivision.ToString();

			if(!DataMethods.gbDBExists(oClientInfo,"ProductID","tdProductStockInfo",sWhere,wfEnumDataSources.wfDataSourceData))
			{
				string sSQL="INSERT INTO tdProductStockInfo(ProductID,VariantID,DivisionNr)  VALUES(" + 
					lProductID.ToString() + ", " + lVariantID.ToString() + ", " + lDivision.ToString() +  " )";
				DataMethods2.glDBExecute(oClientInfo,sSQL);
			}



		}

	}
}
