/*
 * Builds a list of product items and recalculates the stock valuation of each one, as an
 * IServerProcess. bGetItemList either takes a ready-made list from a <ReOrgItemList> parameter or
 * turns the XML form fields into a SQL filter with msGetClause and queries products through
 * gsGetItemList. Items are semicolon-separated "ProductID_VariantID" tokens. bProcessItem splits
 * one token, loads a Valuation for it, and recalculates it for every division and then for
 * division 0. The open and close hooks do nothing and return true.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Stock.StockValuation
{
    public class ProcessProductReOrg : IServerProcess
    {
        #region IServerProcess Members

        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            return true;
        }

        /// <summary>
        /// Runs two queries under the same caller clause. Products without variant prices get the
        /// suffix "_0". For variant products, only the non-expired main variant is listed. For
        /// example, product 12 without variants and product 40 with main variant 7 give
        /// "12_0;40_7".
        /// </summary>
        public static string gsGetItemList(ClientInfo oClientInfo, string sClause)
        {
            Recordset rs = null;
            // Shared by both loops, so the first token of the second query still gets a ";" when
            // the first query returned rows.
            bool first = true;
            FastString s = new FastString();

            //Artikel ohne Artikelvarianten 
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdProducts.ProductID", "tdProducts", sClause.gsClauseAnd("tdProducts.VariantPrices=0"), "",
                    "", wfEnumDataSources.wfDataSourceData);

            while (!rs.EOF)
            {
                if (!first)
                    s.bAppend(";");
                else
                    first = false;

                s.bAppend(rs["ProductID"].lValue.ToString() + "_0");

                rs.MoveNext();
            }

            //bei Artikelvarianten muss es sich um die Hauptvariante handeln
            sClause = sClause.gsClauseAnd("tdProducts.VariantPrices<>0 AND pv.IsExpired=0 AND ISNULL(pv.MainVariantID,0)<>0 AND ISNULL(pv.MainVariantID,0)=pv.VariantID");

            // By now sClause also requires a nonzero MainVariantID equal to the row's own
            // VariantID, so side variants of a product are skipped.
            rs = DataMethods.grsGetDBRecordset(oClientInfo,
                "tdProducts.ProductID,pv.VariantID",
                "tdProducts INNER JOIN tdProductVariants pv ON tdProducts.ProductID=pv.ProductID",
                sClause, "",
                "", wfEnumDataSources.wfDataSourceData);

            while (!rs.EOF)
            {
                if (!first)
                    s.bAppend(";");
                else
                    first = false;

                s.bAppend(rs["ProductID"].lValue.ToString() + "_" + rs["VariantID"].lValue.ToString());

                rs.MoveNext();
            }

            return s.sString;
        }

        /// <summary>
        /// Each form field is read inside its own try/catch, so a field that fails to read or
        /// convert only drops its filter and does not abort the list. Filters are ANDed onto an
        /// initially empty clause, which always ends with InActive=0.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string productNumberFrom;
            string productNumberTo;
            string productGroup;
            bool withSubProductGroups;
            int warehouseID;
            bool withSubWarehouses;
            int mainSupplier;
            string clause="";
			
			try {productNumberFrom = sParams.gsGetXMLText("//txtProductNumberFromExt",""); } catch(Exception) {productNumberFrom="";}
			try {productNumberTo = sParams.gsGetXMLText("//txtProductNumberToExt",""); } catch(Exception) {productNumberTo="";}
			
			try 
			{
			    productGroup = sParams.gsGetXMLText("//txtProductGroup","");
				
				if	(!string.IsNullOrEmpty(productGroup))
				{
					try 
					{
						withSubProductGroups = sParams.gsGetXMLText("//chkWithSubProductGroups","").gbCBool();
					}
					catch(Exception) 
					{
						withSubProductGroups=false;
					}
					
					if	(withSubProductGroups)
					{
						// Looks up the group's tree value by name, so the subgroup filter depends
						// on the group name matching a row in tdProductGroups.
						string sProductGroupTree = DataMethods.gsGetDBValue(oClientInfo,"ProductGroupTree","tdProductGroups",
							"ProductGroupName="+DataTools.gsStr2Sql(productGroup),"",wfEnumDataSources.wfDataSourceData);
						
						// Prefix match on the tree value: if the looked-up value has n characters,
						// any product group whose ProductGroupTree starts with those n characters
						// matches, including the group itself.
						clause = clause.gsClauseAnd("EXISTS(SELECT * FROM tdProductGroups WHERE LEFT(ProductGroupTree,"+
							sProductGroupTree.Length.ToString()+")="+DataTools.gsStr2Sql(sProductGroupTree)+
							" AND ProductGroupName=tdProducts.ProductGroup)");
					}
					else
						clause = clause.gsClauseAnd("tdProducts.ProductGroup="+DataTools.gsStr2Sql(productGroup));
				}
			}
			catch(Exception) 
			{
				productGroup = "";
			}
							
			try 
			{
				// An empty or non-positive warehouse ID leaves out the warehouse filter entirely.
				warehouseID = sParams.gsGetXMLText("//txtWarehouseID","").glCInt();

				if	(warehouseID > 0)
				{
					try 
					{
						// With sub-warehouses, a product matches when the main warehouse in its
						// stock info has the chosen ID as MainParentID, or is itself the chosen
						// warehouse when MainParentID is null.
						withSubWarehouses = sParams.gsGetXMLText("//chkWithSubWarehouses","").gbCBool();
						
						//Hauptlager der Verscheidenen Geschäftsstellen
						if	(withSubWarehouses)
							clause = clause.gsClauseAnd("EXISTS(SELECT * FROM tdProductStockInfo psi INNER JOIN "+
									"tdWarehouses w ON psi.MainWarehouse=w.WarehouseID WHERE "+
									"psi.ProductID=tdProducts.ProductID AND "+
                                    "ISNULL(w.MainParentID,w.WarehouseID)="+warehouseID.ToString()+")");
						else
							clause = clause.gsClauseAnd("EXISTS(SELECT * FROM tdProductStockInfo WHERE "+
								"ProductID=tdProducts.ProductID AND MainWarehouse="+warehouseID.ToString()+")");
					}
					catch(Exception) 
					{
						withSubWarehouses=false;
					}
					
				}
			}
			catch(Exception) 
			{
				warehouseID = 0;
			}

			try 
			{
				mainSupplier = sParams.gsGetXMLText("//txtMainSupplier","").glCInt();

				if	(mainSupplier > 0)
					clause = clause.gsClauseAnd("tdProducts.MainSupplier="+mainSupplier.ToString());
			}
			catch(Exception) 
			{
				mainSupplier=0;
			}
			
			// Both bounds are inclusive and compared as product-number strings, not as numbers.
			if (!string.IsNullOrEmpty(productNumberFrom)) clause = clause.gsClauseAnd("tdProducts.ProductNumber>="+DataTools.gsStr2Sql(productNumberFrom));
			if (!string.IsNullOrEmpty(productNumberTo)) clause = clause.gsClauseAnd("tdProducts.ProductNumber<="+DataTools.gsStr2Sql(productNumberTo));
			clause = clause.gsClauseAnd("tdProducts.InActive=0");

            return clause;
        }

        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            // A parameter string that starts with <ReOrgItemList> already carries the token list,
            // so it is used as is and no filter is applied.
            if (sParams.StartsWith("<ReOrgItemList>"))
                sItemList = sParams.gsGetXMLText("//ReOrgItemList", "");
            else
                sItemList = gsGetItemList(oClientInfo, msGetClause(oClientInfo, sParams));
            
            return true;
        }

        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            return true;
        }

        /// <summary>
        /// sItemID must contain "_", since index 1 of the split is read; a token such as "12_0"
        /// becomes ProductID 12 and VariantID 0.
        /// </summary>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            DynamicObject oValuationParams = new DynamicObject();
            Valuation oValuation = new Valuation();
            Recordset rsDivisions = null;

            oValuationParams.set_Prop("ProductID", sItemID.Split('_')[0].glCInt());
            oValuationParams.set_Prop("VariantID", sItemID.Split('_')[1].glCInt());
            // All divisions are read without a filter before loading the valuation.
            rsDivisions = DataMethods.grsGetDBRecordset(oClientInfo, "DivisionID", "tdDivisions", "", "",
                                                        "", wfEnumDataSources.wfDataSourceData);

            oValuationParams.set_Prop("Add", true);
            oValuationParams.set_Prop("ChangeEK", true);
            oValuationParams.set_Prop("ChangeManufacturing", true);
            
            // If the valuation cannot be loaded, a translated error is recorded and no
            // recalculation is attempted.
            if (!oValuation.bSetValuation(oClientInfo, oValuationParams))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Artikeldaten konnten nicht geladen werden"));

                return false;
            }

            // Stops at the first division that fails, leaving earlier divisions already
            // recalculated. After the loop, division 0 is recalculated as the whole company and
            // reports the same message on failure.
            while (!rsDivisions.EOF)
            {
                if (!oValuation.gbRecalc(oClientInfo, rsDivisions[0].lValue, oValuationParams.get_lProp("VariantID",0)))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Artikel konnte nicht aktualisiert werden"));

                    return false;
                }
                rsDivisions.MoveNext();
            }
            
            //Gesamtfirma
            if (!oValuation.gbRecalc(oClientInfo, 0, oValuationParams.get_lProp("VariantID", 0)))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Artikel konnte nicht aktualisiert werden"));

                return false;
            }

            return true;
        }

        #endregion
    }
}
