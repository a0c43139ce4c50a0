// The shop-connector framework (namespace dorrador.FrontendApp.ShopConnector) that the shop
// plug-ins call; no part holds it, so only the members the callers use are written here.
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.FrontendApp.ShopConnector
{
    /// <summary>
    /// Empty marker interface; a type that implements it gains no members from it.
    /// </summary>
    public interface IShopConnector { }
    public interface IOrderAdapter { }

    /// <summary>
    /// Numeric order states; a cast of a stored integer to this enum gives the matching name.
    /// </summary>
    public enum wfEnumOrderState
    {
        /// <summary>
        /// Imported is defined as wfEnumOrderStateNew, so both are 0 and compare equal. Once stored
        /// as a number they cannot be told apart.
        /// </summary>
        wfEnumOrderStateNew = 0, wfEnumOrderStateChanged = 1, Ready = 2, Delivered = 3, Invoice = 4,
        // The states an order import leaves: imported, or imported with a customer still to check.
        Imported = wfEnumOrderStateNew, WebshopCustomerInvalid = 5
    }

    /// <summary>The state of an imported order's customer or address against the master data.</summary>
    public enum wfEnumOrderAddressState { Unchanged = 0, New = 1, Changed = 2 }

    /// <summary>Whether a shop order was placed by a guest or from a customer account.</summary>
    public enum wfEnumCustomerAccountMode { Customer = 0, Guest = 1 }

    /// <summary>How an order position's product was matched when the shop product was not linked yet.</summary>
    public enum wfSCProductMatchType { Linked = 0, Number = 1, Attribute = 2 }

    /// <summary>The shop property ProductPriceField: which price of an order line becomes the position's unit price.</summary>
    public enum wfMagentoProductPriceField { Calculated = 0, Net = 1, TotalPrice = 2 }

    /// <summary>
    /// Serves only as a container, so the nested enum is reached as
    /// ConnectorEnums.ShopConnectorRelationType.
    /// </summary>
    public class ConnectorEnums
    {
        /// <summary>tdProductProducts.RelationType of the product links a shop shows with a product.</summary>
        public enum ShopConnectorRelationType { wfEnumSCRTAdditionalProduct = 1, wfEnumSCRTAlternativeProduct = 2 }
    }

    /// <summary>
    /// Customer kind of a shop order: 0 private, 1 business, 2 business with a VAT number.
    /// </summary>
    public enum wfEnumCustomerType { B2C = 0, B2B = 1, B2BwithVATNumber = 2 }

    /// <summary>One row of a shop-connector table held in oMember.</summary>
    public abstract class ShopConnectorObject
    {
        /// <summary>
        /// Backing field of oMember; it stays null until oMember is first read.
        /// </summary>
        DynamicObject moMember;
        /// <summary>
        /// Created on first read, so oMember never returns null. Every load, insert, delete and
        /// save on the same instance works on this one DynamicObject.
        /// </summary>
        public DynamicObject oMember { get { return moMember ?? (moMember = new DynamicObject()); } }
        /// <summary>
        /// Each subclass names its table here; every statement this base class builds uses it.
        /// </summary>
        protected abstract string sTable { get; }
        /// <summary>
        /// Null unless a subclass overrides it. The dimension classes keep null, so bInsert assigns
        /// no ID for them.
        /// </summary>
        protected virtual string sKeyField { get { return null; } }

        /// <summary>
        /// Runs SELECT * on sTable with the given clause and parameters. When no row matches, it
        /// returns false and leaves oMember as it was; otherwise gbInit fills oMember from the
        /// recordset and its result is returned.
        /// </summary>
        protected bool bLoadWhere(ClientInfo oClientInfo, string sClause, QueryParams oParams)
        {
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", sTable, sClause, oParams);
            if (rs.EOF) return false;
            return DynamicObjectTools.gbInit(oMember, rs);
        }

        public bool bLoad(ClientInfo oClientInfo, int lID)
        {
            return bLoadWhere(oClientInfo, sKeyField + "=@ID", new QueryParams("ID", lID));
        }

        /// <summary>
        /// Takes a new key from RecordID only when the key field exists and oMember holds 0 or no
        /// value for it, so a key set by the caller is kept. The row is then inserted from all
        /// values in oMember.
        /// </summary>
        public bool bInsert(ClientInfo oClientInfo)
        {
            if (sKeyField != null && oMember.get_lProp(sKeyField, 0) == 0)
                oMember.set_Prop(sKeyField, RecordID.glGetNextRecordID(oClientInfo, sTable));
            return DynamicObjectTools.gbInsertTable(oClientInfo, oMember, sTable, "");
        }

        /// <summary>
        /// Deletes by the key value currently in oMember (0 when unset) and returns true when at
        /// least one row was removed.
        /// </summary>
        public bool bDelete(ClientInfo oClientInfo)
        {
            return DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM " + sTable + " WHERE " + sKeyField + "=@ID", new QueryParams("ID", oMember.get_lProp(sKeyField, 0))) > 0;
        }

        /// <summary>
        /// The key value is written into the clause as a number, e.g. ConnectorOrderID=42, so the
        /// update targets the row that oMember was loaded or inserted as.
        /// </summary>
        public bool bSave(ClientInfo oClientInfo)
        {
            return DynamicObjectTools.gbUpdateTable(oClientInfo, oMember, sTable, sKeyField + "=" + oMember.get_lProp(sKeyField, 0), sKeyField);
        }
    }

    /// <summary>The shop's settings: its row of tdSCShops.</summary>
    public class ShopConnectorConfig : ShopConnectorObject
    {
        /// <summary>
        /// One row per shop, keyed by ShopID, so bLoad(oClientInfo, lShopID) reads a shop's
        /// settings.
        /// </summary>
        protected override string sTable { get { return "tdSCShops"; } }
        protected override string sKeyField { get { return "ShopID"; } }
    }

    /// <summary>Named properties (PropertyName, PropertyValue) of a shop or a product profile.</summary>
    public class ShopConnectorConfigProperties
    {
        /// <summary>
        /// Holds one property per PropertyName, created with the object.
        /// </summary>
        public DynamicObject oMember { get; } = new DynamicObject();
        /// <summary>
        /// Virtual, so ShopConnectorProductProfileProperties reuses bLoad on its own table and key.
        /// </summary>
        protected virtual string sTable { get { return "tdSCShopProperties"; } }
        protected virtual string sKeyField { get { return "ShopID"; } }

        /// <summary>
        /// Returns false when the owner has no rows. Otherwise each row sets a property named by
        /// PropertyName to its PropertyValue as text, and a repeated name keeps the value of the
        /// last row read.
        /// </summary>
        public bool bLoad(ClientInfo oClientInfo, int lID)
        {
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "PropertyName, PropertyValue", sTable, sKeyField + "=@ID", new QueryParams("ID", lID));
            if (rs.EOF) return false;
            for (; !rs.EOF; rs.MoveNext()) oMember.set_Prop(rs["PropertyName"].sValue, rs["PropertyValue"].sValue);
            return true;
        }
    }

    /// <summary>
    /// One row of tdSCProductProfiles, keyed by ProductProfileID.
    /// </summary>
    public class ShopConnectorProductProfile : ShopConnectorObject
    {
        protected override string sTable { get { return "tdSCProductProfiles"; } }
        protected override string sKeyField { get { return "ProductProfileID"; } }
    }

    public class ShopConnectorProductProfileProperties : ShopConnectorConfigProperties
    {
        protected override string sTable { get { return "tdSCProductProfileProperties"; } }
        protected override string sKeyField { get { return "ProductProfileID"; } }
    }

    /// <summary>A shop order as imported (tdSCOrders).</summary>
    public class ShopConnectorOrder : ShopConnectorObject
    {
        protected override string sTable { get { return "tdSCOrders"; } }
        protected override string sKeyField { get { return "ConnectorOrderID"; } }

        /// <summary>
        /// Looks an order up by its shop and the shop's order number. The number is first passed
        /// through glCInt, so the column is compared with that integer, not with the text received.
        /// </summary>
        public bool bLoad(ClientInfo oClientInfo, int lShopID, string sShopOrderID)
        {
            var oParams = new QueryParams("ShopID", lShopID);
            oParams.AddParam("ShopOrderID", DataTypeFunctions.glCInt(sShopOrderID));
            return bLoadWhere(oClientInfo, "ShopID=@ShopID AND ShopOrderID=@ShopOrderID", oParams);
        }

        /// <summary>
        /// Removes every position of the order held in oMember (by its ConnectorOrderID) and
        /// returns true whatever the row count.
        /// </summary>
        public bool bDeleteOrderPositions(ClientInfo oClientInfo)
        {
            DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdSCOrderPositions WHERE ConnectorOrderID=@ID", new QueryParams("ID", oMember.get_lProp("ConnectorOrderID", 0)));
            return true;
        }
    }

    /// <summary>
    /// One order line of an imported order, keyed by ConnectorOrderPosID.
    /// </summary>
    public class ShopConnectorOrderPosition : ShopConnectorObject
    {
        protected override string sTable { get { return "tdSCOrderPositions"; } }
        protected override string sKeyField { get { return "ConnectorOrderPosID"; } }
    }

    /// <summary>A catalog exported to a shop (tdSCCatalogs).</summary>
    public class ShopConnectorCatalog : ShopConnectorObject
    {
        protected override string sTable { get { return "tdSCCatalogs"; } }
        protected override string sKeyField { get { return "SCCatalogID"; } }

        /// <summary>
        /// Same lookup pattern as orders: the shop's catalog ID is converted with glCInt before it
        /// is matched.
        /// </summary>
        public bool bLoad(ClientInfo oClientInfo, int lShopID, string sCatalogID)
        {
            var oParams = new QueryParams("ShopID", lShopID);
            oParams.AddParam("CatalogID", DataTypeFunctions.glCInt(sCatalogID));
            return bLoadWhere(oClientInfo, "ShopID=@ShopID AND CatalogID=@CatalogID", oParams);
        }
    }

    /// <summary>
    /// Without a key field override it uses the base default of null. bInsert therefore inserts the
    /// row without assigning an ID.
    /// </summary>
    public class ShopConnectorDimension : ShopConnectorObject
    {
        protected override string sTable { get { return "tdSCDimensions"; } }
    }

    /// <summary>
    /// Like ShopConnectorDimension, this has no key field, so bInsert assigns no ID.
    /// </summary>
    public class ShopConnectorDimensionValue : ShopConnectorObject
    {
        protected override string sTable { get { return "tdSCDimensionValues"; } }
    }

    /// <summary>A product (variant) exported to a shop (tdSCProducts).</summary>
    public class ShopConnectorProduct : ShopConnectorObject
    {
        protected override string sTable { get { return "tdSCProducts"; } }
        protected override string sKeyField { get { return "SCProductID"; } }

        /// <summary>
        /// Unlike orders and catalogs, the shop product ID is matched as the string it was given.
        /// </summary>
        public bool bLoad(ClientInfo oClientInfo, int lShopID, string sShopProductID)
        {
            var oParams = new QueryParams("ShopID", lShopID);
            oParams.AddParam("ShopProductID", sShopProductID);
            return bLoadWhere(oClientInfo, "ShopID=@ShopID AND ShopProductID=@ShopProductID", oParams);
        }

        /// <summary>
        /// Looks the shop row up from the ERP side, by product and variant.
        /// </summary>
        public bool bLoad(ClientInfo oClientInfo, int lShopID, int lProductID, int lVariantID)
        {
            var oParams = new QueryParams("ShopID", lShopID);
            oParams.AddParam("ProductID", lProductID);
            oParams.AddParam("VariantID", lVariantID);
            return bLoadWhere(oClientInfo, "ShopID=@ShopID AND ProductID=@ProductID AND VariantID=@VariantID", oParams);
        }

        /// <summary>
        /// Gives 0 when the shop has no row with this shop product ID.
        /// </summary>
        public static int glGetProductID(ClientInfo oClientInfo, int lShopID, string sShopProductID)
        {
            var o = new ShopConnectorProduct();
            return o.bLoad(oClientInfo, lShopID, sShopProductID) ? o.oMember.get_lProp("ProductID", 0) : 0;
        }

        /// <summary>The product of the shop variant (ShopVariantID); sShopProductID is not read.</summary>
        public static int glGetProductID(ClientInfo oClientInfo, int lShopID, string sShopProductID, string sShopVariantID)
        {
            var o = new ShopConnectorProduct();
            // 0 when no row of the shop has this ShopVariantID.
            return o.bLoadVariant(oClientInfo, lShopID, sShopVariantID) ? o.oMember.get_lProp("ProductID", 0) : 0;
        }

        /// <summary>
        /// Reads the variant of the row found by ShopVariantID, 0 when none matches.
        /// </summary>
        public static int glGetVariantID(ClientInfo oClientInfo, int lShopID, string sShopProductID, string sShopVariantID)
        {
            var o = new ShopConnectorProduct();
            return o.bLoadVariant(oClientInfo, lShopID, sShopVariantID) ? o.oMember.get_lProp("VariantID", 0) : 0;
        }

        /// <summary>
        /// Shared by the variant lookups above, so both read the same row for a given shop and shop
        /// variant.
        /// </summary>
        bool bLoadVariant(ClientInfo oClientInfo, int lShopID, string sShopVariantID)
        {
            var oParams = new QueryParams("ShopID", lShopID);
            oParams.AddParam("ShopVariantID", sShopVariantID);
            return bLoadWhere(oClientInfo, "ShopID=@ShopID AND ShopVariantID=@ShopVariantID", oParams);
        }

        /// <summary>Stock on hand of the product (variant) for the shop; a negative stock counts as 0.</summary>
        public static decimal gcGetProductAvailableStock(ClientInfo oClientInfo, int lShopID, int lProductID, int lVariantID, string sWarehouse, int lStockCalc, int lNegStockConfig, string sNegStockAttr, int lNullStockConfig, string sNullStockAttr, ref bool bOK, int lDivisionID = 0, int lStockOption = 0)
        {
            // The figure is the warehouse stock without disposition for the product, variant and
            // division. For example, -3 gives 0 and 12.5 gives 12.5.
            decimal cStock = dorrador.BusinessTasks.Stock.StockMain.StockProductInfo.gcGetWarehouseStockNoDispo(oClientInfo, lProductID, lVariantID, lDivisionID);
            // Set to true whenever the stock call returns.
            bOK = true;
            return cStock < 0 ? 0 : cStock;
        }

        /// <summary>
        /// Looks the row up by the shop product ID, not the variant ID, and gives 0 when there is
        /// no match.
        /// </summary>
        public static int glGetVariantID(ClientInfo oClientInfo, int lShopID, string sShopProductID)
        {
            var o = new ShopConnectorProduct();
            return o.bLoad(oClientInfo, lShopID, sShopProductID) ? o.oMember.get_lProp("VariantID", 0) : 0;
        }
    }

    public static class ShopConnectorGeneral
    {
        /// <summary>Writes one line of the shop-connector log (tdSCLogging).</summary>
        public static void CreateLogEntry(ClientInfo oClientInfo, string sMessage, Exception ex, int lShopID, wfEnumEventLogEntryTypes nType = wfEnumEventLogEntryTypes.Information)
        {
            // Each call inserts one row of tdSCLogging for the shop.
            var oParams = new QueryParams("ShopID", lShopID);
            // Uses the local time of the machine that writes the entry.
            oParams.AddParam("LogTime", DateTime.Now);
            // The entry type is stored as its integer value.
            oParams.AddParam("LogType", (int)nType);
            // With an exception, its message follows after one space, e.g. "Import failed" and
            // "Timeout" give "Import failed Timeout".
            oParams.AddParam("LogMessage", ex == null ? sMessage : sMessage + " " + ex.Message);
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdSCLogging (ShopID, LogTime, LogType, LogMessage) VALUES (@ShopID, @LogTime, @LogType, @LogMessage)", oParams);
        }
    }
}
