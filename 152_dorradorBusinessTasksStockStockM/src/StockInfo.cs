/*
 * Holds the state of one stock movement: client context, movement flags, new and old booking
 * values, the product and warehouse currently processed, and lazily created collections of stock
 * mains, journal mains and variants. bSetVariantInfo fills the variant collection from XML,
 * passing this object on so each variant can check reservations against it. bAllowNegative checks
 * product and warehouse settings for negative stock and, in warning cases, sets the internal
 * mbShouldAsk. SetAskForNegative must be called afterwards to fold that into bAskForNegativeStock,
 * which is the only flag callers can read.
 */
using dorrador.Sys.Xml;
using System;
using wfSysData = dorrador.Sys.Data;
using wfSysMain = dorrador.Sys.Main;
using wfSysTools = dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockMovement
{
    public class StockInfo
    {
        /// <summary>
        /// Tells which half of a movement is being processed; the default value 0 matches neither
        /// member.
        /// </summary>
        public enum wfEnumCurrentAction
        {
            wfCurrentActionAdd = 1,
            wfCurrentActionRemove = 2
        }

        wfSysData.DataMethods moDataMethodsInt;

        wfSysData.DataMethods2 moDataMethods2Int;

        wfSysData.RecordID moDataRecordIDInt;

        wfSysData.DataTools moDataToolsInt;

        wfSysTools.DataTypeFunctions moToolsInt;

        StockInfoMains moStockInfoMainsInt;

        StockInfoJourMains moStockInfoJourMainsInt;

        StockInfoVariants moStockInfoVariantsInt;
        public wfSysData.ClientInfo oClientInfo;
        public int lMovementType;
        public bool bAddQuantity;
        public bool bRemoveQuantity;
        public bool bTransferWarehouse;
        public bool bTransferProduct;
        public bool bAddToNegative;
        public bool bRemoveFromNegative;
        public bool bChangeEK;
        public bool bChangeManufacturing;
        public string sMovementExclusion;
        public bool bTransferWarehouseDevice;
        public int lWithSubWarehouses;
        public bool bChangeMovement;
        public int lPosID;
        public PublicEnums.wfEnumStockPosStates lPosState;
        public bool bUseReservation;
        public bool bCompleteQuantities;
        public bool bAllProducts;
        public bool bAllWarehouses;
        public bool bWithSubWarehouses;
        public string sSubWarehouses;

        public object colVariantInfos;
        public int lNewProductID;
        public decimal cNewPrice;
        public decimal cNewQuantity;
        public string sNewUnit;
        public DateTime dtNewMovementDate;
        public int lNewSourceWarehouseID;
        public int lNewTargetWarehouseID;
        public int lNewTargetProductID;
        public int lNewWarehouseDevice;
        public int lNewReservationPosID;
        public int lOldProductID;
        public decimal cOldPrice;
        public decimal cOldQuantity;
        public string sOldUnit;
        public DateTime dtOldMovementDate;
        public int lOldSourceWarehouseID;
        public int lOldTargetWarehouseID;
        public int lOldTargetProductID;
        public int lOldWarehouseDevice;
        public int lOldReservationPosID;
        public StockInfoVariant oCurrentVariant;
        /// <summary>
        /// Product whose settings bAllowNegative reads and whose stock StockIdentGroup.bSave
        /// searches for existing serial numbers; StockInfoVariant.bSetIdentGroups falls back to it
        /// when lNewProductID is 0.
        /// </summary>
        public int lCurrentProductID;
        public wfEnumCurrentAction lCurrentAction;
        public int lCurrentWarehouse;
        public int lCurrentAutomaticWarehouse;
        public int lCurrentWarehouseOrig;
        public bool bUseSerialNumbers;
        public bool bTakeNoNew;
        public bool bTakeNoOld;
        public bool bInTransferWarehouse;
        // bSetStockNegative: Negativbestände sind zugelassen und müssen bei Bedarf gebucht werden. bAllowNegative darf nur true werden, falls diese Variable false ist.
        public bool bSetStockNegative;
        /// <summary>
        /// Latched ask flag exposed through bAskForNegativeStock; only SetAskForNegative sets it,
        /// and once true it stays true for this object.
        /// </summary>
        bool mbAskForNegativeStock;
        /// <summary>
        /// Set only by bAllowNegative, and only ever to true, when a warning setting blocks the
        /// booking.
        /// </summary>
        bool mbShouldAsk;
        public string sPossibleIDsToRemove;
        public string sPossibleIDsToAdd;

        /// <summary>
        /// Accessor form of bAllowNegative with the same result and side effect.
        /// </summary>
        public bool get_bAllowNegative(int lWarehouseID)
        {
            return bAllowNegative(lWarehouseID);
        }
        /// <summary>
        /// Reads AllowNegative for the current product and for lWarehouseID and combines them. No
        /// on either side returns false. Otherwise Warning on either side returns false and sets
        /// mbShouldAsk, unless bSetStockNegative is set. Every other combination returns true.
        /// Example: product Warning, warehouse anything but No, bSetStockNegative false gives false
        /// with mbShouldAsk set; the same with bSetStockNegative true gives true.
        /// </summary>
        public bool bAllowNegative(int lWarehouseID)
        {
            PublicEnums.wfEnumStockAllowNegativeType lAllowNegativeProduct = (PublicEnums.wfEnumStockAllowNegativeType)wfSysData.DataMethods.glGetDBValue(this.oClientInfo, "AllowNegative", "tdProducts as p", "p.ProductID=" + this.lCurrentProductID.ToString(), 0, wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceData);
            PublicEnums.wfEnumStockAllowNegativeType lAllowNegativeWarehouse = (PublicEnums.wfEnumStockAllowNegativeType)wfSysData.DataMethods.glGetDBValue(this.oClientInfo, "AllowNegative", "tdWarehouses as w", "WarehouseID=" + lWarehouseID.ToString(), 0, wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lAllowNegativeProduct == PublicEnums.wfEnumStockAllowNegativeType.wfStockAllowNegativeTypeNo || lAllowNegativeWarehouse == PublicEnums.wfEnumStockAllowNegativeType.wfStockAllowNegativeTypeNo)
            {
                return false;
            }
            else
                if ((lAllowNegativeProduct == PublicEnums.wfEnumStockAllowNegativeType.wfStockAllowNegativeTypeWarning || lAllowNegativeWarehouse == PublicEnums.wfEnumStockAllowNegativeType.wfStockAllowNegativeTypeWarning) && !bSetStockNegative)
                {
                    mbShouldAsk = true;
                    return false;
                }

            return true;
        }

        public bool bAskForNegativeStock
        {
            get
            {
                return mbAskForNegativeStock;
            }
        }

        /// <summary>
        /// Created on first access and then kept, so every read returns the same non-null
        /// collection; oStockInfoJourMains and oStockInfoVariants work the same way.
        /// </summary>
        public StockInfoMains oStockInfoMains
        {
            get
            {
                if (moStockInfoMainsInt == null)
                    moStockInfoMainsInt = new StockInfoMains();
                return moStockInfoMainsInt;
            }
        }

        public StockInfoJourMains oStockInfoJourMains
        {
            get
            {
                if (moStockInfoJourMainsInt == null)
                    moStockInfoJourMainsInt = new StockInfoJourMains();
                return moStockInfoJourMainsInt;
            }
        }

        public StockInfoVariants oStockInfoVariants
        {
            get
            {
                if (moStockInfoVariantsInt == null)
                    moStockInfoVariantsInt = new StockInfoVariants();
                return moStockInfoVariantsInt;
            }
        }

        public void SetAskForNegative()
        {
            // ORs in mbShouldAsk so that an ask raised by any earlier bAllowNegative check is
            // kept.
            mbAskForNegativeStock = mbAskForNegativeStock || mbShouldAsk;
        }

        /// <summary>
        /// Applies variant quantities and ident groups from XML to the new side when bNew is true,
        /// otherwise to the old side. Null or empty input returns true with no change. Each Variant
        /// node supplies VariantID, Quantity and IdentGroups text; an unknown VariantID creates and
        /// registers a variant through StockInfoVariants.oItem. Returns false at the first variant
        /// whose ident groups are rejected, leaving earlier variants already updated.
        /// </summary>
        public bool bSetVariantInfo(string sXMLVariants, bool bNew)
        {
            StockInfoVariant oStockInfoVariant;
            if (wfSysData.Extensions.bIsNullOrEmpty(sXMLVariants))
            {
                return true;
            }
            else
            {
                XmlDocument oXml = new XmlDocument();
                oXml.loadXML(sXMLVariants);
                int lVariantID;
                // The //Variant path matches Variant elements at any depth, in document order.
                foreach (XmlNode oNodeVariant in oXml.selectNodes("//Variant"))
                {
                    lVariantID = wfSysTools.DataTypeFunctions.glCInt(oNodeVariant.selectSingleNode("VariantID").text);
                    oStockInfoVariant = oStockInfoVariants.oItem(lVariantID);
                    if (oStockInfoVariant == null)
                    {
                        return false;
                    }
                    if (bNew)
                    {
                        oStockInfoVariant.cNewQuantity = wfSysTools.DataTypeFunctions.gcCCur(oNodeVariant.selectSingleNode("Quantity").text);
                        if (!oStockInfoVariant.bSetIdentGroups(this, oNodeVariant.selectSingleNode("IdentGroups").text, true))
                        {
                            return false;
                        }
                    }
                    else
                    {
                        oStockInfoVariant.cOldQuantity = wfSysTools.DataTypeFunctions.gcCCur(oNodeVariant.selectSingleNode("Quantity").text);
                        if (!oStockInfoVariant.bSetIdentGroups(this, oNodeVariant.selectSingleNode("IdentGroups").text, false))
                        {
                            return false;
                        }
                    }
                    oStockInfoVariant = null;
                }
                return true;
            }
        }

        public wfSysTools.DynamicObject oNewStockInfoFields = new wfSysTools.DynamicObject();

        public wfSysTools.DynamicObject oOldStockInfoFields = new wfSysTools.DynamicObject();

        public int lDivisionNr = 0;
    }
}
