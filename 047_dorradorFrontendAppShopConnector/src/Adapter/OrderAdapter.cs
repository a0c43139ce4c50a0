/*
 * Turns Magento orders read through an OrderResource into connector order records, and sends ship
 * and invoice requests for stored orders back to the shop. GetList builds search criteria from a
 * status list and an optional start date, and returns the IDs of matching orders joined by
 * semicolons. Import skips orders it has already stored, then finds or creates the customer and
 * addresses through mlCreateAddress, mlCreateCustomer and mbUpdateAddress. It stores the order
 * header and then rebuilds the positions from the line items. All three address helpers map data
 * through moMapAddress, and sysevents raised along the way let handlers cancel steps or change
 * values.
 */
using dorrador.FrontendApp.ShopConnector;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Order;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Tools;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Resource;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Adapter
{
    /// <summary>
    /// Implements IOrderAdapter. Its only state is the OrderResource built in the constructor, and
    /// every call to the shop goes through that instance.
    /// </summary>
    public class OrderAdapter : IOrderAdapter
    {
        #region Variables
        /// <summary>
        /// Order resource
        /// </summary>
        protected OrderResource orderResource;
        #endregion

        #region Properties
        /// <summary>
        /// Read-only access to the same instance the field holds. Import reads orders through this
        /// property, while Ship and Invoice use the field directly.
        /// </summary>
        public OrderResource OrderResource { get => orderResource; }
        #endregion

        #region Constructors
        public OrderAdapter(IRestClient restClient)
        {
            // Every REST call this adapter makes uses the client passed in here, through this one
            // resource.
            orderResource = new OrderResource(restClient);
        }
        #endregion

        #region Methods
        /// <summary>
        /// Returns the entity IDs of the matching orders as one string, such as "12;15;19". The
        /// string is empty when nothing matches. Both filters are optional, so with neither given
        /// the criteria carry no filter groups.
        /// </summary>
        public string GetList(string sValidOrderStates, DateTime? fromDate = null)
        {
            SearchCriteria searchCriteria = new SearchCriteria();

            if (!string.IsNullOrEmpty(sValidOrderStates))
            {
                // The split parts are only counted. The original comma-separated string is sent
                // unchanged as the value of the "in" condition, for example "pending,processing".
                string[] validOrderStates = sValidOrderStates.Split(',');

                if (validOrderStates.Count() > 0)
                {
                    // Each condition gets its own filter group. The Magento search API combines
                    // separate groups with AND, so an order must match both the status list and
                    // the date.
                    FilterGroup filterGroupUnitPrice = new FilterGroup();
                    filterGroupUnitPrice.Filters.Add(new Filter() { Field = "status", ConditionType = "in", Value = sValidOrderStates });
                    searchCriteria.FilterGroups.Add(filterGroupUnitPrice);
                }
            }

            if (fromDate.HasValue)
            {
                FilterGroup filterGroupUnitPrice = new FilterGroup();
                // The "s" format gives a sortable yyyy-MM-ddTHH:mm:ss value with no offset.
                // Because it uses the invariant culture, the process culture does not change the
                // filter. The DateTime is not converted between time zones before formatting.
                filterGroupUnitPrice.Filters.Add(new Filter() { Field = "created_at", ConditionType = "from", Value = fromDate.Value.ToString("s", CultureInfo.InvariantCulture) });
                searchCriteria.FilterGroups.Add(filterGroupUnitPrice);
            }

            List<Order> magOrderList = orderResource.GetList(searchCriteria);

            string orderListString = "";

            // The first ID starts the string and each later ID is appended after a ';', so the
            // result has no leading or trailing separator.
            foreach (Order magOrder in magOrderList)
            {
                if (string.IsNullOrEmpty(orderListString))
                {
                    orderListString = magOrder.EntityId.ToString();
                }
                else
                {
                    orderListString = orderListString + ";" + magOrder.EntityId.ToString();
                }
            }

            return orderListString;
        }

        /// <summary>
        /// Imports a Magento order to the connector
        /// </summary>
        public int Import(
            ClientInfo oClientInfo,
            int lShopID,
            int orderID,
            int customerDiffConfig,
            int guestCustomerUsage,
            bool updateAdresses,
            int? guestCustomerID = null,
            string sAssignmentField = null,
            string sAttribute = null)
        {
            // Multiplier used further down to turn the ratio DiscountAmount / BasePrice into a
            // percentage.
            int EAN_DECIMAL_FACTOR = 100;

            ShopConnectorConfigProperties oConfig = new ShopConnectorConfigProperties();

            // A failed config load is only added to oClientInfo.oErrors. The import goes on, and
            // the property reads below fall back to their given defaults if the values are absent.
            if (!oConfig.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration"));
            }

            // When this is false, items whose parent is a bundle are skipped, so only the bundle
            // line itself becomes a position.
            bool bImportBundleComponents = oConfig.oMember.get_bProp("ImportBundleComponents", false);

            int guestCustomerCreateID = 0;
            int lShopConnectorOrderID = 0;

            string sData = null;

            // GetOne also returns the raw response body in sData. That text is stored on the order
            // and parsed again below for extension attributes.
            Order oMagentoOrder = OrderResource.GetOne(orderID, out sData);

            // An EntityId of zero or less is treated as "order not found", and 0 is returned
            // before anything is written.
            if (!(oMagentoOrder.EntityId > 0))
            {
                return 0;
            }

            bool isB2B = false;
            bool newCustomerCreated = false;

            string sWhere;
            sWhere = "ShopID=" + lShopID.ToString() + " and ShopOrderID=" + oMagentoOrder.EntityId.ToString();

            // Looks up the connector order already stored for this shop and shop order ID, and
            // uses 0 when none is found.
            lShopConnectorOrderID = DataMethods.glGetDBValue(oClientInfo, "ConnectorOrderID", "tdSCOrders", sWhere, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            ShopConnectorOrder oShopConnectorOrder = new ShopConnectorOrder();

            // If a stored order loads, its ID is returned at once. Importing the same shop order
            // again therefore returns the first record and leaves it unchanged.
            if (oShopConnectorOrder.bLoad(oClientInfo, lShopConnectorOrderID))
            {
                return lShopConnectorOrderID;
            }

            // This flag decides further down whether the order record is inserted as new or saved
            // as changed.
            newCustomerCreated = true;
            // customerDiffConfig picks the B2B rule. With 1, a company on the billing address
            // makes the order B2B. With 2, a VAT ID on the billing address does. Any other value
            // leaves it B2C. isB2B is then passed to every customer and address mapping below.
            switch (customerDiffConfig)
            {
                case 1:
                    if (!string.IsNullOrEmpty(oMagentoOrder.BillingAddress.Company))
                    {
                        isB2B = true;
                    }
                    break;
                case 2:
                    if (!string.IsNullOrEmpty(oMagentoOrder.BillingAddress.VatId))
                    {
                        isB2B = true;
                    }
                    break;
            }

            int customerID = 0;
            int customerAddressID = 0;
            int deliveryAddressID = 0;

            bool bIgnoreGuestCustomer = false;

            bool createDeliveryAddress = false;
            bool customerByUser = false;
            bool guestCustomer = false;
            bool deliveryAddressExists = false;

            // Only the first shipping assignment is read. A shipping address with a positive
            // EntityId is looked up in the shop-to-connector address mapping, and its shop ID is
            // recorded on the order.
            if (oMagentoOrder.ExtensionAttributes.ShippingAssignments.First().Shipping.Address != null)
            {
                if (oMagentoOrder.ExtensionAttributes.ShippingAssignments.First().Shipping.Address.EntityId > 0)
                {
                    deliveryAddressID = ShopConnectorAddress.glGetAddressID(oClientInfo, lShopID, oMagentoOrder.ExtensionAttributes.ShippingAssignments.First().Shipping.Address.EntityId.ToString());

                    oShopConnectorOrder.oMember.set_Prop("ShopShippingAddress", oMagentoOrder.ExtensionAttributes.ShippingAssignments.First().Shipping.Address.EntityId);

                    // When Equals reports that the billing and shipping addresses differ, a
                    // separate delivery address is marked for creation and SAState is set to 1.
                    if (!oMagentoOrder.BillingAddress.Equals(oMagentoOrder.ExtensionAttributes.ShippingAssignments.First().Shipping.Address))
                    {
                        createDeliveryAddress = true;
                        oShopConnectorOrder.oMember.set_Prop("SAState", "1");
                    }
                }
            }


            // A missing or zero CustomerId is a guest checkout: account mode 2, and CustomerId is
            // set to 0 so that later ToString calls give "0". customerByUser is later passed to
            // mlCreateCustomer as its guest flag.
            if (!oMagentoOrder.CustomerId.HasValue || oMagentoOrder.CustomerId == 0)
            {
                customerByUser = true;
                oShopConnectorOrder.oMember.set_Prop("CustomerAccountMode", 2);
                oMagentoOrder.CustomerId = 0;

                // Guest handling depends on guestCustomerUsage. With 0, a customer is created from
                // the billing data. With 1, the shared guestCustomerID is assigned, and it must
                // then have a value. With 2, glCustomer is tried with the e-mail first, and a
                // customer is created only if that returns 0.
                switch (guestCustomerUsage)
                {
                    case 0:
                        guestCustomer = true;
                        break;
                    case 1:
                        customerID = guestCustomerID.Value;
                        break;
                    case 2:
                        customerID = ShopConnectorTools.glCustomer(oClientInfo, lShopID, oMagentoOrder.CustomerId.ToString(), null, oMagentoOrder.CustomerEmail, 0);
                        guestCustomer = true;
                        break;
                }
            }
            else
            {
                // Registered shop customers get account mode 1 and are resolved through
                // glCustomer. guestCustomer is set here too, so a customer is created when
                // glCustomer returns 0.
                oShopConnectorOrder.oMember.set_Prop("CustomerAccountMode", 1);
                guestCustomer = true;

                customerID = ShopConnectorTools.glCustomer(oClientInfo, lShopID, oMagentoOrder.CustomerId.ToString(), null, oMagentoOrder.CustomerEmail, 0);
            }

            // Address lookups and updates run only for a resolved customer other than the shared
            // guest customer. Because of this, one order's data never overwrites the shared
            // record's addresses here.
            if (customerID > 0 && !(customerID == guestCustomerID))
            {
                // The billing address is first resolved through the shop address mapping. If it is
                // unmapped, the customer's main AddressID from tdCustomers is used instead.
                customerAddressID = ShopConnectorAddress.glGetAddressID(oClientInfo, lShopID, oMagentoOrder.BillingAddress.EntityId.ToString());

                if (customerAddressID == 0)
                {
                    customerAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + customerID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }

                // With updateAdresses set, each known address is overwritten with the order's
                // billing or delivery data, and each update is logged.
                if (updateAdresses && customerAddressID > 0)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Auftragsimport - Kundenadresse in Stammdaten aktualisiert. (Auftrag" + oMagentoOrder.IncrementId.ToString() + ")", null, lShopID, wfEnumEventLogEntryTypes.Information);

                    mbUpdateAddress(oClientInfo, lShopID, customerAddressID, oMagentoOrder, isB2B, Magento.AddressType.billing);
                }

                if (updateAdresses && deliveryAddressID > 0)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Auftragsimport - Lieferadresse in Stammdaten aktualisiert. (Auftrag" + oMagentoOrder.IncrementId.ToString() + ")", null, lShopID, wfEnumEventLogEntryTypes.Information);

                    mbUpdateAddress(oClientInfo, lShopID, deliveryAddressID, oMagentoOrder, isB2B, Magento.AddressType.delivery);
                }
            }

            // Reached when no customer was found but creation is allowed. The billing address is
            // created first because mlCreateCustomer needs its connector ID.
            if (customerID == 0 & guestCustomer)
            {
                oShopConnectorOrder.oMember.set_Prop("CustomerState", "1");

                customerAddressID = mlCreateAddress(oClientInfo, lShopID, oMagentoOrder, isB2B, Magento.AddressType.billing, oMagentoOrder.BillingAddress.EntityId.ToString());

                customerID = mlCreateCustomer(oClientInfo, lShopID, oMagentoOrder, isB2B, customerAddressID, customerByUser);
            }

            // A missing customer is only logged. The import continues, and the order is stored
            // with CustomerID 0.
            if (customerID == 0)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Auftragsimport - Es konnte kein Kunde angelegt oder zugeordnet werden.", null, lShopID, wfEnumEventLogEntryTypes.Error);
            }

            // A new delivery address is created only when all of these hold: it differs from
            // billing, it is not mapped yet, it belongs to a real non-shared customer, and address
            // updates are enabled. deliveryAddressExists then triggers the link to the customer
            // after the positions are written.
            if (createDeliveryAddress && deliveryAddressID == 0 && customerID > 0 && !(customerID == guestCustomerID))
            {
                if (updateAdresses)
                {
                    deliveryAddressID = mlCreateAddress(oClientInfo, lShopID, oMagentoOrder, isB2B, Magento.AddressType.delivery, oMagentoOrder.ExtensionAttributes.ShippingAssignments.First().Shipping.Address.EntityId.ToString());

                    deliveryAddressExists = true;
                }
            }

            string orderCurrency = oMagentoOrder.OrderCurrencyCode;
            // The shop's currency code must be mapped for this shop. Otherwise the import stops
            // with 0, even though a customer and addresses may already have been created above.
            string sCurrency = ShopConnectorTools.gsGetCurrency(oClientInfo, lShopID, orderCurrency);

            if (sCurrency.bIsNullOrEmpty())
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Auftragsimport - Währung nicht gemappt. (" + orderCurrency + ")", null, lShopID, wfEnumEventLogEntryTypes.Error);

                return 0;
            }

            // Header values are copied from the shop order. The grand total and the shipping
            // amounts come from the base-currency fields.
            oShopConnectorOrder.oMember.set_Prop("ShopID", lShopID);
            oShopConnectorOrder.oMember.set_Prop("CustomerID", customerID);
            oShopConnectorOrder.oMember.set_Prop("CreationDate", oMagentoOrder.CreatedAt.ToString());
            oShopConnectorOrder.oMember.set_Prop("UpdateDate", oMagentoOrder.UpdatedAt.ToString());
            oShopConnectorOrder.oMember.set_Prop("ShopOrderID", oMagentoOrder.EntityId);
            oShopConnectorOrder.oMember.set_Prop("ShopOrderNumber", oMagentoOrder.IncrementId);
            oShopConnectorOrder.oMember.set_Prop("ShopCustomerID", oMagentoOrder.CustomerId);
            oShopConnectorOrder.oMember.set_Prop("ShopState", oMagentoOrder.State);
            oShopConnectorOrder.oMember.set_Prop("CurrCode", sCurrency);
            oShopConnectorOrder.oMember.set_Prop("GrandTotal", oMagentoOrder.BaseGrandTotal);
            oShopConnectorOrder.oMember.set_Prop("ShopPaymentMethod", oMagentoOrder.Payment.Method);
            oShopConnectorOrder.oMember.set_Prop("ShopShippingMethod", oMagentoOrder.ShippingDescription);
            oShopConnectorOrder.oMember.set_Prop("ShopPaymentAddress", oMagentoOrder.BillingAddressId);

            // ProductPriceField 1 selects gross values (tax included) for shipping and unit
            // prices, and any other value selects net values. The same switch is applied to the
            // positions and passed to the InsertShopOrderPositions sysevent.
            if (oConfig.oMember.get_lProp("ProductPriceField", 0) == 1)
            {
                oShopConnectorOrder.oMember.set_Prop("ShipmentCost", oMagentoOrder.BaseShippingInclTax);
            }
            else
            {
                oShopConnectorOrder.oMember.set_Prop("ShipmentCost", oMagentoOrder.BaseShippingAmount);
            }

            oShopConnectorOrder.oMember.set_Prop("Data", sData);

            try
            {
                // Optional customer comments come from two extension-attribute formats. If both
                // are present, the second wins because it is set last.
                var jsonResult = JsonConvert.DeserializeObject<dynamic>(sData);
                if (jsonResult.extension_attributes.amasty_order_attributes != null)
                {
                    dynamic helper = jsonResult.extension_attributes.amasty_order_attributes;
                    // The first format is used only when its first entry has attribute_code
                    // "ordercomment". An empty list or a missing member throws at runtime on the
                    // dynamic object, which the catch below handles.
                    if (helper[0].attribute_code == "ordercomment")
                    {
                        oShopConnectorOrder.oMember.set_Prop("ShopCustomerComment", helper[0].value);
                    }
                }

                if (jsonResult.extension_attributes.bold_order_comment != null)
                {
                    JValue jvalue = jsonResult.extension_attributes.bold_order_comment;
                    oShopConnectorOrder.oMember.set_Prop("ShopCustomerComment", jvalue.Value);
                }
            }
            catch (Exception e)
            {
                // Any parse or binding error is logged. The order then has no customer comment but
                // is still stored.
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Auftragsimport Zusatzdaten (OrderID: " + oMagentoOrder.EntityId.ToString() + ") - ", e, lShopID, wfEnumEventLogEntryTypes.Error);
            }

            // The positions and the final return value read ConnectorOrderID back from oMember
            // after this write. A failed write returns 0 before any position is touched.
            if (newCustomerCreated)
            {
                oShopConnectorOrder.oMember.set_Prop("OrderState", wfEnumOrderState.wfEnumOrderStateNew);
                if (!oShopConnectorOrder.bInsert(oClientInfo))
                {
                    return 0;
                }
            }
            else
            {
                oShopConnectorOrder.oMember.set_Prop("OrderState", wfEnumOrderState.wfEnumOrderStateChanged);

                if (!oShopConnectorOrder.bSave(oClientInfo))
                {
                    return 0;
                }
            }

            // Stored positions are removed first, so the loop below writes the complete list and
            // numbering starts again at 1.
            oShopConnectorOrder.bDeleteOrderPositions(oClientInfo);

            DynamicObject oArgs = new DynamicObject();
            oArgs.set_Prop("ShopID", lShopID);
            oArgs.set_Prop("MagentoOrder", oMagentoOrder);
            oArgs.set_Prop("ShopConnectorOrder", oShopConnectorOrder);
            oArgs.set_Prop("ProductPriceField", oConfig.oMember.get_lProp("ProductPriceField", 0));
            oArgs.set_Prop("AssignmentField", sAssignmentField);
            oArgs.set_Prop("Attribute", sAttribute);

            // Handlers of InsertShopOrderPositions receive the order objects and the settings. By
            // setting Cancel to true they take over position creation completely, and the loop
            // below is skipped.
            Boolean boolResult = SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "InsertShopOrderPositions", "", oArgs);
            bool bCancel = oArgs.get_bProp("Cancel", false);

            if (!bCancel)
            {
                // Positions are numbered only for items that are actually written, starting at 1.
                int lPosNumber = 0;
                int posMatchType = 0;
                // Set a flag to remember if the previous item was a "configurable"
                bool wasConfigurable = false;
                // The loop assumes a configurable parent comes directly before its child item. The
                // parent is skipped, and the flag makes the next item take its quantity, price and
                // discount from parent_item.
                foreach (OrderItem orderItem in oMagentoOrder.Items)
                {
                    // If the current OrderItem is "configurable", just update the flag and skip it
                    if (orderItem.ProductType == "configurable")
                    {
                        wasConfigurable = true;
                        continue;
                    }

                    if (orderItem.parent_item != null)
                    {
                        // Bundle components are dropped unless ImportBundleComponents is set in
                        // the shop configuration.
                        if (orderItem.parent_item.ProductType == "bundle" && !bImportBundleComponents)
                        {
                            continue;
                        }
                    }

                    lPosNumber++;
                    posMatchType = 0;
                    // Maps the shop product ID to a connector product, where 0 means unmapped.
                    // posMatchType records how the product was matched: 0 for an existing mapping
                    // or no match, 1 for product number, 2 for attribute.
                    int productID = ShopConnectorProduct.glGetProductID(oClientInfo, lShopID, orderItem.ProductId.ToString());
                    if (productID == 0)
                    {
                        ShopConnectorProduct oProduct = new ShopConnectorProduct();
                        // For an unmapped product, sAssignmentField must not be null, because
                        // Equals is called on it.
                        if (sAssignmentField.Equals("ProductNumber"))
                        {
                            // A product whose ProductNumber equals the SKU gets a mapping row, so
                            // later imports find it directly through glGetProductID.
                            productID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdProducts", "ProductNumber = " + orderItem.Sku.gs2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                            if (productID != 0)
                            {
                                oProduct.oMember.set_Prop("ProductID", productID);
                                oProduct.oMember.set_Prop("ShopID", lShopID);
                                oProduct.oMember.set_Prop("ShopProductID", orderItem.ProductId.ToString());
                                oProduct.oMember.set_Prop("SyncDate", DateTime.Now);
                                posMatchType = 1;
                                // A failed mapping insert throws and aborts the import, although
                                // the order header is already saved and earlier positions are
                                // already written.
                                if (!oProduct.bInsert(oClientInfo)) throw new Exception("Fehler beim Anlegen des Produkts in der Datenbank. SKU(" + orderItem.Sku + ")");
                            }
                            else
                            {
                                // An unmatched product is only logged as information. Its position
                                // is still written with the shop product ID.
                                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Bestellimport (" + orderItem.Sku + ") - Matching über ProductNumber nicht möglich.", null, lShopID, wfEnumEventLogEntryTypes.Information);
                            }
                        }
                        else if (sAssignmentField.Equals("Attribute"))
                        {
                            if (string.IsNullOrEmpty(sAttribute))
                            {
                                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Bestellimport (" + orderItem.Sku + ") - Matching über Attribut nicht möglich, da kein Attribut anegegben ist.", null, lShopID, wfEnumEventLogEntryTypes.Error);
                            }
                            else
                            {
                                // Looks for a record with EntityID 2000 whose column named "ATTR_"
                                // plus sAttribute equals the shop product ID. A hit is mapped in
                                // the same way as the product-number case.
                                productID = DataMethods.glGetDBValue(oClientInfo, "RecordID", "tdAttributeValues", "ATTR_" + sAttribute + " = " + orderItem.ProductId.ToString() + " AND EntityID=2000", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                                if (productID != 0)
                                {
                                    oProduct.oMember.set_Prop("ProductID", productID);
                                    oProduct.oMember.set_Prop("ShopID", lShopID);
                                    oProduct.oMember.set_Prop("ShopProductID", orderItem.ProductId.ToString());
                                    oProduct.oMember.set_Prop("SyncDate", DateTime.Now);
                                    posMatchType = 2;

                                    if (!oProduct.bInsert(oClientInfo)) throw new Exception("Fehler beim Anlegen des Produkts in der Datenbank. SKU (" + orderItem.Sku + ")");
                                }
                            }
                        }
                    }

                    ShopConnectorOrderPosition oShopConnectorOrderPosition = new ShopConnectorOrderPosition();
                    oShopConnectorOrderPosition.oMember.set_Prop("ShopID", lShopID);
                    oShopConnectorOrderPosition.oMember.set_Prop("ConnectorOrderID", oShopConnectorOrder.oMember.get_lProp("ConnectorOrderID", 0));
                    oShopConnectorOrderPosition.oMember.set_Prop("PositionNumber", lPosNumber);
                    oShopConnectorOrderPosition.oMember.set_Prop("ShopProductID", orderItem.ProductId);
                    // The position text combines name and SKU, for example "Shirt (TS-01)".
                    oShopConnectorOrderPosition.oMember.set_Prop("ShopPosText", orderItem.Name + " (" + orderItem.Sku + ")");

                    // discount stays null for plain items. Only the child of a configurable item
                    // gets a percentage.
                    decimal? discount = null;

                    if (wasConfigurable)
                    {
                        // DiscountPercent is used when present. Otherwise DiscountAmount is taken
                        // relative to the parent's BasePrice: an amount of 5 on a base price of 20
                        // gives 5 / 20 * 100 = 25.
                        if (orderItem.parent_item.DiscountPercent != null)
                        {
                            discount = orderItem.parent_item.DiscountPercent;
                        }
                        else if (orderItem.parent_item.DiscountAmount != null)
                        {
                            discount = (orderItem.parent_item.DiscountAmount / orderItem.parent_item.BasePrice) * EAN_DECIMAL_FACTOR;
                        }

                        // For a configurable child, quantity and unit price come from the parent
                        // item, following the same gross or net rule as the shipping cost.
                        oShopConnectorOrderPosition.oMember.set_Prop("PositionQuantity", orderItem.parent_item.QtyOrdered);
                        if (oConfig.oMember.get_lProp("ProductPriceField", 0) == 1)
                        {
                            oShopConnectorOrderPosition.oMember.set_Prop("PositionUnitPrice", orderItem.parent_item.PriceInclTax);
                        }
                        else
                        {
                            oShopConnectorOrderPosition.oMember.set_Prop("PositionUnitPrice", orderItem.parent_item.Price);
                        }
                        oShopConnectorOrderPosition.oMember.set_Prop("PositionDiscount", discount);
                        oShopConnectorOrderPosition.oMember.set_Prop("PosMatchType", posMatchType);
                    }
                    else
                    {
                        // For other items, quantity and unit price come from the item itself, and
                        // PositionDiscount stays null.
                        oShopConnectorOrderPosition.oMember.set_Prop("PositionQuantity", orderItem.QtyOrdered);
                        if (oConfig.oMember.get_lProp("ProductPriceField", 0) == 1)
                        {
                            oShopConnectorOrderPosition.oMember.set_Prop("PositionUnitPrice", orderItem.PriceInclTax);
                        }
                        else
                        {
                            oShopConnectorOrderPosition.oMember.set_Prop("PositionUnitPrice", orderItem.Price);
                        }
                        oShopConnectorOrderPosition.oMember.set_Prop("PositionDiscount", discount);
                        oShopConnectorOrderPosition.oMember.set_Prop("PosMatchType", posMatchType);
                    }


                    DynamicObject oArgsa = new DynamicObject();

                    oArgsa.set_Prop("ShopID", lShopID);
                    oArgsa.set_Prop("OrderItem", orderItem);
                    oArgsa.set_Prop("Order", oMagentoOrder);
                    oArgsa.set_Prop("OrderContent", sData);
                    oArgsa.set_Prop("ShopConnectorOrderPosition", oShopConnectorOrderPosition);

                    try
                    {
                        // Lets handlers change the position before it is inserted. An exception
                        // from a handler is logged, and the position is still inserted.
                        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "Magento_OrderLineItemSave", "", oArgsa);
                    }
                    catch (Exception e)
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Ausführung des Sysevent Magento_OrderLineItemSave" + e.Message, e, lShopID, wfEnumEventLogEntryTypes.Error);
                    }

                    // A failed position insert is logged, and the loop continues with the next
                    // item.
                    if (!oShopConnectorOrderPosition.bInsert(oClientInfo))
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Auftragsimport - Position konnte nicht eingefügt werden. (" + orderItem.ProductId + ")", null, lShopID, wfEnumEventLogEntryTypes.Error);
                    }

                    // The flag is cleared so that only the item right after a configurable one
                    // uses parent values.
                    wasConfigurable = false; // Reset the flag for the next item
                }
            }

            // Once the positions are written, a newly created delivery address is linked to the
            // main address of the customer stored on the order. The link is a tdDeliveryAddresses
            // row with LinkType 0.
            if (deliveryAddressExists && deliveryAddressID != 0)
            {
                customerAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + oShopConnectorOrder.oMember.get_lProp("CustomerID", 0).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (customerAddressID > 0)
                {
                    string sSQL = "INSERT INTO tdDeliveryAddresses (AddressID, DeliveryAddressID, LinkType) VALUES (" + customerAddressID.ToString() + "," + deliveryAddressID.ToString() + ",0)";

                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }
                else
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Auftragsimport - Verknüpfung Lieferadresse. Keine Stammadresse für Kunde gefunden (" + oShopConnectorOrder.oMember.get_lProp("CustomerID", 0).ToString() + ")", null, lShopID, wfEnumEventLogEntryTypes.Error);
                }
            }

            // Returns the stored order's ConnectorOrderID, or 0 if none is set.
            return oShopConnectorOrder.oMember.get_lProp("ConnectorOrderID", 0);
        }

        /// <summary>
        /// Creates a shipment for the order in the shop.
        /// </summary>
        /// <param name="oClientInfo">The client info.</param>
        /// <param name="lShopID">The shop ID.</param>
        /// <param name="lShopOrderID">The shop order ID.</param>
        /// <returns>True if the shop returned a shipment.</returns>
        /// <exception cref="System.Exception">The order could not be loaded from the database.</exception>
        public bool Ship(ClientInfo oClientInfo, int lShopID, int lShopOrderID)
        {
            // The shipment is sent with an empty item list.
            OrderShipment shipment = new OrderShipment();
            shipment.Items = new List<Item>();

            ShopConnector.ShopConnectorOrder oShopConnectorOrder = new ShopConnector.ShopConnectorOrder();

            // Loading the stored order only confirms that it exists for this shop. A failed load
            // throws before the shop is contacted.
            if (!oShopConnectorOrder.bLoad(oClientInfo, lShopID, lShopOrderID.ToString()))
            {
                throw new Exception("Fehler beim laden der Bestellung aus der Datenbank (ShopOrderID:'" + lShopOrderID.ToString() + "'; ShopID: '" + lShopID.ToString() + "')");
            }

            // A positive ID returned by the resource counts as success.
            int lResult = orderResource.Ship(lShopOrderID, shipment);
            if (lResult > 0)
                return true;
            return false;
        }

        /// <summary>
        /// Creates an invoice for the order in the shop.
        /// </summary>
        /// <param name="oClientInfo">The client info.</param>
        /// <param name="lShopID">The shop ID.</param>
        /// <param name="lShopOrderID">The shop order ID.</param>
        /// <returns>True if the shop returned an invoice.</returns>
        /// <exception cref="System.Exception">The order could not be loaded from the database.</exception>
        public bool Invoice(ClientInfo oClientInfo, int lShopID, int lShopOrderID)
        {
            // The invoice is sent with an empty item list, after the same existence check as Ship.
            OrderInvoice invoice = new OrderInvoice();
            invoice.Items = new List<Item>();

            ShopConnector.ShopConnectorOrder oShopConnectorOrder = new ShopConnector.ShopConnectorOrder();

            if (!oShopConnectorOrder.bLoad(oClientInfo, lShopID, lShopOrderID.ToString()))
            {
                throw new Exception("Fehler beim laden der Bestellung aus der Datenbank (ShopOrderID:'" + lShopOrderID.ToString() + "'; ShopID: '" + lShopID.ToString() + "')");
            }

            // A positive ID returned by the resource counts as success.
            int lResult = orderResource.Invoice(lShopOrderID, invoice);
            if (lResult > 0)
                return true;
            return false;
        }

        /// <summary>
        /// Maps and creates a new customer
        /// </summary>
        /// <param name="lCustomerAddressID">ShopConnector address id</param>
        public int mlCreateCustomer(ClientInfo oClientInfo,
                                    int lShopID,
                                    dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Order.Order oOrder,
                                    bool bIsB2B,
                                    int lCustomerAddressID,
                                    bool bIsGuest)
        {
            // CustomerId must have a value, because .Value throws otherwise. Import sets it to 0
            // for guests before calling this method.
            string ShopCustomerID = oOrder.CustomerId.Value.ToString();
            string Country = oOrder.BillingAddress.CountryId;

            // The customer record is built from the mapped billing address, whatever address type
            // the order used for delivery.
            DynamicObject oValues = moMapAddress(oClientInfo, lShopID, oOrder, bIsB2B, Magento.AddressType.billing);

            // Prepare dynamic object for sysevent
            DynamicObject oArgs = new DynamicObject();
            oArgs.set_Prop("Values", oValues);
            oArgs.set_Prop("Country", Country);
            oArgs.set_Prop("ShopCustomerID", ShopCustomerID);
            oArgs.set_Prop("CustomerAddressID", lCustomerAddressID);
            oArgs.set_Prop("ShopID", lShopID);
            oArgs.set_Prop("IsB2B", bIsB2B);

            // Raise sysevent
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "MagentoConnector", "CreateCustomer", "", oArgs);
            //Check if sysevent changed values or canceled the function
            bool bCancel = oArgs.get_bProp("Cancel", false);

            // When a handler cancels, its CustomerID is returned instead of creating a customer.
            // If it set none, the result is 0.
            int lCustomerID = 0; ;
            if (bCancel)
            {
                lCustomerID = oArgs.get_lProp("CustomerID", 0);
            }
            else
            {
                // Guests are passed an empty shop customer ID rather than "0". Registered
                // customers pass their shop ID.
                if (bIsGuest)
                {
                    lCustomerID = ShopConnectorTools.glCreateCustomer(oClientInfo, lShopID, "", Country, oValues, bIsB2B, lCustomerAddressID);
                }
                else
                {
                    lCustomerID = ShopConnectorTools.glCreateCustomer(oClientInfo, lShopID, ShopCustomerID, Country, oValues, bIsB2B, lCustomerAddressID);
                }
            }

            return lCustomerID;
        }

        /// <summary>
        /// Maps and creates a new address
        /// </summary>
        /// <param name="sMagentoAddressID">Magento address id</param>
        public int mlCreateAddress(ClientInfo oClientInfo,
                                       int lShopID,
                                       dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Order.Order oOrder,
                                       bool bIsB2B,
                                       Magento.AddressType enumAddressType,
                                       string sMagentoAddressID)
        {
            // Maps the requested address type, then gives CreateAddress handlers the chance to
            // supply the address themselves.
            DynamicObject oValues = moMapAddress(oClientInfo, lShopID, oOrder, bIsB2B, enumAddressType);

            int lAddressID = 0;

            // Prepare dynamic object for sysevent firing
            DynamicObject oArgs = new DynamicObject();
            oArgs.set_Prop("Values", oValues);
            oArgs.set_Prop("Order", oOrder);
            oArgs.set_Prop("ShopID", lShopID);
            oArgs.set_Prop("IsB2B", bIsB2B);
            oArgs.set_Prop("MagentoAddressID", sMagentoAddressID);
            oArgs.set_Prop("AddressType", (int)enumAddressType);

            // Fire sysevent
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "MagentoConnector", "CreateAddress", "", oArgs);
            //Check if sysvent set Cancel to true and set lAdressID from the passed dynamic object
            bool bCancel = oArgs.get_bProp("Cancel", false);
            // A cancelled event returns the handler's AddressID, or 0 if it set none.
            if (bCancel)
            {
                lAddressID = oArgs.get_lProp("AddressID", 0);
            }
            else
            {
                // Only billing and delivery types create an address, and any other type returns 0.
                // sMagentoAddressID is passed along so the shop ID is recorded for the new
                // address.
                if (enumAddressType == Magento.AddressType.billing || enumAddressType == Magento.AddressType.delivery)
                {
                    lAddressID = ShopConnectorTools.glCreateAddress(oClientInfo, lShopID, sMagentoAddressID, oValues, bIsB2B);
                }
            }

            return lAddressID;
        }
        /// <summary>
        /// Overwrites an existing connector address with the order's mapped billing or delivery
        /// data and returns the result of the update. Import calls it only when updateAdresses is
        /// set.
        /// </summary>
        public bool mbUpdateAddress(ClientInfo oClientInfo,
                                    int lShopID,
                                    int lAddressID,
                                    dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Order.Order oOrder,
                                    bool bIsB2B,
                                    Magento.AddressType enumAddresType)
        {
            DynamicObject oValues = moMapAddress(oClientInfo, lShopID, oOrder, bIsB2B, enumAddresType);

            return ShopConnectorTools.gbUpdateAddress(oClientInfo, lShopID, lAddressID, oValues, bIsB2B);
        }
        /// <summary>
        /// Maps a customer address to <see cref="DynamicObject"/> and raises sysevent
        /// </summary>
        protected DynamicObject moMapAddress(ClientInfo oClientInfo,
                                         int lShopID,
                                         dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Order.Order oOrder,
                                         bool bIsB2B,
                                         Magento.AddressType enumAddressType)
        {
            // The e-mail always comes from the order, whichever address type is mapped.
            string Email = oOrder.CustomerEmail;
            string FirstName = "";
            string LastName = "";
            string Company = "";
            string Street = "";
            string Street2 = "";
            string Country = "";
            string PostalCode = "";
            string City = "";
            string Prefix = "";
            string PhoneNr = "";
            string ShopAddressID = "";

            if (enumAddressType == Magento.AddressType.billing)
            {
                Company = oOrder.BillingAddress.Company;
                FirstName = oOrder.BillingAddress.Firstname;
                LastName = oOrder.BillingAddress.Lastname;
                // First() throws if the street list is empty. Only the first two street lines are
                // kept.
                Street = oOrder.BillingAddress.Street.First();
                if (oOrder.BillingAddress.Street.Count > 1)
                {
                    Street2 = oOrder.BillingAddress.Street[1];
                }
                PostalCode = oOrder.BillingAddress.Postcode;
                City = oOrder.BillingAddress.City;
                Prefix = oOrder.BillingAddress.Prefix;
                PhoneNr = oOrder.BillingAddress.Telephone;
                ShopAddressID = oOrder.BillingAddress.CustomerAddressId.ToString();

                // The shop's country code is translated through tdSCShopCountries for this shop.
                // Without a mapping, the raw shop code, such as "DE", is used.
                string country = DataMethods.gsGetDBValue(oClientInfo, "CountryID", "tdSCShopCountries", "ShopID=" + lShopID.ToString() + " AND ShopValue=" + DataTools.gsStr2Sql(oOrder.BillingAddress.CountryId), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (country.Length > 0)
                {
                    Country = country;
                }
                else
                {
                    Country = oOrder.BillingAddress.CountryId;
                }
            }
            else if (enumAddressType == Magento.AddressType.delivery)
            {
                // The delivery address is taken from the first shipping assignment, the same one
                // Import checks.
                var address = oOrder.ExtensionAttributes.ShippingAssignments.First().Shipping.Address;

                Company = address.Company;
                FirstName = address.Firstname;
                LastName = address.Lastname;
                Street = address.Street.First();
                if (address.Street.Count > 1)
                {
                    Street2 = address.Street[1];
                }
                PostalCode = address.Postcode;
                City = address.City;
                Prefix = address.Prefix;
                PhoneNr = address.Telephone;
                ShopAddressID = address.CustomerAddressId.ToString();

                string country = DataMethods.gsGetDBValue(oClientInfo, "CountryID", "tdSCShopCountries", "ShopID=" + lShopID.ToString() + " AND ShopValue=" + DataTools.gsStr2Sql(address.CountryId), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (country.Length > 0)
                {
                    Country = country;
                }
                else
                {
                    Country = address.CountryId;
                }
            }

            // For any type other than billing or delivery, every field except EMail stays empty.
            DynamicObject retVal = new DynamicObject();
            retVal.set_Prop("FirstName", FirstName);
            retVal.set_Prop("LastName", LastName);
            retVal.set_Prop("EMail", Email);
            retVal.set_Prop("Street", Street);
            // Street2 is set only when it has text, so consumers find the property missing rather
            // than empty.
            if (Street2.Length > 0)
            {
                retVal.set_Prop("Street2", Street2);
            }
            retVal.set_Prop("Country", Country);
            retVal.set_Prop("PostalCode", PostalCode);
            retVal.set_Prop("City", City);
            retVal.set_Prop("PhoneNr", PhoneNr);
            retVal.set_Prop("Company", Company);
            retVal.set_Prop("ShopAddressID", ShopAddressID);

            // Handlers of the MapAddress after-event can change the values before customer
            // creation, address creation or address update uses them.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ShopConnectorMagento", "MapAddress", "", retVal);

            return retVal;

        }
        #endregion
    }
}
