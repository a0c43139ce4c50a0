/*
 * Holds one stock-inventory line in memory and moves it between the tdInventoryPos tables and the
 * caller. The line is filled either by gbInit, which starts an unsaved line for a product with
 * lPosID 0, or by one of the gbLoad overloads, which read a stored line; both also derive the
 * variant, serial and charge flags from the product's dimensions. gbUpdateInventoryPos writes the
 * line back. It first creates the row through InventoryOpen when lPosID is still 0, then hands any
 * variant XML in sVariantInfo to mbUpdateVariants, which rewrites the per-variant and per-serial
 * counts. gsGetVariantXml builds that XML from the stored variant and serial rows. The public
 * methods catch exceptions, log them through ClientInfo and return false or an empty string
 * instead of throwing.
 */
using System;
using dorrador.BusinessTasks.Stock.StockVariants;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.Extensions;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Data.DataMethods2;
using static dorrador.Sys.Data.DataTools;
using static dorrador.Sys.Data.PublicEnums;
using static dorrador.Sys.Main.Dictionary;
using static dorrador.Sys.Tools.BasicFunctions;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Tools.StringFunctions;

namespace dorrador.BusinessTasks.Stock.StockInventory
{
    /// <summary>
    /// Eine Inventurposition
    /// </summary>
    public class InventoryPos
    {
        /// <summary>
        /// Die Position selbst
        /// </summary>
        public int lPosID { get; set; }

        /// <summary>
        /// Artikelidentifikation
        /// </summary>
        private int mlProductID;
        /// <summary>
        /// Filled by gbInit or by the three-argument gbLoad; the product lookups in gbLoad and
        /// gsGetVariantXml and the position insert in gbUpdateInventoryPos all key on it.
        /// </summary>
        public int lProductID { get => mlProductID; set => mlProductID = value; }

        /// <summary>
        /// Warehouse identification
        /// </summary>
        private int mlWarehouseID;
        /// <summary>
        /// gbInit leaves this untouched, so after gbInit it holds whatever the caller assigned;
        /// gbUpdateInventoryPos passes it on when it creates a new line.
        /// </summary>
        public int lWarehouseID { get => mlWarehouseID; set => mlWarehouseID = value; }

        /// <summary>
        /// Inventory header identification
        /// </summary>
        private int mlInventoryID;
        /// <summary>
        /// Used by gbUpdateInventoryPos both for the tdInventory CountDate update and as the header
        /// of a newly created line.
        /// </summary>
        public int lInventoryID { get => mlInventoryID; set => mlInventoryID = value; }

        /// <summary>
        /// Join table: inventory line identification
        /// </summary>
        private int mlInventoryPosID;
        /// <summary>
        /// Together with lInventoryID this identifies a row in tdInventoryPos; gbUpdateInventoryPos
        /// reads it back by PosID after saving, so a newly created line gets its value there.
        /// </summary>
        public int lInventoryPosID { get => mlInventoryPosID; set => mlInventoryPosID = value; }

        /// <summary>
        /// fixed variant (product attribute per product)
        /// </summary>
        private int mlFixVariantID;
        /// <summary>
        /// A non-zero value alone makes gsGetVariantXml build variant XML, even for a product with
        /// no variant or serial dimensions.
        /// </summary>
        public int lFixVariantID { get => mlFixVariantID; set => mlFixVariantID = value; }

        /// <summary>
        /// Product variant information
        /// </summary>
        private string msVariantInfo;
        /// <summary>
        /// Holds the XML from gsGetVariantXml after gbLoad. When it is non-empty on save, it is
        /// parsed and applied by mbUpdateVariants; when it is empty, the variant and serial rows
        /// are only touched if the counted balance is 0.
        /// </summary>
        public string sVariantInfo { get => msVariantInfo; set => msVariantInfo = value; }
        

        /// <summary>
        /// Product average value
        /// </summary>
        private decimal mcAverageValue;
        /// <summary>
        /// Written on save only if bSetAverageValue is set; otherwise the stored AverageValue
        /// becomes null.
        /// </summary>
        public decimal cAverageValue { get => mcAverageValue; set => mcAverageValue = value; }

        /// <summary>
        /// System stock level
        /// </summary>
        private decimal mcBalanceSystem;
        /// <summary>
        /// Loaded by gbLoad but not written back by gbUpdateInventoryPos.
        /// </summary>
        public decimal cBalanceSystem { get => mcBalanceSystem; set => mcBalanceSystem = value; }

        /// <summary>
        /// Balance count
        /// </summary>
        private decimal mcBalanceCount;
        /// <summary>
        /// Saved as BalanceCount unless bResetBalanceCount is set, and passed into the variant XML
        /// as Quantity; a value of 0 with no variant XML also sets the variant and serial rows to 0
        /// or null.
        /// </summary>
        public decimal cBalanceCount { get => mcBalanceCount; set => mcBalanceCount = value; }

        /// <summary>
        /// Count date
        /// </summary>
        private DateTime mdtCountDate;
        /// <summary>
        /// gbUpdateInventoryPos takes a parameter with the same name, and that parameter, not this
        /// property, is what it writes to tdInventory.
        /// </summary>
        public DateTime dtCountDate { get => mdtCountDate; set => mdtCountDate = value; }

        /// <summary>
        /// Fix Product Variant
        /// </summary>
        private bool mbFixVariant;
        public bool bFixVariant { get => mbFixVariant; set => mbFixVariant = value; }

        /// <summary>
        /// Product was fast counted
        /// </summary>
        private bool mbFastCounted;
        /// <summary>
        /// Loaded from IsFastCounted; gbUpdateInventoryPos does not write it back.
        /// </summary>
        public bool bFastCounted { get => mbFastCounted; set => mbFastCounted = value; }

        /// <summary>
        /// Opening price 
        /// </summary>
        private decimal mcPriceOpen;
        public decimal cPriceOpen { get => mcPriceOpen; set => mcPriceOpen = value; }

        /// <summary>
        /// Closing price
        /// </summary>
        private decimal mcPriceClose;
        public decimal cPriceClose { get => mcPriceClose; set => mcPriceClose = value; }

        /// <summary>
        /// Unit used for the inventory
        /// </summary>
        private string msInventoryUnit;
        /// <summary>
        /// Saved only when it differs from sUnit; a line counted in the base unit stores an empty
        /// string in InventoryUnit.
        /// </summary>
        public string sInventoryUnit { get => msInventoryUnit; set => msInventoryUnit = value; }

        /// <summary>
        /// Base unit of the product
        /// </summary>
        private string msUnit;
        /// <summary>
        /// Passed as Unit into the variant XML and compared with sInventoryUnit on save.
        /// </summary>
        public string sUnit { get => msUnit; set => msUnit = value; }

        /// <summary>
        /// Has Variants
        /// </summary>
        private bool mbHasVariants;
        /// <summary>
        /// Read-only; set by gbInit and the three-argument gbLoad from a count of product
        /// dimensions whose type has IsSerialNumber=0.
        /// </summary>
        public bool bHasVariants { get => mbHasVariants; }

        /// <summary>
        /// Has Serials
        /// </summary>
        private bool mbHasSerials;
        /// <summary>
        /// Read-only; set the same way from dimensions whose type has IsSerialNumber=-1.
        /// </summary>
        public bool bHasSerials { get => mbHasSerials; }

        /// <summary>
        /// Has Charges
        /// </summary>
        private bool mbHasCharges;
        /// <summary>
        /// Read-only; set by an existence check for a dimension type with IsCharge=-1 rather than
        /// by a count, and not passed into the variant XML.
        /// </summary>
        public bool bHasCharges { get => mbHasCharges; }

        /// <summary>
        /// Has Average Value
        /// </summary>
        private bool mbSetAverageValue;
        /// <summary>
        /// Decides whether the save writes cAverageValue or null; it starts as false.
        /// </summary>
        public bool bSetAverageValue { get => mbSetAverageValue; set => mbSetAverageValue = value; }
        /// <summary>
        /// When true, the save stores BalanceCount as null instead of cBalanceCount. If the count
        /// is then 0 and there is no variant XML, the variant and serial rows are nulled instead of
        /// zeroed.
        /// </summary>
        private bool mbResetBalanceCount = false;
        public bool bResetBalanceCount { get => mbResetBalanceCount; set => mbResetBalanceCount = value; }
        /// <summary>
        /// Backing store for moInventoryOpen; it stays null until a save has to create a new line.
        /// </summary>
        private InventoryOpen moInventoryOpenInt;
        private InventoryOpen moInventoryOpen
        {
            // Creates the InventoryOpen helper on first use and reuses it for the rest of this
            // object's life.
            get
            {
                if (moInventoryOpenInt == null)
                    moInventoryOpenInt = new InventoryOpen();
                return moInventoryOpenInt;
            }
        }
        /// <summary>
        /// Initialize a new inventory position with ProductID parameter
        /// </summary>
        /// <param name="oClientInfo">Active ClientInfo</param>
        /// <param name="lProductID">ProductID</param>
        /// <returns></returns>
        public bool gbInit(ClientInfo oClientInfo, int lProductID)
        {
            Recordset oRst;
            try
            {
                // A PosID of 0 marks the object as an unsaved line, which makes
                // gbUpdateInventoryPos create the row.
                lPosID = 0;
                this.lProductID = lProductID;

                // One query returns the product row plus two counts over its dimensions: variant
                // dimensions (IsSerialNumber=0) and serial-number dimensions (IsSerialNumber=-1).
                // Of the selected columns, only the two counts are read here.
                oRst = grsGetDBRecordset(oClientInfo, "Matchcode,BaseUnit,Warehouse,ProductNumber,StockUnit,IsStock, " +
                                                      " HasVariants = (Select count(*) from tdProductDimensions, tdDimensions, tdDimensionTypes " +
                                                      " Where tdProductDimensions.DimensionID = tdDimensions.DimensionID " +
                                                      "   AND tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID " +
                                                      "   AND ProductID=" + lProductID.ToString() +
                                                      "   AND IsSerialNumber=0), HasSerialNumbers = (Select count(*) from tdProductDimensions, tdDimensions, tdDimensionTypes " +
                                                      " Where tdProductDimensions.DimensionID = tdDimensions.DimensionID " +
                                                      "   AND tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID " +
                                                      "   AND ProductID=" + lProductID.ToString() +
                                                      "   AND IsSerialNumber=-1)",
                                                      "tdProducts inner join tdProducttypes on tdProducts.productType = tdProducttypes.productTypeID",
                                                      "ProductID=" + lProductID.ToString(),
                                                      "", "", wfEnumDataSources.wfDataSourceData);


                //For products elements have to be read additionally. 
                mbHasVariants = gbCBool(IIf(oRst.get_Fields("HasVariants").lValue > 0, -1, 0));
                // Each count is mapped to -1 when above zero and to 0 otherwise before conversion,
                // so two serial dimensions give the same flag as one.
                mbHasSerials = gbCBool(IIf(oRst.get_Fields("HasSerialNumbers").lValue > 0, -1, 0));

                //Charges
                mbHasCharges = gbDBExists(oClientInfo, "ProductID", "tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID=d.DimensionID INNER JOIN tdDimensionTypes dt ON d.DimensionType=dt.DimensionTypeID", "ProductID=" + lProductID + " AND dt.IsCharge=-1");
                oRst.Close();
                return true;
            }
            catch (Exception ex)
            {
                // Flags already assigned before the failure keep their new values when false is
                // returned.
                oClientInfo.LogSysEvent("dorrador.BusinessTasks.Stock.StockInventory.InventoryPos.New:Error create new InventoryPos - ProductID=" + lProductID.ToString() + ":" + ex.Message);
                return false;
            }
        }
        /// <summary>
        /// Initialize a new inventory position with PosID parameter
        /// </summary>
        /// <param name="oClientInfo">Active ClientInfo</param>
        /// <param name="lPosID">Primary Key of tdInventory</param>
        /// <returns></returns>
        public bool gbLoad(ClientInfo oClientInfo, int lPosID)
        {
            Recordset oRst;
            bool bReturn = false;

            try
            {
                // Looks the row up by its PosID and then reloads it through the two-part key, so
                // both overloads fill the object the same way.
                oRst = grsGetDBRecordset(oClientInfo, "*", "tdInventoryPos", "PosID=" + lPosID.ToString(), "", "", wfEnumDataSources.wfDataSourceData);
                // When no row matches, false is returned without changing any member.
                if (!oRst.EOF)
                    bReturn = gbLoad(oClientInfo, oRst.get_Fields("InventoryID").lValue, oRst.get_Fields("InventoryPosID").lValue);
                else
                    bReturn = false;
                oRst.Close();
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("dorrador.BusinessTasks.Stock.StockInventory.InventoryPos.gbLoad:Error loading InventoryPos - PosID=" + lPosID.ToString() + ":" + ex.Message);
            }

            // false both when no row exists and when an exception was logged.
            return bReturn;
        }
        /// <summary>
        /// Initialize a new inventory position with inventory position parameters
        /// </summary>
        /// <param name="oClientInfo">Active ClientInfo</param>
        /// <param name="lInventoryID">Primary Key of header (table tdInventory)</param>
        /// <param name="lInventoryPosID">Secondary Key of table tdInventoryPos</param>
        /// <returns></returns>
        public bool gbLoad(ClientInfo oClientInfo, int lInventoryID, int lInventoryPosID)
        {
            Recordset oRst;
            bool bReturn = false;

            try
            {
                // Only the first matching row is read.
                oRst = grsGetDBRecordset(oClientInfo, "*", "tdInventoryPos", "InventoryID=" + lInventoryID.ToString() + " AND InventoryPosID=" + lInventoryPosID.ToString(), "", "", wfEnumDataSources.wfDataSourceData);
                if (!oRst.EOF)
                {
                    // The values go to the backing members, so the product query below already
                    // sees the loaded product ID through lProductID.
                    mlProductID = oRst.get_Fields("ProductID").lValue;
                    mlWarehouseID = oRst.get_Fields("WarehouseID").lValue;
                    mlFixVariantID = oRst.get_Fields("FixVariantID").lValue;
                    mcBalanceSystem = oRst.get_Fields("BalanceSystem").cValue;
                    mcBalanceCount = oRst.get_Fields("BalanceCount").cValue;
                    mcAverageValue = oRst.get_Fields("AverageValue").cValue;

                    mlInventoryID = oRst.get_Fields("InventoryID").lValue;
                    // Taken from the argument rather than from the row; both are equal because the
                    // query filters on it.
                    mlInventoryPosID = lInventoryPosID;

                    mbFastCounted = oRst.get_Fields("IsFastCounted").bValue;
                    msInventoryUnit = oRst.get_Fields("InventoryUnit").sValue;
                    msUnit = oRst.get_Fields("Unit").sValue;

                    mcPriceClose = oRst.get_Fields("PriceClose").cValue;
                    mcPriceOpen = oRst.get_Fields("PriceOpen").cValue;
                    // PosID is needed afterwards by gsGetVariantXml and by every save.
                    lPosID = oRst.get_Fields("PosID").lValue;

                    //read additional infos from Product table, because info is not in view
                    Recordset oRstProd;
                    // Same product query as in gbInit; it runs on lProductID, which the assignment
                    // above has just set to the row's product.
                    oRstProd = grsGetDBRecordset(oClientInfo, "Matchcode,BaseUnit,Warehouse,ProductNumber,StockUnit,IsStock, "+ 
                                                      " HasVariants = (Select count(*) from tdProductDimensions, tdDimensions, tdDimensionTypes "+ 
                                                      " Where tdProductDimensions.DimensionID = tdDimensions.DimensionID " +
                                                      "   AND tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID " +
                                                      "   AND ProductID=" + lProductID.ToString() +
                                                      "   AND IsSerialNumber=0), HasSerialNumbers = (Select count(*) from tdProductDimensions, tdDimensions, tdDimensionTypes " +
                                                      " Where tdProductDimensions.DimensionID = tdDimensions.DimensionID " +
                                                      "   AND tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID " +
                                                      "   AND ProductID=" + lProductID.ToString() +
                                                      "   AND IsSerialNumber=-1)",
                                                      "tdProducts inner join tdProducttypes on tdProducts.productType = tdProducttypes.productTypeID", 
                                                      "ProductID=" + lProductID.ToString(),
                                                      "", "", wfEnumDataSources.wfDataSourceData);


                    //For products elements have to be read additionally. 
                    mbHasVariants = gbCBool(IIf(oRstProd.get_Fields("HasVariants").lValue > 0, -1, 0));
                    mbHasSerials = gbCBool(IIf(oRstProd.get_Fields("HasSerialNumbers").lValue > 0, -1, 0));
                    oRstProd.Close();
                    // Uses lPosID, lProductID, the counted quantity and the variant flags set above,
                    // so it must stay after those assignments.
                    msVariantInfo = gsGetVariantXml(oClientInfo, false, false);
                    //Charges
                    mbHasCharges = gbDBExists(oClientInfo, "ProductID", "tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID=d.DimensionID INNER JOIN tdDimensionTypes dt ON d.DimensionType=dt.DimensionTypeID", "ProductID=" + oRst.get_Fields("ProductID").lValue.ToString() + " AND dt.IsCharge=-1");                    
                    // Reached only after the variant XML and the charge check ran. Failures inside
                    // gsGetVariantXml are logged there and leave msVariantInfo empty without
                    // making this load fail.
                    bReturn = true;
                }
                else
                    bReturn = false;
                // The line's recordset is closed only here because the charge query above still
                // reads ProductID from it.
                oRst.Close();
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("dorrador.BusinessTasks.Stock.StockInventory.InventoryPos.gbLoad:Error loading InventoryPos - InventoryID=" + lInventoryID.ToString() + "/InventoryPosID:" + lInventoryPosID.ToString() + ":" + ex.Message);
            }

            return bReturn;
        }
        /// <summary>
        /// Update current inventory position
        /// </summary>
        /// <param name="oClientinfo">Active ClientInfo</param>
        /// <param name="dtCountDate">Date of count</param>
        /// <returns></returns>
        public bool gbUpdateInventoryPos(ClientInfo oClientinfo, DateTime dtCountDate)
        {
            try
            {
                //update CountDate in tdInventory
                glDBUpdate(oClientinfo, "tdInventory", "CountDate=" + gsDate2Sql(dtCountDate), "InventoryID=" + lInventoryID.ToString());
                
                //If inventory position is new (lPosID = 0), a new position with product id is createt
                if (lPosID == 0)
                {                
                    // InventoryOpen creates the row for header, warehouse and product, and its
                    // result is converted to the new PosID; a result of 0 counts as failure.
                    lPosID = glCInt(moInventoryOpen.lAddInventoryPosition(oClientinfo, lInventoryID, lWarehouseID, lProductID));
                    if (lPosID == 0)
                    {
                        // Recorded in oErrors with code 4000 rather than logged, and nothing else
                        // is saved; the CountDate update above has already been done.
                        oClientinfo.oErrors.bAdd(4000, gsTranslate(oClientinfo, "Folgender Artikel konnte nicht hinzugefügt werden:" + lProductID.ToString()), "Inventur", wfEnumErrorTypes.wfErrorTypeError, 0);
                        return false;
                    }
                }

                // Always true at this point, since a zero PosID has already returned above.
                if (lPosID != 0)
                {
                    string sUpdate;

                    //Is balance null
                    bool bResetBalanceCountInternal;
                    // The local flag is the inverse of bResetBalanceCount: true when a real count
                    // is stored and false when it is nulled. It later decides between 0 and null
                    // for the child rows.
                    if (!bResetBalanceCount)
                    {
                        sUpdate = "BalanceCount=" + Str(cBalanceCount);
                        bResetBalanceCountInternal = true;
                    }
                    else
                    {
                        sUpdate = "BalanceCount=null";
                        bResetBalanceCountInternal = false;
                    }

                    //Average
                    if (bSetAverageValue)
                        sUpdate += ",AverageValue=" + Str(cAverageValue);
                    else
                        sUpdate += ",AverageValue=null";

                    //Different inventory unit to base unit
                    if (sUnit != sInventoryUnit)
                        sUpdate += ",InventoryUnit=" + gsStr2Sql(sInventoryUnit);
                    else
                        sUpdate += ",InventoryUnit=" + gsStr2Sql("");

                    //update tdInventoryPos entry
                    glDBUpdate(oClientinfo, "tdInventoryPos", sUpdate, "PosID=" + lPosID.ToString());

                    //Variant information
                    if (sVariantInfo.bIsNotNullOrEmpty())
                    {
                        // The XML is parsed only here; a parse failure goes to the catch below,
                        // and the position row keeps the values already written.
                        XmlDocument oXMLVariantInfo = new XmlDocument();
                        oXMLVariantInfo.loadXML(sVariantInfo);

                        // Code 4001 is reported when any insert in mbUpdateVariants fails; the
                        // zeroing that method did first stays in the database.
                        if (!mbUpdateVariants(oClientinfo, lPosID, oXMLVariantInfo))
                        {
                            oClientinfo.oErrors.bAdd(4001, gsTranslate(oClientinfo, "Die Varianteninformationen zu dem folgenden Artikel konnte nicht gespeichert werden :" + lProductID.ToString()), "Inventur", wfEnumErrorTypes.wfErrorTypeError, 0);
                            return false;
                        }
                    }
                    else if (cBalanceCount == 0)
                    {
                        //Was removed, so balancecount has to be 0
                        if (bResetBalanceCountInternal)
                        {
                            // Example: with a count of 0 and no variant XML, every variant and
                            // serial row of the position gets BalanceCount 0; with
                            // bResetBalanceCount set, they become null instead. With a count of 5,
                            // these rows are left as they are.
                            glDBUpdate(oClientinfo, "tdInventoryPosVariant", "BalanceCount=0", "PosID=" + lPosID.ToString());
                            glDBUpdate(oClientinfo, "tdInventoryPosSerialNumbers", "BalanceCount=0", "PosID= " + lPosID.ToString());
                        }
                        else
                        {
                            glDBUpdate(oClientinfo, "tdInventoryPosVariant", "BalanceCount=null", "PosID=" + lPosID.ToString());
                            glDBUpdate(oClientinfo, "tdInventoryPosSerialNumbers", "BalanceCount=null", "PosID= " + lPosID.ToString());
                        }
                    }
                }
                // Read back after every successful save, so a freshly created line also gets the
                // InventoryPosID that gbLoad needs for its two-part key.
                lInventoryPosID = glGetDBValue(oClientinfo, "InventoryPosID", "tdInventoryPos", "PosID=" + lPosID.ToString());
                return true;
            }
            catch (Exception ex)
            {
                // Failures of the SQL calls or of XML parsing end here with false; work done
                // before the failure is not undone in this method.
                oClientinfo.LogSysEvent("Error in dorrador.BusinessTasks.Stock.StockInventory.InventoryPos.bUpdateInventoryPos: " + ex.Message);
                return false;
            }
        }
        /// <summary>
        /// Analyse variant information of this product/position
        /// </summary>
        /// <param name="oClientInfo">Active ClientInfo</param>
        /// <param name="bOnlyConfigs">XML info is only for configuration - values are not loaded</param>
        /// <param name="bNewPos">XML info is loaded for a new configuration, existing values are not loaded</param>
        /// <returns></returns>
        public string gsGetVariantXml(ClientInfo oClientInfo, bool bOnlyConfigs, bool bNewPos)
        {
            try
            {
                //Check if this product needs variant informations
                if (lFixVariantID == 0 && !bHasVariants && !bHasSerials)
                    return "";

                VariantInfo oVariant = new VariantInfo();


                // Header properties describe the product and the position; flag-like values are
                // passed as -1 and 0 rather than as booleans.
                oVariant.oMember.set_Prop("ProductID", lProductID);
                oVariant.oMember.set_Prop("ProductNumber", gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + lProductID.ToString()));
                oVariant.oMember.set_Prop("Matchcode", gsGetDBValue(oClientInfo, "Name1", "tdProducts", "ProductID=" + lProductID.ToString()));
                // This is the position's counted balance, not the sum of the variant rows read
                // below.
                oVariant.oMember.set_Prop("Quantity", cBalanceCount);
                oVariant.oMember.set_Prop("Unit", sUnit);
                oVariant.oMember.set_Prop("UnitDecimals", glGetDBValue(oClientInfo, "BaseDecimals", "tdProducts", "ProductID=" + lProductID.ToString()));
                oVariant.oMember.set_Prop("HasVariants", bHasVariants);
                oVariant.oMember.set_Prop("HasSerialNumbers", bHasSerials);

                oVariant.oMember.set_Prop("Warehouse", lWarehouseID);
                // Apart from PosID, these values are the same on every call; ShowSingle starts at
                // 0 and can only be switched below.
                oVariant.oMember.set_Prop("AddQuantity", -1);
                oVariant.oMember.set_Prop("DisableSerialNumbers", 0);
                oVariant.oMember.set_Prop("ShowAllVariants", -1);
                oVariant.oMember.set_Prop("PosID", lPosID);
                oVariant.oMember.set_Prop("ShowSingle", 0);

                // bNewPos only decides whether this VariantPrices lookup runs; the stored variant
                // rows below are read in both cases.
                if (!bNewPos)
                {
                    //If the product belongs to a variantpriceset, the last configuration has to be shown, so only one configuration is needed.
                    if (glGetDBValue(oClientInfo, "VariantPrices", "tdProducts", "ProductID=" + lProductID.ToString()) != 0)
                        oVariant.oMember.set_Prop("ShowSingle", -1);
                }

                //read variant information from tables
                Recordset oRst, oRstSerial;
                VariantInfoPos oVariantPos;
                // Rows are matched by lPosID, and each one becomes a VariantInfoPos with its
                // count, variant ID and description.
                oRst = grsGetDBRecordset(oClientInfo, "*", "tdInventoryPosVariant ", "PosID=" + lPosID.ToString(), "", "", wfEnumDataSources.wfDataSourceData);
                while (!oRst.EOF)
                {
                    oVariantPos = new VariantInfoPos();

                    oVariantPos.cQuantity = oRst.get_Fields("BalanceCount").cValue;
                    oVariantPos.lVariantID = oRst.get_Fields("VariantID").lValue;
                    // Each variant row costs one extra query for its description and one more for
                    // its serials.
                    oVariantPos.sVariantDesc = gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", "VariantID=" + oVariantPos.lVariantID.ToString());

                    //read serialnumbers
                    oRstSerial = grsGetDBRecordset(oClientInfo, "*", "tdInventoryPosSerialNumbers", "PosID=" + lPosID.ToString() + " AND PosVariantID=" + oRst.get_Fields("PosVariantID").lValue.ToString(), "", "", wfEnumDataSources.wfDataSourceData);
                    while (!oRstSerial.EOF)
                    {
                        // Serials are matched by both PosID and PosVariantID, so each IdentGroup
                        // lands under the variant row it belongs to.
                        oVariantPos.IdentGroups.Add(oRstSerial.get_Fields("Identgroup").sValue, "");
                        oRstSerial.MoveNext();
                    }
                    oRstSerial.Close();

                    oVariant.VariantPositions.Add(oVariantPos);
                    oRst.MoveNext();
                }
                oRst.Close();

                // bOnlyConfigs is passed to sXML, and CR/LF pairs are removed from the result.
                return Replace(oVariant.sXML(bOnlyConfigs), vbCrLf(), "");
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("Error in dorrador.BusinessTasks.Stock.StockInventory.InventoryPos.gsGetVariantXml: " + ex.Message);
                // An empty string here looks the same as the early return for products without
                // variants, so gbUpdateInventoryPos then skips mbUpdateVariants.
                return "";
            }
        }
        /// <summary>
        /// Insert variant information on saving
        /// </summary>
        /// <param name="oClientinfo">Active ClientInfo</param>
        /// <param name="lPosID">Current selected position</param>
        /// <param name="oXMLVariantInfo">XMLDocument with variant information</param>
        /// <returns>false on error</returns>
        private bool mbUpdateVariants(ClientInfo oClientinfo, int lPosID, XmlDocument oXMLVariantInfo)
        {
            int lVariantID;
            string sSerials, sSQL;
            decimal cQuantity;
            // Stays 0 unless this iteration inserted a variant row; the serial step takes 0 as the
            // signal to look up the existing row.
            int lPosVariantID = 0;

            //all old serials sets quantity to zero
            glDBUpdate(oClientinfo, "tdInventoryPosSerialNumbers", "BalanceCount=0", "PosID= " + lPosID.ToString());
            // Zeroing every row first means that variants and serials missing from the XML end
            // with count 0 instead of being deleted; the updates below raise only those that are
            // listed.
            glDBUpdate(oClientinfo, "tdInventoryPosVariant", "BalanceCount=0", "PosID= " + lPosID.ToString());

            //search all variants
            foreach (XmlNode oVariantInfo in oXMLVariantInfo.selectNodes("//*/Variant"))
            {

                //Get neccasary information for saving
                lVariantID = glCInt(oVariantInfo.selectSingleNode("VariantID").text);
                // VariantID and Quantity are converted with glCInt and gcCCur; IdentGroups stays
                // raw text holding ';'-separated entries.
                cQuantity = gcCCur(oVariantInfo.selectSingleNode("Quantity").text);
                sSerials = oVariantInfo.selectSingleNode("IdentGroups").text;

                //update variant, information is not saved a second time
                if (glDBUpdate(oClientinfo, "tdInventoryPosVariant", "BalanceCount=" + Str(cQuantity), "PosID=" + lPosID.ToString() + " AND VariantID=" + lVariantID.ToString()) != 1)
                {
                    //No variant item exist (normal when no element exists)
                    lPosVariantID = glGetDBValue(oClientinfo, "max(PosVariantID)", "tdInventoryPosVariant", "PosID=" + lPosID.ToString());
                    // New PosVariantIDs continue the position's own sequence: with rows 1 and 2
                    // already present, the next insert gets 3.
                    lPosVariantID += 1;

                    //insert variant line
                    sSQL = "Insert tdInventoryPosVariant(PosID,PosVariantID,VariantID,BalanceCount) Values($1$,$2$,$3$,$4$)";
                    // The placeholders are replaced by the values as text, and the quantity goes
                    // through Str as in the update above.
                    sSQL = Replace(sSQL, "$1$", lPosID, true);
                    sSQL = Replace(sSQL, "$2$", lPosVariantID, true);
                    sSQL = Replace(sSQL, "$3$", lVariantID, true);
                    sSQL = Replace(sSQL, "$4$", Str(cQuantity), true);

                    // An insert that does not affect exactly one row stops the method with false;
                    // variants handled earlier in the loop stay saved.
                    if (glDBExecute(oClientinfo, sSQL) != 1)
                    {
                        return false;
                    }
                }

                //insert serial numbers
                if (sSerials.bIsNotNullOrEmpty())
                {
                    string[] vSerials;
                    vSerials = Split(sSerials, ";");
                    // Needed only when the variant row already existed; its PosVariantID is read
                    // back by PosID and VariantID.
                    if (lPosVariantID == 0)
                        lPosVariantID = glGetDBValue(oClientinfo, "PosVariantID", "tdInventoryPosVariant", "PosID=" + lPosID.ToString() + " AND VariantID=" + lVariantID.ToString());

                    //Loop thru all serial numbers of this variant
                    for (int i = 0; i <= UBound(vSerials); i++)
                    {
                        // Each entry is converted with glCInt and back to text, so the IdentGroup
                        // used in the SQL below is the integer form of the entry.
                        string sIdentGroup = glCInt(vSerials[i]).ToString();

                        //Update Balancecount to 1, if there was an old variant with a serialnumber
                        if (glDBUpdate(oClientinfo, "tdInventoryPosSerialNumbers", "BalanceCount=1", "PosID= " + lPosID.ToString() + " AND PosVariantID=" + lPosVariantID.ToString() + " AND IdentGroup=" + sIdentGroup) != 1)
                        {
                            // A serial not yet on the position is inserted as counted
                            // (BalanceCount 1) with a system balance of 0.
                            sSQL = "Insert tdInventoryPosSerialnumbers(PosID,PosVariantID,IdentGroup,BalanceCount,BalanceSystem) Values($1$,$2$,$3$,1,0)";
                            sSQL = Replace(sSQL, "$1$", lPosID, true);
                            sSQL = Replace(sSQL, "$2$", lPosVariantID, true);
                            sSQL = Replace(sSQL, "$3$", sIdentGroup, true);
                            if (glDBExecute(oClientinfo, sSQL) != 1)
                            {
                                return false;
                            }
                        }
                    }
                }
                // Resetting is required; otherwise the next variant would see this iteration's
                // PosVariantID. Example: variant A is inserted as PosVariantID 3; variant B
                // already exists, so no lookup would run and B's serials would be attached to 3.
                lPosVariantID = 0;
                lVariantID = 0;
                cQuantity = 0;
                sSerials = "";
            }
            // true means every listed variant and serial was either updated or inserted.
            return true;

        }
    }
}
