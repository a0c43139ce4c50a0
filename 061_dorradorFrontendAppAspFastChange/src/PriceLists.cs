/*
 * Bulk-edits product prices in a price list: it sets, adds to, scales or recalculates prices,
 * copies them into a new or an existing list, converts a list's currency, or adds missing base
 * rows. The products come from a SELECT that msGetTable and msGetClause build from the dialog XML
 * held in the client value "fastchange_pricelistsSelectProducts", and each new price comes from
 * mcCalculatePrice, which reads the stored wizard parameters. goChangePriceList runs a whole
 * operation in one call and returns a collection of display lines. The IServerProcess methods
 * instead split the work per product: bOpenServerProcess does the one-time setup and writes client
 * values (new list ID, old currency, log ID), bGetItemList lists the product IDs, and bProcessItem
 * hands each ID to an mb* method. The mb* methods read those client values and no other method of
 * this class writes them, so setup has to run before the items are processed.
 */
using System;

using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Calculation.Calculation;
using dorrador.BusinessTasks.Sales.Prices;
using dorrador.FrontendApp.ASPImport;


using dorrador.Sys.Xml;

namespace dorrador.FrontendApp.AspFastChange
{
   /// <summary>
   /// Holds no fields. All state between calls lives in the client values and stored parameters
   /// reached through ClientInfo, so any instance behaves the same.
   /// </summary>
   public class PriceLists : IServerProcess
   {
      /// <summary>
      /// Builds an unpaged SELECT of ProductID, ProductNumber and Matchcode over the filtered
      /// product table. ProductID must stay the first column because bGetItemList reads it by index
      /// 0.
      /// </summary>
      public static	Recordset grsSelectProducts( ClientInfo oClientInfo )
	  {
	    string sClause=null;
        string sSql="SELECT tdProducts.ProductID, tdProducts.ProductNumber, tdProducts.Matchcode FROM ";

        sSql+=msGetTable(oClientInfo);
        sClause = msGetClause(oClientInfo);
        // An empty filter adds no WHERE. For example, the table "tdProducts" and a clause on
        // ProductState give "SELECT ... FROM tdProducts WHERE " followed by that clause.
        sSql+=BasicFunctions.IIf(sClause.bIsNotNullOrEmpty(),(" WHERE "+sClause),"");
		return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
	  }

      /// <summary>
      /// Paged variant: lRecordCountTotal gets the count of all matching products through the ref
      /// parameter, and the returned recordset holds only the requested page, sorted by
      /// ProductNumber.
      /// </summary>
      public static	Recordset grsSelectProducts( ClientInfo oClientInfo, int lPage, int lPageSize,ref int lRecordCountTotal )
	  {
		string sTables=msGetTable(oClientInfo);
		string sClause=msGetClause(oClientInfo);

		lRecordCountTotal=DataMethods.glGetDBCount(oClientInfo,sTables,sClause,"1",Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
		return DataMethods.grsGetDBRecordsetPage( oClientInfo,lPage, lPageSize, "tdProducts.ProductID, tdProducts.ProductNumber, tdProducts.Matchcode", sTables, sClause, "","tdProducts.ProductNumber",Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
	  }

      /// <summary>
      /// lTop above zero adds a TOP limit, so lTop=50 gives "SELECT TOP 50 tdProducts.ProductID,
      /// ...". Zero or a negative value returns every matching product.
      /// </summary>
      public static	Recordset grsSelectProducts( ClientInfo oClientInfo,int lTop)
	  {
        string sSql="SELECT";
		if (lTop>0)
			sSql+=" TOP " + lTop;
        sSql+=" tdProducts.ProductID, tdProducts.ProductNumber, tdProducts.Matchcode FROM ";

        sSql+=msGetTable(oClientInfo);
        string sClause = msGetClause(oClientInfo);
        sSql+=BasicFunctions.IIf(sClause.bIsNotNullOrEmpty(),(" WHERE "+sClause),"");
		return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
	  }


      /// <summary>
      /// Runs the chosen operation in one call over all selected products and returns its log
      /// lines. The product recordset is read once and walked to EOF by the method that gets it.
      /// </summary>
      public static Collection goChangePriceList(ClientInfo oClientInfo)
	  {
        Collection oResult=null;

        // The assistant type is the part of the stored option value that Mid returns from position
        // 8. It must equal one of the case labels below exactly.
        string sAssistantType=StringFunctions.Mid(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","optType"),8);
        string sPricelistID=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","cboPriceList");

        // Selection uses the same filter as the batch path, so both paths act on the same
        // products.
        Recordset oProducts=grsSelectProducts(oClientInfo);

		
			switch (sAssistantType)
			{
			  case "Change":
				oResult=moChangePriceList(oClientInfo,DataTypeFunctions.glCInt(sPricelistID),oProducts);
				break;
			  case "Copy":
				oResult=moCopyPriceList(oClientInfo,DataTypeFunctions.glCInt(sPricelistID),oProducts);
				break;
			  case "Convert":
				oResult=moConvertPriceList(oClientInfo,DataTypeFunctions.glCInt(sPricelistID),oProducts);
				break;
			  case "Expand":
				oResult=moExpandPriceList(oClientInfo,DataTypeFunctions.glCInt(sPricelistID),oProducts);
				break;
			  case "CopyPrices":
				oResult=moCopyPricesToPriceList(oClientInfo,DataTypeFunctions.glCInt(sPricelistID),oProducts);
				break;
			  // An unknown type runs nothing and the method returns null, not an empty collection.
			  default:
				break;
			}
        return oResult;
	  }

      /// <summary>
      /// Recalculates every price row of the selected products inside the source list and updates
      /// it in place. Each successful row adds a display line with product number, formatted
      /// quantity and new price.
      /// </summary>
      private static Collection moChangePriceList(ClientInfo oClientInfo,int lPriceListID,Recordset oProducts)
	  {
		Recordset rsPrices;
		int lThresholdPriceList=0;
		bool bThresholdPrices;
		bool bOverwriteScalePrices;
		Collection sLog=new Collection();

		// The list's currency is used only to format the prices in the log lines.
		string sCurrUnit=DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdPriceLists", "PriceListID="+lPriceListID,"",Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

		decimal cPrice;
		int lPriceID;

        int lProductID;

		string sValue=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboChangeType");
		// Convert.ToInt16 throws on an empty or non-numeric stored value, so the change type has
		// to be set before this runs.
		int lType=System.Convert.ToInt16(sValue);
                                  
		// A checkbox counts as set only when its stored value is exactly "-1".
		bThresholdPrices=(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkThreshold")=="-1");
		bOverwriteScalePrices=(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkOverwriteScale")=="-1");
		// When threshold prices are off, lThresholdPriceList stays 0, and mcCalculatePrice applies
		// a threshold only for IDs above 0.
		if (bThresholdPrices)
			lThresholdPriceList=DataTypeFunctions.glCInt(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboThresholdPriceList"));

		
			// Event handlers for "GetProducts" may put a different recordset into "Products". The
			// value read back is cast to Recordset, so a handler must leave a Recordset there.
			DynamicObject oEventObject=new DynamicObject();
			oEventObject.set_Prop("Products",oProducts);
			oEventObject.set_Prop("PriceListID",lPriceListID);
			SysEvents.gbRaiseBeforeEventObject(oClientInfo,"FastChangePriceLists", "GetProducts","", oEventObject);
			oProducts=(Recordset)oEventObject.get_oProp("Products");

			while (!oProducts.EOF)
				{
				lProductID=oProducts.get_Fields("ProductID").lValue;

                // Rows come sorted by Quantity, so the quantity-0 row, if there is one, is
                // processed first and logged first.
                rsPrices=DataMethods.grsGetDBRecordsetDirect(oClientInfo,"SELECT * FROM tdPriceListProducts " +
					" WHERE PriceListID = "+lPriceListID+" AND ProductID = "+lProductID+" ORDER BY Quantity");

				while (!rsPrices.EOF)
				{
					lPriceID =rsPrices.get_Fields("PriceID").lValue;
					// The product ID passed here comes from the price row, which the WHERE clause
					// ties to lProductID.
					cPrice =mcCalculatePrice(oClientInfo,rsPrices.get_Fields("ProductID").lValue,rsPrices.get_Fields("Price").cValue,lThresholdPriceList,rsPrices.get_Fields("Quantity").cValue,lPriceListID);
					// Keeps scale prices when overwriting is off for change types 0 and 3: rows
					// with a nonzero quantity keep their stored price, and only the quantity-0 row
					// takes the new one. Example: type 0 with value 10 on rows (qty 0, 12) and
					// (qty 100, 11) gives 10 and 11. A kept row gets its raw old price back
					// without the threshold, is still written, and is still logged.
					if (!bOverwriteScalePrices && (lType==0 || lType==3) && rsPrices.get_Fields("Quantity").cValue != 0)
						cPrice=rsPrices.get_Fields("Price").cValue;

				   // A failed update or log step only drops that row's log line, and the loop goes
				   // on with the next row.
				   try
					{
					DataMethods2.glDBUpdate(oClientInfo,"tdPriceListProducts","Price="+DataTypeFunctions.Str(cPrice),"PriceID="+lPriceID);
					sLog.Add(oProducts.get_Fields("ProductNumber").sValue + " - " + Sys.Main.Dictionary.gsTranslate(oClientInfo,"Menge: ") +
                        ProductUnit.gsFormatUnit(oClientInfo, lProductID, "", rsPrices.get_Fields("Quantity").cValue)+ " - "+Sys.Main.Dictionary.gsTranslate(oClientInfo,"Preis erfolgreich aktualisiert: ")+ Sys.Main.Currencies.gsCurrFormat(oClientInfo,cPrice,sCurrUnit));
					}
				   catch
					{
						//Bei Fehlern trotzdem weiterarbeiten
					}
					rsPrices.MoveNext();
				}

				oProducts.MoveNext();
			}
		return sLog;
	  }

	  /// <summary>
	  /// Creates a new price list that copies the source list's header columns under a new ID and
	  /// the name from txtChangeName. It then inserts a recalculated copy of every price row of
	  /// each selected product. Products outside the selection get no rows in the new list.
	  /// </summary>
	  private static Collection moCopyPriceList(ClientInfo oClientInfo,int lPriceListID,Recordset oProducts)
	  {

		Recordset rsPrices;
		int lThresholdPriceList=0;
		bool bThresholdPrices;
		bool bOverwriteScalePrices;
		Collection sLog=new Collection();

        string sCurrUnit=DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdPriceLists", "PriceListID="+lPriceListID,"",Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

		string sPriceListDesc=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","txtChangeName");

		int lPriceID;
		decimal cPrice;

		int lProductID;

		string sValue=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboChangeType");
		int lType=System.Convert.ToInt16(sValue);
                                  
		bThresholdPrices=(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkThreshold")=="-1");
		bOverwriteScalePrices=(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkOverwriteScale")=="-1");
		if (bThresholdPrices)
			lThresholdPriceList=DataTypeFunctions.glCInt(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboThresholdPriceList"));

		// The new list ID is taken before the INSERT because the statement needs it as a literal
		// value.
		int lNewPricelist=RecordID.glGetNextRecordID(oClientInfo,"tdPriceLists");
		string strSQL="INSERT INTO tdPriceLists (PriceListID, PriceListDesc, PriceType, CurrUnit, PriceDecimals, PriceListType, ValidFrom, ValidTo, ActionPriceList, BasePriceList, NoDiscounts) " +
			"SELECT "+lNewPricelist+", "+sPriceListDesc.gs2Sql() + 
			", PriceType, CurrUnit, PriceDecimals, PriceListType, ValidFrom, ValidTo, ActionPriceList, BasePriceList,NoDiscounts  FROM tdPriceLists WHERE PriceListID = "+lPriceListID;
		
		// A result of zero or less counts as failure: the method returns a single bold error line
		// and copies no prices.
		if (DataMethods2.glDBExecute(oClientInfo, strSQL)<=0)
		{
			sLog.Add("<B>"+Sys.Main.Dictionary.gsTranslate(oClientInfo,"Die Preisliste konnte nicht angelegt werden.")+"</B>","",-1,-1);
			return sLog;
		}
		// The first log line names the new list, with a non-breaking space because the lines are
		// rendered as HTML.
		sLog.Add(Sys.Main.Dictionary.gsTranslate(oClientInfo,"Preisliste wurde angelegt: ")+"&nbsp;"+sPriceListDesc,"",-1,-1);

		
			while (!oProducts.EOF)
				{
                lProductID=oProducts.get_Fields("ProductID").lValue;

                rsPrices=DataMethods.grsGetDBRecordsetDirect(oClientInfo,"SELECT * FROM tdPriceListProducts  WHERE PriceListID = "+lPriceListID
					+" AND ProductID = "+lProductID+" ORDER BY Quantity");

				while (!rsPrices.EOF)
				{
					// The calculation gets the source list ID, so a calculation scheme (type 4)
					// reads PriceType and CurrUnit from the source list. The copied header has the
					// same values.
					cPrice =mcCalculatePrice(oClientInfo,rsPrices.get_Fields("ProductID").lValue,rsPrices.get_Fields("Price").cValue,lThresholdPriceList,rsPrices.get_Fields("Quantity").cValue,lPriceListID);
					// A new PriceID is taken for every source row before the insert runs, even if
					// that insert then fails.
					lPriceID=RecordID.glGetNextRecordID(oClientInfo,"tdPriceListProducts");

					if (!bOverwriteScalePrices && (lType==0 || lType==3) && rsPrices.get_Fields("Quantity").cValue != 0)
						cPrice=rsPrices.get_Fields("Price").cValue;

				    try
					{
                    // INSERT ... SELECT copies ProductID, Quantity and VariantID from the source
                    // row found by its PriceID. Only PriceID, PriceListID and Price get new
                    // values.
                    DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPriceListProducts(PriceID, PriceListID, ProductID, Quantity, Price, VariantID)" +
						"SELECT "+lPriceID+", "+lNewPricelist+", ProductID, Quantity, "+DataTypeFunctions.Str(cPrice) + ",VariantID"+
						" FROM tdPriceListProducts WHERE PriceID="+rsPrices.get_Fields("PriceID").lValue);
					sLog.Add(oProducts.get_Fields("ProductNumber").sValue + " - " + Sys.Main.Dictionary.gsTranslate(oClientInfo,"Menge: ") +
                        ProductUnit.gsFormatUnit(oClientInfo, lProductID, "", rsPrices.get_Fields("Quantity").cValue)+ " - "+Sys.Main.Dictionary.gsTranslate(oClientInfo,"Preis erfolgreich hinzugefügt: ")+ Sys.Main.Currencies.gsCurrFormat(oClientInfo,cPrice,sCurrUnit));
					}
				  catch
					{
						//Bei Fehler trotzdem weiterarbeiten
					}
					rsPrices.MoveNext();
				}
				oProducts.MoveNext();
			}
		return sLog;
	  }

	  /// <summary>
	  /// Adds a quantity-0 base row for each selected product that has none in this list. Products
	  /// that already have one are left untouched and produce no log line.
	  /// </summary>
	  private static Collection moExpandPriceList(ClientInfo oClientInfo,int lPriceListID,Recordset oProducts)
	  {
		int lThresholdPriceList=0;
		bool bThresholdPrices;
		bool bOverwriteScalePrices;
		Collection sLog=new Collection();
		bool lExists;
		decimal cPrice;
        string sCurrUnit=DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdPriceLists", "PriceListID="+lPriceListID,"",Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

		string sValue=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboChangeType");
		int lType=System.Convert.ToInt16(sValue);
                                  
		bThresholdPrices=(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkThreshold")=="-1");
		bOverwriteScalePrices=(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkOverwriteScale")=="-1");
		if (bThresholdPrices)
			lThresholdPriceList=DataTypeFunctions.glCInt(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboThresholdPriceList"));

        int lProductID;
		
		while (!oProducts.EOF)
			{
			lProductID = oProducts.get_Fields("ProductID").lValue;
            // The existence check looks only at the base row (Quantity = 0), so a product with
            // scale rows but no base row still gets one added.
            lExists=DataMethods.gbDBExists(oClientInfo, "PriceID", "tdPriceListProducts",
                      "PriceListID = "+lPriceListID+" AND ProductID = "+lProductID+" AND Quantity = 0",Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if ((!lExists))
			{
				// The price is computed from a base price of 0. Type 1 with value 5 gives 0+5=5,
				// type 2 with any value gives 0*(x+100)/100=0, and type 0 gives the value itself.
				cPrice =mcCalculatePrice(oClientInfo,lProductID,0,lThresholdPriceList,0,lPriceListID);
				
				int lNewPriceID=RecordID.glGetNextRecordID(oClientInfo,"tdPriceListProducts");

				


				try
				{
				// VariantID is not in the column list, so it takes whatever the table assigns when
				// the column is omitted.
				DataMethods2.glDBExecute(oClientInfo,"INSERT INTO tdPriceListProducts(PriceID, PriceListID, ProductID, Quantity, Price)" +
						" VALUES ("+lNewPriceID+", "+lPriceListID+", "+lProductID+", 0, "+DataTypeFunctions.Str(cPrice)+")");

				sLog.Add(oProducts.get_Fields("ProductNumber").sValue + " - " + Sys.Main.Dictionary.gsTranslate(oClientInfo,"Menge: ") +
                    ProductUnit.gsFormatUnit(oClientInfo, lProductID, "", 0)+ " - "+Sys.Main.Dictionary.gsTranslate(oClientInfo,"Preis erfolgreich hinzugefügt: ")+ Sys.Main.Currencies.gsCurrFormat(oClientInfo,cPrice,sCurrUnit));
				}
				 catch
				{
				//Bei Fehler trotzdem weiterarbeiten
				}
			}
			oProducts.MoveNext();
		}
		return sLog;
    	
	  }

	  /// <summary>
	  /// Switches the list's currency in its header and then converts the stored prices of the
	  /// selected products from the old currency to the new one at the client's booking date.
	  /// Products outside the selection keep their stored amounts while the header currency
	  /// changes.
	  /// </summary>
	  private static Collection moConvertPriceList(ClientInfo oClientInfo,int lPriceListID,Recordset oProducts)
	  {
	    Recordset rsPrices;
		int lThresholdPriceList=0;
		bool bThresholdPrices;
		
		Collection sLog=new Collection();

		decimal cPrice;
		string sCurrUnit;
		
		string sNewCurr=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","cboCurrency");

		// The old currency must be read before the header update below; read afterwards it would
		// already equal sNewCurr.
		sCurrUnit=DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdPriceLists", "PriceListID="+lPriceListID,"",Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

		bThresholdPrices=(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkThreshold")=="-1");
		if (bThresholdPrices)
			lThresholdPriceList=DataTypeFunctions.glCInt(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboThresholdPriceList"));

		int lProductID;

		// If the header update affects no row, the method returns one bold error line and converts
		// no prices.
		if (DataMethods2.glDBUpdate(oClientInfo,"tdPriceLists","CurrUnit="+sNewCurr.gs2Sql(),"PriceListID="+lPriceListID)<=0)
			{
				sLog.Add("<B>"+Sys.Main.Dictionary.gsTranslate(oClientInfo,"Die Währung der Preisliste konnte nicht bearbeitet werden.")+"</B>","",-1,-1);
				return sLog;
			}
			sLog.Add(Sys.Main.Dictionary.gsTranslate(oClientInfo,"Währung der Preisliste geändert auf:")+"&nbsp;"+sNewCurr,"",-1,-1);
			
			while (!oProducts.EOF)
				{
				lProductID=oProducts.get_Fields("ProductID").lValue;

				rsPrices=DataMethods.grsGetDBRecordsetDirect(oClientInfo,"SELECT * FROM tdPriceListProducts  WHERE PriceListID = "+lPriceListID
					+" AND ProductID = "+lProductID+" ORDER BY Quantity");

				while (!rsPrices.EOF)
				{

					// The conversion replaces the change-type logic entirely: value, surcharge and
					// calculation-scheme settings play no part here.
					cPrice =Sys.Main.Currencies.gcCurrConvert(oClientInfo,rsPrices.get_Fields("Price").cValue,
                      oClientInfo.oClientProperties.dtBookingDate,sCurrUnit,0, sNewCurr, 0, true);
					// Unlike the other operations, the threshold is applied here directly rather
					// than inside mcCalculatePrice.
					if (bThresholdPrices)
						cPrice=ThresholdPrices.gcGetThresholdPrice(oClientInfo, lThresholdPriceList, cPrice);

					try
					{
						DataMethods2.glDBUpdate(oClientInfo,"tdPriceListProducts","Price="+DataTypeFunctions.Str(cPrice),"PriceID="+rsPrices.get_Fields("PriceID").lValue);
						// The log line shows the old price in the old currency and the new price
						// in the new one, joined by an HTML-escaped arrow.
						sLog.Add(oProducts.get_Fields("ProductNumber").sValue + " - " + Sys.Main.Dictionary.gsTranslate(oClientInfo,"Preis erfolgreich konvertiert: ")+Sys.Main.Currencies.gsCurrFormat(oClientInfo,rsPrices.get_Fields("Price").cValue,sCurrUnit)+" =&gt; "+ Sys.Main.Currencies.gsCurrFormat(oClientInfo,cPrice,sNewCurr));
					}
					catch
					{
						//Bei Fehlern trotzdem weiterarbeiten
					}
					rsPrices.MoveNext();
				}

                oProducts.MoveNext();
			}
		
		return sLog;
	  }


	  /// <summary>
	  /// Copies the selected products' prices from the source list into the existing list chosen in
	  /// cboPriceList2, replacing whatever rows that list held for those products. A target of 0 or
	  /// a target equal to the source stops the method before any change, with one bold message
	  /// line.
	  /// </summary>
	  private static Collection moCopyPricesToPriceList(ClientInfo oClientInfo,int lPriceListID,Recordset oProducts)
	  {
		Recordset rsPrices=null;
		int lThresholdPriceList=0;
		bool bThresholdPrices;
		bool bOverwriteScalePrices;
		Collection sLog=new Collection();
		int lNewPricelist;
		decimal cPrice;
		string sCurrUnit=DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdPriceLists", "PriceListID="+lPriceListID,"",Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
		int lProductID;

		string sValue=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboChangeType");
		int lType=System.Convert.ToInt16(sValue);
                                  
		bThresholdPrices=(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkThreshold")=="-1");
		bOverwriteScalePrices=(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkOverwriteScale")=="-1");

		string sPricelist=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","cboPriceList2");

		lNewPricelist=DataTypeFunctions.glCInt(sPricelist);
		// glCInt yields 0 for an unselected or unreadable target, which is caught here.
		if (lNewPricelist==0)
		{
			sLog.Add("<B>"+Sys.Main.Dictionary.gsTranslate(oClientInfo,"Bitte wählen Sie die Preisliste aus, in die die Preise übernommen werden sollen.")+"</B>","",-1,-1);
			return sLog;
		}
		if (lNewPricelist==lPriceListID)
		{
			sLog.Add("<B>"+Sys.Main.Dictionary.gsTranslate(oClientInfo,"Bitte wählen Sie zum Übernehmen eine abweichende Preisliste aus.")+"</B>","",-1,-1);
			return sLog;
		}

		if (bThresholdPrices)
			lThresholdPriceList=DataTypeFunctions.glCInt(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboThresholdPriceList"));

		
			while (!oProducts.EOF)
				{
                lProductID=oProducts.get_Fields("ProductID").lValue;
				// Deleting all the product's target rows first prevents duplicate quantity rows on
				// repeated runs. A product with no rows in the source list therefore ends up with
				// no rows in the target.
				DataMethods2.glDBDelete(oClientInfo, "tdPriceListProducts", "ProductID=" + lProductID + " AND PriceListID=" + lNewPricelist);

				// There is no try/catch in this loop, so a failing delete, insert or log call ends
				// the run with the products before it already changed.
				rsPrices=DataMethods.grsGetDBRecordsetDirect(oClientInfo,"SELECT * FROM tdPriceListProducts  WHERE PriceListID = "+lPriceListID
					+" AND ProductID = "+lProductID+" ORDER BY Quantity");

				while (!rsPrices.EOF)

				{

					// The target list ID is passed, so a calculation scheme takes PriceType and
					// CurrUnit from the list being written.
					cPrice =mcCalculatePrice(oClientInfo,lProductID,rsPrices.get_Item("Price").cValue,lThresholdPriceList,rsPrices.get_Item("Quantity").cValue,lNewPricelist);

					int lPriceID=RecordID.glGetNextRecordID(oClientInfo,"tdPriceListProducts");
					// Quantity and VariantID are taken from the source row. The price is the
					// recalculated value.
					DataMethods2.glDBExecute(oClientInfo,"INSERT INTO tdPriceListProducts(PriceID, PriceListID, ProductID, Quantity, Price, VariantID) VALUES ("+
						lPriceID+", "+lNewPricelist+", "+lProductID+", "+rsPrices.get_Item("Quantity").cValue.gs2Sql()+", "+cPrice.gs2Sql()+","+rsPrices.get_Item("VariantID").lValue+")");
					// The price is formatted with the currency read from the source list.
					sLog.Add(oProducts.get_Fields("ProductNumber").sValue + " - " + Sys.Main.Dictionary.gsTranslate(oClientInfo,"Menge: ") +
						ProductUnit.gsFormatUnit(oClientInfo, lProductID, "", rsPrices.get_Fields("Quantity").cValue)+ " - "+Sys.Main.Dictionary.gsTranslate(oClientInfo,"Preis erfolgreich hinzugefügt: ")+ Sys.Main.Currencies.gsCurrFormat(oClientInfo,cPrice,sCurrUnit));
       
					rsPrices.MoveNext();
				}
				oProducts.MoveNext();
			}
		return sLog;
	  }

	  /// <summary>
	  /// Per-item form of moChangePriceList for one product. It writes one log position per price
	  /// row through mAddLog instead of collecting display text. Nothing is caught, so database
	  /// errors reach the batch caller, and the method returns true at its end.
	  /// </summary>
	  private static bool mbChangePriceList(ClientInfo oClientInfo,int lPriceListID, int lProductID, int lLogID)
	  {
		Recordset rsPrices;
		int lThresholdPriceList=0;
		bool bThresholdPrices;
		bool bOverwriteScalePrices;
		decimal cPrice;

		int lPriceID;

		string sValue=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboChangeType");
		int lType=System.Convert.ToInt16(sValue);
                                  
		bThresholdPrices=(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkThreshold")=="-1");
		bOverwriteScalePrices=(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkOverwriteScale")=="-1");
		if (bThresholdPrices)
			lThresholdPriceList=DataTypeFunctions.glCInt(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboThresholdPriceList"));

		rsPrices=DataMethods.grsGetDBRecordsetDirect(oClientInfo,"SELECT * FROM tdPriceListProducts  WHERE PriceListID = "+lPriceListID + " AND ProductID = "+lProductID+" ORDER BY Quantity");
		while (!rsPrices.EOF)
			{

			lPriceID =rsPrices.get_Fields("PriceID").lValue;
			cPrice =mcCalculatePrice(oClientInfo,rsPrices.get_Fields("ProductID").lValue,rsPrices.get_Fields("Price").cValue,lThresholdPriceList,rsPrices.get_Fields("Quantity").cValue,lPriceListID);
			// Same scale-price rule as moChangePriceList: with overwriting off and type 0 or 3,
			// only the quantity-0 row changes.
			if (!bOverwriteScalePrices && (lType==0 || lType==3) && rsPrices.get_Fields("Quantity").cValue != 0)
				{
				cPrice=rsPrices.get_Fields("Price").cValue;
				}

			DataMethods2.glDBUpdate(oClientInfo,"tdPriceListProducts","Price="+DataTypeFunctions.Str(cPrice),"PriceID="+lPriceID);
			// Old price is the row's Price field as read before the update. The new price is the
			// value just written.
			mAddLog(oClientInfo,lLogID,lProductID,rsPrices.get_Item("VariantID").lValue,rsPrices.get_Fields("Quantity").cValue,rsPrices.get_Fields("Price").cValue,cPrice);
			rsPrices.MoveNext();
			}
		return true;
	  }

	  /// <summary>
	  /// Per-item copy into the list that bOpenServerProcess created. The target ID comes from the
	  /// client value written there. If setup did not run, it falls back to 0 and rows are inserted
	  /// under PriceListID 0.
	  /// </summary>
	  private static bool mbCopyPriceList(ClientInfo oClientInfo,int lPriceListID,int lProductID, int lLogID)
	  {
		Recordset rsPrices;
		int lThresholdPriceList=0;
		bool bThresholdPrices;
		bool bOverwriteScalePrices;

		int lNewPriceListID=ClientValues.glGetClientValue(oClientInfo,"PriceListFastChange_NewPriceListID",0);



		decimal cPrice;

		string sValue=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboChangeType");
		int lType=System.Convert.ToInt16(sValue);
                                  
		bThresholdPrices=(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkThreshold")=="-1");
		bOverwriteScalePrices=(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkOverwriteScale")=="-1");
		if (bThresholdPrices)
			lThresholdPriceList=DataTypeFunctions.glCInt(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboThresholdPriceList"));

		rsPrices=DataMethods.grsGetDBRecordsetDirect(oClientInfo,"SELECT * FROM tdPriceListProducts  WHERE PriceListID = "
			+lPriceListID+" AND ProductID = "+lProductID+" ORDER BY Quantity");
		while (!rsPrices.EOF)

		{

			// Calculation runs against the source list ID, as in moCopyPriceList.
			cPrice=mcCalculatePrice(oClientInfo,rsPrices.get_Fields("ProductID").lValue,rsPrices.get_Fields("Price").cValue,lThresholdPriceList,rsPrices.get_Fields("Quantity").cValue,lPriceListID);
			int lPriceID=RecordID.glGetNextRecordID(oClientInfo,"tdPriceListProducts");

			if (!bOverwriteScalePrices && (lType==0 || lType==3) && rsPrices.get_Fields("Quantity").cValue != 0)
				{
				cPrice=rsPrices.get_Fields("Price").cValue;
				}


		   // Copies ProductID, Quantity and VariantID from the source row by PriceID and writes
		   // the recalculated price under the new list.
		   DataMethods2.glDBExecute(oClientInfo,"INSERT INTO tdPriceListProducts(PriceID, PriceListID, ProductID, Quantity, Price, VariantID)" +
				"SELECT "+lPriceID+", "+lNewPriceListID+", ProductID, Quantity, "+DataTypeFunctions.Str(cPrice) + ",VariantID"+
				" FROM tdPriceListProducts WHERE PriceID="+rsPrices.get_Fields("PriceID").lValue);
			mAddLog(oClientInfo,lLogID,lProductID,rsPrices.get_Item("VariantID").lValue,rsPrices.get_Fields("Quantity").cValue,rsPrices.get_Fields("Price").cValue,cPrice);
		    rsPrices.MoveNext();
		}
		return true;
      
	  }
	  /// <summary>
	  /// Per-item currency conversion. The header currency was already switched by
	  /// bOpenServerProcess, so the old currency cannot be read from tdPriceLists any more. It
	  /// comes from the client value saved before that update.
	  /// </summary>
	  private static bool mbConvertPriceList(ClientInfo oClientInfo,int lPriceListID, int lProductID, int lLogID)
	  {
		Recordset rsPrices;
		int lThresholdPriceList=0;
		bool bThresholdPrices;
		Collection sLog=new Collection();
		// Defaults to an empty string when setup did not store a currency.
		string sOldCurr=ClientValues.gsGetClientValue(oClientInfo,"PriceListFastChange_OldCurrUnit","");

		decimal cPrice;
		string sNewCurr=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","cboCurrency");

		bThresholdPrices=(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkThreshold")=="-1");
		if (bThresholdPrices)
			lThresholdPriceList=DataTypeFunctions.glCInt(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboThresholdPriceList"));

		rsPrices=DataMethods.grsGetDBRecordsetDirect(oClientInfo,"SELECT * FROM tdPriceListProducts  WHERE PriceListID = "
			+lPriceListID+" AND ProductID = "+lProductID+" ORDER BY Quantity");
		while (!rsPrices.EOF)

		{

			// Converts at the client's booking date. As in moConvertPriceList, the value and
			// surcharge settings are not used.
			cPrice =Sys.Main.Currencies.gcCurrConvert(oClientInfo, rsPrices.get_Fields("Price").cValue,oClientInfo.oClientProperties.dtBookingDate,
				sOldCurr,0, sNewCurr, 0, true);
			if (bThresholdPrices)
				cPrice=ThresholdPrices.gcGetThresholdPrice(oClientInfo, lThresholdPriceList, cPrice);

				
				DataMethods2.glDBUpdate(oClientInfo,"tdPriceListProducts","Price="+DataTypeFunctions.Str(cPrice),"PriceID="+rsPrices.get_Fields("PriceID").lValue);
				
				// Logs quantity, the price as read from the row, and the converted price.
				mAddLog(oClientInfo,lLogID,lProductID,rsPrices.get_Item("VariantID").lValue,rsPrices.get_Fields("Quantity").cValue,rsPrices.get_Fields("Price").cValue,cPrice);
			rsPrices.MoveNext();
		}
		
		return true;
	  }

	  /// <summary>
	  /// Per-item form of moExpandPriceList: it inserts a quantity-0 row only when the product has
	  /// none in the list, and otherwise does nothing and logs nothing.
	  /// </summary>
	  private static bool mbExpandPriceList(ClientInfo oClientInfo,int lPriceListID, int lProductID, int lLogID)
	  {
		int lThresholdPriceList=0;
		bool bThresholdPrices;
		bool bOverwriteScalePrices;
		bool lExists;
		decimal cPrice;

		string sValue=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboChangeType");
		int lType=System.Convert.ToInt16(sValue);
                                  
		bThresholdPrices=(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkThreshold")=="-1");
		bOverwriteScalePrices=(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkOverwriteScale")=="-1");
		if (bThresholdPrices)
			lThresholdPriceList=DataTypeFunctions.glCInt(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboThresholdPriceList"));


		lExists=DataMethods.gbDBExists(oClientInfo, "PriceID", "tdPriceListProducts",
					      "PriceListID = "+lPriceListID+" AND ProductID = "+lProductID+" AND Quantity = 0",Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
		
		if (!lExists)
		{	
			cPrice =mcCalculatePrice(oClientInfo,lProductID,0,lThresholdPriceList,0,lPriceListID);
				
			int lNewPriceID=RecordID.glGetNextRecordID(oClientInfo,"tdPriceListProducts");
				
				DataMethods2.glDBExecute(oClientInfo,"INSERT INTO tdPriceListProducts(PriceID, PriceListID, ProductID, Quantity, Price)" +
					" VALUES ("+lNewPriceID+", "+lPriceListID+", "+lProductID+", 0, "+DataTypeFunctions.Str(cPrice)+")");
				// The log uses variant 0 and quantity 0 to match the inserted row, and gives the
				// new price as both old and new because there was no earlier row.
				mAddLog(oClientInfo,lLogID,lProductID,0,0,cPrice,cPrice);
		}
		return true;
    	
	  }

	  /// <summary>
	  /// Per-item copy into the target list from cboPriceList2. The checks for a zero or identical
	  /// target live only in bOpenServerProcess, so this method relies on that setup having passed.
	  /// </summary>
	  private static bool mbCopyPricesToPriceList(ClientInfo oClientInfo,int lPriceListID, int lProductID, int lLogID)
	  {
		Recordset rsPrices=null;
		int lThresholdPriceList=0;
		bool bThresholdPrices;
		decimal cPrice;

		string sValue=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboChangeType");
		int lType=System.Convert.ToInt16(sValue);
                                  
		bThresholdPrices=(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkThreshold")=="-1");

		string sPricelist=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","cboPriceList2");

		int lNewPricelist=DataTypeFunctions.glCInt(sPricelist);

		if (bThresholdPrices)
			lThresholdPriceList=DataTypeFunctions.glCInt(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboThresholdPriceList"));

		// Clears the product's rows in the target before inserting, so every processed product
		// ends up with exactly the source rows, recalculated.
		DataMethods2.glDBDelete(oClientInfo, "tdPriceListProducts", "ProductID=" + lProductID + " AND PriceListID=" + lNewPricelist);

		rsPrices=DataMethods.grsGetDBRecordsetDirect(oClientInfo,"SELECT * FROM tdPriceListProducts  WHERE PriceListID = "+lPriceListID
				+" AND ProductID = "+lProductID+" ORDER BY Quantity");

		while (!rsPrices.EOF)
		{
			// Calculation uses the target list ID, so a calculation scheme reads the target list's
			// PriceType and CurrUnit.
			cPrice =mcCalculatePrice(oClientInfo,lProductID,rsPrices.get_Item("Price").cValue,lThresholdPriceList,rsPrices.get_Item("Quantity").cValue,lNewPricelist);

			int lPriceID=RecordID.glGetNextRecordID(oClientInfo,"tdPriceListProducts");
			DataMethods2.glDBExecute(oClientInfo,"INSERT INTO tdPriceListProducts(PriceID, PriceListID, ProductID, Quantity, Price, VariantID) VALUES ("+
				lPriceID+", "+lNewPricelist+", "+lProductID+", "+rsPrices.get_Item("Quantity").cValue.gs2Sql()+", "+cPrice.gs2Sql()+","+rsPrices.get_Item("VariantID").lValue+")");
			mAddLog(oClientInfo,lLogID,lProductID,rsPrices.get_Item("VariantID").lValue,rsPrices.get_Fields("Quantity").cValue,rsPrices.get_Fields("Price").cValue,cPrice);
       
			rsPrices.MoveNext();
		}
		return true;
	  }


	  /// <summary>
	  /// Computes one new price from the stored wizard settings, the row's current price and
	  /// quantity, and the list ID. It re-reads every setting on each call, and for a threshold ID
	  /// above 0 it passes the result through ThresholdPrices last, whatever the change type.
	  /// </summary>
	  private static decimal mcCalculatePrice(ClientInfo oClientInfo,int lProductID, decimal cPrice, int lThresholdID, decimal cQuantity, int lPriceListID)
	  {
		string sValue;
		string sSurcharge;
		string sChangeType;
		string sPriceType;
		decimal cResult=default(decimal);
		decimal cAmount;
		bool bUseProductScheme;
		int lScheme;

		CalculationDefinition oCalc=new CalculationDefinition();
		CalculationPos oPosMaterials=new CalculationPos();

		sSurcharge = GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","txtSurcharge");
		sPriceType = GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboPriceType");
		sChangeType = GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboChangeType");
		sValue=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","txtValue");

		lScheme=DataTypeFunctions.glCInt(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","cboCalculationScheme"));
		bUseProductScheme=DataTypeFunctions.gbCBool(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","chkUseProductScheme"));

		// For change type 3, txtValue is replaced by txtSurcharge, so cAmount below holds the
		// surcharge.
		if (System.Convert.ToInt16(sChangeType)==3)
			sValue = GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","ChangePrices","txtSurcharge");

		cAmount=0;
		// An empty value leaves cAmount at 0. Type 0 with an empty field therefore sets the price
		// to 0, and type 1 or 2 leaves it unchanged.
		if (sValue.bIsNotNullOrEmpty())
			cAmount = DataTypeFunctions.gcCCur(sValue);

		switch (System.Convert.ToInt16(sChangeType))
		{
		  // Type 0 sets a fixed price equal to the entered amount, ignoring the current price.
		  case 0:
			cResult = cAmount;
			break;
		  // Type 1 adds the amount to the current price; a negative amount lowers it.
		  case 1:
			cResult = cPrice+cAmount;
			break;
		  case 2:
			// Prozent
			cResult = cPrice * (cAmount+100) / 100;
			break;
		  // Type 3 starts from a stored purchase figure for the product's variant 0 and then adds
		  // the surcharge. Example: a last purchase price of 8 with surcharge 2 gives 10. A
		  // missing row yields the default 0, so the result is the surcharge alone.
		  case 3:
			switch (System.Convert.ToInt16(sPriceType))
			{
			  case 0: // Einkaufspreis
				cResult=DataMethods.gcGetDBValue(oClientInfo, "LastPurchasePrice", "tdProductStockInfo", "VariantID=0 AND ProductID=" + lProductID,0m,Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

				break;
			  case 1: // Mittlerer Einkaufspreis
				cResult=DataMethods.gcGetDBValue(oClientInfo, "MeanPurchasePrice", "tdProductStockInfo", "VariantID=0 AND ProductID=" + lProductID,0m,Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				break;
			  case 2: // Kalkulatorischer Einkaufspreis
				cResult=DataMethods.gcGetDBValue(oClientInfo, "CalcPurchasePrice", "tdProductStockInfo", "VariantID=0 AND ProductID=" + lProductID,0m,Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				break;
			  case 3: // Lieferantenpreis
				// Supplier price: the join keeps only the supplier entry whose SupplierID equals
				// the product's MainSupplier.
				cResult=DataMethods.gcGetDBValue(oClientInfo, "Price", "tdProductSuppliers ps INNER JOIN tdProducts p ON ps.ProductID = p.ProductID AND ps.SupplierID = p.MainSupplier", "p.ProductID=" + lProductID,0m,Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				break;
			}
			// A price type outside 0 to 3 sets no base, so the surcharge is added to 0.
			if (sSurcharge.bIsNotNullOrEmpty())
				cResult+=DataTypeFunctions.gcCCur(sSurcharge);
			break;
		  // Type 4 prices the product through a calculation scheme: the one selected in the
		  // dialog, or the product's own scheme when chkUseProductScheme is set and that scheme is
		  // nonzero. With no scheme at all, the result stays 0.
		  case 4: // Kalkulationsschema
			Recordset rsPriceList;
			if((bUseProductScheme)) {

				int lSchemeProduct = DataMethods.glGetDBValue(oClientInfo, "CalculationScheme", "tdProducts", "ProductID=" + lProductID, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (lSchemeProduct!=0)
				 lScheme=lSchemeProduct;
			}
			if (lScheme!=0)
			{

				// Quantity 0 (the base row) is calculated as quantity 1 so the per-unit division
				// below never divides by zero.
				if (cQuantity==0)
					cQuantity=1;

				rsPriceList=DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPriceLists","PriceListID="+lPriceListID,"","",Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

				oCalc=new CalculationDefinition();
				oCalc.gbLoad(oClientInfo, lScheme);

				CalculationMethods.gbInitProduct(oClientInfo, oCalc, lProductID);
				oCalc.gbCalculate(oClientInfo, cQuantity);

				// The list's PriceType flag picks the position to read: the first position flagged
				// PriceListPrice when the flag is true, otherwise the first flagged
				// PriceListPriceNet.
				foreach(CalculationPos oPos in oCalc.oPositions)
				{
					if(rsPriceList.get_Item("PriceType").bValue && oPos.oMembers.get_bProp("PriceListPrice", false))
					{
				
						oPosMaterials=oPos;
						break;
				
					}
					else if(!rsPriceList.get_Item("PriceType").bValue && oPos.oMembers.get_bProp("PriceListPriceNet", false))
					{
				
						oPosMaterials=oPos;
						break;
				
					}
				}

				if (oPosMaterials==null)
					return 0;
				// The member read is named "Quantity" followed by the quantity's string form, and
				// dividing by the quantity gives a unit price. For example, a total of 90 for
				// quantity 10 becomes 9 per unit.
				cResult=oPosMaterials.oMembers.get_cProp("Quantity"+ cQuantity,0m)/cQuantity;
				// Scheme results are in the internal currency and are converted into the price
				// list's currency at the booking date.
				cResult=Sys.Main.Currencies.gcCurrConvert(oClientInfo,cResult,oClientInfo.oClientProperties.dtBookingDate,Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo),0,rsPriceList.get_Item("CurrUnit").sValue,0,true);
			}
			break;
		}
        
		if (lThresholdID>0)
				cResult=ThresholdPrices.gcGetThresholdPrice(oClientInfo, lThresholdID, cResult);
			
		return cResult;
	  }

	  /// <summary>
	  /// Returns the FROM expression for the product selection: plain tdProducts, or tdProducts
	  /// inner-joined to tdWebshopProducts when the dialog's chkWebshopOnly is set.
	  /// </summary>
	  private static string msGetTable(ClientInfo oClientInfo)
	  {
        string sClause = ClientValues.gsGetClientValue(oClientInfo, "fastchange_pricelistsSelectProducts","");
        if (sClause.bIsNullOrEmpty())
        {
          // When nothing is stored yet, an empty dialog XML is saved for later calls. This call
          // still holds the empty string, so loadXML below fails and "tdProducts" is returned.
          ClientValues.gbSetClientValue(oClientInfo, "fastchange_pricelistsSelectProducts","<Call><Params><DlgParams></DlgParams></Params></Call>");
        }

        XmlDocument oXML=new XmlDocument();
        string sParams, sParam;

        if (!oXML.loadXML(sClause))
			return "tdProducts";

        sParams=oXML.selectSingleNode("//Call/Params/DlgParams").xml;

		sParam=XmlFunctions.gsGetXMLText(sParams,"chkWebshopOnly","");

		bool bWebshopOnly;
		bWebshopOnly=DataTypeFunctions.gbCBool(sParam);

		string sTables="tdProducts";

		// The inner join keeps only products that have a row in tdWebshopProducts.
		if (bWebshopOnly)
			sTables+=" inner join tdWebshopProducts on tdWebshopProducts.ProductID = tdProducts.ProductID" ;

		return sTables;
	  }

      /// <summary>
      /// Builds the WHERE text for the product selection by AND-joining dialog filters read from
      /// the stored XML, then the entity permission clause. An unreadable XML returns an empty
      /// clause, and the caller then emits no WHERE at all.
      /// </summary>
      private static	string msGetClause( ClientInfo oClientInfo )
	  {
		string sClause="";
        string sParam;

        string sFilter;
		decimal sFilterValue;
		string sJoin="";
		XmlDocument oXML=new XmlDocument();
        string sClauseString;
        string sPricelist ;
        string sAssistantType;

		sClauseString = ClientValues.gsGetClientValue(oClientInfo, "fastchange_pricelistsSelectProducts","");
        if (!oXML.loadXML(sClauseString))
			return "";

        sClauseString=oXML.selectSingleNode("//Call/Params/DlgParams").xml;

		sAssistantType=StringFunctions.Mid(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","optType"),8);
		sPricelist=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","cboPriceList");

		// Each filter spec pairs a dialog field name with an SQL template containing $1, and
		// entries are separated by semicolons. Fields left empty in the dialog are expected to add
		// nothing.
		sFilter="txtProductNumberFromExt:tdProducts.ProductNumber>='$1';txtProductNumberToExt:tdProducts.ProductNumber<='$1';";
		sClause=DataTools.gsClauseAnd(sClause,XmlFunctions.gsBuildClauseFromXML(sFilter, sClauseString));

		sFilter="cboProductStates:tdProducts.ProductState='$1'";
		sClause=DataTools.gsClauseAnd(sClause,XmlFunctions.gsBuildClauseFromXML(sFilter, sClauseString));

		sFilter="txtMainSuppliersFrom:tdProducts.MainSupplier>='$1';txtMainSuppliersTo:tdProducts.MainSupplier<='$1';";
		sClause=DataTools.gsClauseAnd(sClause,XmlFunctions.gsBuildClauseFromXML(sFilter, sClauseString));


		// For every type except Expand, products must have at least one row in the selected price
		// list. Expand gets no list condition, so products absent from the list can be chosen.
		if (sAssistantType=="Change" || sAssistantType=="Copy" || sAssistantType=="Convert" || sAssistantType=="CopyPrices")
			sJoin="PriceListID = "+DataTypeFunctions.glCInt(sPricelist);

		// Price and quantity ranges are added to the same subquery condition, so they must hold on
		// one single price row. Without a list condition (Expand), they match rows in any price
		// list.
		sParam=XmlFunctions.gsGetXMLText(sClauseString,"txtPriceFrom","");
		if (sParam.bIsNotNullOrEmpty())
		{
			sFilterValue =DataTypeFunctions.gcCCur(sParam);
			sJoin=DataTools.gsClauseAnd(sJoin,"tdPriceListProducts.Price>="+DataTypeFunctions.Str(sFilterValue));
		}
		sParam=XmlFunctions.gsGetXMLText(sClauseString,"txtPriceTo","");
		if (sParam.bIsNotNullOrEmpty())
		{
			sFilterValue =DataTypeFunctions.gcCCur(sParam);
			sJoin=DataTools.gsClauseAnd(sJoin,"tdPriceListProducts.Price<="+DataTypeFunctions.Str(sFilterValue));
		}

		sParam=XmlFunctions.gsGetXMLText(sClauseString,"txtQuantityFrom","");
		if (sParam.bIsNotNullOrEmpty())
		{
			sFilterValue =DataTypeFunctions.gcCCur(sParam);
			sJoin=DataTools.gsClauseAnd(sJoin,"tdPriceListProducts.Quantity>="+DataTypeFunctions.Str(sFilterValue));
		}
		sParam=XmlFunctions.gsGetXMLText(sClauseString,"txtQuantityTo","");
		if (sParam.bIsNotNullOrEmpty())
		{
			sFilterValue =DataTypeFunctions.gcCCur(sParam);
			sJoin=DataTools.gsClauseAnd(sJoin,"tdPriceListProducts.Quantity<="+DataTypeFunctions.Str(sFilterValue));
		}

		// Wraps the collected row conditions into one IN subquery on tdPriceListProducts, only
		// when at least one condition exists.
		if (sJoin.bIsNotNullOrEmpty())
			sClause=DataTools.gsClauseAnd(sClause,"(tdProducts.ProductID IN (SELECT ProductID "+
				"FROM tdPriceListProducts WHERE "+sJoin+"))");


		sParam = XmlFunctions.gsGetXMLText(sClauseString, "txtProductGroup", "");
		if ((sParam.bIsNotNullOrEmpty()))
		{
			// Without chkSubGroups set to "-1", only the exact group matches. With it, every group
			// whose ProductGroupTree starts with the chosen group's tree value matches. An unknown
			// group falls back to the exact match.
			if (((XmlFunctions.gsGetXMLText(sClauseString, "chkSubGroups", "") != "-1")))
				sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sParam.gs2Sql());
			else
			{
				string sParent = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sParam.gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				if ((sParent.bIsNotNullOrEmpty()))
					sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sParent + "%").gs2Sql() + ")");
				else
					sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sParam.gs2Sql());

			}
		}

		int lProductCatalog;

		lProductCatalog = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sClauseString, "txtProductCatalog", ""));

		// A catalog ID of 0 or an unreadable one adds no catalog filter.
		if (((lProductCatalog != 0)))
		{
			// Same pattern for catalogs: the exact catalog unless chkSubCatalogs is "-1", in which
			// case all catalogs whose CatalogTree starts with the chosen one's tree value count. A
			// catalog without a tree value uses the exact match.
			if (((XmlFunctions.gsGetXMLText(sClauseString, "chkSubCatalogs", "") != "-1")))
				sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE tdProducts.ProductID=pcp.ProductID AND pcp.CatalogID=" + lProductCatalog + ")");
			else
			{
				string sParent = DataMethods.gsGetDBValue(oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" + lProductCatalog, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				if ((sParent.bIsNullOrEmpty()))
					sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE tdProducts.ProductID=pcp.ProductID AND pcp.CatalogID=" + lProductCatalog + ")");
				else
					sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp " + " INNER JOIN tdProductCatalogs pc ON pcp.CatalogID=pc.CatalogID " + " WHERE tdProducts.ProductID=pcp.ProductID AND pc.CatalogID IN " + "    (SELECT CatalogID FROM tdProductCatalogs WHERE CatalogTree LIKE " + (sParent + "%").gs2Sql() + "))");
			}
		}


		// The import filter template has no quotes around $1, so the value is inserted into the
		// SQL as a bare literal.
		sFilter="cboImports:tdProducts.FromImport=$1;";
		sClause=DataTools.gsClauseAnd(sClause,XmlFunctions.gsBuildClauseFromXML(sFilter, sClauseString));

		string sPermClause;

		// Entity permissions are added last, so every selection, paged or not, is limited to the
		// products the user may see.
		sPermClause=Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo,"Products");
		sClause=sClause.gsClauseAnd(sPermClause);

		return sClause;
	  }

     /// <summary>
     /// Supplies the batch with the IDs to process as one semicolon-separated string, for example
     /// "3;7;9". An empty selection gives an empty string, and the method returns true.
     /// </summary>
     public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
	  {
		bool bFirst=true;
		Recordset rsProducts;
		FastString oFString=new FastString();

		rsProducts = grsSelectProducts(oClientInfo);

		DynamicObject oEventObject=new DynamicObject();
		oEventObject.set_Prop("Products",rsProducts);
		// Here the event object gets the price list ID as the stored string, while
		// moChangePriceList passes an int. Handlers see either type.
		oEventObject.set_Prop("PriceListID", GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","cboPriceList"));
		SysEvents.gbRaiseBeforeEventObject(oClientInfo,"FastChangePriceLists", "GetProducts", "",oEventObject);
		rsProducts=(Recordset)oEventObject.get_oProp("Products");
		
			while (!rsProducts.EOF)
				{
					if (bFirst)
						bFirst=false;
					else
						oFString.bAppend(";");
					// Reads column 0, which grsSelectProducts makes ProductID. A handler's
					// replacement recordset must keep the ID in that position.
					oFString.bAppend(rsProducts.get_Item(0).lValue);
					rsProducts.MoveNext();
				}
		sItemList=oFString.sString;
		return true;
	  }

      /// <summary>
      /// One-time setup before items run. It validates the input, makes any list-level change, and
      /// opens a log header. Returning false after adding to oErrors signals the failure, and for
      /// Copy and CopyPrices the checks run before any rows are written.
      /// </summary>
      public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
	  {
        string sClause = ClientValues.gsGetClientValue(oClientInfo, "fastchange_pricelistsSelectProducts","");
		// The ID recorded in the log header defaults to the selected source list. Copy replaces it
		// with the new list and CopyPrices with the target list.
		int lPriceListID=DataTypeFunctions.glCInt(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","cboPriceList"));
        if (sClause.bIsNullOrEmpty())
        {
          ClientValues.gbSetClientValue(oClientInfo, "fastchange_pricelistsSelectProducts","<Call><Params><DlgParams></DlgParams></Params></Call>");
        }

		string sAssistantType=StringFunctions.Mid(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","optType"),8);

		string sTitle;
		int lLogID;
		string strSQL;

		if (sAssistantType=="Copy")
		{
			int lPriceList=DataTypeFunctions.glCInt(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","cboPriceList"));
			int lNewPriceList=RecordID.glGetNextRecordID(oClientInfo,"tdPriceLists");
			lPriceListID=lNewPriceList;
			string sPriceListDesc=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","txtChangeName");

		// A blank name stops setup before the new list row is inserted.
		if (sPriceListDesc.bIsNullOrEmpty())
			{
				oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo,"Bitte geben Sie einen Namen für die neue Preisliste an."));
				return false;
			}
		
			// Copies the source header columns into a new row under the new ID and the entered
			// name.
			strSQL="INSERT INTO tdPriceLists (PriceListID, PriceListDesc, PriceType, CurrUnit, PriceDecimals, PriceListType, ValidFrom, ValidTo, ActionPriceList, BasePriceList, NoDiscounts) " +
				"SELECT "+lNewPriceList+", "+sPriceListDesc.gs2Sql() + 
				", PriceType, CurrUnit, PriceDecimals, PriceListType, ValidFrom, ValidTo, ActionPriceList, BasePriceList,NoDiscounts  FROM tdPriceLists WHERE PriceListID = "+lPriceList;
			if (DataMethods2.glDBExecute(oClientInfo, strSQL)<=0)
			{
				oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo,"Die Preisliste konnte nicht angelegt werden."));
				
				return false;
			}
			
			// mbCopyPriceList reads this value to know which list to insert into.
			ClientValues.gbSetClientValue(oClientInfo,"PriceListFastChange_NewPriceListID",lNewPriceList);
		}
		else if (sAssistantType=="Convert")
		{
			string sNewCurrUnit;
			string sOldCurrUnit;

			int lSelectedPriceListID = DataTypeFunctions.glCInt(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","cboPriceList"));

			sNewCurrUnit=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","cboCurrency");
			sOldCurrUnit=DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdPriceLists", "PriceListID="+lSelectedPriceListID,"",Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			// The old currency is saved before the header update because mbConvertPriceList needs
			// it after the header already shows the new currency.
			ClientValues.gbSetClientValue(oClientInfo,"PriceListFastChange_OldCurrUnit",sOldCurrUnit);
	
		// Zero affected rows counts as failure, and setup stops with an error.
		if (DataMethods2.glDBUpdate(oClientInfo,"tdPriceLists","CurrUnit="+sNewCurrUnit.gs2Sql(),"PriceListID="+lSelectedPriceListID)<=0)
			{
				oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo,"Die Währung der Preisliste konnte nicht bearbeitet werden."));
				return false;
			}

		}
		else if (sAssistantType=="CopyPrices")
		{
			string sTargetPriceListID=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","cboPriceList2");
			int lTargetPriceListID;
			lTargetPriceListID=DataTypeFunctions.glCInt(sTargetPriceListID);
			lPriceListID=lTargetPriceListID;

			if (lTargetPriceListID==0)
				{
					oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo,"Bitte wählen Sie die Preisliste aus, in die die Preise übernommen werden sollen."));
					return false;
				}

			int lSelectedPriceListID=DataTypeFunctions.glCInt(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","cboPriceList"));

			// Copying a list onto itself is rejected; mbCopyPricesToPriceList would otherwise
			// delete the source rows before reading them.
			if (lTargetPriceListID==lSelectedPriceListID)
				{
					oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo,"Bitte wählen Sie zum Übernehmen eine abweichende Preisliste aus."));
					return false;
				}
		}
		
		// The log title combines the user's description with the current local date and time in
		// short formats.
		sTitle=Sys.Main.User.gsGetUserDesc(oClientInfo)+" "+System.DateTime.Now.ToShortDateString()+" "+System.DateTime.Now.ToShortTimeString();

		lLogID=RecordID.glGetNextRecordID(oClientInfo,"tdPriceListFastChangeLog");

		// Opens the log header that every mAddLog position will refer to through LogID.
		strSQL = "INSERT INTO tdPriceListFastChangeLog(LogID,UserName,ChangeDate, LogDesc, PriceListID) VALUES("
			+lLogID.ToString()+", "+oClientInfo.oClientProperties.sCurrentUser.gs2Sql()+", "+DateTime.Now.gs2Sql(true)+", "+sTitle.gs2Sql()+", "
			+lPriceListID.gs2Sql()+")";

		DataMethods2.glDBExecute(oClientInfo, strSQL);

		// bOpenBatch passes this ID on to each item via oParams.
		ClientValues.gbSetClientValue(oClientInfo,"PriceListFastChange_LogID",lLogID);

        return true;
	  }
	  
      /// <summary>
      /// Copies the assistant type, the source list ID (still the stored string) and the log ID
      /// into oParams, where bProcessItem reads them. The key "AssistentType" is spelled the same
      /// way in bProcessItem and must stay in step with it.
      /// </summary>
      public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
	  {
        string sAssistantType=StringFunctions.Mid(GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","optType"),8);
		string sPriceListID=GetParameter.gsGetStoredValue(oClientInfo,"fastchange_pricelists","SelectType","cboPriceList");

		oParams.set_Prop("AssistentType", sAssistantType) ;
		oParams.set_Prop("PriceListID",sPriceListID) ;
		oParams.set_Prop("LogID",ClientValues.glGetClientValue(oClientInfo,"PriceListFastChange_LogID",0));
        return true;
	  }
	  
      /// <summary>
      /// Processes one product ID from the item list. The mb* result is ignored and the method
      /// returns true, and an unknown type does nothing. PriceListID is always the source list; the
      /// copy targets come from the client value or from cboPriceList2.
      /// </summary>
      public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
	  {
		int lProductID=DataTypeFunctions.glCInt(sItemID);
		int lPriceListID = oParams.get_lProp("PriceListID",0);

		switch (oParams.get_sProp("AssistentType",""))
		{
          case "Change":
			mbChangePriceList(oClientInfo,lPriceListID,lProductID,oParams.get_lProp("LogID",0));
			break;
          case "Copy":
			mbCopyPriceList(oClientInfo,lPriceListID,lProductID,oParams.get_lProp("LogID",0));
			break;
          case "Convert":
			mbConvertPriceList(oClientInfo,lPriceListID,lProductID,oParams.get_lProp("LogID",0));
			break;
		  case "Expand":
			mbExpandPriceList(oClientInfo,lPriceListID,lProductID,oParams.get_lProp("LogID",0));
			break;
          case "CopyPrices":
			mbCopyPricesToPriceList(oClientInfo,lPriceListID,lProductID,oParams.get_lProp("LogID",0));
			break;
		}


        return true;
	  }
      /// <summary>
      /// Closes nothing: client values written during setup are left in place.
      /// </summary>
      public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
	  {
        return true;
	  }
      /// <summary>
      /// Returns true whether or not the process was cancelled. Changes already written are not
      /// rolled back.
      /// </summary>
      public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
	  {
        return true;
	  }

	  
	  /// <summary>
	  /// Writes one position row under an existing log header, with its own next LogPosID and the
	  /// product, variant, quantity, old price and new price.
	  /// </summary>
	  private static void mAddLog(ClientInfo oClientInfo,int lLogID,int lProductID,int lVariantID,decimal cQuantity,decimal cOldPrice, decimal cNewPrice)
	  {
		int lLogPosID=RecordID.glGetNextRecordID(oClientInfo,"tdPriceListFastChangeLogPos");
		
		string strSQL="INSERT INTO tdPriceListFastChangeLogPos(LogID,LogPosID,ProductID,VariantID,Quantity,OldPrice,NewPrice)VALUES("
			+lLogID+", "+lLogPosID+", "+lProductID+", "+lVariantID+", "+cQuantity.gs2Sql()+", "+cOldPrice.gs2Sql()+", "+cNewPrice.gs2Sql()+")";


		DataMethods2.glDBExecute(oClientInfo, strSQL);								 
	  }
   
   }
}
