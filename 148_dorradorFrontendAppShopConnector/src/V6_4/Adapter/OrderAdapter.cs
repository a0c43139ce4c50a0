/*
 * Imports orders from a shop into the local connector tables and writes the resulting order state
 * back to the shop. GetList searches the shop for order ids that match state and date filters.
 * Import fetches one order with its related data, finds or creates the customer and addresses,
 * writes the order header and its positions, and then calls SetOrderState. The address helpers
 * turn a shop address into a DynamicObject, write it through ShopConnectorTools, or compare it
 * with stored address rows. Every shop call goes through the single OrderResource built in the
 * constructor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.FrontendApp.ShopConnector;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Service;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Search.Filter;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Search;
using RestSharp;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Order;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Resource;
using dorrador.FrontendApp.ShopConnectorShopware.V6_4.Resource;
using dorrador.FrontendApp.ShopConnectorShopware.V6_4.Adapter;
using Newtonsoft.Json;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Product;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Common;

namespace dorrador.FrontendApp.ShopConnectorShopware.V6_4.Adapter
{
/// <summary>
/// Holds one OrderResource for a RestService and uses it for listing, reading and state changes.
/// Local records are read and written through the ShopConnector data classes and DataMethods.
/// </summary>
public class OrderAdapter {

	/// <summary>
	/// Set once in the constructor. GetList and Import use it directly, and SetOrderState reaches
	/// it through the OrderResource property.
	/// </summary>
	protected OrderResource orderResource;
	protected ShopwareResource<StateMachineState> transitionResource;

	public OrderResource OrderResource
    {
        get { return orderResource; }
    }


        /// <summary>
        /// The RestService is passed straight into the OrderResource, so each adapter talks to the
        /// shop that this client is configured for.
        /// </summary>
        public OrderAdapter(RestService restClient)
        {
            orderResource = new OrderResource(restClient);
        }

		/// <summary>
		/// Returns the ids of the matching shop orders, newest first, joined with ";". For example,
		/// three hits "a", "b", "c" give "a;b;c", and no hits give "". sValidOrderStates is a
		/// comma-separated list of shop state ids. fromDate is an optional lower bound on the order
		/// date.
		/// </summary>
		public string GetList(ClientInfo oClientInfo, int lShopID, string sValidOrderStates, DateTime? fromDate = null)
        {
			SearchRequestBody orderSearchParams = new SearchRequestBody();
			orderSearchParams.Sort = new List<SearchRequestBody.SortField>();
			// Sorting by orderDateTime descending sets the order of the ids in the returned
			// string.
			orderSearchParams.Sort.Add(new SearchRequestBody.SortField { Field = "orderDateTime", Order = "DESC", NaturalSorting = true });

			List<Filter> filters = new List<Filter>();

			if (!string.IsNullOrEmpty(sValidOrderStates))
            {
				// The ids are used exactly as Split returns them, with no trimming. Any spaces
				// around the commas therefore become part of the compared values.
				string[] statusArray = sValidOrderStates.Split(',');

				if (statusArray.Count() > 0)
				{
					List<Filter> statusFilters = new List<Filter>();

					// The same state id list is matched against the order state, the transaction
					// states and the delivery states. These three filters are combined with OR
					// below, so an order is returned when any one of its three state ids is in the
					// list.
					EqualsAny<string> orderStateFilter = new EqualsAny<string>()
					{
						field = "stateId",
						value = new List<string>(statusArray)
					};

					EqualsAny<string> transactionStateFilter = new EqualsAny<string>()
					{
						field = "transactions.stateId",
						value = new List<string>(statusArray)
					};

					EqualsAny<string> deliveriesStateFilter = new EqualsAny<string>()
					{
						field = "deliveries.stateId",
						value = new List<string>(statusArray)
					};

					statusFilters.Add(orderStateFilter);
					statusFilters.Add(transactionStateFilter);
					statusFilters.Add(deliveriesStateFilter);

					Filter statusMultiFilter = new MutliFilter("OR", statusFilters);

					filters.Add(statusMultiFilter);
				}
			}

			if (fromDate != null)
            {
				// The "s" format with the invariant culture gives the sortable pattern
				// yyyy-MM-ddTHH:mm:ss with no zone offset. The order date must be greater than or
				// equal to this value.
				RangeFilter dateFilter = new RangeFilter()
				{
					field = "order.orderDateTime",
					Parameters =
					{
						["gte"] = ((DateTime)fromDate).ToString("s", System.Globalization.CultureInfo.InvariantCulture)
					}, 
				};

				filters.Add(dateFilter);
			}

			// The state filter and the date filter are joined with AND. When neither applies, no
			// Filter list is set and the search runs without filters.
			if (filters.Count() > 0)
            {
				Filter mainFilter = new MutliFilter("AND", filters);

				orderSearchParams.Filter = new List<Filter>();
				orderSearchParams.Filter.Add(mainFilter);
			}

			orderSearchParams.Includes = new System.Collections.Concurrent.ConcurrentDictionary<string, string[]>();
			// Only the id field of each order is requested, because the ids are all this method
			// returns.
			orderSearchParams.Includes["order"] = new string[1] { "id" };

			List<OrderEntity> resultItems = orderResource.Search(oClientInfo, lShopID, orderSearchParams);

			string idList = "";

			// The first non-empty check uses "?? \"\"", so a null id on the first item leaves
			// idList empty and the next item is treated as the first. For example, ids [null, "b"]
			// give "b". A null id later in the list adds only ";".
			foreach (var item in resultItems)
            {
				if (string.IsNullOrEmpty(idList))
				{
					idList = item.Id ?? "";
                }else
                {
					idList += ";" + item.Id;
                }
            }

			return idList;
		}

		/// <summary>
		/// Imports one shop order and returns its local ConnectorOrderID. It returns 0 when the
		/// shop order has no id, when its currency has no mapping, or when inserting the order row
		/// fails. An order that was already imported returns its existing id and is not changed.
		/// customerDiffConfig selects the B2B test. guestCustomerUsage controls how guest orders
		/// get a customer. sAssignmentField and sAttribute control product matching when no product
		/// link exists yet.
		/// </summary>
		public int Import(ClientInfo oClientInfo, int lShopID, string orderID, int customerDiffConfig, int guestCustomerUsage, bool updateAdresses,int? guestCustomerID = null, string sAssignmentField = null, string sAttribute = null)
        {
		int lCustomerID = 0;
		int lConnectorOrderID = 0;
		string shopResponse = null;

		List<Parameter> reqParams = new List<Parameter>();
		// These associations make the shop return the nested objects that later code reads: the
		// customer, each address country, the shipping and payment methods, and each line item's
		// product.
		reqParams.Add(new Parameter("associations[orderCustomer][associations][customer][]", null, ParameterType.QueryString));
		reqParams.Add(new Parameter("associations[addresses][associations][country][]", null, ParameterType.QueryString));
		reqParams.Add(new Parameter("associations[deliveries][associations][shippingMethod][]", null, ParameterType.QueryString));
		reqParams.Add(new Parameter("associations[transactions][associations][paymentMethod][]", null, ParameterType.QueryString));
		reqParams.Add(new Parameter("associations[lineItems][associations][product][]", null, ParameterType.QueryString));

		// shopResponse receives the raw response text. It is stored on the order as Data and
		// written to the log further down.
		OrderEntity order = orderResource.Get(oClientInfo, lShopID, orderID, out shopResponse, reqParams);

		// An order without an id stops the import before anything is logged or written locally.
		if (string.IsNullOrEmpty(order.Id))
			{
			    return 0;
			}else
            {
				ShopConnectorConfigProperties connectorProps = new ShopConnectorConfigProperties();

				// The serialized entity is logged only when the shop configuration loads and
				// RequestLogging is true. connectorProps is also read later for the voucher
				// product and one price setting.
				if (connectorProps.bLoad(oClientInfo, lShopID))
				{
					bool bLogRequest = connectorProps.oMember.get_bProp("RequestLogging", false);

					if (bLogRequest)
					{
						ShopConnectorTools.bLogRequest(oClientInfo, lShopID, "", "", JsonConvert.SerializeObject(order));
					}
				}

				bool bCreateOrder = false;

				// Checks whether this shop order was already imported, matching on ShopID and
				// ShopOrderID in tdSCOrders. A lookup with no match leaves lConnectorOrderID at 0.
				string addrWhere = "ShopID=" + lShopID.ToString() + " and ShopOrderID=" + order.Id.gs2Sql();

				lConnectorOrderID = DataMethods.glGetDBValue(oClientInfo, "ConnectorOrderID", "tdSCOrders", addrWhere);

				ShopConnectorOrder oOrder = new ShopConnectorOrder();

				// A record that loads means the order is already imported. Its id is returned and
				// no header fields or positions are refreshed. Otherwise the same oOrder instance
				// is filled below and inserted as a new row.
				if (oOrder.bLoad(oClientInfo, lConnectorOrderID))
                {
					return lConnectorOrderID;
                }else
                {
					bCreateOrder = true;

					// The billing address is the entry in order.Addresses whose id equals
					// BillingAddressId.
					Address customerAddress = order.Addresses.Find(a => a.id == order.BillingAddressId);

					bool bIsB2B = false;

					// Value 1 marks the order B2B when the billing address has a company. Value 2
					// marks it B2B when the billing address has a VAT id. Any other value keeps
					// B2C. For example, with config 2, company "X" and an empty vatId, the order
					// stays B2C.
					switch (customerDiffConfig)
                    {
						case 1:
							if (!string.IsNullOrEmpty(customerAddress.company))
                            {
								bIsB2B = true;
                            }
							break;
						case 2:
							if (!string.IsNullOrEmpty(customerAddress.vatId))
							{
								bIsB2B = true;
							}
							break;
					}



					int nAddressID = 0;
					int nShipmentAddressID = 0;
					bool useExistingDeliveryAddress = false;
					bool createCustomer = false;
					bool createNewShippingAddress = false;
					bool bGuestAccount = false;

					// The shipping address is taken from the first delivery's
					// shippingOrderAddressId.
					Address customerShippingAddress = order.Addresses.Find(a => a.id == order.Deliveries.First()?.shippingOrderAddressId);

					if (customerShippingAddress != null)
                    {
                        if (!string.IsNullOrEmpty(customerShippingAddress.id))
                        {
                            // nShipmentAddressID is the local address already linked to this shop
                            // address id, or 0 when no link exists. The shop shipping address id
                            // is stored on the order in either case.
                            nShipmentAddressID = ShopConnectorAddress.glGetAddressID(oClientInfo, lShopID, customerShippingAddress.id);

                            oOrder.oMember.set_Prop("ShopShippingAddress", customerShippingAddress.id);

                            // When the shipping address is not Equal to the billing address, a
                            // separate shipping address is planned. SAState is then marked New.
                            if (!customerAddress.Equals(customerShippingAddress))
                            {
                                createNewShippingAddress = true;
                                oOrder.oMember.set_Prop("SAState", ((int)wfEnumOrderAddressState.New).ToString());
                            }

                        }
                    }

                    // The order counts as a guest order when there is no OrderCustomer, when its
                    // customer is missing, or when the guest flag is set. The "?? true" is what
                    // makes a missing customer count as a guest.
                    if (order.OrderCustomer == null || (order.OrderCustomer.customer?.guest ?? true))
					{
						bGuestAccount = true;

						oOrder.oMember.set_Prop("CustomerAccountMode", (int)wfEnumCustomerAccountMode.Guest);

						// In case 1, guestCustomerID is cast to int, so it must have a value for
						// that setting. In case 2, a lookup that returns 0 leads to a new customer
						// because createCustomer is set. Any other value sets neither a customer
						// nor creation, so the error further down is logged.
						switch (guestCustomerUsage)
						{
							case 0: //Gastkunde auf Auftrag
								createCustomer = true;
								break;
							case 1: //Konfigurierter Kunde
								lCustomerID = (int)guestCustomerID;
								break;
							case 2: //Per Email einem Kunden zuordnen oder neuen Kunden anlegen
								lCustomerID = ShopConnectorTools.glCustomer(oClientInfo, lShopID, order.OrderCustomer.id, null, order.OrderCustomer.email);
								createCustomer = true;
								break;
						}
					}else
                    {
						oOrder.oMember.set_Prop("CustomerAccountMode", (int)wfEnumCustomerAccountMode.Customer);

						createCustomer = true;

						// Registered customers are looked up by shop customer id and email.
						// Because createCustomer is set, a lookup that returns 0 creates a new
						// customer below.
						lCustomerID = ShopConnectorTools.glCustomer(oClientInfo, lShopID, order.OrderCustomer.id, null, order.OrderCustomer.email);
					}

					// Runs only for a found customer that is not the configured guest customer.
					// When guestCustomerID is null, the int-to-null comparison is true, so every
					// found customer enters this block.
					if (lCustomerID > 0 && lCustomerID != guestCustomerID)
					{
						// The billing address is located through its shop address link. If there
						// is no link, the customer's main AddressID from tdCustomers is used
						// instead.
						nAddressID = ShopConnectorAddress.glGetAddressID(oClientInfo, lShopID, customerAddress.id ?? "");

						if (nAddressID == 0)
						{
							nAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + lCustomerID.ToString());
						}

						// Stored billing and shipping addresses are overwritten from the shop only
						// when updateAdresses is true and a local address id is known.
						if (updateAdresses && nAddressID > 0)
                        {
							ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Auftragsimport - Kundenadresse in Stammdaten aktualisiert. (Auftrag" + order.OrderNumber + ")", null, lShopID, wfEnumEventLogEntryTypes.Information);
							mbUpdateAddress(oClientInfo, lShopID, nAddressID, customerAddress, order.OrderCustomer.email, bIsB2B, dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Customer.Address.AddressType.Billing);
                        }

						if (updateAdresses && nShipmentAddressID > 0)
						{
							ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Auftragsimport - Lieferadresse in Stammdaten aktualisiert. (Auftrag" + order.OrderNumber + ")", null, lShopID, wfEnumEventLogEntryTypes.Information);
							mbUpdateAddress(oClientInfo, lShopID, nShipmentAddressID, customerShippingAddress, order.OrderCustomer.email, bIsB2B, dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Customer.Address.AddressType.Shipping);
						}

						Address lactCustomerAddress = new Address();
						// The billing address is mapped without an email and formatted before it
						// is compared with the customer's main address. A mismatch marks
						// CustomerState as Changed.
						DynamicObject billingAddress = this.moMapAddress(oClientInfo, lShopID, customerAddress, "", bIsB2B, dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Customer.Address.AddressType.Billing);
						billingAddress = ShopConnectorTools.goFormatAddress(oClientInfo, lShopID, billingAddress, bIsB2B);

						if (!bMatchAddressByCustomer(oClientInfo, lCustomerID, billingAddress))
						{
							oOrder.oMember.set_Prop("CustomerState", ((int)wfEnumOrderAddressState.Changed).ToString());
						}

						if (createNewShippingAddress)
						{
							// A separate shipping address is compared with every delivery address
							// linked to the customer's main address. If none matches,
							// CustomerState is also marked Changed.
							DynamicObject shippingAddress = this.moMapAddress(oClientInfo, lShopID, customerShippingAddress, "", bIsB2B, dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Customer.Address.AddressType.Shipping);
							shippingAddress = ShopConnectorTools.goFormatAddress(oClientInfo, lShopID, shippingAddress, bIsB2B);

							if (!bMatchAddressDeliveryByCustomer(oClientInfo, lCustomerID, shippingAddress))
							{
								oOrder.oMember.set_Prop("CustomerState", ((int)wfEnumOrderAddressState.Changed).ToString());
							}


						}
					}

					// The billing address is created first because its id is passed into
					// mlCreateCustomer. The new customer gets CustomerState New.
					if (lCustomerID == 0 && createCustomer == true)
					{
						oOrder.oMember.set_Prop("CustomerState", ((int)wfEnumOrderAddressState.New).ToString());

						nAddressID = mlCreateAddress(oClientInfo, lShopID, customerAddress, order.OrderCustomer.email, bIsB2B, dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Customer.Address.AddressType.Billing, customerAddress.id);

						lCustomerID = mlCreateCustomer(oClientInfo, lShopID, customerAddress, order.OrderCustomer, bIsB2B, nAddressID,bGuestAccount);
					}

					// A missing customer is only logged. The import goes on and stores CustomerID
					// 0 on the order.
					if (lCustomerID == 0)
                    {
						ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Auftragsimport - Es konnte kein Kunde angelegt oder zugeordnet werden.", null, lShopID, wfEnumEventLogEntryTypes.Error);
					}

					// A new local shipping address is created only when it differs from billing,
					// is not yet linked, belongs to a real customer other than the configured
					// guest, and updates are allowed. useExistingDeliveryAddress then links it to
					// the customer after the positions are written.
					if (createNewShippingAddress && nShipmentAddressID == 0 && lCustomerID > 0 && lCustomerID != guestCustomerID && updateAdresses)
					{
						nShipmentAddressID = mlCreateAddress(oClientInfo, lShopID, customerShippingAddress, order.OrderCustomer.email, bIsB2B, dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Customer.Address.AddressType.Shipping, customerShippingAddress.id);
						useExistingDeliveryAddress = true;
					}

					int lContactID = ShopConnectorTools.glContact(oClientInfo, lShopID, order.OrderCustomer.email);
					string shopCurrencyCode = order.CurrencyId;
					// The shop currency id must map to a local currency code. If it does not,
					// Import returns 0 before the order row is written.
					string currencyCode = ShopConnectorTools.gsGetCurrency(oClientInfo, lShopID, shopCurrencyCode);

					if (currencyCode.bIsNullOrEmpty())
					{
						ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Fehler Auftragsimport - Währung nicht gemappt. ({shopCurrencyCode})", null, lShopID, wfEnumEventLogEntryTypes.Error);

						return 0;
					}

					oOrder.oMember.set_Prop("ShopID", lShopID);
					oOrder.oMember.set_Prop("CustomerID", lCustomerID);
					// CreationDate and UpdateDate both take the shop order date as its ToString
					// text.
					oOrder.oMember.set_Prop("CreationDate", order.OrderDateTime.ToString());
					oOrder.oMember.set_Prop("UpdateDate", order.OrderDateTime.ToString());
					oOrder.oMember.set_Prop("ShopOrderID", order.Id);
					oOrder.oMember.set_Prop("ShopOrderNumber", order.OrderNumber);
					oOrder.oMember.set_Prop("ShopCustomerID", order.OrderCustomer.id);

					oOrder.oMember.set_Prop("ShopState", order.StateId);

					oOrder.oMember.set_Prop("CurrCode", currencyCode);
					oOrder.oMember.set_Prop("GrandTotal", order.AmountTotal);

					// Payment and shipping details come from the first transaction and the first
					// delivery. The "?." operators leave null when the nested method object is
					// missing.
					oOrder.oMember.set_Prop("ShopPaymentMethod", order.Transactions.First()?.paymentMethod?.name);
					oOrder.oMember.set_Prop("PaymentRefInfo", order.Transactions.First()?.id);
					oOrder.oMember.set_Prop("ShopShippingMethod", order.Deliveries.First()?.shippingMethod?.name);

					oOrder.oMember.set_Prop("ShopPaymentAddress", order.BillingAddressId);

					oOrder.oMember.set_Prop("ShipmentCost", order.ShippingCosts?.totalPrice);

					#pragma warning disable CS0618 // Typ oder Element ist veraltet
					// The raw shop response from the Get call is kept on the order record.
					oOrder.oMember.set_Prop("Data", shopResponse);
					#pragma warning restore CS0618 // Typ oder Element ist veraltet

					oOrder.oMember.set_Prop("ContactID", lContactID);

					// On every new import, the full raw response is logged at Information level.
					ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Order Source ({order.Id}): {shopResponse}", null, lShopID, wfEnumEventLogEntryTypes.Information);

					// The customer comment is set in its own try block, so an exception there is
					// only logged and the import continues.
					try
					{
						oOrder.oMember.set_Prop("ShopCustomerComment", order.CustomerComment);
					}
					catch (Exception exInsertError)
					{
						ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Fehler Auftragsimport Zusatzdaten (OrderID: {order.Id}) - ", exInsertError, lShopID, wfEnumEventLogEntryTypes.Error);
					}

					if (bCreateOrder)
					{
						// A new order row is inserted with state WebshopCustomerInvalid. If the
						// insert fails, Import returns 0 before any positions are written.
						oOrder.oMember.set_Prop("OrderState", (int)wfEnumOrderState.WebshopCustomerInvalid);
						if (!oOrder.bInsert(oClientInfo))
						{
							return 0;
						}
					}
					else
					{
						oOrder.oMember.set_Prop("OrderState", (int)wfEnumOrderState.Imported);

						if (!oOrder.bSave(oClientInfo))
						{
							return 0;
						}
					}

					// A second configuration load supplies the price field setting used for
					// positions. If it fails, an error is added and logged, but the import
					// continues.
					ShopConnectorConfigProperties oPropsAT = new ShopConnectorConfigProperties();

					if (!oPropsAT.bLoad(oClientInfo, lShopID))
					{
						oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration"));
						ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration", null, lShopID, wfEnumEventLogEntryTypes.Error);
					}

					// Existing positions of the order are deleted first, so the positions are
					// rebuilt from the shop line items.
					oOrder.bDeleteOrderPositions(oClientInfo);

					int nPosNumber = 0;
					int matchType = 0;

					// Line items of type "configurable" produce no position. The position number
					// is the shop's position, or 0 when it is missing.
					foreach (var item in order.LineItems)
					{
						if (item.type == "configurable")
                        {
							continue;
                        }

						string couponNumber = "";
						string shopProductID = "";
						int productId = 0;
						matchType = 0;
						int variantId = 0;

						nPosNumber = item.position ?? 0;

						/* LineItem with Coupon*/
						if (item.type == "promotion")
						{
							//voucher
							couponNumber = item.referencedId;

							// Promotion lines use the configured voucher product, which is linked
							// under the fixed shop product id "voucher". If no voucher product is
							// configured, the line is logged and skipped with no position. If no
							// link exists yet, one is inserted. If the link points to another
							// product, it is deleted and inserted again. If it already matches,
							// nothing changes.
							int voucherProductId = connectorProps.oMember.get_lProp("ProductIDVoucher", 0);

							int shopProduct = ShopConnectorProduct.glGetProductID(oClientInfo, lShopID, "voucher");

							productId = voucherProductId;

							if (voucherProductId == 0)
							{
								ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Fehler Bestellimport - Kein Artikel für Gutscheine hinterlegt.", null, lShopID, wfEnumEventLogEntryTypes.Information);
								continue;
							}
							else if (voucherProductId > 0 && shopProduct == 0)
							{
								ShopConnectorProduct oProductVoucher = new ShopConnectorProduct();
								oProductVoucher.oMember.set_Prop("ProductID", voucherProductId);
								oProductVoucher.oMember.set_Prop("ShopID", lShopID);
								oProductVoucher.oMember.set_Prop("ShopProductID", "voucher");
								oProductVoucher.oMember.set_Prop("SyncDate", DateTime.Now);

								if (!oProductVoucher.bInsert(oClientInfo))
								{
									ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Verknüpfen des Gutschein-Produktes.", null, lShopID, wfEnumEventLogEntryTypes.Information);
								}
							}
							else if (voucherProductId > 0 && shopProduct > 0 && voucherProductId != shopProduct)
							{
								ShopConnectorProduct oProductVoucher = new ShopConnectorProduct();
								oProductVoucher.bLoad(oClientInfo, lShopID, "voucher");
								oProductVoucher.bDelete(oClientInfo);

								oProductVoucher = new ShopConnectorProduct();

								oProductVoucher.oMember.set_Prop("ProductID", voucherProductId);
								oProductVoucher.oMember.set_Prop("ShopID", lShopID);
								oProductVoucher.oMember.set_Prop("ShopProductID", "voucher");
								oProductVoucher.oMember.set_Prop("SyncDate", DateTime.Now);

								if (!oProductVoucher.bInsert(oClientInfo))
								{
									ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Verknüpfen des Gutschein-Produktes.", null, lShopID, wfEnumEventLogEntryTypes.Information);
								}
							}

							// The item's productId is replaced with "voucher", so the position's
							// ShopProductID and text refer to the voucher link.
							item.productId = "voucher";
							shopProductID = "voucher";

						}
						else if (item.product != null)
						{
							// Other items are looked up first as a linked shop product. If that
							// fails, they are looked up as a linked variant, which gives both the
							// product id and the variant id.
							shopProductID = item.product.ProductNumber;

							/* Try shop product */
							productId = ShopConnectorProduct.glGetProductID(oClientInfo, lShopID, item.productId.ToString());

							if (productId == 0)
							{
								productId = ShopConnectorProduct.glGetProductID(oClientInfo, lShopID, "", item.productId.ToString());
								variantId = ShopConnectorProduct.glGetVariantID(oClientInfo, lShopID, "", item.productId.ToString());
							}
						}

						/* No assignment - match by productmatchrule */
						if (productId == 0 && item.product != null)
						{
							// When there is still no product, the link is created by matching on
							// sAssignmentField. For "ProductNumber", the product number is matched
							// in tdProducts and the match type is Number. Any other value, or no
							// match, leaves productId at 0 and the position is still written.
							ShopConnectorProduct oSCProduct = new ShopConnectorProduct();

							if (sAssignmentField == "ProductNumber")
                            {
								productId = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdProducts", "ProductNumber = " + item.product.ProductNumber.gs2Sql());

								if (productId != 0)
									{
										oSCProduct.oMember.set_Prop("ProductID", productId);
										oSCProduct.oMember.set_Prop("ShopID", lShopID);
										oSCProduct.oMember.set_Prop("ShopProductID", item.productId.ToString());
										oSCProduct.oMember.set_Prop("SyncDate", System.DateTime.Now);
										matchType = (int)wfSCProductMatchType.Number;

										if (!oSCProduct.bInsert(oClientInfo))
										{
											// A failed link insert throws, so Import ends with
											// this exception instead of returning 0.
											throw new Exception($"Fehler beim Anlegen des Produkts in der Datenbank. SKU({item.product.ProductNumber})");
										}
									}else
                                    {
										ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Fehler Bestellimport ({item.product.ProductNumber}) - Matching über ProductNumber nicht möglich.", null, lShopID, wfEnumEventLogEntryTypes.Information);
									}
							}else if (sAssignmentField == "Attribute")
                            {
								if (string.IsNullOrEmpty(sAttribute))
                                {
									ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Fehler Bestellimport ({item.product.ProductNumber}) - Matching über Attribut nicht möglich, da kein Attribut anegegben ist.", null, lShopID, wfEnumEventLogEntryTypes.Error);
								}else
                                {
									// For "Attribute", the shop product id is matched against the
									// column ATTR_ plus sAttribute in tdAttributeValues,
									// restricted to EntityID 2000. The link records the variant id
									// from the earlier lookup and the match type Attribute.
									productId = DataMethods.glGetDBValue(oClientInfo, "RecordID", "tdAttributeValues", "ATTR_" + sAttribute + " = " + item.productId.gs2Sql() + " AND EntityID=2000");

									if (productId != 0)
									{
										oSCProduct.oMember.set_Prop("ProductID", productId);
										oSCProduct.oMember.set_Prop("VariantID", variantId);
										oSCProduct.oMember.set_Prop("ShopID", lShopID);
										oSCProduct.oMember.set_Prop("ShopProductID", item.productId.ToString());
										oSCProduct.oMember.set_Prop("SyncDate", System.DateTime.Now);
										matchType = (int)wfSCProductMatchType.Attribute;

										if (!oSCProduct.bInsert(oClientInfo))
										{
											throw new Exception($"Fehler beim Anlegen des Produkts in der Datenbank. SKU ({item.product.ProductNumber})");
										}
									}
								}
							}

						}

						ShopConnectorOrderPosition oOrderPos = new ShopConnectorOrderPosition();

						oOrderPos.oMember.set_Prop("ShopID", lShopID);
						// ConnectorOrderID is read from oOrder, so the order must already be
						// inserted before its positions are written.
						oOrderPos.oMember.set_Prop("ConnectorOrderID", oOrder.oMember.get_lProp("ConnectorOrderID"));
						oOrderPos.oMember.set_Prop("PositionNumber", nPosNumber);

						// For a variant, ShopProductID is the product id linked to that variant in
						// tdSCProducts. The shop item id is stored as ShopVariantID.
						if (variantId > 0)
						{
							oOrderPos.oMember.set_Prop("ShopProductID", DataMethods.gsGetDBValue(oClientInfo, "ShopProductID", "tdSCProducts", "ShopVariantID=" + item.productId.gs2Sql()));
							oOrderPos.oMember.set_Prop("ShopVariantID", item.productId);
						}
						else
						{
							oOrderPos.oMember.set_Prop("ShopProductID", item.productId);
						}

						// The position text is the description followed by the shop product number
						// in brackets. For example, description "Shirt" with number "SW100" gives
						// "Shirt (SW100)". Vouchers show "(voucher)".
						oOrderPos.oMember.set_Prop("ShopPosText", item.description + " (" + shopProductID + ")");

						oOrderPos.oMember.set_Prop("CouponNumber", couponNumber);

						decimal? positionDiscount = null;

							oOrderPos.oMember.set_Prop("PositionQuantity", item.quantity);

							// Only product lines choose a price from the ProductPriceField
							// setting. TotalPrice uses the first PriceNet gross value, and Net
							// uses its net value. Calculated, and any other value, use
							// price.unitPrice. Each choice falls back to item.unitPrice when the
							// chosen value is null. Non-product lines always use item.unitPrice.
							if (item.type == "product")
							{
								if (oPropsAT.oMember.get_lProp("ProductPriceField", 0) == (int)wfMagentoProductPriceField.TotalPrice)
								{
									if (item.product.PriceNet[0] != null)
									{
										oOrderPos.oMember.set_Prop("PositionUnitPrice", item.product.PriceNet[0].gross);
									}
									else
									{
										oOrderPos.oMember.set_Prop("PositionUnitPrice", item.unitPrice);
									}
								}
								else if (connectorProps.oMember.get_lProp("ProductPriceField", 0) == (int)wfMagentoProductPriceField.Net)
								{
									if (item.product.PriceNet[0] != null)
									{
										oOrderPos.oMember.set_Prop("PositionUnitPrice", item.product.PriceNet[0].net);
									}
									else
									{
										oOrderPos.oMember.set_Prop("PositionUnitPrice", item.unitPrice);
									}
								}
								else if (oPropsAT.oMember.get_lProp("ProductPriceField", 0) == (int)wfMagentoProductPriceField.Calculated)
								{
									if (item.price.unitPrice != null)
									{
										oOrderPos.oMember.set_Prop("PositionUnitPrice", item.price.unitPrice);
									}
									else
									{
										oOrderPos.oMember.set_Prop("PositionUnitPrice", item.unitPrice);
									}
								}
								else
								{
									if (item.price.unitPrice != null)
									{
										oOrderPos.oMember.set_Prop("PositionUnitPrice", item.price.unitPrice);
									}
									else
									{
										oOrderPos.oMember.set_Prop("PositionUnitPrice", item.unitPrice);
									}
								}
							}
							else
							{
								oOrderPos.oMember.set_Prop("PositionUnitPrice", item.unitPrice);
							}

						oOrderPos.oMember.set_Prop("PositionDiscount", positionDiscount);

						oOrderPos.oMember.set_Prop("PosMatchType", matchType);

						// A failed position insert is logged and the loop goes on with the next
						// line item.
						if (!oOrderPos.bInsert(oClientInfo))
						{
							ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Fehler Auftragsimport - Position konnte nicht eingefügt werden. ({item.productId})", null, lShopID, wfEnumEventLogEntryTypes.Error);
						}
					}

					// The new shipping address is linked to the customer's main address in
					// tdDeliveryAddresses with LinkType 0, using the CustomerID stored on the
					// order. If there is no main address, only an error is logged.
					if (useExistingDeliveryAddress == true && nShipmentAddressID != 0)
					{
						nAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + oOrder.oMember.get_lProp("CustomerID"));

						if (nAddressID > 0)
						{
							string deliveryAddressInsertSql = $"INSERT INTO tdDeliveryAddresses (AddressID, DeliveryAddressID, LinkType) VALUES ({nAddressID},{nShipmentAddressID},0)";
							DataMethods2.glDBExecute(oClientInfo, deliveryAddressInsertSql);
						}else
                        {
							ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Fehler Auftragsimport - Verknüpfung Lieferadresse. Keine Stammadresse für Kunde gefunden ({oOrder.oMember.get_lProp("CustomerID")})", null, lShopID, wfEnumEventLogEntryTypes.Error);
                        }
					}

					// The local order state is sent back to the shop. SetOrderState's result is
					// ignored, so the ConnectorOrderID is returned even when the state update
					// fails.
					DynamicObject newOrderParams = new DynamicObject();
					newOrderParams.set_Prop("ShopID", oOrder.oMember.get_lProp("ShopID"));
					newOrderParams.set_Prop("ShopOrderID", oOrder.oMember.get_sProp("ShopOrderID"));
					newOrderParams.set_Prop("OrderStateID", oOrder.oMember.get_sProp("OrderState"));
					SetOrderState(oClientInfo, newOrderParams);

					return oOrder.oMember.get_lProp("ConnectorOrderID");
				}

            }
        }


		/// <summary>
		/// Expects ShopID, ShopOrderID and OrderStateID in oParams. It maps the local state id to a
		/// shop state through ShopConnectorOrderState and sends it with ChangeStatus. It returns
		/// false, after logging, when no mapping exists or when ChangeStatus returns null.
		/// Otherwise it returns true.
		/// </summary>
		public bool SetOrderState(ClientInfo oClientInfo, DynamicObject oParams)
		{

			int shopID = oParams.get_lProp("ShopID");
			string shopOrderID = oParams.get_sProp("ShopOrderID");
			int orderStateID = oParams.get_lProp("OrderStateID");

			string shopState = ShopConnectorOrderState.sGetOrderState(oClientInfo, shopID, orderStateID);

			if (shopState.bIsNullOrEmpty())
			{
				ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Bestellstatus wird nicht aktualisiert - Verknüpfung Bestellstatus nicht gefunden (OrderStateID: {orderStateID})", null, shopID, wfEnumEventLogEntryTypes.Error);

				return false;
			}
			else if (OrderResource.ChangeStatus(oClientInfo, shopID, shopOrderID, shopState) == null)
			{
				ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Fehler beim Setzen des Bestellstatus ({shopOrderID}). Unbekannter Fehler beim Setzen des Bestellstatus im Shop.", null, shopID, wfEnumEventLogEntryTypes.Error);

				return false;
			}

			return true;
		}

		/// <summary>
		/// Guests are created with an empty shop customer id, so the new local customer is not
		/// linked to a shop customer. Others use the nested customer's id. The CreateCustomer event
		/// is raised after glCreateCustomer has returned. Its arguments are the mapped values, the
		/// shop customer, the shop id, the B2B flag and the billing address.
		/// </summary>
		public int mlCreateCustomer(ClientInfo oClientInfo, int lShopID, Address customerAddress, OrderCustomer customer, bool bIsB2B, int lCustomerAddressID, bool bIsGuest)
		{
			string customerID = customer.customer.Id;
			string countryCode = customerAddress.country.Iso;
			DynamicObject address = this.moMapAddress(oClientInfo, lShopID, customerAddress, customer.email, bIsB2B, dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Customer.Address.AddressType.Billing);
			int lCustomerID = 0;

			if (bIsGuest)
			{
				lCustomerID = ShopConnectorTools.glCreateCustomer(oClientInfo, lShopID, "", countryCode, address, bIsB2B, lCustomerAddressID);
			}
			else
			{
				lCustomerID = ShopConnectorTools.glCreateCustomer(oClientInfo, lShopID, customerID ?? "", countryCode, address, bIsB2B, lCustomerAddressID);
			}

			DynamicObject createCustomerArgs = new DynamicObject();
			createCustomerArgs.set_Prop("Values", address);
			createCustomerArgs.set_Prop("Customer", customer);
			createCustomerArgs.set_Prop("ShopID", lShopID);
			createCustomerArgs.set_Prop("IsB2B", bIsB2B);
			createCustomerArgs.set_Prop("BillingAddress", customerAddress);
			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopwareConnector", "CreateCustomer", "", createCustomerArgs);

			return lCustomerID;
		}

		/// <summary>
		/// Maps the address with the customer's email and creates it with its shop address id as
		/// the link key. Billing and Shipping reach the same glCreateAddress call with last
		/// argument 0. Any other type returns 0 without creating anything.
		/// </summary>
		public int mlCreateAddress(ClientInfo oClientInfo, int lShopID, Address address, string customerEmail, bool bIsB2B, dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Customer.Address.AddressType enumAddressType, string sMagentoAddressID)
		{
			DynamicObject addrData = this.moMapAddress(oClientInfo, lShopID, address, customerEmail, bIsB2B, enumAddressType);
			int lAddressID = 0;
			if (enumAddressType == dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Customer.Address.AddressType.Billing)
			{
				lAddressID = ShopConnectorTools.glCreateAddress(oClientInfo, lShopID, sMagentoAddressID, addrData, bIsB2B, 0);
			}
			else if (enumAddressType == dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Customer.Address.AddressType.Shipping)
			{
				lAddressID = ShopConnectorTools.glCreateAddress(oClientInfo, lShopID, sMagentoAddressID, addrData, bIsB2B, 0);
			}
			return lAddressID;
		}

		/// <summary>
		/// Overwrites the stored address lAddressID with the mapped shop values and returns the
		/// tool's result. Import does not check this result.
		/// </summary>
		public bool mbUpdateAddress(ClientInfo oClientInfo, int lShopID, int lAddressID, Address address, string customerEmail, bool bIsB2B, dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Customer.Address.AddressType enumAddresType)
		{
			DynamicObject addrData = this.moMapAddress(oClientInfo, lShopID, address, customerEmail, bIsB2B, enumAddresType);
			return ShopConnectorTools.gbUpdateAddress(oClientInfo, lShopID, lAddressID, addrData, bIsB2B);
		}

		/// <summary>
		/// Builds the property set that the ShopConnectorTools address calls read. Billing and
		/// Shipping copy the same fields. Any other type leaves every field except EMail empty. The
		/// salutation lookup and the property writes below run for every type.
		/// </summary>
		public DynamicObject moMapAddress(ClientInfo oClientInfo, int lShopID, Address address, string customerEmail, bool bIsB2B, dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Customer.Address.AddressType enumAddressType)
		{
			string sEmail = customerEmail;
			string sFirstname = "";
			string sLastname = "";
			string sStreet = "";
			string sStreet2 = "";
			string sCountryCode = "";
			string sPostalCode = "";
			string sCity = "";
			string sCompany = "";
			string sDepartment = "";
			string sPhone = "";
			string sTitle = "";
			string sMagentoAddressID = "";
			string sNameT = "";
			string sForOf = "";
			string sContact = "";
			if (enumAddressType == dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Customer.Address.AddressType.Billing)
			{
				sCompany = address.company;
				sDepartment = address.department;
				sFirstname = address.firstName;
				sLastname = address.lastName;
				sStreet = address.street;
				sStreet2 = address.additionalAddressLine1;
				// The country is mapped through tdSCShopCountries for this shop, matching either
				// the shop's country id or its ISO code. Without a mapping row, the ISO code
				// itself is used. For example, ISO "DE" with no row gives Country "DE".
				string addrCountryID = DataMethods.gsGetDBValue(oClientInfo, "CountryID", "tdSCShopCountries", "ShopID=" + lShopID.ToString() + " AND (ShopValue=" + DataTools.gsStr2Sql(address.country.Id) + " OR ShopValue=" + DataTools.gsStr2Sql(address.country.Iso) + ")");

				if (addrCountryID.Length > 0)
				{
					sCountryCode = addrCountryID;
				}
				else
				{
					sCountryCode = address.country.Iso;
				}
				sPostalCode = address.zipcode;
				sCity = address.city;

				sTitle = address.title;

				sPhone = address.phoneNumber;
				sMagentoAddressID = address.id;
			}
			else if (enumAddressType == dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Customer.Address.AddressType.Shipping)
			{
				Address shippingAddress = address;
				sCompany = shippingAddress.company;
				sDepartment = address.department;
				sFirstname = shippingAddress.firstName;
				sLastname = shippingAddress.lastName;
				sStreet = shippingAddress.street;
				sStreet2 = shippingAddress.additionalAddressLine1;
				string addrCountryID = DataMethods.gsGetDBValue(oClientInfo, "CountryID", "tdSCShopCountries", "ShopID=" + lShopID.ToString() + " AND (ShopValue=" + DataTools.gsStr2Sql(address.country.Id) + " OR ShopValue=" + DataTools.gsStr2Sql(address.country.Iso) + ")");

				if (addrCountryID.Length > 0)
				{
					sCountryCode = addrCountryID;
				}
				else
				{
					sCountryCode = shippingAddress.country.Iso;
				}

				sPostalCode = shippingAddress.zipcode;
				sCity = shippingAddress.city;

				sTitle = shippingAddress.title;

				sPhone = shippingAddress.phoneNumber;
				sMagentoAddressID = shippingAddress.id.ToString();
			}

			// A salutation id is turned into the local title id, form of address and contact name
			// through the join of tdSCAddressTitles and tdAddressTitles. These fields stay empty
			// when the id is empty or has no mapping.
			if (address.salutationId.bIsNotNullOrEmpty())
			{
				QueryParams oAddrParams = new QueryParams();
				oAddrParams.AddParam("ShopID", lShopID);
				oAddrParams.AddParam("ShopValue", address.salutationId);
				Recordset rsAddress = DataMethods.grsGetDBRecordsetPQ(
					oClientInfo,
					"AddrTitle.TitleID,AddrTitle.StdFormOfAddress,AddrTitle.StdContactName",
					"tdSCAddressTitles as SCAddrTitle INNER JOIN tdAddressTitles as AddrTitle ON AddrTitle.TitleID=SCAddrTitle.AddressTitleID",
					"ShopID=@ShopID AND ShopValue=@ShopValue", oAddrParams
				);

				// Only the first matching row is used.
				if (!rsAddress.EOF)
				{
					sNameT = rsAddress.get_Fields(0).sValue;
					sForOf = rsAddress.get_Fields(1).sValue;
					sContact = rsAddress.get_Fields(2).sValue;
				}
			}

			DynamicObject addrObjMagento = new DynamicObject();
			addrObjMagento.set_Prop("FirstName", sFirstname);
			addrObjMagento.set_Prop("LastName", sLastname);
			addrObjMagento.set_Prop("EMail", sEmail);
			addrObjMagento.set_Prop("Street", sStreet);

			// Street2 is set only when non-empty. A blank second line leaves the property absent
			// rather than empty.
			if (sStreet2?.Length > 0)
			{
				addrObjMagento.set_Prop("Street2", sStreet2);
			}

			addrObjMagento.set_Prop("Country", sCountryCode);
			addrObjMagento.set_Prop("PostalCode", sPostalCode);
			addrObjMagento.set_Prop("City", sCity);
			addrObjMagento.set_Prop("PhoneNr", sPhone);
			addrObjMagento.set_Prop("Title", sTitle);
			addrObjMagento.set_Prop("Company", sCompany);
			addrObjMagento.set_Prop("Department", sDepartment);
			addrObjMagento.set_Prop("AddrTitle", sNameT);
			addrObjMagento.set_Prop("FormOfAddress", sForOf);
			addrObjMagento.set_Prop("ContactName", sContact);
			addrObjMagento.set_Prop("ShopAddressID", sMagentoAddressID);


			return addrObjMagento;
		}

		/// <summary>
		/// Compares oAddress with the customer's main address from tdCustomers.
		/// </summary>
		public bool bMatchAddressByCustomer(ClientInfo oClientInfo, int lCustomerID, DynamicObject oAddress)
		{
			int customerAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + lCustomerID.ToString());

			return bMatchAddress(oClientInfo, customerAddressID, oAddress);
		}

		/// <summary>
		/// Goes through every delivery address linked to the customer's main address. It returns
		/// true at the first one that bMatchAddress accepts, and false when none matches or no rows
		/// exist.
		/// </summary>
		public bool bMatchAddressDeliveryByCustomer(ClientInfo oClientInfo, int lCustomerID, DynamicObject oAddress)
		{
			int customerAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + lCustomerID.ToString());

			Recordset deliveryAddresses = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDeliveryAddresses", "AddressID=" + customerAddressID.ToString());

			while (!deliveryAddresses.EOF)
			{
				if (bMatchAddress(oClientInfo, deliveryAddresses.get_Item("deliveryaddressid").lValue, oAddress))
					return true;

				deliveryAddresses.MoveNext();
			}

			return false;
		}

		/// <summary>
		/// Returns true only when the address row exists and its Name1, Matchcode, Street,
		/// PostalCode and City values equal the corresponding oAddress properties. Missing
		/// properties count as "". Comparisons use string inequality, so case and spacing must
		/// match exactly. A missing row returns false.
		/// </summary>
		public bool bMatchAddress(ClientInfo oClientInfo, int lAddressID, DynamicObject oAddress)
		{

			Recordset rsCurr = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAddresses", "AddressID=" + lAddressID.ToString());

			if (!rsCurr.EOF)
			{
				if (rsCurr.get_Item("Name1").sValue != oAddress.get_sProp("Name1", ""))
					return false;
				if (rsCurr.get_Item("Matchcode").sValue != oAddress.get_sProp("Matchcode", ""))
					return false;
				if (rsCurr.get_Item("Street").sValue != oAddress.get_sProp("Street", ""))
					return false;
				if (rsCurr.get_Item("PostalCode").sValue != oAddress.get_sProp("PostalCode", ""))
					return false;
				if (rsCurr.get_Item("City").sValue != oAddress.get_sProp("city", ""))
					return false;
			}
			else
			{
				return false;
			}

			return true;
		}

	}
}
