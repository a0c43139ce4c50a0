/*
 * Saves one product from form XML. A non-empty record ID validates the changes and updates
 * tdProducts, while an empty one allocates a new ProductID and inserts a row. Both paths then
 * parse the new and original XML. If the new values contain a txtOrigProductID node, rows of the
 * source product are copied into many related tables, each table switched by a general property;
 * otherwise the product's unit and main-supplier rows are created if they are missing. A workflow
 * event is raised last. The static helpers find or check EAN numbers across products, variants,
 * units and unit variants, and mCopyRecordset copies child rows through XML and remaps their
 * variant IDs.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Workflow;
using dorrador.BusinessTasks.Base.Updates;
using dorrador.BusinessTasks.Stock.StockVariants;
using dorrador.BusinessTasks.Stock.StockLock;
using dorrador.Sys.Permissions;
using Extensions = dorrador.Sys.Data.Extensions;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.Updates.Products
{
	/// <summary>
	/// Has no fields, so all state travels through the ClientInfo and BaseUpdateInfo arguments of
	/// each call.
	/// </summary>
	public class ProductMain : IBaseUpdate
	{
		/// <summary>
		/// Returns true only at its very end; every failure returns false. Most failures also add a
		/// message to oClientInfo.oErrors, but the row-count checks on the main update or insert do
		/// not. The EAN checks add their own messages before false is returned.
		/// </summary>
		public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
		{
			string sqlText;
            string sMsg = "";
			string sqlCommand = "";
			string sqlInsert = "";
            string sqlInsertValues = "";
			string sStockUnit = "";
			// sqlText starts as the edited product's ID. The insert path overwrites it with the
			// newly allocated ID, and the copy and event code after the branch uses it as the
			// target product.
			sqlText = oUpdate.sRecordID;
			Recordset rs;
			bool bResult;
			XmlDocument xmlDocNew;
			XmlDocument xmlDocOrig;
			XmlNode xmlRevenueBaseNew;
			XmlNode xmlRevenueBaseOrig;
			XmlNode xmlOrigProductID;

			//Testen, ob die EAN-Kontrolle bei vorhandenen Artikeln aktiv ist
			bool bEANCheck = GeneralProperties.gbGetGeneralProperty(oClientInfo, "CheckEAN", false);

			// A non-empty record ID takes the update path; an empty one falls through to the
			// insert branch.
			if (Extensions.bIsNotNullOrEmpty(sqlText)) // Hier muss ein UPDATE gebaut werden
			{
				// Uniqueness is checked against the new values before any validation or write, so
				// a duplicate stops the save with nothing changed.
				if (!Entities.gbCheckUnique(oClientInfo, "Products", sqlText, oUpdate.sXmlNewValues, ref sMsg))
				{
					oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
					return false;
				}

                int lRecordID;
				// The numeric ID is needed so the EAN check can leave out this product's own
				// current EAN.
				lRecordID = DataTypeFunctions.glCInt(sqlText);

				//EAN-Check
				if (bEANCheck)
				{
					string sEANNumber = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtEANNumber");
					// Passing the current ID means the product's own row in tdProducts does not
					// count as a duplicate. gbCheckProductEAN has already added the error text, so
					// none is added here.
					if (!gbCheckProductEAN(oClientInfo, sEANNumber, lRecordID))
					{
						return false;
					}
				}

				// Rejects base-unit, product-type or product-number changes that clash with
				// existing data or permissions; sMsg carries the reason.
				if (!mbCheckUpdateValues(oClientInfo, oUpdate, ref sMsg))
                {
					oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }

				// Builds the SET part of the update from the difference between the original and
				// new values, guided by the table definition XML. The checks further down treat an
				// empty result as nothing to write to tdProducts.
				if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, oUpdate.sXmlOrigValues, oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/base/products/tableproducts.xml", ref sqlCommand, ref sMsg, true))
				{
					sMsg = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdProducts", sMsg);
					oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
					return false;
				}
				
				#region BaseUpdateProducts - UpdateMain
				
				// The before-event receives the update info and the query as "Qry". Whatever a
				// handler leaves in "Qry" replaces sqlCommand, so a handler can rewrite or empty
				// the update. A handler can also set "NoChangeFields" to stop the change stamp.
				var oParams = new DynamicObject();
				oParams.set_Prop("Update", oUpdate);
				oParams.set_Prop("Qry", sqlCommand);
				SysEvents.gbRaiseBeforeEventObject(oClientInfo, "BaseUpdateProducts", "UpdateMain", "", oParams);
				sqlCommand = oParams.get_sProp("Qry", "");
				bool bNoChangeFields = oParams.get_bProp("NoChangeFields", false);

				#endregion
				
                // ChangeDate and ChangeUser are added only when there is a SET clause and no
                // handler suppressed them. The record is then flagged for reload because stored
                // values changed.
                if (Extensions.bIsNotNullOrEmpty(sqlCommand) && bNoChangeFields == false)
				{
					sqlCommand += ", ChangeDate=" + DataTools.gsDateTime2Sql(System.DateTime.Now);
					sqlCommand += ", ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
					oUpdate.bReload = true;
				}
				
                if (Extensions.bIsNotNullOrEmpty(sqlCommand))
				{
					// The tdProducts update must hit exactly one row, or the save aborts. Products
					// with a web shop row also get their LastSearchCache cleared so cached search
					// data is rebuilt.
					if (DataMethods2.glDBUpdate(oClientInfo, "tdProducts", sqlCommand, "ProductID=" + DataTypeFunctions.glCInt(sqlText).ToString()) != 1) return false;
                    if (DataMethods.gbDBExists(oClientInfo, "1", "tdWebShopProducts", "ProductID=" + DataTypeFunctions.glCInt(sqlText).ToString()))
                        DataMethods2.glDBUpdate(oClientInfo, "tdWebShopProducts", "LastSearchCache = NULL", "ProductID=" + DataTypeFunctions.glCInt(sqlText).ToString());
				}
				// Runs on every update, even when no fields changed. If any dimension of the
				// product belongs to a dimension type with IsSerialNumber = -1, BaseDecimals is
				// forced to 0.
				bResult = DataMethods.gbDBExists(oClientInfo, "IsSerialNumber", "tdProductDimensions Inner join tdDimensions on tdProductDimensions.DimensionID=tdDimensions.DimensionID inner join tdDimensionTypes ON tdDimensions.DimensionType=tdDimensionTypes.DimensionTypeID", "IsSerialNumber = -1 AND ProductID = " + DataTypeFunctions.glCInt(sqlText).ToString());
				if (bResult)
				{
					if (DataMethods2.glDBUpdate(oClientInfo, "tdProducts", "BaseDecimals=0", "ProductID=" + DataTypeFunctions.glCInt(sqlText).ToString()) != 1) return false;
				}

				// Basiseinheit in Stücklisten übernehmen, wenn geändert wurde
                string sBaseUnitNew;
                string sBaseUnitOrig;
                // Base units are compared as raw strings from the two XML documents. A change is
                // copied onto this product's tdComponents rows.
                sBaseUnitOrig = XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboBaseUnit");
                sBaseUnitNew = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboBaseUnit");
				if (sBaseUnitOrig != sBaseUnitNew) DataMethods2.glDBUpdate(oClientInfo, "tdComponents", "BaseUnit=" + DataTools.gsStr2Sql(sBaseUnitNew), "ProductID=" + DataTypeFunctions.glCInt(sqlText).ToString());

				// Anzahl Nachkommastellen in Stücklisten übernehmen, wenn geändert wurde
                int lBaseDecOrig;
                int lBaseDecNew;
                // A change in decimal places is pushed into component positions and PPS order
                // positions, limited to position types whose StockCheck is non-zero, and into
                // tdPPSOrders by ProductID.
                lBaseDecOrig = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboBaseDecimals"));
                lBaseDecNew = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboBaseDecimals"));
				if (lBaseDecOrig != lBaseDecNew)
				{
					DataMethods2.glDBUpdate(oClientInfo, "tdComponentPos", "BaseDecimals=" + lBaseDecNew.ToString(), "ComponentPosTypeID IN (SELECT ComponentPosTypeID FROM tdComponentPosTypes WHERE StockCheck<>0) AND ReferenceKeyID=" + DataTypeFunctions.glCInt(sqlText).ToString());
					// Anzahl Nachkommastellen in PPS-Aufträgen anpassen

					DataMethods2.glDBUpdate(oClientInfo, "tdPPSOrders", "BaseDecimals=" + lBaseDecNew.ToString(), "ProductID=" + DataTypeFunctions.glCInt(sqlText).ToString());
					DataMethods2.glDBUpdate(oClientInfo, "tdPPSOrderPositions", "BaseDecimals=" + lBaseDecNew.ToString(), "ComponentPosTypeID IN (SELECT ComponentPosTypeID FROM tdComponentPosTypes WHERE StockCheck<>0) AND ReferenceKeyID=" + DataTypeFunctions.glCInt(sqlText).ToString());
				}
				
				// The description row in the internal language (default "D") takes Name1 and Name2
				// from tdProducts, so the two stay in step after every update.
				string sDefaultLanguage = GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage", "D");
				sqlCommand = "UPDATE tdProductDesc SET Name1=tdProducts.Name1, Name2=tdProducts.Name2  FROM tdProducts INNER JOIN tdProductDesc ON tdProducts.ProductID=tdProductDesc.ProductID " +
							 "WHERE(tdProductDesc.ProductID = " + DataTypeFunctions.glCInt(sqlText).ToString() + ") AND tdProductDesc.Language=" + DataTools.gsStr2Sql(sDefaultLanguage);
				DataMethods2.glDBExecute(oClientInfo, sqlCommand);
            }
            else // Hier muss ein INSERT gebaut werden
			{
				//EAN-Check
				if (bEANCheck)
				{
					string sEANNumber = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtEANNumber");
					// An empty EAN skips the check entirely on insert.
					if (!string.IsNullOrEmpty(sEANNumber))
					{
						// When copying with ProductCopyNoEANNumber set, an EAN equal to the
						// source's is not checked. The copy code later clears that EAN, so it does
						// not remain a duplicate. Example: source and form both hold the same EAN,
						// the check is skipped, and the new row's EANNumber is set to NULL after
						// the insert.
						string sOrigProductID = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "//txtOrigProductID");
						if (Extensions.bIsNotNullOrEmpty(sOrigProductID) && GeneralProperties.gbGetGeneralProperty(oClientInfo, "ProductCopyNoEANNumber", false))
						{
							string sOrigEANNumber = DataMethods.gsGetDBValue(oClientInfo, "EANNumber", "tdProducts", "ProductID=" + DataTypeFunctions.glCInt(sOrigProductID).ToString());
							if (sOrigEANNumber != sEANNumber)
							{
								// ID 0 leaves no product out of the tdProducts comparison, because
								// the new product has no ID yet.
								if (!gbCheckProductEAN(oClientInfo, sEANNumber, 0))
								{
									return false;
								}
							}
						}
						else
						{
							if (!gbCheckProductEAN(oClientInfo, sEANNumber, 0))
							{
								return false;
							}
						}
					}
				}

				// Produces the column list and the value list separately so more columns can be
				// appended before the INSERT is assembled.
				if (!TableDefFunctions.gbBuildInsertExpression(oClientInfo, oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/base/products/tableproducts.xml", ref sqlInsert, ref sqlInsertValues, ref sMsg, true))
                {
					sMsg = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdProducts", sMsg);
					oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
					return false;
				}

				//Artikel kann optional nur von Divisions-AEs bearbeitet / gesehen werden.
				//Achtung: Wenn DivisionDependency gesetzt wird, dann fehlt dem Artikel die
				//Standardgruppe All, was unsichtbar machen in Formularen etc. bedeutet!
				if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "CreateProductsWithDivisionDependency", false) && !EditionTools.bKaufmann(oClientInfo))
				{
					// InStr is 1-based and returns 0 when the text is absent, so
					// DivisionDependency = -1 is added only when the form did not supply that
					// column itself.
					if (StringFunctions.InStr(1, sqlInsert, "DivisionDependency") == 0)
					{
						sqlInsert += ",DivisionDependency";
						sqlInsertValues += ",-1";
					}
				}

				if (Extensions.bIsNotNullOrEmpty(sqlInsert))
                {
					// Creation date and user are filled only when the form values did not already
					// include them.
					if (StringFunctions.InStr(1, sqlInsert, "CreationDate") == 0) //Erstelldatum wird gesetzt sofern noch kein Erstelldatum vorhanden ist.
					{
						sqlInsert += ",CreationDate";
						sqlInsertValues += "," + DataTools.gsDateTime2Sql(System.DateTime.Now);
                    }
					if (StringFunctions.InStr(1, sqlInsert, "CreationUser") == 0) //Ersteller wird gesetzt sofern noch kein Ersteller vorhanden ist.
					{
						sqlInsert += ",CreationUser";
						sqlInsertValues += "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
					}
					// Reload is requested because the stored row will gain values the form did not
					// send.
					oUpdate.bReload = true;
                }
                if (Extensions.bIsNotNullOrEmpty(sqlInsert))
                {
                    // The new ProductID is allocated before the uniqueness check, which is then
                    // run against that ID.
                    sqlText = DataTypeFunctions.gsCStr(RecordID.glGetNextRecordID(oClientInfo, "tdProducts"));
					if (!Entities.gbCheckUnique(oClientInfo, "Products", sqlText, oUpdate.sXmlNewValues, ref sMsg))
					{
						oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
						return false;
					}
                    // For a copy with a source ID, GetsDiscount and GetsCommission default to 0
                    // unless the form supplied them. The Contains test is case-sensitive.
                    if (Extensions.bIsNotNullOrEmpty(oUpdate.sCopySourceID))
                    {
                        if(!sqlInsert.Contains("GetsDiscount"))
                        {
                            sqlInsert += ",GetsDiscount";
                            sqlInsertValues += ",0";
                        }
                        if(!sqlInsert.Contains("GetsCommission"))
                        {
                            sqlInsert += ",GetsCommission";
                            sqlInsertValues += ",0";
                        }
                    }
                    // ProductID is written first, ahead of the form's columns. Example: with
                    // sqlInsert "Name1,CreationDate" and ID 42, the SQL becomes INSERT INTO
                    // tdProducts(ProductID,Name1,CreationDate)VALUES (42,...).
                    sqlCommand = "INSERT INTO tdProducts(ProductID," +
									sqlInsert +
									")VALUES (" +
									sqlText + "," + 
									sqlInsertValues +
									")";
					// sNewRecordID is set only when exactly one row was inserted; any other count
					// aborts the save.
					if (DataMethods2.glDBExecute(oClientInfo, sqlCommand) == 1) oUpdate.sNewRecordID = sqlText; else return false;
                }
            }

			// Both documents must parse. Each failure gets its own numbered message, so the log
			// shows which XML was bad.
			xmlDocNew = new XmlDocument();
			xmlDocOrig = new XmlDocument();
			if (!xmlDocNew.loadXML(oUpdate.sXmlNewValues))
			{
				sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten (ProductMain-1) !");
				oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return false;
			}
			else if (!xmlDocOrig.loadXML(oUpdate.sXmlOrigValues))
			{
				sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten (ProductMain-2)!");
				oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return false;
			}
			else
			{
				// A change of revenue base requests a reload, but only when both documents contain
				// the node.
				xmlRevenueBaseNew = xmlDocNew.selectSingleNode("//cboRevenueBase");
				xmlRevenueBaseOrig = xmlDocOrig.selectSingleNode("//cboRevenueBase");
				if (xmlRevenueBaseNew != null && xmlRevenueBaseOrig != null)
				{
					if (xmlRevenueBaseNew.text != xmlRevenueBaseOrig.text)
						oUpdate.bReload = true;
				}

				// Artikel kopieren

				xmlOrigProductID = xmlDocNew.selectSingleNode("//txtOrigProductID");
				// The presence of the node, not the branch taken above, selects the copy path. It
				// therefore also runs on an update whose form carries txtOrigProductID.
				if (xmlOrigProductID != null)
                {
					// lRecordID is the target product (new or edited), and lSourceRecordID is the
					// product being copied from.
					int lRecordID = DataTypeFunctions.glCInt(sqlText);
					int lSourceRecordID = DataTypeFunctions.glCInt(xmlOrigProductID.text);

					//Produktdokumente kopieren
					if (DataMethods.gbDBExists(oClientInfo, "1", "tdWebshopProducts", "ProductID=" + lSourceRecordID.ToString()))
					{
						// Documents are copied only when the source has a tdWebshopProducts row.
						// Each document row becomes a new row under the target ID.
						Recordset rSource = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWebShopProductDocuments", "ProductID=" + lSourceRecordID.ToString(), "", "");
						while (!rSource.EOF)
						{
							DynamicObject dProductDocumentNew = new DynamicObject();
							string sqlInsertField = string.Empty;
                            string sqlInsertValue = string.Empty;

							// alle Felder in diesem Recordset in ein neues Objekt laden
							DynamicObjectTools.gbInit(dProductDocumentNew, rSource);
							// und Expression zum Kopieren des Produktdokuments bauen
							DynamicObjectTools.gbBuildInsertExpression(oClientInfo, dProductDocumentNew, rSource, "ProductID", ref sqlInsertField, ref sqlInsertValue);
							// The insert expression was built without ProductID, so the target ID
							// is appended here in its place.
							sqlInsertField += ",ProductID";
							sqlInsertValue += "," + lRecordID.ToString();
							DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWebShopProductDocuments (" + sqlInsertField + ") VALUES (" + sqlInsertValue +")");
							rSource.MoveNext();
						}
					}

					// These properties are "No…" switches, so their default of false means prices
					// are copied.
					bool bCopySalesPrices = !GeneralProperties.gbGetGeneralProperty(oClientInfo, "ProductCopyNoSalesPrices", false);
                    bool bCopyCalculatedPurchasePrices = !GeneralProperties.gbGetGeneralProperty(oClientInfo, "ProductCopyNoCalculatedPurchasePrices", false);
					
					// Dimensions and combinations are always copied; most later tables are copied
					// only when their "ProductCopyNo…" property is off.
					mCopyRecordset(oClientInfo, "tdProductDimensions", "ProductID", "", lRecordID, lSourceRecordID, "");

					mCopyRecordset(oClientInfo, "tdProductCombinations", "MainProductID", "", lRecordID, lSourceRecordID, "");
					if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "ProductCopyNoCostTypes", false)) mCopyRecordset(oClientInfo, "tdProductCostTypes", "ProductID", "ProductCostID", lRecordID, lSourceRecordID, "");

					if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "ProductCopyNoCustomers", false))
					{
						mCopyRecordset(oClientInfo, "tdProductCustomers", "ProductID", "", lRecordID, lSourceRecordID, "");
						// Price and discount rows pass "VariantID" so their variant references are
						// remapped to the target product's variants.
						if (bCopySalesPrices) mCopyRecordset(oClientInfo, "tdProductCustomerPrices", "ProductID", "PriceID", lRecordID, lSourceRecordID, "", "", "VariantID");
						if (bCopySalesPrices) mCopyRecordset(oClientInfo, "tdProductCustomerDiscounts", "ProductID", "DiscountID", lRecordID, lSourceRecordID, "", "", "VariantID");
					}
					if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "ProductCopyNoProductCatalogProducts", false))
					{
						mCopyRecordset(oClientInfo, "tdProductCatalogProducts", "ProductID", "", lRecordID, lSourceRecordID, "");
					}
					// Descriptions in the internal language and translated descriptions are
					// switched by separate properties through the [Language] filter.
					string sCurrentLanguage = GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage", "D");
					if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "ProductCopyNoAdditionalText", false)) mCopyRecordset(oClientInfo, "tdProductDesc", "ProductID", "", lRecordID, lSourceRecordID, " AND [Language]=" + DataTools.gsStr2Sql(sCurrentLanguage));
					if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "ProductCopyNoAdditionalTextTranslated", false)) mCopyRecordset(oClientInfo, "tdProductDesc", "ProductID", "", lRecordID, lSourceRecordID, " AND [Language]<>" + DataTools.gsStr2Sql(sCurrentLanguage));
					if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "ProductCopyNoSuppliers", false))
					{
						mCopyRecordset(oClientInfo, "tdProductSuppliers", "ProductID", "", lRecordID, lSourceRecordID, "");
						mCopyRecordset(oClientInfo, "tdProductSupplierPrices", "ProductID", "PriceID", lRecordID, lSourceRecordID, "", "", "VariantID");
						mCopyRecordset(oClientInfo, "tdProductSupplierDiscounts", "ProductID", "DiscountID", lRecordID, lSourceRecordID, "", "", "VariantID");
					}
					else
					{
						// When suppliers are not copied, MainSupplier is cleared only if it still
						// equals the source's value. A supplier chosen in the form is kept.
						int lMainSupplierOrig;
						int lMainSupplierNew;
						lMainSupplierOrig = DataMethods.glGetDBValue(oClientInfo, "MainSupplier", "tdProducts", "ProductID=" + lSourceRecordID.ToString());
						lMainSupplierNew = DataMethods.glGetDBValue(oClientInfo, "MainSupplier", "tdProducts", "ProductID=" + lRecordID.ToString());
						if(lMainSupplierOrig == lMainSupplierNew) DataMethods2.glDBUpdate(oClientInfo, "tdProducts", "MainSupplier=NULL", "ProductID=" + lRecordID.ToString());
					}
					bool bCopyProductUnits;
					bCopyProductUnits = !GeneralProperties.gbGetGeneralProperty(oClientInfo, "ProductCopyNoProductUnits", false);
					if (bCopyProductUnits)
					{
						mCopyRecordset(oClientInfo, "tdProductUnits", "ProductID", "", lRecordID, lSourceRecordID, "");
					}
					if(bCopySalesPrices)
					{
						mCopyRecordset(oClientInfo, "tdPriceListProducts", "ProductID", "PriceID", lRecordID, lSourceRecordID, "", "", "VariantID");
						mCopyRecordset(oClientInfo, "tdDiscountListProducts", "ProductID", "DiscountID", lRecordID, lSourceRecordID, "", "", "VariantID");
					}
					// Attribute values are keyed by RecordID and limited to EntityID=2000.
					if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "ProductCopyNoAttributes", false)) mCopyRecordset(oClientInfo, "tdAttributeValues", "RecordID", "", lRecordID, lSourceRecordID, " AND EntityID=2000 ");
					mCopyRecordset(oClientInfo, "tdProductTaxes", "ProductID", "", lRecordID, lSourceRecordID, "");
					if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "ProductCopyNoProducts", false)) mCopyRecordset(oClientInfo, "tdProductProducts", "MainProductID", "", lRecordID, lSourceRecordID, "");
					if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "ProductCopyNoBudget", false))
					{
						mCopyRecordset(oClientInfo, "tdBudgetSalesProducts", "ProductID", "", lRecordID, lSourceRecordID, "");
						mCopyRecordset(oClientInfo, "tdBudgetPurchaseProducts", "ProductID", "", lRecordID, lSourceRecordID, "");
					}
					if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "ProductCopyNoDocuments", false)) mCopyRecordset(oClientInfo, "tdDocumentReferences", "ReferenceID", "", lRecordID, lSourceRecordID, " AND TypeID=2");
					// Clears the copied EAN when it is still the source's, matching the skipped
					// EAN check in the insert branch.
					if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "ProductCopyNoEANNumber", false))
					{
						string sOrigEANNumber = DataMethods.gsGetDBValue(oClientInfo, "EANNumber", "tdProducts", "ProductID=" + lSourceRecordID.ToString());
						string sNewEANNumber = DataMethods.gsGetDBValue(oClientInfo, "EANNumber", "tdProducts", "ProductID=" + lRecordID.ToString());
						if(sOrigEANNumber == sNewEANNumber) DataMethods2.glDBUpdate(oClientInfo, "tdProducts", "EANNUmber=NULL", "ProductID=" + lRecordID.ToString());
					}
					string sProductStockInfoFields;
					
					if (bCopyCalculatedPurchasePrices)
					{
						// Without copying calculated purchase prices, only the keys and main
						// warehouse of each stock info row are carried over.
						sProductStockInfoFields = "ProductID,DivisionNr,CalcPurchasePrice,CalcPurchasePrice2,MainWarehouse,VariantID";
					}
					else
					{
						sProductStockInfoFields = "ProductID,DivisionNr,MainWarehouse,VariantID";
					}

					// Stock info rows keep their variant reference through remapping to the target
					// product's variants.
					mCopyRecordset(oClientInfo, "tdProductStockInfo", "ProductID", "", lRecordID, lSourceRecordID, "", sProductStockInfoFields, "VariantID");

					// sqlInsert and sqlInsertValues are reused here as a SET clause and a WHERE
					// clause. The new product starts with Stock=0 and inherits the source's unit,
					// division, withdrawal and lock settings, but only when the source row is
					// found.
					sqlInsert = "Stock=0";
					sqlInsertValues = "ProductID= " + lSourceRecordID.ToString();
					rs = DataMethods.grsGetDBRecordset(oClientInfo, "StockUnit,DivisionDependency,StockWithDrawalType,StockWithDrawalProcedure,AllowNegative,LockTypes", "tdProducts", "ProductID= " + lSourceRecordID.ToString());
					if (!rs.EOF)
					{
						sqlInsert += ",StockUnit=" + DataTools.gsStr2Sql(rs.get_Item("StockUnit").sValue);
						sqlInsert += ",DivisionDependency=" + rs.get_Item("DivisionDependency").lValue.ToString();
						sqlInsert += ",StockWithDrawalType=" + rs.get_Item("StockWithDrawalType").lValue.ToString();
						sqlInsert += ",StockWithDrawalProcedure=" + rs.get_Item("StockWithDrawalProcedure").lValue.ToString();
						sqlInsert += ",AllowNegative=" + rs.get_Item("AllowNegative").lValue.ToString();
						sqlInsert += ",LockTypes=" + rs.get_Item("LockTypes").lValue.ToString();
						sqlInsertValues = "ProductID= " + lRecordID.ToString();
						DataMethods2.glDBUpdate(oClientInfo, "tdProducts", sqlInsert, sqlInsertValues);
						// A non-zero LockTypes with a non-empty MovementExclusion places a lock on
						// the new product, using its product number as both range start and end. A
						// result of 0 from glSetLock aborts the save.
						if (rs.get_Item("LockTypes").lValue != 0)
						{
							string sExclusion = DataMethods.gsGetDBValue(oClientInfo, "MovementExclusion", "tdProductLockTypes", "LockID=" + rs.get_Item("LockTypes").lValue.ToString());
							if (Extensions.bIsNotNullOrEmpty(sExclusion))
							{
								string sProductNumber = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + lRecordID.ToString());
								if (StockLock.glSetLock(oClientInfo, lRecordID, "Products", sExclusion, 0, sProductNumber, sProductNumber, "*") == 0)
								{
									sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler beim Setzen der Artikelsperre");
									oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
									return false;
								}
							}
						}
                    }

					sStockUnit = "";
					// RevenueBase 5 or 8 chooses which price column becomes ValuationPrice in
					// every stock info row of the target. Other values leave it unchanged.
					// Example: 8 gives "ValuationPrice = CalcPurchasePrice2" for that ProductID.
					switch (DataMethods.glGetDBValue(oClientInfo, "RevenueBase", "tdProducts", "ProductID=" + lRecordID.ToString()))
					{
						case 5:
							sStockUnit = "CalcPurchasePrice";
							break;
						case 8:
							sStockUnit = "CalcPurchasePrice2";
							break;
					}
					if (Extensions.bIsNotNullOrEmpty(sStockUnit))
					{
						sqlInsert = "ValuationPrice = " + sStockUnit;
						sqlInsertValues = "ProductID= " + lRecordID.ToString();
						DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", sqlInsert, sqlInsertValues);
					}
					// Weil im DB-Feld ValuationPrice von den Uraltbeständen sporadisch 0 drinstehen hat,
					// soll beim kopieren des Artikels immer sicherheitshalber der korrekte Wert reingeschrieben werden,
					// OHNE DASS ERST WIEDER EIN UPDATE AUF DEN STANDARD-STAMMDATEN-BESTAND ERFOLGEN MUSS
					sqlInsert = "ValuationPrice=ISNULL(psi.ValuationPrice,0)" +
								"FROM tdProducts p " +
								"LEFT JOIN tdProductStockInfo psi ON p.ProductID = psi.ProductID " +
								"AND psi.DivisionNr = 0 " +
								"AND psi.VariantID = 0";
					// Copies ValuationPrice from the stock info row with DivisionNr 0 and
					// VariantID 0 into tdProducts. The LEFT JOIN with ISNULL writes 0 when that
					// row is missing. The $1$ placeholder becomes the target ID.
					sqlInsertValues = "p.ProductID=$1$";
					sqlInsert = StringFunctions.Replace(sqlInsert, "$1$", lRecordID, true);
					sqlInsertValues = StringFunctions.Replace(sqlInsertValues, "$1$", lRecordID, true);
					// Exactly one tdProducts row must be updated, or the copy aborts with a
					// translated message.
					if (DataMethods2.glDBUpdate(oClientInfo, "tdProducts", sqlInsert, sqlInsertValues) != 1)
					{
						sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler beim Übertragen des Internen Wertes 2 - Datansatz kopieren!");
						oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
						return false;
					}
					//MemoText des Originalartikels übernehmen
					if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "ProductCopyNoMemoText", false))
					{
						// Memo text goes through gbUpdateMemo instead of a plain update statement.
						string sMemoText = DataMethods.gsGetDBValue(oClientInfo, "MemoText", "tdProducts", "ProductID=" + lSourceRecordID.ToString());
						DataMethods2.gbUpdateMemo(oClientInfo, "tdProducts", "MemoText", sMemoText, "ProductID=" + DataTypeFunctions.glCInt(sqlText).ToString());
					}
					
					// The copied tdProductDesc rows carry the source's names, so they are synced
					// again with the target's Name1 and Name2.
					sqlCommand = "UPDATE tdProductDesc SET Name1=tdProducts.Name1, Name2=tdProducts.Name2  FROM tdProducts INNER JOIN tdProductDesc ON tdProducts.ProductID=tdProductDesc.ProductID " +
					             "WHERE(tdProductDesc.ProductID = " + DataTypeFunctions.glCInt(sqlText).ToString() + ") AND tdProductDesc.Language=" + DataTools.gsStr2Sql(sCurrentLanguage);
					DataMethods2.glDBExecute(oClientInfo, sqlCommand);
					
					#region BaseUpdateProductsMain - CopyProduct
					
					// The after-event is the last step of the copy path and receives both product
					// IDs.
					var oParams = new DynamicObject();
					oParams.set_Prop("ProductIDOrig", lSourceRecordID);
					oParams.set_Prop("ProductIDNew", lRecordID);
					SysEvents.gbRaiseAfterEventObject(oClientInfo, "BaseUpdateProductsMain", "CopyProduct", "", oParams);

					#endregion
				}
                else
                {
					// Mengeneinheiten-Konversion Prüfen / Korrigieren.
					rs = DataMethods.grsGetDBRecordset(oClientInfo, "SalesUnit,SalesPriceUnit,ProductID,BaseUnit,BaseDecimals,MainSupplier,StockUnit,ProductionUnit,ConsumptionUnit", "tdProducts", "ProductID=" + DataTypeFunctions.glCInt(sqlText).ToString());
					// Each of the five unit columns gets a tdProductUnits row if it is missing.
					// Units that are empty or equal to the base unit are skipped inside
					// mbCheckProductUnit.
					mbCheckProductUnit(oClientInfo, rs, rs.get_Fields("SalesUnit").sValue);
					mbCheckProductUnit(oClientInfo, rs, rs.get_Fields("SalesPriceUnit").sValue);
					mbCheckProductUnit(oClientInfo, rs, rs.get_Fields("StockUnit").sValue);
					mbCheckProductUnit(oClientInfo, rs, rs.get_Fields("ProductionUnit").sValue);
					mbCheckProductUnit(oClientInfo, rs, rs.get_Fields("ConsumptionUnit").sValue);
					// A main supplier that is set gets a tdProductSuppliers row if one does not
					// exist yet.
					if (!DataTypeFunctions.IsDBNull(rs.get_Fields("MainSupplier").Value)) mbCheckMainSupplier(oClientInfo, DataTypeFunctions.glCInt(sqlText), rs.get_Fields("MainSupplier").lValue);
					rs.Close();
				}
                // RecordID first holds the incoming ID. For inserts it is replaced with the new ID
                // before event 300; updates raise event 350 with the old group and state added.
                var oParamEvt = new DynamicObject();
				oParamEvt.set_Prop("EntityName", "Products");
				oParamEvt.set_Prop("RecordID", oUpdate.sRecordID);
				oParamEvt.set_Prop("ProductGroup",  XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboProductGroup"));
				oParamEvt.set_Prop("ProductState",  DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboProductState")));
				oParamEvt.set_Prop("ManufacturerID",  DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtManufacturerID")));
				
			    if (Extensions.bIsNullOrEmpty(oUpdate.sRecordID))
				{
					oParamEvt.set_Prop("RecordID",  oUpdate.sNewRecordID);
				    WorkflowEvents.gbRaiseWorkflowEvent(oClientInfo, 300, oParamEvt);
	
				}
				else 
				{
					oParamEvt.set_Prop("ProductGroupOld",  XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboProductGroup"));
					oParamEvt.set_Prop("ProductStateOld",  DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboProductState")));

				    WorkflowEvents.gbRaiseWorkflowEvent(oClientInfo, 350, oParamEvt);
				}
				
			    // The only path that returns true.
			    return true;
            }
		}

		/// <summary>
		/// Sucht den passenden Artikel per EAN-Nummer und gibt dessen Artikel-ID zurück. Wird kein Datensatz gefunden, gibt die Funktion 0 zurück.
        /// Die Suche erfolgt in folgender hiearchischer Reihenfolge:
        /// 1. Artikel - EANNumber
        /// 2. Artikelvarianten - EANNumber
		/// 3. Mengeneinheiten - EANNumber
		/// 4. Mengeneinheiten-Varianten - EANNumber
		///  - der zuerst gefundene Wert wird geliefert
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="sEANNumber"></param>
		/// <returns></returns>
		public static int glGetProductIdFromEANNumber(ClientInfo oClientInfo, string sEANNumber)
		{
			// An empty EAN returns 0 without any query.
			if (string.IsNullOrEmpty(sEANNumber))
			{
				return 0;
			}
			// The one parameter object is reused by all four lookups.
			QueryParams queryParams = new QueryParams("EANNumber", sEANNumber);

			//Artikel suchen
			int lProductID = DataMethods.glGetDBValuePQ(oClientInfo, "ProductID", "tdProducts", "EANNumber=@EANNumber", queryParams);

			// Each table is searched only when the previous search returned 0, so the first hit
			// wins. Unlike gGetProductFromEANNumber, inactive products are not filtered out here.
			if (lProductID == 0)
			{
				//Varianten suchen
				lProductID = DataMethods.glGetDBValuePQ(oClientInfo, "ProductID", "tdProductVariants", "EANNumber=@EANNumber", queryParams);

				if (lProductID == 0)
				{
					//Mengeneinheiten suchen
					lProductID = DataMethods.glGetDBValuePQ(oClientInfo, "ProductID", "tdProductUnits", "UnitEANNumber=@EANNumber", queryParams);

					if (lProductID == 0)
					{
						//Varianten-Einheiten suchen
						lProductID = DataMethods.glGetDBValuePQ(oClientInfo, "ProductID", "tdProductUnitVariants", "UnitEANNumber=@EANNumber", queryParams);
					}
				}
			}

			return lProductID;
		}


		/// <summary>
		/// Sucht den passenden Artikel per EAN-Nummer und gibt dessen Artikel- und Varianten-ID zurück. Wird kein Datensatz gefunden, gibt die Funktion 0 zurück.
        /// Die Suche erfolgt in folgender hiearchischer Reihenfolge:
        /// 1. Artikel - EANNumber
        /// 2. Artikelvarianten - EANNumber
		/// 3. Mengeneinheiten - EANNumber
		/// 4. Mengeneinheiten-Varianten - EANNumber
		///  - der zuerst gefundene Wert wird geliefert
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="sEANNumber"></param>
		/// <returns></returns>

		public static void gGetProductFromEANNumber(ClientInfo oClientInfo, string sEANNumber, ref int lProductID, ref int lVariantID)
		{
			// An empty EAN returns at once and leaves both ref values as the caller passed them.
			if (string.IsNullOrEmpty(sEANNumber))
			{
				return;
			}
			QueryParams queryParams = new QueryParams("EANNumber", sEANNumber);

			//Artikelvarianten suchen
			lVariantID = DataMethods.glGetDBValuePQ(oClientInfo, "pv.VariantID", "tdProductVariants pv INNER JOIN tdProducts p ON pv.ProductID=p.ProductID AND p.InActive=0", "pv.EANNumber=@EANNumber", queryParams);
			// Variants are searched first, and only under active products. On a hit, a second
			// query with the same filter fetches the product ID.
			if (lVariantID != 0)
			{
				//Artikel zur Variante holen
				lProductID = DataMethods.glGetDBValuePQ(oClientInfo, "pv.ProductID", "tdProductVariants pv INNER JOIN tdProducts p ON pv.ProductID=p.ProductID AND p.InActive=0", "pv.EANNumber=@EANNumber", queryParams);
			}
			
			// The fallbacks run only while lProductID is 0, so a non-zero value passed in by the
			// caller skips them. lVariantID has already been overwritten by the first query.
			if (lProductID == 0)
			{

				//Artikel suchen
				lProductID = DataMethods.glGetDBValuePQ(oClientInfo, "ProductID", "tdProducts", "InActive=0 AND EANNumber=@EANNumber", queryParams);

				if (lProductID == 0)
				{
					//Mengeneinheiten suchen
					lProductID = DataMethods.glGetDBValuePQ(oClientInfo, "pu.ProductID", "tdProductUnits pu INNER JOIN tdProducts p ON pu.ProductID=p.ProductID AND p.InActive=0", "pu.UnitEANNumber=@EANNumber", queryParams);

					if (lProductID == 0)
					{
						//Varianten-Einheiten suchen
						lProductID = DataMethods.glGetDBValuePQ(oClientInfo, "puv.ProductID", "tdProductUnitVariants puv INNER JOIN tdProducts p ON puv.ProductID=p.ProductID AND p.InActive=0", "puv.UnitEANNumber=@EANNumber", queryParams);
						// A unit-variant hit also sets the variant ID. Plain unit and product hits
						// leave it as the variant query set it.
						if (lProductID != 0)
						{
							lVariantID = DataMethods.glGetDBValuePQ(oClientInfo, "puv.VariantID", "tdProductUnitVariants puv INNER JOIN tdProducts p ON puv.ProductID=p.ProductID AND p.InActive=0", "puv.UnitEANNumber=@EANNumber", queryParams);
						}
					}
				}
			}
		}


		/// <summary>
		/// Prüft, ob eine EAN-Nummer bereits einmal vergeben ist. Wir mit der Artikel-ID des Aktuellen Datensatzes gerufen wird der aktuelle Artikel ausgeschlossen.
        /// die Funktion gibt false zurück wenn eine Nummer bereits vergeben ist, sonst true.
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="sEANNumber"></param>
		/// <param name="lProductID"></param>
		/// <returns></returns>
		public static bool gbCheckProductEAN(ClientInfo oClientInfo, string sEANNumber, int lProductID)
		{
			// An empty EAN counts as no conflict.
			if (string.IsNullOrEmpty(sEANNumber))
			{
				return true;
			}
			// Variants, units and unit variants are checked with no exclusion, so any use of the
			// EAN there fails. Only the tdProducts check leaves out lProductID.
			QueryParams queryParams = new QueryParams("EANNumber", sEANNumber);

			//Variantenartikel suchen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "VariantID", "tdProductVariants", "EANNumber=@EANNumber", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben (Varianten)").Replace("$1", sEANNumber));
				return false;
			}

			//Mengeneinheiten suchen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "ProductID", "tdProductUnits", "UnitEANNumber=@EANNumber", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben (Mengeneinheiten)").Replace("$1", sEANNumber));
				return false;
			}

			//Varianten-Einheiten suchen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "VariantID", "tdProductUnitVariants", "UnitEANNumber=@EANNumber", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben (Mengeneinheiten-Varianten)").Replace("$1", sEANNumber));
				return false;
			}

			// The ProductID parameter is added only now because the earlier queries do not refer
			// to it. With lProductID 0, any product carrying the EAN conflicts.
			queryParams.AddParamInt("ProductID", lProductID);
			
			//Artikel suchen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "ProductID", "tdProducts", "EANNumber=@EANNumber AND ProductID<>@ProductID", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben").Replace("$1", sEANNumber));
				return false;
			}
			
			//Alles gut, folglich true
			return true;
		}


		/// <summary>
		/// Prüft, ob eine EAN-Nummer bereits 2x für eine Variante/EInheit vergeben ist. Wir mit der Artikel- und Varianten-ID des Aktuellen Datensatzes gerufen wird der alktuelle Artikel ausgeschlossen.
        /// die Funktion gibt false zurück wenn eine Nummer bereits vergeben ist, sonst true.
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="sEANNumber"></param>
		/// <param name="lProductID"></param>
		/// <param name="lVariantID"></param>
		/// <returns></returns>
		/// <param name="sUnit"></param>
		public static bool gbCheckProductUnitVariantEAN(ClientInfo oClientInfo, string sEANNumber, int lProductID, int lVariantID, string sUnit)
		{
			// An empty EAN or unit counts as no conflict.
			if (string.IsNullOrEmpty(sEANNumber) || string.IsNullOrEmpty(sUnit))
			{
				return true;
			}

			// Products, variants and units fail on any use of the EAN. Unit variants are then
			// tested three times, each time leaving out one key column.
			QueryParams queryParams = new QueryParams("EANNumber", sEANNumber);

			//Artikel suchen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "ProductID", "tdProducts", "EANNumber=@EANNumber", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben").Replace("$1", sEANNumber));
				return false;
			}

			//Variantenartikel suchen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "VariantID", "tdProductVariants", "EANNumber=@EANNumber", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben (Varianten)").Replace("$1", sEANNumber));
				return false;
			}

			//Mengeneinheiten suchen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "ProductID", "tdProductUnits", "UnitEANNumber=@EANNumber", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben (Mengeneinheiten)").Replace("$1", sEANNumber));
				return false;
			}

			// Parameters build up in queryParams; each later query uses the new one plus
			// EANNumber. Example: a row with the same product but another variant passes this test
			// and fails the VariantID test. Only rows matching product, variant and unit pass all
			// three.
			queryParams.AddParamInt("ProductID", lProductID);
			//Aktuelle Artikel-ID ausschließen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "VariantID", "tdProductUnitVariants", "UnitEANNumber=@EANNumber AND ProductID<>@ProductID", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben (Mengeneinheiten-Varianten)").Replace("$1", sEANNumber));
				return false;
			}

			// A unit-variant row with the same EAN and any other variant ID fails, even if it
			// belongs to the same product.
			queryParams.AddParamInt("VariantID", lVariantID);
			//Aktuelle Varianten-ID ausschließen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "VariantID", "tdProductUnitVariants", "UnitEANNumber=@EANNumber AND VariantID<>@VariantID", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben (Mengeneinheiten-Varianten)").Replace("$1", sEANNumber));
				return false;
			}

			// The last test fails any unit-variant row with this EAN whose Unit differs.
			queryParams.AddParamString("Unit", sUnit);
			//Unit ausschließen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "VariantID", "tdProductUnitVariants", "UnitEANNumber=@EANNumber AND Unit<>@Unit", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben (Mengeneinheiten-Varianten)").Replace("$1", sEANNumber));
				return false;
			}
			return true;
		}

		/// <summary>
		/// Prüft, ob eine EAN-Nummer bereits 2x für eine Variante vergeben ist.
        /// die Funktion gibt false zurück wenn eine Nummer bereits vergeben ist, sonst true.
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="sEANNumber"></param>
		/// <param name="lProductID"></param>
		/// <param name="lVariantID"></param>
		public static bool gbCheckProductVariantEAN(ClientInfo oClientInfo, string sEANNumber, int lProductID, int lVariantID)
		{
			// Products, units and unit variants fail on any use of the EAN. Variants are then
			// tested twice, first leaving out the product and then leaving out the variant.
			if (string.IsNullOrEmpty(sEANNumber))
			{
				return true;
			}
			QueryParams queryParams = new QueryParams("EANNumber", sEANNumber);

			//Artikel suchen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "ProductID", "tdProducts", "EANNumber=@EANNumber", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben").Replace("$1", sEANNumber));
				return false;
			}
			//Mengeneinheiten suchen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "ProductID", "tdProductUnits", "UnitEANNumber=@EANNumber", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben (Mengeneinheiten)").Replace("$1", sEANNumber));
				return false;
			}

			//Varianten-Einheiten suchen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "VariantID", "tdProductUnitVariants", "UnitEANNumber=@EANNumber", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben (Mengeneinheiten-Varianten)").Replace("$1", sEANNumber));
				return false;
			}

			// Rejects the EAN when a variant of any other product already uses it.
			queryParams.AddParamInt("ProductID", lProductID);
			//Aktuelle Artikel-ID ausschließen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "VariantID", "tdProductVariants", "EANNumber=@EANNumber AND ProductID<>@ProductID", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben (Varianten)").Replace("$1", sEANNumber));
				return false;
			}

			// Rejects the EAN when another variant ID, even of the same product, already uses it.
			queryParams.AddParamInt("VariantID", lVariantID);
			//Aktuelle Varianten-ID ausschließen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "VariantID", "tdProductVariants", "EANNumber=@EANNumber AND VariantID<>@VariantID", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben (Varianten)").Replace("$1", sEANNumber));
				return false;
			}

			return true;
		}
		
		/// <summary>
		/// Prüft, ob eine EAN-Nummer bereits 2x für eine Einheit vergeben ist. Wir mit der Artikel-ID des Aktuellen Datensatzes gerufen wird der alktuelle Artikel ausgeschlossen.
        /// die Funktion gibt false zurück wenn eine Nummer bereits vergeben ist, sonst true.
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="sEANNumber"></param>
		/// <param name="lProductID"></param>
		/// <param name="sUnit"></param>
		/// <returns></returns>
		public static bool gbCheckProductUnitEAN(ClientInfo oClientInfo, string sEANNumber, int lProductID, string sUnit)
		{
			// Products, variants and unit variants fail on any use of the EAN. Units are then
			// tested leaving out the product and then leaving out the unit.
			if (string.IsNullOrEmpty(sEANNumber) || string.IsNullOrEmpty(sUnit))
			{
				return true;
			}
			QueryParams queryParams = new QueryParams("EANNumber", sEANNumber);

			//Artikel suchen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "ProductID", "tdProducts", "EANNumber=@EANNumber", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben").Replace("$1", sEANNumber));
				return false;
			}

			//Variantenartikel suchen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "VariantID", "tdProductVariants", "EANNumber=@EANNumber", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben (Varianten)").Replace("$1", sEANNumber));
				return false;
			}

			//Varianten-Einheiten suchen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "VariantID", "tdProductUnitVariants", "UnitEANNumber=@EANNumber", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben (Mengeneinheiten-Varianten)").Replace("$1", sEANNumber));
				return false;
			}

			// Rejects the EAN when a unit of another product already uses it.
			queryParams.AddParamInt("ProductID", lProductID);
			//Aktuelle Artikel-ID ausschließen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "ProductID", "tdProductUnits", "UnitEANNumber=@EANNumber AND ProductID<>@ProductID", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben (Mengeneinheiten)").Replace("$1", sEANNumber));
				return false;
			}

			// Rejects the EAN when a different unit, even of the same product, already uses it.
			queryParams.AddParamString("Unit", sUnit);
			//Unit ausschließen
			if (DataMethods.gbDBExistsPQ(oClientInfo, "ProductID", "tdProductUnits", "UnitEANNumber=@EANNumber AND Unit<>@Unit", queryParams))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "EAN / GTIN-Nummer $1 bereits vergeben (Mengeneinheiten)").Replace("$1", sEANNumber));
				return false;
			}
			return true;
		}

		/// <summary>
		/// Ensures a unit used on the product has a row in tdProductUnits. Returns true without
		/// writing for a null or empty unit, the base unit, or an existing row. Otherwise it
		/// inserts the unit with UnitConversion 1 and the product's BaseDecimals and reports
		/// whether one row was written. Any exception is rethrown as wfAppException with the method
		/// name in front.
		/// </summary>
		private bool mbCheckProductUnit(ClientInfo oClientInfo, Recordset rs, string sUnit)
		{
			try
			{
                string sqlCommand;
                
				if(DataTypeFunctions.IsDBNull(sUnit)) return true;
				if (Extensions.bIsNullOrEmpty(sUnit)) return true;
				if (sUnit == rs.get_Fields("BaseUnit").sValue) return true;
				if (DataMethods.gbDBExists(oClientInfo, "Unit", "tdProductUnits", "ProductID=" + rs.get_Fields("ProductID").lValue.ToString() + " AND Unit=" + DataTools.gsStr2Sql(sUnit))) return true;
				sqlCommand = "INSERT INTO tdProductUnits(ProductID,Unit,UnitConversion,UnitDecimals)" +
							 "VALUES (" + rs.get_Fields("ProductID").lValue.ToString() + "," +
							 DataTools.gsStr2Sql(sUnit) + ",1," + rs.get_Fields("BaseDecimals").lValue.ToString() + ")";
				return 1 == DataMethods2.glDBExecute(oClientInfo, sqlCommand);
			}
			catch (Exception ex)
			{
				throw new wfAppException("mbCheckProductUnit:" + ex.Message);
			}
		}
		
		/// <summary>
		/// Makes sure the product has a tdProductSuppliers row for the given supplier. A zero ID on
		/// either side, or an existing row, returns at once. The insert uses the supplier's
		/// currency, or the internal currency of the current period when the supplier has none. It
		/// returns true in every case, whatever the insert returns.
		/// </summary>
		private bool mbCheckMainSupplier(ClientInfo oClientInfo, int lProductID, int lSupplierID)
		{
			string sqlCommand;
			string sCurrency;
			if(lSupplierID == 0 || lProductID == 0)
			{
				return true;
			}
			else if (DataMethods.gbDBExists(oClientInfo, "ProductID","tdProductSuppliers","ProductID=" + lProductID.ToString() + " AND SupplierID=" + lSupplierID.ToString()))
			{
				return true;
			}
			else
			{
				sCurrency = DataMethods.gsGetDBValue(oClientInfo, "CurrencyUnit", "tdSuppliers", "SupplierID=" + lSupplierID.ToString());
				if (sCurrency.bIsNullOrEmpty()) sCurrency = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod); 
				sqlCommand = "INSERT INTO tdProductSuppliers(ProductID,SupplierID,CurrUnit)" +
					         "VALUES (" + lProductID.ToString() + "," + lSupplierID.ToString() + "," + sCurrency.gs2Sql() + ")";
				DataMethods2.glDBExecute(oClientInfo, sqlCommand);
				return true;
			}
		}

		/// <summary>
		/// Applies three rules in order and stops at the first failure, with the reason in sMsg. A
		/// base unit may not change once the product appears in stock, stock sessions, sales or
		/// purchase positions, component positions of type 2, production orders or PPS orders. A
		/// change to a non-stock product type is refused when tdStockMain has rows for the product.
		/// Changing the product number requires the "ChangeProductNumber" task permission.
		/// </summary>
		private bool mbCheckUpdateValues(ClientInfo oClientInfo, BaseUpdateInfo oUpdate, ref string sMsg)
		{
			int lProductID;
			string sOrigValue, sNewValue, sqlWhere;
			bool bExists;
			lProductID = DataTypeFunctions.glCInt(oUpdate.sRecordID);
			sOrigValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboBaseUnit");
			sNewValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboBaseUnit");
			if (sOrigValue != sNewValue) // Basiseinheit wurde geändert
            {
				sqlWhere = "ProductID=" + lProductID.ToString();
				// Each later lookup runs only while nothing has been found, so the first hit ends
				// the search.
				bExists = DataMethods.gbDBExists(oClientInfo, "ProductID", "tdStockMain", sqlWhere);
				if (!bExists) bExists = DataMethods.gbDBExists(oClientInfo, "ProductID", "tdStockSessionPos", sqlWhere);
				if (!bExists) bExists = DataMethods.gbDBExists(oClientInfo, "ProductID", "tdSalesOrderPos", sqlWhere);
				if (!bExists) bExists = DataMethods.gbDBExists(oClientInfo, "ProductID", "tdPurchaseOrderPos", sqlWhere);
				if (!bExists) bExists = DataMethods.gbDBExists(oClientInfo, "ReferenceKeyID", "tdComponentPos", "ReferenceKeyID=" + lProductID.ToString() + " and ComponentPosTypeID=2");
				if (!bExists) bExists = DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProductionOrders inner join tdComponents on tdProductionOrders.ComponentID = tdComponents.ComponentID", sqlWhere);
				if (!bExists) bExists = DataMethods.gbDBExists(oClientInfo, "ProductID", "tdPPSOrders", sqlWhere);
				if (bExists)
				{
					sMsg = Dictionary.gsTranslate(oClientInfo,"Die Basismengeneinheit dieses Artikels kann nicht mehr geändert werden.");
					return false;
				}
			}
			sOrigValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboProductType");
			sNewValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboProductType");
			if (sOrigValue != sNewValue) // Artikeltyp wurde geändert
			{
				// Only the new type's IsStock flag matters; changing into a stock type is always
				// allowed.
				bool bIsStock = DataMethods.gbGetDBValue(oClientInfo, "IsStock", "tdProductTypes", "ProductTypeID=" + DataTypeFunctions.glCInt(sNewValue).ToString());
				if (!bIsStock)
				{
					sqlWhere = "ProductID=" + lProductID.ToString();
					bExists = DataMethods.gbDBExists(oClientInfo, "ProductID", "tdStockMain", sqlWhere);
					if (bExists)
					{
						sMsg = Dictionary.gsTranslate(oClientInfo, "Dieser Artikel hat Lagerbestand, die Änderung des Artikeltyps ist daher nicht möglich.");
						return false;
					}
				}
			}
			if (!Permissions.gbCheckTaskPermission(oClientInfo, "ChangeProductNumber", "", "Ändern von Artikelnummern"))
			{
				sOrigValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "txtProductNumber");
				sNewValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtProductNumber");
				if (sOrigValue != sNewValue)
				{
					sMsg = Dictionary.gsTranslate(oClientInfo, "Sie haben nicht die Berechtigung, Artikelnummern zu ändern.");
					return false;
				}
			}
			return true;
		}

		/// <summary>
		/// Copies every row of sCopyTable whose sProductField equals the source ID, plus
		/// sAddClause, which must start with " AND". Rows are read into a recordset, variant
		/// columns are optionally remapped, and the recordset is serialized to XML and inserted via
		/// gbInsertFromXML. sPKs names the key columns and sVals gives their new values. It always
		/// returns true.
		/// </summary>
		private bool mCopyRecordset(ClientInfo oClientInfo, string sCopyTable, string sProductField, string sPKField, int lNewProductID, int lOrigProductID, string sAddClause, string sFields = "*", string sVariantField = "")
		{

			string sPKs, sVals, xml;

			string sqlFields;
			string sqlValues;

			Recordset rs;

			sqlFields = sProductField;
			sqlValues = DataTypeFunctions.gsCStr(lNewProductID);
			// With a key field, the override values carry a $RECORDID$ placeholder for
			// gbInsertFromXML. Example: ProductID and PriceID with target 42 give sPKs
			// "ProductID,PriceID" and sVals "42,$RECORDID$". Without one, only ProductID is
			// overridden with "42".
			if (Extensions.bIsNotNullOrEmpty(sPKField))
			{
				sqlFields += "," + sPKField;
				sqlValues += ",$RECORDID$";

				sPKs = sProductField + "," + sPKField;
				sVals = sqlValues;
			}
			else
			{
				sPKs = sqlFields;
				sVals = sqlValues;
			}

			// An empty field list falls back to all columns.
			if(Extensions.bIsNullOrEmpty(sFields))
			{
				sFields = "*";
			}

			rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sCopyTable, sProductField + "=" + lOrigProductID.ToString() + sAddClause);

			//Prüfen, ob das Quellfeld Varianten-Spalte hat. Wenn Ja, dann prüfen, ob es die Variante im neuen Artikel gibt.
			//Falls Ja, Variante neue Nummer zuweisen, wenn Nein: auf 0 setzen.

			if (Extensions.bIsNotNullOrEmpty(sVariantField) && !rs.EOF)
			{
				while (!rs.EOF)
				{
					int lSourceVariantID = rs.get_Item(sVariantField).lValue;
					// Rows with variant 0 or below keep their value; only real variants are looked
					// up by their dimensions.
					if (lSourceVariantID > 0)
					{
						string sDimensions;
						int lTargetVariantID;
						sDimensions = StockVariant.gsGetDimensions(oClientInfo, lSourceVariantID);

						//Die Dimensionen der Quelle enthalten interne Trennzeichen, die für den Zielartikel
						//nicht erwünscht sind. Folglich die Trennzeichen ersetzen.

						sDimensions = StringFunctions.Replace(sDimensions, "$;$", "_", true);
						// The source's internal separators "$;$" and "$,$" become "_" and "-"
						// before the dimensions are passed to glSetVariantID for the target
						// product.
						sDimensions = StringFunctions.Replace(sDimensions, "$,$", "-", true);

						// An empty dimension string maps the row to variant 0.
						if (Extensions.bIsNotNullOrEmpty(sDimensions)) lTargetVariantID = StockVariant.glSetVariantID(oClientInfo, lNewProductID, sDimensions);
						else lTargetVariantID = 0;
						// The new variant ID replaces the source's value in the recordset, so the
						// XML and the insert carry the target's variant.
						rs.get_Item(sVariantField).Value = lTargetVariantID;
					}
					rs.MoveNext();
				}
				//Recordset zurückspringen.
				rs.MoveFirst();
			}

			// The recordset must be back at its first row here, because serialization would
			// otherwise miss the rows already walked.
			xml = DataTools.gsRecordset2XmlCData(rs);
			XmlDocument oDoc = new XmlDocument();
			oDoc.loadXML(xml);
			DataTools.gbInsertFromXML(oClientInfo, sCopyTable, oDoc.documentElement, sPKs, sVals);

			return true;

		}
		
	}
}
