/*
 * Copies all configuration rows of one shop to a newly created shop, across thirteen shop tables,
 * when the update carries both a copy-source ID and a new record ID. Each table is handled by its
 * own block, and every block follows the same pattern. It reads the rows whose ShopID matches the
 * source shop. Then, for each row, it builds an INSERT in which ShopID is the new shop ID and the
 * other columns are taken from the row by position. For eleven tables each copied row gets a fresh
 * key from RecordID.glGetNextRecordID. For tdSCShopProperties and tdSCProductGroups the field list
 * has no key column, so no ID is drawn and the columns are simply carried over.
 */
#region

using System;

using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

#endregion

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    /// <summary>
    /// Has no fields, so every call works only from its two parameters and the database, and
    /// nothing is carried from one call to the next.
    /// </summary>
    public class SCShops : IBaseUpdate
    {
        
        #region gbBaseUpdate
        /// <summary>
        /// Runs the copy only when both IDs are non-empty. With either ID empty, no table is read
        /// or written, and the method still returns true.
        /// </summary>
        public Boolean gbBaseUpdate(ClientInfo
            oClientInfo, BaseUpdateInfo oUpdate)
        {
            if (oUpdate.sCopySourceID.bIsNotNullOrEmpty() && oUpdate.sNewRecordID.bIsNotNullOrEmpty())
            {
                // The source ID goes through gs2Sql once and is reused in all thirteen WHERE
                // clauses. The new ID is kept unconverted and goes through gs2Sql at each place it
                // enters an INSERT.
                String sFromID = oUpdate.sCopySourceID.gs2Sql();
                String sNewID = oUpdate.sNewRecordID;

                #region tdSCShopProperties
                {
                    //in DB stehen die Shopeinstellungen aus einer 2. Downloadshop Instanz

                    Recordset ors;
                    // The loop reads this row by position, so the order of these names fixes what
                    // ors[1] and ors[2] mean. ShopID at index 0 is fetched but never copied,
                    // because the new shop ID replaces it.
                    String sFields = "ShopID,PropertyName,PropertyValue";
                    String sFrom   = "tdSCShopProperties";
                    String sWhere  = "ShopID=" + sFromID;

                    // Fetches every property row of the source shop from the data source. If the
                    // source shop has none, the loop below never runs and nothing is inserted for
                    // this table.
                    ors = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sFrom, sWhere,
                                                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    
                    // MoveNext at the end of each pass is what advances the loop toward EOF.
                    // Without it, the first row would be inserted again and again.
                    while (!ors.EOF)
                    {
                        String sAdd;
                        // The INSERT reuses sFields as its column list, so $01, $02 and $03 must
                        // stay in the same order as those three names.
                        sAdd = "INSERT INTO tdSCShopProperties(" + sFields + ") VALUES ($01,$02,$03)";
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$01", sNewID.gs2Sql(), true);
                        // For example, with new ID 12 and a source row (7, Color, Red), the
                        // statement gets 12, Color and Red as ShopID, PropertyName and
                        // PropertyValue, each passed through gs2Sql.
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$02", ors[1].sValue.gs2Sql(), true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$03", ors[2].sValue.gs2Sql(), true);
                        DataMethods2.glDBExecute(oClientInfo, sAdd);
                        ors.MoveNext();
                    }
                }
                #endregion

                #region tdSCDimensions
                {
                    Recordset ors;
                    // In this table ShopID is the third field, so the new shop ID fills $03.
                    // ShopDimensionID at index 0 is never copied, because every copied row gets
                    // its own new key.
                    String sFields = "ShopDimensionID,DimensionID,ShopID,ShopValue,Shopvaluecode";
                    String sFrom   = "tdSCDimensions";
                    String sWhere  = "ShopID=" + sFromID;

                    ors = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sFrom, sWhere,
                                                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    while (!ors.EOF)
                    {
                        // A new key is drawn inside the loop, once per row. A source shop with
                        // four dimension rows therefore uses up four tdSCDimensions IDs, drawn one
                        // after another as the rows are inserted.
                        Int32 iID = RecordID.glGetNextRecordID(oClientInfo, "tdSCDimensions");

                        String sAdd;
                        sAdd = "INSERT INTO tdSCDimensions(" + sFields + ") VALUES ($01,$02,$03,$04,$05)";
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$01", iID, true);
                        // DimensionID is inserted as the numeric lValue, without gs2Sql. The two
                        // text columns, ShopValue and Shopvaluecode, go through gs2Sql below.
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$02", ors[1].lValue, true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$03", sNewID.gs2Sql(), true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$04", ors[3].sValue.gs2Sql(), true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$05", ors[4].sValue.gs2Sql(), true);
                        DataMethods2.glDBExecute(oClientInfo, sAdd);
                        ors.MoveNext();
                    }
                }
                #endregion

                #region tdSCProductGroups
                {
                    //in DB stehen die Shopeinstellungen aus einer 2. Downloadshop Instanz
                    Recordset ors;
                    // This field list has no key column, so no ID is drawn. The group name at
                    // index 0 and the attribute set at index 2 keep their source values, and only
                    // ShopID at index 1 changes.
                    String sFields = "ProductGroupName,ShopID,ShopAttributeSetID";
                    String sFrom   = "tdSCProductGroups";
                    String sWhere  = "ShopID=" + sFromID;

                    ors = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sFrom, sWhere,
                                                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    while (!ors.EOF)
                    {
                        String sAdd;
                        sAdd = "INSERT INTO tdSCProductGroups(" + sFields + ") VALUES ($01,$02,$03)";
                        // Unlike the other blocks, this one reads index 0, because here the first
                        // field is data rather than a key. Reordering sFields would shift which
                        // value lands in which column.
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$01", ors[0].sValue.gs2Sql(), true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$02", sNewID.gs2Sql(),        true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$03", ors[2].sValue.gs2Sql(), true);
                        DataMethods2.glDBExecute(oClientInfo, sAdd);
                        ors.MoveNext();
                    }
                }
                #endregion

                #region tdSCShopPriceGroupsCustomers
                {
                    //in DB stehen die Shopeinstellungen aus einer 2. Downloadshop Instanz
                    Recordset ors;
                    // From this table on, ShopID mostly sits at index 1. So $02 carries the new
                    // shop ID, and indexes 0 and 1 of the source row are left unread.
                    String sFields = "ShopPriceGroupsCustomersID,ShopID,PriceGroupName,ShopValue";
                    String sFrom   = "tdSCShopPriceGroupsCustomers";
                    String sWhere  = "ShopID=" + sFromID;

                    ors = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sFrom, sWhere,
                                                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    while (!ors.EOF)
                    {
                        // The fresh key is drawn under this table's name. The source key at index
                        // 0 is never reused, so source and copy rows never share a
                        // ShopPriceGroupsCustomersID.
                        Int32 iID = RecordID.glGetNextRecordID(oClientInfo, "tdSCShopPriceGroupsCustomers");

                        String sAdd;
                        sAdd = "INSERT INTO tdSCShopPriceGroupsCustomers(" + sFields + ") VALUES ($01,$02,$03,$04)";
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$01", iID,                    true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$02", sNewID.gs2Sql(),        true);
                        // PriceGroupName and ShopValue are both copied as text through gs2Sql, so
                        // only the key and the shop link differ between source and copy.
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$03", ors[2].sValue.gs2Sql(), true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$04", ors[3].sValue.gs2Sql(), true);
                        DataMethods2.glDBExecute(oClientInfo, sAdd);
                        ors.MoveNext();
                    }
                }
                #endregion

                #region tdSCShopOrderStates
                {
                    //in DB stehen die Shopeinstellungen aus einer 2. Downloadshop Instanz
                    Recordset ors;
                    // This has the same layout as tdSCDimensions: ShopID is third, so the new ID
                    // fills $03, and the order state link at index 1 is copied over.
                    String sFields = "ShopOrderStateID,OrderStateID,ShopID,ShopValue";
                    String sFrom   = "tdSCShopOrderStates";
                    String sWhere  = "ShopID=" + sFromID;

                    ors = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sFrom, sWhere,
                                                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    while (!ors.EOF)
                    {
                        Int32 iID = RecordID.glGetNextRecordID(oClientInfo, "tdSCShopOrderStates");

                        String sAdd;
                        sAdd = "INSERT INTO tdSCShopOrderStates(" + sFields + ") VALUES ($01,$02,$03,$04)";
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$01", iID,                    true);
                        // OrderStateID is copied as the numeric lValue without gs2Sql, so it keeps
                        // pointing at the same order state as in the source shop.
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$02", ors[1].lValue,          true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$03", sNewID.gs2Sql(),        true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$04", ors[3].sValue.gs2Sql(), true);
                        DataMethods2.glDBExecute(oClientInfo, sAdd);
                        ors.MoveNext();
                    }
                }
                #endregion

                #region tdSCShopUnits
                {
                    //in DB stehen die Shopeinstellungen aus einer 2. Downloadshop Instanz
                    Recordset ors;
                    // This has the same layout as tdSCShopPriceGroupsCustomers: new key, new
                    // ShopID, then UnitName and ShopValue copied as text.
                    String sFields = "ShopUnitID,ShopID,UnitName,ShopValue";
                    String sFrom   = "tdSCShopUnits";
                    String sWhere  = "ShopID=" + sFromID;

                    ors = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sFrom, sWhere,
                                                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    while (!ors.EOF)
                    {
                        // The key is drawn before the statement is built, so it is ready when $01
                        // is replaced. One ID is used per source unit row.
                        Int32 iID = RecordID.glGetNextRecordID(oClientInfo, "tdSCShopUnits");

                        String sAdd;
                        sAdd = "INSERT INTO tdSCShopUnits(" + sFields + ") VALUES ($01,$02,$03,$04)";
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$01", iID,                    true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$02", sNewID.gs2Sql(),        true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$03", ors[2].sValue.gs2Sql(), true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$04", ors[3].sValue.gs2Sql(), true);
                        DataMethods2.glDBExecute(oClientInfo, sAdd);
                        ors.MoveNext();
                    }
                }
                #endregion

                #region tdSCShopCountries
                {
                    //in DB stehen die Shopeinstellungen aus einer 2. Downloadshop Instanz
                    Recordset ors;
                    // There are six fields. Besides the new key and new ShopID, CountryID and
                    // ShopValue are copied as text, and the two template customer IDs at indexes 4
                    // and 5 are copied as numbers.
                    String sFields = "ShopCountryID,ShopID,CountryID,ShopValue,B2CTemplateCustomerID,B2BTemplateCustomerID";
                    String sFrom   = "tdSCShopCountries";
                    String sWhere  = "ShopID=" + sFromID;

                    ors = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sFrom, sWhere,
                                                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    while (!ors.EOF)
                    {
                        Int32 iID = RecordID.glGetNextRecordID(oClientInfo, "tdSCShopCountries");

                        String sAdd;
                        sAdd = "INSERT INTO tdSCShopCountries(" + sFields + ") VALUES ($01,$02,$03,$04,$05,$06)";
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$01", iID,                                true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$02", sNewID.gs2Sql(),                    true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$03", ors[2].sValue.gs2Sql(),             true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$04", ors[3].sValue.gs2Sql(),             true);
                        // For example, a source row with B2C template 301 and B2B template 302
                        // yields an insert with 301 in $05 and 302 in $06, unquoted, because
                        // lValue is used for both.
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$05", ors[4].lValue,                      true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$06", ors[5].lValue,                      true);
                        DataMethods2.glDBExecute(oClientInfo, sAdd);
                        ors.MoveNext();
                    }
                }
                #endregion

                #region tdSCShopLanguages
                {
                    //in DB stehen die Shopeinstellungen aus einer 2. Downloadshop Instanz
                    Recordset ors;
                    // ShopDefaultLanguage at index 4 is copied as a number. Whichever language row
                    // carries that flag in the source shop carries the same value in the copy.
                    String sFields = "ShopLanguageID,ShopID,LanguageID,ShopValue,ShopDefaultLanguage";
                    String sFrom   = "tdSCShopLanguages";
                    String sWhere  = "ShopID=" + sFromID;

                    ors = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sFrom, sWhere,
                                                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    while (!ors.EOF)
                    {
                        // Each language row of the source shop gets a separate new key from the
                        // tdSCShopLanguages sequence.
                        Int32 iID = RecordID.glGetNextRecordID(oClientInfo, "tdSCShopLanguages");

                        String sAdd;
                        sAdd = "INSERT INTO tdSCShopLanguages(" + sFields + ") VALUES ($01,$02,$03,$04,$05)";
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$01", iID,                                true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$02", sNewID.gs2Sql(),                    true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$03", ors[2].sValue.gs2Sql(),             true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$04", ors[3].sValue.gs2Sql(),             true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$05", ors[4].lValue,                      true);
                        DataMethods2.glDBExecute(oClientInfo, sAdd);
                        ors.MoveNext();
                    }
                }
                #endregion

                #region tdSCShopPaymentConditions
                {
                    //in DB stehen die Shopeinstellungen aus einer 2. Downloadshop Instanz
                    Recordset ors;
                    // PaymentConditionID and CondIsPayed are numeric (lValue), and ShopValue is
                    // text (gs2Sql). The new row is therefore linked to the same payment condition
                    // with the same paid flag.
                    String sFields = "ShopPaymentConditionID,ShopID,PaymentConditionID,ShopValue,CondIsPayed";
                    String sFrom   = "tdSCShopPaymentConditions";
                    String sWhere  = "ShopID=" + sFromID;

                    ors = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sFrom, sWhere,
                                                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    while (!ors.EOF)
                    {
                        // A new key is drawn per payment condition row, so two source rows give
                        // two distinct ShopPaymentConditionID values.
                        Int32 iID = RecordID.glGetNextRecordID(oClientInfo, "tdSCShopPaymentConditions");

                        String sAdd;
                        sAdd = "INSERT INTO tdSCShopPaymentConditions(" + sFields + ") VALUES ($01,$02,$03,$04,$05)";
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$01", iID,                    true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$02", sNewID.gs2Sql(),        true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$03", ors[2].lValue,          true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$04", ors[3].sValue.gs2Sql(), true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$05", ors[4].lValue,          true);
                        DataMethods2.glDBExecute(oClientInfo, sAdd);
                        ors.MoveNext();
                    }
                }
                #endregion

                #region tdSCShopShipmentConditions
                {
                    //in DB stehen die Shopeinstellungen aus einer 2. Downloadshop Instanz
                    Recordset ors;
                    // Apart from the new key and the new ShopID, ShipmentCondName and ShopValue
                    // are both copied as text through gs2Sql.
                    String sFields = "ShopShipmentConditionID,ShopID,ShipmentCondName,ShopValue";
                    String sFrom   = "tdSCShopShipmentConditions";
                    String sWhere  = "ShopID=" + sFromID;

                    ors = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sFrom, sWhere,
                                                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    while (!ors.EOF)
                    {
                        Int32 iID = RecordID.glGetNextRecordID(oClientInfo, "tdSCShopShipmentConditions");

                        String sAdd;
                        sAdd = "INSERT INTO tdSCShopShipmentConditions(" + sFields + ") VALUES ($01,$02,$03,$04)";
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$01", iID,                    true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$02", sNewID.gs2Sql(),        true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$03", ors[2].sValue.gs2Sql(), true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$04", ors[3].sValue.gs2Sql(), true);
                        DataMethods2.glDBExecute(oClientInfo, sAdd);
                        ors.MoveNext();
                    }
                }
                #endregion

                #region tdSCShopTaxProducts
                {
                    //in DB stehen die Shopeinstellungen aus einer 2. Downloadshop Instanz
                    Recordset ors;
                    // TaxID at index 2 is copied as a number via lValue, and ShopValue as text, so
                    // the copy points to the same tax entries.
                    String sFields = "ShopTaxProductID,ShopID,TaxID,ShopValue";
                    String sFrom   = "tdSCShopTaxProducts";
                    String sWhere  = "ShopID=" + sFromID;

                    ors = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sFrom, sWhere,
                                                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    while (!ors.EOF)
                    {
                        Int32 iID = RecordID.glGetNextRecordID(oClientInfo, "tdSCShopTaxProducts");

                        String sAdd;
                        sAdd = "INSERT INTO tdSCShopTaxProducts(" + sFields + ") VALUES ($01,$02,$03,$04)";
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$01", iID,                    true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$02", sNewID.gs2Sql(),        true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$03", ors[2].lValue,          true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$04", ors[3].sValue.gs2Sql(), true);
                        DataMethods2.glDBExecute(oClientInfo, sAdd);
                        ors.MoveNext();
                    }
                }
                #endregion

                #region tdSCShopCurrencies
                {
                    //in DB stehen die Shopeinstellungen aus einer 2. Downloadshop Instanz
                    Recordset ors;
                    // CurrUnit is copied as text and ShopDefaultCurrency as a number, so the
                    // source shop's default currency flag carries over row by row.
                    String sFields = "ShopCurrencyID,ShopID,CurrUnit,ShopValue,ShopDefaultCurrency";
                    String sFrom   = "tdSCShopCurrencies";
                    String sWhere  = "ShopID=" + sFromID;

                    ors = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sFrom, sWhere,
                                                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    while (!ors.EOF)
                    {
                        Int32 iID = RecordID.glGetNextRecordID(oClientInfo, "tdSCShopCurrencies");

                        String sAdd;
                        sAdd = "INSERT INTO tdSCShopCurrencies(" + sFields + ") VALUES ($01,$02,$03,$04,$05)";
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$01", iID,                    true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$02", sNewID.gs2Sql(),        true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$03", ors[2].sValue.gs2Sql(), true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$04", ors[3].sValue.gs2Sql(), true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$05", ors[4].lValue,          true);
                        DataMethods2.glDBExecute(oClientInfo, sAdd);
                        ors.MoveNext();
                    }
                }
                #endregion

                #region tdSCAddressTitles
                {
                    //in DB stehen die Shopeinstellungen aus einer 2. Downloadshop Instanz
                    Recordset ors;
                    // The key column is ConnectorAddressTitleID. As in tdSCDimensions and
                    // tdSCShopOrderStates, ShopID is third, so the new ID fills $03.
                    String sFields = "ConnectorAddressTitleID,AddressTitleID,ShopID,ShopValue";
                    String sFrom   = "tdSCAddressTitles";
                    String sWhere  = "ShopID=" + sFromID;

                    ors = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sFrom, sWhere,
                                                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    while (!ors.EOF)
                    {
                        Int32 iID = RecordID.glGetNextRecordID(oClientInfo, "tdSCAddressTitles");

                        String sAdd;
                        sAdd = "INSERT INTO tdSCAddressTitles(" + sFields + ") VALUES ($01,$02,$03,$04)";
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$01", iID,                    true);
                        // AddressTitleID at index 1 is copied via sValue and gs2Sql, and ShopValue
                        // at index 3 the same way.
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$02", ors[1].sValue.gs2Sql(), true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$03", sNewID.gs2Sql(),        true);
                        sAdd = Sys.Tools.StringFunctions.Replace(sAdd, "$04", ors[3].sValue.gs2Sql(), true);
                        DataMethods2.glDBExecute(oClientInfo, sAdd);
                        ors.MoveNext();
                    }
                    ors.Close();
                }
                #endregion

            }
            // Reached whether or not the copy ran. The caller gets true both when rows were copied
            // and when one of the IDs was missing.
            return true;
        }
        #endregion
    }
}
