/*
 * Reads point-of-sale settings and lookup values for the user who is logged in, and builds links
 * and SQL clauses from them. Most methods first find the current point of sale with
 * glGetCurrentPointOfSaleID, which returns the active record assigned to the user, and then filter
 * their queries by that ID. Settings come from GeneralProperties under names that start with
 * "POS_"; for the default customer, a value stored on the point of sale takes precedence.
 * gsGetCurrentPOSConfigValues reads one row of POS columns plus placeholder columns, fills the
 * placeholders in code and serializes the row to JSON. msGetClosePOSOrderClause builds the WHERE
 * clause for the open orders found at closing, and a before-event handler can replace that clause.
 */
using System;
using System.Linq;
using System.Web;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Sales.POS
{
    /// <summary>
    /// Holds no instance state; every member is static and the members share only the constants
    /// below.
    /// </summary>
    public class POSTools
    {
        /// <summary>
        /// Chooses which order-type settings msGetClosePOSOrderClause adds to its clause: Orders
        /// adds OrderType and OrderTypeInvoice, CancelOrders adds the two cancellation types, and
        /// AllOrders adds all four.
        /// </summary>
        public enum ClosePOSOrderClauseType
        {
            Orders,
            CancelOrders,
            AllOrders
        }

        /// <summary>
        /// Prepended to the enum member name to form the general-property key, so the setting
        /// OrderType is read as "POS_OrderType".
        /// </summary>
        private const string CONFIGPREFIX = "POS_";

        /// <summary>
        /// Width in characters of one customer display line; the greeting rows are right-padded to
        /// this length.
        /// </summary>
        public const int DISPLAYLINECHARCOUNT = 20;

        /// <summary>
        /// Creates a DynamicObject from HttpRequest Parameters
        /// </summary>
        /// <param name="oRequest"></param>
        /// <returns></returns>
        public static DynamicObject goGetRequestParamsDynamicObject(HttpRequest oRequest)
        {
            DynamicObject oRet = new DynamicObject();            

            // HttpRequest.Params merges the query string, form, cookies and server variables into
            // one name/value collection.
            foreach (string sField in oRequest.Params)
            {
                // A null key is skipped, so only named parameters become properties.
                if (sField != null)
                {
                    // A name found in several collections yields its values joined with commas.
                    oRet.set_Prop(sField, oRequest.Params[sField]);
                }
            }
            return oRet;
        }


        /// <summary>
        /// True when the product has at least one dimension whose type is neither serial number nor
        /// charge. glGetDBValue is given 0 as the fallback, so a product with no such dimension
        /// gives 0 and therefore false. The type flags are compared with 0 and -1, and -1 marks the
        /// flag as set.
        /// </summary>
        public static bool gbHasVariants(ClientInfo oClientInfo, int lProductID)
        {
            int lDimensionID = DataMethods.glGetDBValue(oClientInfo, "d.DimensionID", 
              "tdProductDimensions pd INNER JOIN tdDimensions d ON d.DimensionID=pd.DimensionID INNER JOIN tdDimensionTypes dt ON dt.DimensionTypeID=d.DimensionType", //tables 
              "pd.ProductID=" + lProductID.ToString() + " AND dt.IsSerialNumber=0 AND dt.IsCharge=0", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData); 
            return lDimensionID>0;
        }


        /// <summary>
        /// Returns the DimensionID of the product's charge dimension (IsCharge=-1 and not a serial
        /// number), or 0 when the product has none.
        /// </summary>
        public static int glGetChargeDimensionID(ClientInfo oClientInfo, int lProductID)
        {
            int lDimensionID = DataMethods.glGetDBValue(oClientInfo, "d.DimensionID",
              "tdProductDimensions pd INNER JOIN tdDimensions d ON d.DimensionID=pd.DimensionID INNER JOIN tdDimensionTypes dt ON dt.DimensionTypeID=d.DimensionType", //tables 
              "pd.ProductID=" + lProductID.ToString() + " AND dt.IsSerialNumber=0 AND dt.IsCharge=-1", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            return lDimensionID;
        }

        /// <summary>
        /// Returns the DimensionID of the product's serial-number dimension (IsSerialNumber=-1 and
        /// not a charge), or 0 when the product has none.
        /// </summary>
        public static int glGetSerialNumberDimensionID(ClientInfo oClientInfo, int lProductID)
        {
            int lDimensionID = DataMethods.glGetDBValue(oClientInfo, "d.DimensionID",
              "tdProductDimensions pd INNER JOIN tdDimensions d ON d.DimensionID=pd.DimensionID INNER JOIN tdDimensionTypes dt ON dt.DimensionTypeID=d.DimensionType", //tables 
              "pd.ProductID=" + lProductID.ToString() + " AND dt.IsSerialNumber=-1 AND dt.IsCharge=0", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            return lDimensionID;
        }

        /// <summary>
        /// Fügt die Werte des DynamicObject als neuen Datensatz in die Tabelle ein
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oDynObj"></param>
        /// <param name="sTableName"></param>
        /// <param name="sExcludeFields"></param>
        /// <returns></returns>
        public static bool bInsertDynamicObjectToTable(ClientInfo oClientInfo, DynamicObject oDynObj, string sTableName, string sExcludeFields)
        {
            //die letzte von der Db generierte Sql-Anweisung, um bei Fehlern nachvollziehen zu können, wo der Fehler herkommt
            string sSQLStatement="";
            try
            {
                string sFields = string.Empty;
                string sValues = string.Empty;
                // The condition "1=2" matches no rows. The recordset is opened only so that its
                // fields describe the table's columns to gbBuildInsertExpression.
                Recordset oRS = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTableName, "1=2", "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                // Fills sFields and sValues by reference, using the object's properties and the
                // column layout of oRS; sExcludeFields is passed through unchanged.
                DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oDynObj, oRS, sExcludeFields, ref sFields, ref sValues);
                oRS.Close();

                // The statement is stored in sSQLStatement before it runs so the catch block can
                // report it. An exception raised before this line reports an empty statement.
                sSQLStatement = "INSERT INTO "+sTableName+" ("+sFields+") VALUES("+sValues+")";

                int lRes = DataMethods2.glDBExecute(oClientInfo, sSQLStatement);

                // Returns true only when the database reports at least one affected row.
                return (lRes > 0);
            }
            catch (Exception oEx)
            {
                // Errors are added to oClientInfo.oErrors instead of being rethrown, so callers
                // must check for a false result.
                oClientInfo.oErrors.bAdd("Fehler "+oEx.Message+" bei: "+sSQLStatement);
                return false;
            }
        }


        /// <summary>
        /// holt einen Einstellwert mit dem ConfigPrefix POS_
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oPropertyName"></param>
        /// <returns></returns>
        public static string gsGetSettingValue(ClientInfo oClientInfo, MainConfigSettings oPropertyName)
        {
            // For example, MainConfigSettings.OrderType becomes the key "POS_OrderType".
            string sPropertyName = CONFIGPREFIX + oPropertyName.ToString();
            return GeneralProperties.gsGetGeneralProperty(oClientInfo, sPropertyName);
        }


        /// <summary>
        /// holt einen Einstellwert mit dem ConfigPrefix POS_ aus dem Server, welcher den gs fkt. dActionWhenNothingFound = false. 
        /// Muss dieser mit True ausgewertet werden, dann die HilfsFkt. gsGetSettingValue benutzen.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oPropertyName"></param>
        /// <returns></returns>
        public static bool gbGetSettingValue(ClientInfo oClientInfo, MainConfigSettings oPropertyName)
        {
            string sPropertyName = CONFIGPREFIX + oPropertyName.ToString();
            return GeneralProperties.gbGetGeneralProperty(oClientInfo, sPropertyName);
        }


        /// <summary>
        /// 
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oPropertyName"></param>
        /// <returns></returns>
        public static int glGetSettingValue(ClientInfo oClientInfo, MainConfigSettings oPropertyName)
        {
            //Wenn die letzte Kasse kein Kunden hinterlegt hat, dann die Globale Einstellung holen
            if (oPropertyName == MainConfigSettings.DefaultCustomerID)
            {
                // For DefaultCustomerID, the POSDefaultCustomerID of the current point of sale
                // wins. The global property is read only when that value is 0, which covers both a
                // missing row and an empty field.
                int lPOSID = glGetCurrentPointOfSaleID(oClientInfo);
                int lCustomerID = DataMethods.glGetDBValue(oClientInfo, "POSDefaultCustomerID", "tdPOSPointOfSales", "PointOfSaleID=" + lPOSID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lCustomerID != 0)
                {
                    return lCustomerID;
                }
            }


            // Every other setting, and the fallback for DefaultCustomerID, is read straight from
            // the prefixed general property.
            string sPropertyName = CONFIGPREFIX + oPropertyName.ToString();
            return GeneralProperties.glGetGeneralProperty(oClientInfo, sPropertyName);
        }


        public static int glGetCurrentPointOfSaleID(ClientInfo oClientInfo)
        {
            // Finds the active (InActive=0) point of sale whose UserAccount matches the current
            // user, and returns 0 when there is none. Each call runs a new query, and many methods
            // here call it again.
            return DataMethods.glGetDBValue(oClientInfo, "PointOfSaleID", "tdPOSPointOfSales", "InActive=0 AND UserAccount=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        /// <summary>
        /// Liefert im  Json-Format
        /// (benutzt für Anzeige in der Qooxdoo oder Javascript)
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <returns></returns>
        public static string gsGetCurrentPOSConfigValues(ClientInfo oClientInfo)
        {
            // Literal '' and 0 entries are placeholder columns that are filled in code after the
            // read. ISNULL makes sure the printer and greeting text fields are never null, so
            // later Length and padding calls see a string.
            string sColumnNames = "ISNULL(pos.PrinterIPAddress, '') AS PrinterIPAddress, "
                                + "ISNULL(pos.PrinterPort, '') AS PrinterPort, "
                                + "pos.UseCustomerDisplay, "
                                + "pos.UseCashDrawer, "
                                + "ISNULL(pos.DisplayGreetingTextRow1, '') AS DisplayGreetingTextRow1, "
                                + "ISNULL(pos.DisplayGreetingTextRow2, '') AS DisplayGreetingTextRow2, "
                                + "'' AS ProductDefaultEditCmd, "
                                + "'' AS CustomerDefaultEditCmd, "
                                + "'' AS SalesOrderDefaultEditCmd, "
                                + "'' AS SupportCaseDefaultEditCmd, "
                                + "'' AS SupportCaseDefaultNewCmd, "
                                + "ISNULL(pos.ProductCatalogID,0) AS ProductCatalogID, "
                                + "pos.CurrUnit, "
                                + "pos.ProductImageSource, "
                                + "pos.DefaultProductView, "
                                + "pos.CardPaymentSystem, "
                                + "pos.URLPaymentRouter, "
                                +"'' AS IsPOSTerminalConnectionActive,"
                                + "pos.ClosePOSSalesListType, "
                                + "'' AS DefaultCountry, "
                                + "'' AS DefaultCustomerGroup, "
                                + "pos.FocusInputValue, "
                                + "pos.UseTouchKeyboard, "
                                + "0 AS ExternalAddressSearch, " //Gibts ne Hilfsfunktion
                                + "pos.ServerPrintConfig, "
                                + "'' AS ShowServerPrintButton, "
                                + "pos.SupportCaseConfig, "
                                + "pos.ShowPosName2, "
                                + "pos.ShowPosMatchcode, "
                                + "pos.ShowPosUnit, "
                                + "pos.LogoutAfterOrderCompletion, "
                                + "pos.AutomaticChargeSelection ,"
                                + "'' AS ShowReceiptPrintButton,"
                                + "pos.SmartReport,"
                                + "pos.PointOfSaleDesc, "
                                + "'' AS ProductShowBaseDialogButton, "
                                + "'' AS CustomerShowBaseDialogButton, "
                                + "'' AS SalesOrderShowBaseDialogButton, "
                                + "'' AS SupportCaseShowBaseDialogButton, "
                                + "ReceiptDefaultPrintMail, "
                                + "CustomerScanSearchResultFields,"
                                + "ISNULL(pos.DefaultFilterProductCatalogID,0) AS DefaultFilterProductCatalogID, "
                                + "TSSActive, "
                                + "'' AS ProductTypeaheadCount,"
                                + "0 AS EmailConfig, "
                                + "pos.AllowCustomCloseDate, "
                                + "pos.ShowQuantityTotals, "
                                + "pos.ConfirmScanErrors, "
                                + "pos.ChangePricesOnCustomerChange";

            // Extra columns from the property are appended as they are. The base list ends without
            // a comma, so the value must begin with its own separator, for example ",
            // pos.SomeField".
            string sAdditionalPOSConfigFields = GeneralProperties.gsGetGeneralProperty(oClientInfo, "POS_AdditionalPOSConfigFields");
            if (sAdditionalPOSConfigFields.bIsNotNullOrEmpty())
            {
                sColumnNames += sAdditionalPOSConfigFields;
            }

            // If the user has no point of sale, the ID is 0, and when no row matches, the
            // placeholders below stay unfilled.
            int lPOSID = glGetCurrentPointOfSaleID(oClientInfo);
            string sFrom = "tdPOSPointOfSales pos";
            string sWhere = "pos.PointOfSaleID=" + lPOSID.ToString();
            string sOrder = "";
            Recordset oPOSConfigRS = DataMethods.grsGetDBRecordset(oClientInfo, sColumnNames, sFrom, sWhere, "", sOrder, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (!oPOSConfigRS.EOF)
            {
                // Pads the greeting rows to 20 characters for the customer display; longer text is
                // kept unchanged.
                oPOSConfigRS.get_Item("DisplayGreetingTextRow1").Value = POSTools.gsAddSpacesRight(oPOSConfigRS.get_Item("DisplayGreetingTextRow1").sValue, POSTools.DISPLAYLINECHARCOUNT);
                oPOSConfigRS.get_Item("DisplayGreetingTextRow2").Value = POSTools.gsAddSpacesRight(oPOSConfigRS.get_Item("DisplayGreetingTextRow2").sValue, POSTools.DISPLAYLINECHARCOUNT);
                // Edit and new links are built per entity by gsGetEntityDefaultEditCmd and
                // gsGetEntityDefaultNewCmd.
                oPOSConfigRS.get_Item("ProductDefaultEditCmd").Value = POSTools.gsGetEntityDefaultEditCmd(oClientInfo, "Products");
                oPOSConfigRS.get_Item("CustomerDefaultEditCmd").Value = POSTools.gsGetEntityDefaultEditCmd(oClientInfo, "Customers");
                oPOSConfigRS.get_Item("SalesOrderDefaultEditCmd").Value = POSTools.gsGetEntityDefaultEditCmd(oClientInfo, "SalesOrders");
                oPOSConfigRS.get_Item("SupportCaseDefaultEditCmd").Value = POSTools.gsGetEntityDefaultEditCmd(oClientInfo, "SupportCases");
                oPOSConfigRS.get_Item("SupportCaseDefaultNewCmd").Value = POSTools.gsGetEntityDefaultNewCmd(oClientInfo, "SupportCases");
                // Each base-dialog button flag is the result of checking the user's editions
                // against the listed names.
                oPOSConfigRS.get_Item("ProductShowBaseDialogButton").Value = Editions.gbCheckUserEditions(oClientInfo, "WWS");
                oPOSConfigRS.get_Item("CustomerShowBaseDialogButton").Value = Editions.gbCheckUserEditions(oClientInfo, "WWS,CRM,FMS");
                oPOSConfigRS.get_Item("SalesOrderShowBaseDialogButton").Value = Editions.gbCheckUserEditions(oClientInfo, "HRM4,WWS");
                oPOSConfigRS.get_Item("SupportCaseShowBaseDialogButton").Value = Editions.gbCheckUserEditions(oClientInfo, "CRM8");


                // The terminal connection counts as active only when CardPaymentSystem is 1 and a
                // payment router URL is set.
                if (oPOSConfigRS.get_Item("CardPaymentSystem").lValue == 1 
                    && oPOSConfigRS.get_Item("URLPaymentRouter").sValue.Length > 0)
                {
                    oPOSConfigRS.get_Item("IsPOSTerminalConnectionActive").Value = true;
                }
                else oPOSConfigRS.get_Item("IsPOSTerminalConnectionActive").Value = false;

                // Default country and customer group are copied from the template customer only
                // when one is configured (ID > 0); otherwise they stay empty strings.
                int lTemplateCustomerID = glGetSettingValue(oClientInfo, MainConfigSettings.TemplateCustomerID);
                if (lTemplateCustomerID > 0)
                {
                    Recordset oTemplateCustomer = DataMethods.grsGetDBRecordset(oClientInfo, "a.Country, c.CustomerGroup", "tdCustomers c INNER JOIN tdAddresses a ON a.AddressID=c.AddressID", "c.CustomerID=" + lTemplateCustomerID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (!oTemplateCustomer.EOF)
                    {
                        oPOSConfigRS.get_Item("DefaultCountry").Value = oTemplateCustomer.get_Item("Country").sValue;
                        oPOSConfigRS.get_Item("DefaultCustomerGroup").Value = oTemplateCustomer.get_Item("CustomerGroup").sValue;
                    }
                }
                // Uses -1 for true, which matches the 0/-1 flag convention used in the queries.
                if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "POS_ExternalAddressSearch"))
                {
                    oPOSConfigRS.get_Item("ExternalAddressSearch").Value = -1;
                }
                // The server print button is shown for ServerPrintConfig 1 or 2. The receipt
                // button is computed next from that result and also needs SmartReport to be
                // non-zero, so these two lines must keep this order.
                oPOSConfigRS.get_Item("ShowServerPrintButton").Value = (oPOSConfigRS.get_Item("ServerPrintConfig").lValue == 1 || oPOSConfigRS.get_Item("ServerPrintConfig").lValue == 2);
                oPOSConfigRS.get_Item("ShowReceiptPrintButton").Value = (oPOSConfigRS.get_Item("ShowServerPrintButton").bValue && oPOSConfigRS.get_Item("SmartReport").lValue != 0);
                // A blank or whitespace-only printer port falls back to "8008".
                if (oPOSConfigRS.get_Item("PrinterPort").sValue.Trim().Length == 0)
                {
                    oPOSConfigRS.get_Item("PrinterPort").Value = "8008";
                }

                //Anzahl für Produkt TypeAhead holen.
                int iProductTypeAheadCount = GeneralProperties.glGetGeneralProperty(oClientInfo, "POS_ProductTypeahead");
                // Values below 1, including an unset property read as 0, become 15.
                if (iProductTypeAheadCount < 1)
                {
                    iProductTypeAheadCount = 15;
                }
                oPOSConfigRS.get_Item("ProductTypeaheadCount").Value = iProductTypeAheadCount;

                //EmailConfig: Es müssen beide Felder EmailText und ReceiptPrintForm befüllt
                //sein, sonst bricht einiges im Responsive ab, da es auch das E-Mail Körperfeld benutzt
                int iEmailTextID = DataMethods.glGetDBValue(oClientInfo, "MailTemplateID", "tdPOSPointOfSales", "PointOfSaleID=" + glGetCurrentPointOfSaleID(oClientInfo).ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                int iPrintFormID = DataMethods.glGetDBValue(oClientInfo, "PrintFormID", "tdPOSPointOfSales", "PointOfSaleID=" + glGetCurrentPointOfSaleID(oClientInfo).ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (iEmailTextID != 0 && iPrintFormID != 0)
                {
                    oPOSConfigRS.get_Item("EmailConfig").Value = 1;
                }    

                // Moves the cursor back to the first row before serialization.
                oPOSConfigRS.MoveFirst();
            }

            return JSONTools.gsRecordsetToJSON(oPOSConfigRS);
        }




        /// <summary>
        /// Liefert das Feld aus dem IK einer POS
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sCurrUnit"></param>
        /// <param name="sField"></param>
        /// <returns></returns>
        public static int glGetCurrentPOSImpersonalAccount(ClientInfo oClientInfo, string sCurrUnit, string sField)
        {
            // sField names the column of tdPOSPointOfSaleCurrencies to return for the current
            // point of sale and the given currency; the result is 0 when no row exists.
            int lAccountID = DataMethods.glGetDBValue(oClientInfo, sField, "tdPOSPointOfSaleCurrencies",
                "PointOfSaleID=" + POSTools.glGetCurrentPointOfSaleID(oClientInfo).ToString() + " AND CurrUnit=" + sCurrUnit.gs2Sql(),0,
                Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            return lAccountID;
        }


        /// <summary>
        /// 
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lPaymentConditionID"></param>
        /// <param name="sCurrUnit"></param>
        /// <returns></returns>
        public static int glGetPaymentConditionImpersonalAccount(ClientInfo oClientInfo, int lPaymentConditionID, string sCurrUnit)
        {
            //zuerst versuchen, den passenden Account zum pos zu finden
            int lImpersonalAccount = DataMethods.glGetDBValue(oClientInfo, "ImpersonalAccount", "tdPOSPaymentConditionImpersonalAccounts", "ConditionID=" + lPaymentConditionID.ToString() + " AND CurrUnit=" + sCurrUnit.gs2Sql() + " AND PointOfSaleID=" + POSTools.glGetCurrentPointOfSaleID(oClientInfo).ToString(), 0,
                    Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            //wenn es nicht klappt, ein Datensatz ohne pos hinterlegt wurde holen
            if (lImpersonalAccount == 0) lImpersonalAccount = DataMethods.glGetDBValue(oClientInfo, "ImpersonalAccount", "tdPOSPaymentConditionImpersonalAccounts", "ConditionID=" + lPaymentConditionID.ToString() + " AND CurrUnit=" + sCurrUnit.gs2Sql() + " AND ISNULL(PointOfSaleID,0)=0", 0,
                    Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Lookup order: first the row for the current point of sale, then a row whose
            // PointOfSaleID is NULL or 0. For example, condition 5 in EUR at point of sale 3 uses
            // the row for point of sale 3 when it exists and the general row otherwise; the result
            // is 0 when neither exists.
            return lImpersonalAccount;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lAccountID"></param>
        /// <param name="sCurrUnit"></param>
        /// <returns></returns>
        public static int glGetImpersonalAccountPaymentCondition(ClientInfo oClientInfo, int lAccountID, string sCurrUnit)
        {
            //zuerst versuchen, den passenden Konto zur POS zu finden
            int lPaymentConditionID = DataMethods.glGetDBValue(oClientInfo, "ConditionID", "tdPOSPaymentConditionImpersonalAccounts", "ImpersonalAccount=" + lAccountID.ToString() + " AND CurrUnit=" + sCurrUnit.gs2Sql() + " AND PointOfSaleID=" + POSTools.glGetCurrentPointOfSaleID(oClientInfo).ToString(), 0,
                    Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            //wenn es nicht klappt, ein Datensatz ohne pos hinterlegt wurde holen
            if (lPaymentConditionID == 0) lPaymentConditionID = DataMethods.glGetDBValue(oClientInfo, "ConditionID", "tdPOSPaymentConditionImpersonalAccounts", "ImpersonalAccount=" + lAccountID.ToString() + " AND CurrUnit=" + sCurrUnit.gs2Sql() + " AND ISNULL(PointOfSaleID,0)=0", 0,
                    Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // This is the reverse of glGetPaymentConditionImpersonalAccount and uses the same
            // fallback: first the row for the current point of sale, then the row without a point
            // of sale, then 0.
            return lPaymentConditionID;
        }

        /// <summary>
        /// Liefert die lokal gespeicherte EmployeeID. Wird aus Client-Daten gelesen und ist pro User ungleich.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <returns></returns>
        public static int glGetEmployeeID(ClientInfo oClientInfo)
        {
            // Reads the client value "POS_EmployeeID", which is the same key that gbSetEmployee
            // writes.
            return Sys.Data.ClientValues.glGetClientValue(oClientInfo, "POS_EmployeeID");
        }


        public static bool gbSetEmployee(ClientInfo oClientInfo, int lEmployeeID)
        {
            return Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "POS_EmployeeID", lEmployeeID);
        }


        /// <summary>
        /// Appends spaces until the length reaches lSize and never shortens the string; for
        /// example, "Hello" with size 8 becomes "Hello   ".
        /// </summary>
        public static string gsAddSpacesRight(string sValue, int lSize)
        {
            int lCount = sValue.Length;
            while (lCount < lSize)
            {
                sValue = sValue + " ";
                lCount += 1;
            }
            return sValue;
        }

        /// <summary>
        /// Prepends spaces until the length reaches lSize; for example, "42" with size 5 becomes "
        /// 42".
        /// </summary>
        public static string gsAddSpacesLeft(string sValue, int lSize)
        {
            int lCount = sValue.Length;
            while (lCount < lSize)
            {
                sValue = " " + sValue;
                lCount += 1;
            }
            return sValue;
        }


        /// <summary>
        /// Ersetzt das Sternchen in der Suchanfrage durch Prozentzeichen (wegen Like in den Sql-Datenbanken).
        /// </summary>
        /// <param name="sSearchString"></param>
        /// <returns></returns>
        public static string gsReplaceSearchPlaceholder(string sSearchString)
        {
            // For example, "ab*c*" becomes "ab%c%".
            return sSearchString.Replace("*", "%");
        }


        /// <summary>
        /// Liefert den Link, welcher in der POSV3-Ressource für den Standard-Edit Befehl hinterlegt wurde.
        /// </summary>
        public static string gsGetEntityDefaultEditCmd(ClientInfo oClientInfo, string sEntityName)
        {
            // DefaultEditCmd comes from tsEntities and is "" when the entity is missing. In that
            // case the result starts with just the web root and "/IE50/".
            string sEntityDefaultEditCmd = DataMethods.gsGetDBValue(oClientInfo, "DefaultEditCmd", "tsEntities", "EntityName=" + DataTools.gsStr2Sql(sEntityName), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            sEntityDefaultEditCmd = oClientInfo.sWebPageRoot + "/IE50/" + sEntityDefaultEditCmd;
            // Adds "&" when the stored command already has a query string and "?" otherwise, so
            // the parameters below can be appended.
            if(sEntityDefaultEditCmd.Contains("?"))
                sEntityDefaultEditCmd += "&";
            else
                sEntityDefaultEditCmd += "?";

            // For SupportCases, a stored "Case.asp?CaseID=$1" first becomes "Case.asp?CaseID=$1&"
            // and is then rewritten to "Case.asp?ClientID=$1&CaseID=$2". If that exact text is
            // absent, the link keeps its trailing separator and gets no ClientID. Other entities
            // get "ClientID=$1&RecordID=$2" appended, with $1 and $2 left as literal placeholders.
            switch (sEntityName)
            {
                case "SupportCases":
                    sEntityDefaultEditCmd = sEntityDefaultEditCmd.Replace("?CaseID=$1&", "?ClientID=$1&CaseID=$2");
                    break;
                default:
                    sEntityDefaultEditCmd += "ClientID=$1&RecordID=$2";
                    break;
            }

            // The check for ".aspx" keeps links that already use it from turning into ".aspxx";
            // only ".asp" links are rewritten.
            if (!sEntityDefaultEditCmd.Contains(".aspx")) sEntityDefaultEditCmd = StringFunctions.Replace(sEntityDefaultEditCmd, ".asp", ".aspx", true);
            
            return sEntityDefaultEditCmd;
        }

        /// <summary>
        /// Liefert den Link, welcher in der POSV3-Ressource für den Standard-Neu Befehl hinterlegt wurde.
        /// </summary>
        public static string gsGetEntityDefaultNewCmd(ClientInfo oClientInfo, string sEntityName)
        {
            string sEntityDefaultNewCmd = DataMethods.gsGetDBValue(oClientInfo, "DefaultNewCmd", "tsEntities", "EntityName=" + DataTools.gsStr2Sql(sEntityName), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Built the same way as the edit link, except that only "ClientID=$1" is appended.
            sEntityDefaultNewCmd = oClientInfo.sWebPageRoot + "/IE50/" + sEntityDefaultNewCmd;
            if (sEntityDefaultNewCmd.Contains("?"))
                sEntityDefaultNewCmd += "&";
            else
                sEntityDefaultNewCmd += "?";


            sEntityDefaultNewCmd += "ClientID=$1";

            if (!sEntityDefaultNewCmd.Contains(".aspx")) sEntityDefaultNewCmd = StringFunctions.Replace(sEntityDefaultNewCmd, ".asp", ".aspx", true);

            return sEntityDefaultNewCmd;
        }


        /// <summary>
        /// 
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="bCancelOrders"></param>
        /// <returns></returns>
        public static string msGetClosePOSOrderClause(ClientInfo oClientInfo, bool bCancelOrders=false)
        {
            string sClause = string.Empty;
            // Maps the flag to Orders or CancelOrders; this overload cannot request AllOrders.
            if (!bCancelOrders)
                sClause = msGetClosePOSOrderClause(oClientInfo, ClosePOSOrderClauseType.Orders);
            else
                sClause = msGetClosePOSOrderClause(oClientInfo, ClosePOSOrderClauseType.CancelOrders);

            return sClause;
        }


        /// <summary>
        /// Liefert die Bedingung für die Filterung der offenen Aufträge, die beim Abschluss der Kasse gesucht werden.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oClosePOSOrderClauseType"></param>
        /// <returns></returns>
        public static string msGetClosePOSOrderClause(ClientInfo oClientInfo, ClosePOSOrderClauseType oClosePOSOrderClauseType)
        {
            int lPOSID = glGetCurrentPointOfSaleID(oClientInfo);
            // Base clause: orders in state 1 or 3 that belong to the current point of sale.
            string sClause = "so.OrderState IN (1,3) AND so.POSPointOfSaleID=" + lPOSID.ToString();

            //Berücksichtigung der Kassenschnitte
            if (DataMethods.gbDBExists(oClientInfo, "CloseID", "tdPOSClose", "PointOfSaleID=" + lPOSID.ToString(), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                sClause = DataTools.gsClauseAnd(sClause, "so.ChangeDate>=(SELECT MAX(CloseDate) FROM tdPOSClose WHERE PointOfSaleID=" + lPOSID.ToString()+")");
                //dürfte eigentlich nicht nötig sein, gilt immer nur dem letzten Kassenabschluss
                sClause = DataTools.gsClauseAnd(sClause, "so.OrderID NOT IN (SELECT OrderID FROM tdPOSCloseSalesOrders)");
            }

            // The before-event receives the clause type and the clause built so far. If a handler
            // sets Return to true, its Clause is returned as it is and the order-type filter below
            // is not applied.
            DynamicObject oSylEvObj = new DynamicObject();
            oSylEvObj.set_Prop("ClauseType", oClosePOSOrderClauseType);
            oSylEvObj.set_Prop("Clause", sClause);

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPos_POSTools", "msGetClosePOSOrderClause", "", oSylEvObj);
            if (oSylEvObj.get_bProp("Return", false))
            {
                return oSylEvObj.get_sProp("Clause");
            }
            else
            {
                switch (oClosePOSOrderClauseType)
                {
                    // Order types come from the POS_ settings; for example, with OrderType 1 and
                    // OrderTypeInvoice 2 the clause gains "so.OrderType IN (1, 2)".
                    case ClosePOSOrderClauseType.Orders:
                        // in der Bedingung berücksichtigen, welche Belegart man schlussendlich in die Kassenbuchbestände anzeigt
                        sClause = DataTools.gsClauseAnd(sClause, "so.OrderType IN ("
                                                    + glGetSettingValue(oClientInfo, MainConfigSettings.OrderType).ToString() + ", "
                                                    + glGetSettingValue(oClientInfo, MainConfigSettings.OrderTypeInvoice).ToString() + ")");
                        break;
                    case ClosePOSOrderClauseType.CancelOrders:
                        sClause = DataTools.gsClauseAnd(sClause, "so.OrderType IN ("
                                                    + glGetSettingValue(oClientInfo, MainConfigSettings.OrderTypeCancel).ToString() + ", "
                                                    + glGetSettingValue(oClientInfo, MainConfigSettings.OrderTypeCancelInvoice).ToString() + ")");
                        break;
                    case ClosePOSOrderClauseType.AllOrders:
                        sClause = DataTools.gsClauseAnd(sClause, "so.OrderType IN (" 
                                                    + glGetSettingValue(oClientInfo, MainConfigSettings.OrderType).ToString() + ", "
                                                    + glGetSettingValue(oClientInfo, MainConfigSettings.OrderTypeInvoice).ToString() + ", "
                                                    + glGetSettingValue(oClientInfo, MainConfigSettings.OrderTypeCancel).ToString() + ", "
                                                    + glGetSettingValue(oClientInfo, MainConfigSettings.OrderTypeCancelInvoice).ToString() + ")");
                    break; 
                }
                return sClause;
            }
        }
    }
}
