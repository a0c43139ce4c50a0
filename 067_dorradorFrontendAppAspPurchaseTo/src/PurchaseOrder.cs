/*
 * Holds purchase orders as property bags. PurchaseOrder keeps the header in oMember and has
 * collections of positions, tax sums and payments, each loaded from its own table.
 * PurchaseOrderMethods2 creates a blank order or copies one from a reference order.
 * PurchaseOrderMethods and PurchaseOrderPosMethods fill in supplier, product, unit, price and
 * payment data, and gbRecalcOrder derives position totals, tax sums per tax key and the header
 * sums. PurchaseOrderMethodsT.glSavePurchaseOrder recalculates, then deletes and reinserts every
 * child row of the order, and on a complete save also books main-position states, statistics and
 * accounting data.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Purchase.Orders
{
    /// <summary>
    /// Numeric codes compared against the stored OrderType and PosType values.
    /// </summary>
    public class PublicEnums
    {
        public enum wfEnumOrderTypes : int
        {
            wfOrderTypeOrder = 1
        }

        public enum wfEnumPurchasePosTypes : int
        {
            /// <summary>
            /// Only article positions count for net weight and main-position booking; text
            /// positions are stored but skipped there.
            /// </summary>
            wfPurchasePosTypeArticle = 1,
            wfPurchasePosTypeText = 2
        }
    }

    /// <summary>
    /// Einkaufsvorgang (tdPurchaseOrders) mit Positionen, Steuersummen und Zahlungen
    /// </summary>
    public class PurchaseOrder
    {
        /// <summary>
        /// Created lazily on first access; setting it back to null discards every header property
        /// at once.
        /// </summary>
        private DynamicObject moMember = null;
        public DynamicObject oMember { get { if (moMember == null) moMember = new DynamicObject(); return moMember; } }

        /// <summary>
        /// Order of this collection is the stored order: glSavePurchaseOrder numbers PosIndex from
        /// it.
        /// </summary>
        public PurchaseOrderItems Positions = new PurchaseOrderItems();
        public PurchaseOrderPayments Payments = new PurchaseOrderPayments();
        /// <summary>
        /// Holds PurchaseOrderTax objects; gbRecalcOrder replaces this collection on every
        /// recalculation.
        /// </summary>
        public PurchaseOrderItems Taxes = new PurchaseOrderItems();

        /// <summary>
        /// Resets to an unsaved order: OrderID 0, order and booking date from the client's booking
        /// date, the client's division, period and user, and the internal currency at rate 1.
        /// </summary>
        public bool gbNew(ClientInfo oClientInfo)
        {
            // Nulling the backing field makes the next oMember access create a fresh bag, so
            // gbLoad can call this before copying the record in.
            moMember = null;
            Positions = new PurchaseOrderItems();
            Payments = new PurchaseOrderPayments();
            Taxes = new PurchaseOrderItems();
            oMember.set_Prop("OrderID", 0);
            oMember.set_Prop("OrderDate", oClientInfo.oClientProperties.dtBookingDate);
            oMember.set_Prop("BookingDate", oClientInfo.oClientProperties.dtBookingDate);
            oMember.set_Prop("BookingPeriod", oClientInfo.oClientProperties.lCurrentPeriod);
            oMember.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
            oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
            oMember.set_Prop("CurrUnit", Currencies.gsCurrUnitInternal(oClientInfo));
            oMember.set_Prop("CurrRate", 1);
            return true;
        }

        /// <summary>
        /// Übernimmt Vorgangsart, Beschreibung und Kürzel aus tdPurchaseOrderTypes.
        /// </summary>
        public bool gbInitOrderType(ClientInfo oClientInfo, int lOrderType)
        {
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPurchaseOrderTypes", "OrderType=" + lOrderType.ToString());
            // An unknown type adds a translated error and returns false without changing the
            // header.
            if (rs.EOF)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Vorgangsart ist nicht vorhanden."));
                return false;
            }
            // OrderType is set together with the type's description and initials, so the three
            // always come from the same tdPurchaseOrderTypes row.
            oMember.set_Prop("OrderType", lOrderType);
            oMember.set_Prop("OrderTypeDesc", rs.get_Item("TypeDesc").sValue);
            oMember.set_Prop("OrderTypeInitials", rs.get_Item("TypeInitials").sValue);
            return true;
        }

        /// <summary>
        /// 0 until the order has been saved or loaded; glSavePurchaseOrder uses it to tell a
        /// re-save from a first save.
        /// </summary>
        public int lOrderID
        {
            get { return oMember.get_lProp("OrderID", 0); }
        }

        /// <summary>
        /// Lädt den Vorgang; bOnlyHeader lässt Positionen, Steuersummen und Zahlungen aus.
        /// </summary>
        public bool gbLoad(ClientInfo oClientInfo, int lOrderID, bool bOnlyHeader = false)
        {
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPurchaseOrders", "OrderID=" + lOrderID.ToString());
            // A missing order returns false before gbNew runs, so the object keeps its current
            // contents.
            if (rs.EOF)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Der Einkaufsvorgang wurde nicht gefunden."));
                return false;
            }
            // Empties positions, taxes and payments so that loading into a used object does not
            // append; the defaults it sets are then overwritten by the record's columns.
            gbNew(oClientInfo);
            DynamicObjectTools.gbInit(oMember, rs);
            // Header only: the collections stay empty after the reset above.
            if (bOnlyHeader) return true;

            // Sorted by PosIndex and then OrderPosID, so positions come back in the order they
            // were saved.
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPurchaseOrderPos", "OrderID=" + lOrderID.ToString(), "", "PosIndex,OrderPosID");
            while (!rs.EOF)
            {
                PurchaseOrderPos oPos = new PurchaseOrderPos();
                DynamicObjectTools.gbInit(oPos.oMember, rs);
                // Variants and references are read with one query each per position.
                Recordset rsVar = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPurchaseOrderPosVar", "OrderPosID=" + oPos.oMember.get_lProp("OrderPosID").ToString());
                while (!rsVar.EOF)
                {
                    PurchaseOrderPosVar oVar = new PurchaseOrderPosVar();
                    DynamicObjectTools.gbInit(oVar.oMember, rsVar);
                    oPos.Variants.Add(oVar);
                    rsVar.MoveNext();
                }
                Recordset rsRef = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPurchaseOrderPosRef", "OrderPosID=" + oPos.oMember.get_lProp("OrderPosID").ToString());
                while (!rsRef.EOF)
                {
                    PurchaseOrderPosRef oRef = new PurchaseOrderPosRef();
                    // Only ID and type are kept, the two columns the save writes back.
                    oRef.lReferenceID = rsRef.get_Item("ReferenceID").lValue;
                    oRef.lReferenceType = rsRef.get_Item("ReferenceType").lValue;
                    oPos.PosReferences.Add(oRef);
                    rsRef.MoveNext();
                }
                Positions.Add(oPos);
                rs.MoveNext();
            }

            // Tax sums are loaded as stored; the next gbRecalcOrder rebuilds them from the
            // positions.
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPurchaseOrderTaxes", "OrderID=" + lOrderID.ToString());
            while (!rs.EOF)
            {
                PurchaseOrderTax oTax = new PurchaseOrderTax();
                DynamicObjectTools.gbInit(oTax.oMember, rs);
                Taxes.Add(oTax);
                rs.MoveNext();
            }

            // Payments keep their stored PaymentSum until gbRecalcOrder reassigns the default
            // payment's sum.
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPurchaseOrderPayments", "OrderID=" + lOrderID.ToString());
            while (!rs.EOF)
            {
                PurchaseOrderPayment oPayment = new PurchaseOrderPayment();
                DynamicObjectTools.gbInit(oPayment.oMember, rs);
                Payments.Add(oPayment);
                rs.MoveNext();
            }
            return true;
        }
    }

    /// <summary>
    /// One order line: its columns in oMember plus its variants and position references.
    /// </summary>
    public class PurchaseOrderPos
    {
        private DynamicObject moMember = null;
        public DynamicObject oMember { get { if (moMember == null) moMember = new DynamicObject(); return moMember; } }

        public Collection Variants = new Collection();
        public Collection PosReferences = new Collection();

        /// <summary>
        /// OrderPosID 0 makes the save assign a new ID; UnitConversion 1 means the base unit.
        /// </summary>
        public bool gbNew(ClientInfo oClientInfo, PublicEnums.wfEnumPurchasePosTypes lPosType)
        {
            moMember = null;
            Variants = new Collection();
            PosReferences = new Collection();
            oMember.set_Prop("OrderPosID", 0);
            oMember.set_Prop("PosType", (int)lPosType);
            oMember.set_Prop("UnitConversion", 1m);
            return true;
        }
    }

    public class PurchaseOrderPosVar
    {
        private DynamicObject moMember = null;
        public DynamicObject oMember { get { if (moMember == null) moMember = new DynamicObject(); return moMember; } }

        public Collection SerialNumbers = new Collection();
    }

    /// <summary>
    /// One row of tdPurchaseOrderPosRef for the position, written back by the save with the
    /// position's ID.
    /// </summary>
    public class PurchaseOrderPosRef
    {
        public int lReferenceID;
        public int lReferenceType;
    }

    /// <summary>
    /// Steuersumme eines Steuerschlüssels im Vorgang (tdPurchaseOrderTaxes)
    /// </summary>
    public class PurchaseOrderTax
    {
        private DynamicObject moMember = null;
        public DynamicObject oMember { get { if (moMember == null) moMember = new DynamicObject(); return moMember; } }
        /// <summary>
        /// These accessors read and write the same bag that gbRecalcOrder fills through set_Prop,
        /// so both routes see the same values.
        /// </summary>
        public int lTaxKey { get { return oMember.get_lProp("TaxKey"); } set { oMember.set_Prop("TaxKey", value); } }
        public decimal cTaxRate { get { return oMember.get_cProp("TaxRate"); } set { oMember.set_Prop("TaxRate", value); } }
        public decimal cTaxBase { get { return oMember.get_cProp("TaxBase"); } set { oMember.set_Prop("TaxBase", value); } }
        public decimal cTaxValue { get { return oMember.get_cProp("TaxValue"); } set { oMember.set_Prop("TaxValue", value); } }
    }

    public class PurchaseOrderPayment
    {
        private DynamicObject moMember = null;
        public DynamicObject oMember { get { if (moMember == null) moMember = new DynamicObject(); return moMember; } }

        /// <summary>
        /// Übernimmt die Bedingungen der Zahlungskondition (tdPaymentConditions); false, wenn es sie nicht gibt.
        /// </summary>
        public bool gbSetPaymentCondition(ClientInfo oClientInfo, int lPaymentCondition)
        {
            // A missing condition returns false before anything is set, leaving the payment
            // unchanged.
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdPaymentConditions", "ConditionID=@ConditionID", new QueryParams("ConditionID", lPaymentCondition));
            if (rs.EOF) return false;
            oMember.set_Prop("PaymentCondition", lPaymentCondition);
            // Each column is copied only if tdPaymentConditions has it, so a table lacking a
            // column skips that property.
            foreach (string sField in new[] { "CollectionType", "CashDiscountPercent1", "CashDiscountPercent2", "CashDiscountDuration1", "CashDiscountDuration2", "PaymentTarget", "ConditionDesc" })
                if (DataTools.gbExistDBField(oClientInfo, "tdPaymentConditions", sField)) oMember.set_Prop(sField, rs[sField].Value);
            return true;
        }

        /// <summary>
        /// Ist die Inkassoart der Zahlungskondition eine Kreditkarte?
        /// </summary>
        public bool bCreditCard(ClientInfo oClientInfo)
        {
            // Joins the condition to its collection type; when no row matches, the default false
            // is returned, e.g. for a payment with no condition (ID 0).
            return DataMethods.gbGetDBValuePQ(oClientInfo, "IsCreditCard", "tdPaymentConditions INNER JOIN tdCollectionTypes ON tdPaymentConditions.CollectionType = tdCollectionTypes.CollectionTypeID",
                "ConditionID=@ConditionID", new QueryParams("ConditionID", oMember.get_lProp("PaymentCondition", 0)), false);
        }
    }

    /// <summary>
    /// Positionen, Steuersummen: Collection mit den Zugriffen der Aufrufer
    /// </summary>
    public class PurchaseOrderItems : Collection
    {
        public bool bAdd(object oItem) { Add(oItem); return true; }
        public int lCount() { return Count(); }
        /// <summary>
        /// Casts to PurchaseOrderPos, so it only works on a collection of positions.
        /// </summary>
        public PurchaseOrderPos get_oItem(int lIndex) { return (PurchaseOrderPos)this[lIndex]; }
        /// <summary>
        /// Removes items one at a time instead of replacing the collection, so anything holding
        /// this collection object sees it empty.
        /// </summary>
        public bool bClear() { while (Count() > 0) Remove(0); return true; }
    }

    public class PurchaseOrderPayments : PurchaseOrderItems
    {
        /// <summary>
        /// Die Standardzahlung: die erste mit IsDefault; ist keine markiert (auch die einzige), wird die erste markiert.
        /// </summary>
        public PurchaseOrderPayment oDefaultPayment
        {
            get
            {
                // No payments gives null, which gbRecalcOrder checks before assigning the
                // remainder.
                if (lCount() == 0) return null;
                foreach (PurchaseOrderPayment oPayment in this)
                    if (oPayment.oMember.get_bProp("IsDefault", false)) return oPayment;
                // With no payment flagged, reading this property flags the first one with -1, so
                // later reads and the save return the same payment.
                PurchaseOrderPayment oFirst = (PurchaseOrderPayment)this[0];
                oFirst.oMember.set_Prop("IsDefault", -1);
                return oFirst;
            }
        }

        /// <summary>
        /// Setzt die Kartendaten auf die Zahlungen mit Kreditkarten-Kondition; false, wenn es keine Zahlung gibt.
        /// </summary>
        public bool gbSetCreditCard(ClientInfo oClientInfo, string sCreditCard, string sCreditCardNumber, int lCreditCardValidTo, string sCreditCardPermission = "", string sCreditCardHolder = "")
        {
            // Only an empty collection returns false; payments whose condition is not a credit
            // card are skipped and the result is still true.
            if (lCount() == 0) return false;
            foreach (PurchaseOrderPayment oPayment in this)
            {
                // Each payment costs one database query here.
                if (!oPayment.bCreditCard(oClientInfo)) continue;
                oPayment.oMember.set_Prop("CreditCard", sCreditCard);
                oPayment.oMember.set_Prop("CreditCardNumber", sCreditCardNumber);
                oPayment.oMember.set_Prop("CreditCardValidTo", lCreditCardValidTo);
                oPayment.oMember.set_Prop("CreditCardPermission", sCreditCardPermission);
                oPayment.oMember.set_Prop("CreditCardHolder", sCreditCardHolder);
            }
            return true;
        }
    }

    public class PurchaseOrderTools
    {
        /// <summary>
        /// Nächste Positionsnummer: "" gibt "1", "7" gibt "8"; eine Nummer mit Punkt zählt die letzte Stelle hoch ("2.3" gibt "2.4").
        /// </summary>
        public static string gsGetNextPositionNumber(string sPosNumber)
        {
            if (string.IsNullOrEmpty(sPosNumber)) return "1";
            // With no dot lDot is -1, so the head is empty and Substring(0) takes the whole
            // number.
            int lDot = sPosNumber.LastIndexOf('.');
            string sHead = lDot < 0 ? "" : sPosNumber.Substring(0, lDot + 1);
            // Only the part after the last dot is counted up: "2.9" gives "2.10".
            return sHead + (DataTypeFunctions.glCInt(sPosNumber.Substring(lDot + 1)) + 1).ToString();
        }
    }

    public class PurchaseOrderMethods
    {
        /// <summary>
        /// Stellt die Positionen nach einer Eigenschaft um (stabil; die Print-Engine sortiert so vor dem Druck).
        /// </summary>
        public static bool gbSortPos(ClientInfo oClientInfo, PurchaseOrder oOrder, string sProperty, bool bNumbers, bool bDate)
        {
            var aPos = new List<PurchaseOrderPos>();
            // Copied into a typed list so LINQ can sort it; the collection is then emptied and
            // refilled in sorted order.
            foreach (PurchaseOrderPos oPos in oOrder.Positions) aPos.Add(oPos);
            // bNumbers wins over bDate; each call takes its keys from one branch, so all keys
            // compared have the same type.
            Func<PurchaseOrderPos, object> fKey = p => bNumbers ? DataTypeFunctions.gcCCur(p.oMember.get_vntProp(sProperty, 0))
                : bDate ? DataTypeFunctions.gdtCDate(p.oMember.get_vntProp(sProperty, null)) : p.oMember.get_sProp(sProperty, "");
            // OrderBy keeps equal keys in their current order.
            var aSorted = System.Linq.Enumerable.ToList(System.Linq.Enumerable.OrderBy(aPos, fKey));
            oOrder.Positions.bClear();
            foreach (var oPos in aSorted) oOrder.Positions.bAdd(oPos);
            return true;
        }

        /// <summary>
        /// Nettogewicht des Vorgangs (NetWeightSum) aus Menge und Artikel-Nettogewicht der nicht gelöschten Artikelpositionen.
        /// </summary>
        public static bool gbCalcOrderNetWeight(ClientInfo oClientInfo, PurchaseOrder oOrder)
        {
            decimal cWeight = 0;
            foreach (PurchaseOrderPos oPos in oOrder.Positions)
            {
                if (oPos.oMember.get_lProp("PosDeleted", 0) != 0 || oPos.oMember.get_lProp("PosType", 0) != (int)PublicEnums.wfEnumPurchasePosTypes.wfPurchasePosTypeArticle) continue;
                // One product lookup per position; a product without a row adds 0 through the
                // default. Example: 3 at 0.5 and 2 at 1.25 give NetWeightSum 4.0.
                cWeight += oPos.oMember.get_cProp("Quantity", 0) * DataMethods.gcGetDBValuePQ(oClientInfo, "ProductNetWeight", "tdProducts", "ProductID=@ProductID",
                    new QueryParams("ProductID", oPos.oMember.get_lProp("ProductID", 0)), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            oOrder.oMember.set_Prop("NetWeightSum", cWeight);
            // Set to -1, the value this code also uses for true in flags such as IsDefault.
            oOrder.oMember.set_Prop("NetWeightSumCalc", -1);
            return true;
        }

        /// <summary>
        /// Marks the order printed (OrderState 3), as 144's gbSetPrintedState marks a sales order.
        /// </summary>
        public static bool gbSetPrintedState(ClientInfo oClientInfo, int lOrderID)
        {
            // Updates the table only, so an order object already in memory keeps its old
            // OrderState.
            DataMethods2.glDBUpdate(oClientInfo, "tdPurchaseOrders", "OrderState=" + (int)dorrador.Sys.Main.PublicEnums.wfEnumSalesPosStates.wfSalesStatePrinted, "OrderID=" + lOrderID);
            DynamicObject oPara = new DynamicObject();
            oPara.set_Prop("OrderID", lOrderID);
            // Handlers get a new bag holding only the order ID, not the order object.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "PurchaseOrderMethods", "SetPrintedState", "", oPara);
            return true;
        }

        /// <summary>
        /// Setzt Lieferant, Lieferantennummer, Matchcode, Name, Anschrift und Sprache, Adresse, Lieferantengruppe, Vertreter (mit seiner Gruppe), Kostenstelle, Kostenträger,
        /// Lieferbedingung, Währung (mit dem Kurs der Buchungsperiode), Steuerpflicht und Zahlungskondition des Lieferanten; ein unbekannter Lieferant gibt false und eine Meldung.
        /// </summary>
        public static bool gbSetSupplier(ClientInfo oClientInfo, PurchaseOrder oOrder, int lSupplierID)
        {
            // The supplier's matchcode, name, address lines and language are those of its address, as 144's gbSetCustomer copies a customer's.
            string[] sAddressFields = { "Matchcode", "Name1", "Name2", "Street", "Street2", "Country", "PostalCode", "City", "Language" };
            // The LEFT JOIN still finds a supplier without an address row; its address columns are
            // then null.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "s.*, a." + string.Join(", a.", sAddressFields), "tdSuppliers s LEFT JOIN tdAddresses a ON a.AddressID=s.AddressID",
                "s.SupplierID=" + lSupplierID.ToString());
            // Only a missing supplier fails, and nothing on the order has been changed at that
            // point.
            if (rs.EOF)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Ermittlung des Lieferanten."));
                return false;
            }
            oOrder.oMember.set_Prop("SupplierID", lSupplierID);
            oOrder.oMember.set_Prop("SupplierNumber", rs.get_Item("SupplierNumber").sValue);
            // The select list names the address columns as they are, so a.City is read back as
            // City.
            foreach (string sField in sAddressFields) oOrder.oMember.set_Prop(sField, rs.get_Item(sField).sValue);
            oOrder.oMember.set_Prop("AddressID", rs.get_Item("AddressID").lValue);
            foreach (string sField in new[] { "SupplierGroup", "DeliveryCondition" }) oOrder.oMember.set_Prop(sField, rs.get_Item(sField).sValue);
            foreach (string sField in new[] { "CostCenter", "CostObjective" }) oOrder.oMember.set_Prop(sField, rs.get_Item(sField).lValue);
            // The supplier's representative is the order's, with his group, as 144 sets a customer's.
            oOrder.oMember.set_Prop("RepresentativeID", rs.get_Item("Representative").lValue);
            // Looked up by the supplier's representative; a supplier without one queries ID 0.
            oOrder.oMember.set_Prop("RepresentativeGroup", DataMethods.gsGetDBValuePQ(oClientInfo, "RepresentativeGroup", "tdRepresentatives", "RepresentativeID=@RepresentativeID",
                new QueryParams("RepresentativeID", rs.get_Item("Representative").lValue)));
            // The supplier's currency replaces the order's only when the column exists and is not
            // empty; otherwise CurrUnit stays as it was.
            if (DataTools.gbExistDBField(oClientInfo, "tdSuppliers", "CurrencyUnit") && rs.get_Item("CurrencyUnit").sValue != "")
                oOrder.oMember.set_Prop("CurrUnit", rs.get_Item("CurrencyUnit").sValue);
            // The rate is fetched again for the booking date even when the currency did not
            // change.
            oOrder.oMember.set_Prop("CurrRate", Currencies.gdCurrRate(oClientInfo, oOrder.oMember.get_dtProp("BookingDate"), oOrder.oMember.get_sProp("CurrUnit")));
            if (DataTools.gbExistDBField(oClientInfo, "tdSuppliers", "Taxation"))
                oOrder.oMember.set_Prop("Taxation", rs.get_Item("Taxation").lValue);
            // As a customer's for a sales order: the supplier's payment condition replaces the payments with one default payment.
            int lPaymentCondition = rs.get_Item("PaymentConditions").lValue;
            // Without a payment condition the existing payments stay as they are.
            if (lPaymentCondition == 0) return true;
            PurchaseOrderPayment oPayment = new PurchaseOrderPayment();
            // The result is not checked: if the condition row does not exist, the new payment
            // carries only IsDefault.
            oPayment.gbSetPaymentCondition(oClientInfo, lPaymentCondition);
            oPayment.oMember.set_Prop("IsDefault", -1);
            // Empties the same collection object rather than replacing it, then adds the one new
            // default payment.
            oOrder.Payments.bClear();
            oOrder.Payments.bAdd(oPayment);
            return true;
        }

        /// <summary>
        /// Übernimmt die Merkmale des Projekts (tdAttributeValues, Entität 6100), die auch für Vorgänge (3000) gelten, als Attribute_-Eigenschaften.
        /// </summary>
        public static bool gbSetProjectAttributes(ClientInfo oClientInfo, PurchaseOrder oOrder)
        {
            // An order without ProjectID queries record 0.
            QueryParams oParams = new QueryParams("RecordID", oOrder.oMember.get_lProp("ProjectID", 0));
            oParams.AddParam("EntityID", 6100);
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdAttributeValues", "EntityID=@EntityID AND RecordID=@RecordID", oParams);
            if (rs.EOF) return true;
            // Walks the columns of the first row only; names are lower-cased, so a column
            // Attr_Color becomes property Attribute_color.
            foreach (Field oField in rs.Fields)
            {
                string sName = oField.Name.ToLower();
                if (!sName.StartsWith("attr_")) continue;
                sName = sName.Substring(5);
                QueryParams oAttr = new QueryParams("AttributeName", sName);
                // Given the IN filter, a distinct count of 2 means the attribute targets both 3000
                // and 6100; each column costs one count query.
                if (DataMethods.glGetDBCountPQ(oClientInfo, "tdAttributeTargets", "AttributeName=@AttributeName AND AttributeEntity IN (3000,6100)", oAttr, "DISTINCT AttributeEntity") == 2)
                    oOrder.oMember.set_Prop("Attribute_" + sName, oField.Value);
            }
            return true;
        }

        /// <summary>
        /// Rechnet Positionssummen, Steuersummen je Steuerschlüssel und die Vorgangssummen neu; gelöschte Positionen (PosDeleted) zählen nicht.
        /// </summary>
        public static bool gbRecalcOrder(ClientInfo oClientInfo, PurchaseOrder oOrder)
        {
            // Keyed by tax key, so positions that share a key add up into one tax sum.
            Dictionary<int, PurchaseOrderTax> dicTax = new Dictionary<int, PurchaseOrderTax>();
            decimal cOrderSum = 0;
            foreach (PurchaseOrderPos oPos in oOrder.Positions)
            {
                if (oPos.oMember.get_lProp("PosDeleted") != 0) continue;
                // As for a sales position, the price is per the position's price unit (where it is not 0).
                decimal cPriceUnit = oPos.oMember.get_cProp("PriceUnit");
                // Example: quantity 10, price 25.00, price unit 100 give 10 * 25 / 100 = 2.50; a
                // price unit of 0 divides by 1.
                decimal cPriceSum = oPos.oMember.get_cProp("Quantity") * oPos.oMember.get_cProp("Price") / (cPriceUnit == 0 ? 1 : cPriceUnit);
                // Discount is a percentage: 2.50 at 10 percent gives 2.25, rounded business style
                // to 2 places.
                decimal cPosTotal = DataTypeFunctions.gcRound(cPriceSum * (100 - oPos.oMember.get_cProp("Discount")) / 100, 2,
                    DataTypeFunctions.wfEnumRoundMode.wfRoundModeBusiness);
                oPos.oMember.set_Prop("PosTotal", cPosTotal);
                // As for a sales position: the quantity in the base unit (a conversion of 0 is the base unit), the sum before the discount and the discount as a negative amount.
                decimal cConversion = oPos.oMember.get_cProp("UnitConversion");
                // Example: 3 boxes with conversion 12 give BaseQuantity 36.
                oPos.oMember.set_Prop("BaseQuantity", oPos.oMember.get_cProp("Quantity") * (cConversion == 0 ? 1 : cConversion));
                oPos.oMember.set_Prop("PriceS", DataTypeFunctions.gcRound(cPriceSum, 2, DataTypeFunctions.wfEnumRoundMode.wfRoundModeBusiness));
                // Total minus the undiscounted sum, so a positive discount gives a negative value:
                // 2.25 - 2.50 = -0.25.
                oPos.oMember.set_Prop("DiscountS", cPosTotal - oPos.oMember.get_cProp("PriceS"));
                // The net turnover, which the transfer books, and its internal value at the order's rate.
                oPos.oMember.set_Prop("Turnover", cPosTotal);
                oPos.oMember.set_Prop("InternalTurnover", Currencies.gcCurrConvert(oClientInfo, cPosTotal, oOrder.oMember.get_dtProp("BookingDate"),
                    oOrder.oMember.get_sProp("CurrUnit"), oOrder.oMember.get_dProp("CurrRate"), "", 0, true));
                // The order sum adds the rounded position totals rather than rounding a raw sum.
                cOrderSum += cPosTotal;

                int lTaxKey = oPos.oMember.get_lProp("TaxKey");
                if (!dicTax.ContainsKey(lTaxKey))
                {
                    PurchaseOrderTax oNewTax = new PurchaseOrderTax();
                    oNewTax.oMember.set_Prop("TaxKey", lTaxKey);
                    // Key 0 is taken as untaxed and never looked up; other keys fetch their rate
                    // once per recalculation.
                    oNewTax.oMember.set_Prop("TaxRate", lTaxKey == 0 ? 0m : Tax.gcGetTaxRate2(oClientInfo, lTaxKey));
                    oNewTax.oMember.set_Prop("TaxBase", 0m);
                    dicTax[lTaxKey] = oNewTax;
                }
                // Example: two positions with key 1 and totals 100.00 and 50.00 give a tax base of
                // 150.00.
                dicTax[lTaxKey].oMember.set_Prop("TaxBase", dicTax[lTaxKey].oMember.get_cProp("TaxBase") + cPosTotal);
            }

            decimal cTaxSum = 0;
            // A new collection replaces the old tax sums, so keys no longer used by any position
            // drop out.
            oOrder.Taxes = new PurchaseOrderItems();
            foreach (PurchaseOrderTax oTax in dicTax.Values)
            {
                // Tax is rounded once per key, not per position: a base of 150.00 at 19 percent
                // gives 28.50.
                decimal cTax = DataTypeFunctions.gcRound(oTax.oMember.get_cProp("TaxBase") * oTax.oMember.get_cProp("TaxRate") / 100, 2, DataTypeFunctions.wfEnumRoundMode.wfRoundModeBusiness);
                oTax.oMember.set_Prop("TaxValue", cTax);
                cTaxSum += cTax;
                oOrder.Taxes.Add(oTax);
            }

            oOrder.oMember.set_Prop("OrderSum", cOrderSum);
            oOrder.oMember.set_Prop("TaxSum", cTaxSum);
            oOrder.oMember.set_Prop("OrderSumGross", cOrderSum + cTaxSum);
            // As for a sales order: the whole gross sum is cash discountable, the default payment
            // takes the gross sum less the other payments, a payment without a fixed date the order date.
            oOrder.oMember.set_Prop("OrderSumCashDiscountable", cOrderSum + cTaxSum);
            // Read before the loop, because this getter may flag the first payment as the default.
            PurchaseOrderPayment oDefault = oOrder.Payments.oDefaultPayment;
            decimal cOtherPayments = 0;
            foreach (PurchaseOrderPayment oPayment in oOrder.Payments)
            {
                // The default payment's previous sum is left out, since it is overwritten below.
                if (oPayment != oDefault) cOtherPayments += oPayment.oMember.get_cProp("PaymentSum");
                // A payment gets the order date unless it has a fixed date that is also a valid
                // date.
                if (!oPayment.oMember.get_bProp("IsFixedDate", false) || !DataTypeFunctions.gbDate(oPayment.oMember.get_dtProp("ValutaDate")))
                    oPayment.oMember.set_Prop("ValutaDate", oOrder.oMember.get_dtProp("OrderDate"));
            }
            // Example: gross 178.50 with one other payment of 50.00 leaves 128.50; other payments
            // above the gross sum make it negative.
            if (oDefault != null) oDefault.oMember.set_Prop("PaymentSum", cOrderSum + cTaxSum - cOtherPayments);
            return true;
        }

        /// <summary>
        /// Erreicht der Vorgang den Mindestbestellwert des Lieferanten? cOrderAmount erhält die Nettosumme.
        /// </summary>
        public static bool gbCheckSupplierMinOrderValue(ClientInfo oClientInfo, PurchaseOrder oOrder, ref decimal cOrderAmount, ref string sComments)
        {
            // Reads OrderSum as stored, so current figures need gbRecalcOrder first.
            cOrderAmount = oOrder.oMember.get_cProp("OrderSum");
            decimal cMinOrderValue = DataMethods.gcGetDBValue(oClientInfo, "MinOrderValue", "tdSuppliers", "SupplierID=" + oOrder.oMember.get_lProp("SupplierID").ToString(), 0m,
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // A minimum of 0 means none; e.g. a minimum of 500 with a sum of 420.00 fails and
            // writes both amounts into sComments.
            if (cMinOrderValue == 0 || cOrderAmount >= cMinOrderValue) return true;
            // $1 and $2 are replaced after translation, so translated texts have to keep both
            // placeholders.
            sComments = StringFunctions.Replace(StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Mindestbestellwert $1 nicht erreicht ($2)."),
                "$1", cMinOrderValue.ToString("0.00")), "$2", cOrderAmount.ToString("0.00"));
            return false;
        }

        /// <summary>
        /// Offene (nicht vollständige) Vorgänge: ihre Artikelmengen gehen als Planung in tsTempDispoProductPlanning.
        /// </summary>
        public static bool gbAddTempDispoProductPlanning(ClientInfo oClientInfo, PurchaseOrder oOrder)
        {
            foreach (PurchaseOrderPos oPos in oOrder.Positions)
            {
                // Only positions with a product are written, one row each, tagged with the current
                // user.
                if (oPos.oMember.get_lProp("ProductID") == 0) continue;
                QueryParams PQParams = new QueryParams();
                // Positions not yet saved send OrderPosID 0.
                PQParams.AddParam("OrderPosID", oPos.oMember.get_lProp("OrderPosID"));
                PQParams.AddParam("ProductID", oPos.oMember.get_lProp("ProductID"));
                PQParams.AddParam("BaseQuantity", oPos.oMember.get_cProp("BaseQuantity"));
                PQParams.AddParam("UserName", oClientInfo.oClientProperties.sCurrentUser);
                DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tsTempDispoProductPlanning (OrderPosID,ProductID,BaseQuantity,UserName) VALUES (@OrderPosID,@ProductID,@BaseQuantity,@UserName)", PQParams);
            }
            return true;
        }
    }

    public class PurchaseOrderMethods2
    {
        /// <summary>
        /// Neuer Vorgang wie unten, für den Lieferanten lSupplierID (0: keiner); ein Quellvorgang wird immer ganz übernommen.
        /// </summary>
        public static PurchaseOrder goCreatePurchaseOrder(ClientInfo oClientInfo, int lOrderType, string sReferenceOrderID, int lSupplierID, bool bFullCopy)
        {
            // The supplier is set after creation; if that fails, the new order is dropped and null
            // is returned.
            PurchaseOrder oOrder = goCreatePurchaseOrder(oClientInfo, lOrderType, sReferenceOrderID);
            if (oOrder != null && lSupplierID != 0 && !PurchaseOrderMethods.gbSetSupplier(oClientInfo, oOrder, lSupplierID)) return null;
            return oOrder;
        }

        /// <summary>
        /// Neuer Vorgang der Vorgangsart; sReferenceOrderID gibt den Vorgang an, aus dem er entsteht (Lieferant und Positionen werden übernommen,
        /// jede Position mit ReferencePosID = ihrer Quellposition; sie behält deren Hauptposition, hat aber noch nichts auf ihr gebucht).
        /// </summary>
        public static PurchaseOrder goCreatePurchaseOrder(ClientInfo oClientInfo, int lOrderType, string sReferenceOrderID)
        {
            PurchaseOrder oOrder = new PurchaseOrder();
            // A reference that converts to 0 starts a blank order instead of a copy.
            int lRefOrderID = DataTypeFunctions.glCInt(sReferenceOrderID);
            if (lRefOrderID != 0)
            {
                // The reference order is loaded into the new object and then turned into an
                // unsaved copy.
                if (!oOrder.gbLoad(oClientInfo, lRefOrderID)) return null;
                oOrder.oMember.set_Prop("ReferenceOrderID", lRefOrderID);
                // OrderID 0 makes the save insert a new order; the emptied OrderNumber is then set
                // to the new ID.
                oOrder.oMember.set_Prop("OrderID", 0);
                oOrder.oMember.set_Prop("OrderNumber", "");
                oOrder.oMember.set_Prop("OrderDate", oClientInfo.oClientProperties.dtBookingDate);
                oOrder.oMember.set_Prop("BookingDate", oClientInfo.oClientProperties.dtBookingDate);
                oOrder.oMember.set_Prop("BookingPeriod", oClientInfo.oClientProperties.lCurrentPeriod);
                oOrder.oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
                foreach (PurchaseOrderPos oPos in oOrder.Positions)
                {
                    // ReferencePosID links back to the source position; OrderPosID 0 gets a new ID
                    // on save, and MainPosQuantity 0 makes the first complete save book the full
                    // base quantity.
                    oPos.oMember.set_Prop("ReferencePosID", oPos.oMember.get_lProp("OrderPosID"));
                    oPos.oMember.set_Prop("OrderPosID", 0);
                    oPos.oMember.set_Prop("MainPosQuantity", 0);
                }
            }
            else if (!oOrder.gbNew(oClientInfo)) return null;

            // Set last, so it overwrites the type copied from the reference order.
            if (!oOrder.gbInitOrderType(oClientInfo, lOrderType)) return null;
            return oOrder;
        }
    }

    public class PurchaseOrderMethodsT
    {
        /// <summary>
        /// Speichert Kopf, Positionen (ohne die als gelöscht markierten), Varianten, Referenzen und Steuersummen. Gibt die OrderID zurück, 0 bei Fehler
        /// (Meldung in oMember "Message"). bComplete = false speichert den Vorgang als nicht abgeschlossen (OrderState 0, nach einem abgeschlossenen 2); ein abgeschlossener (OrderState 1)
        /// bucht die Basismengen seiner Artikelpositionen auf deren Hauptpositionen (mbSavePositionState), schreibt Einkaufsstatistik und Historie (PurchaseStat), die eines früheren Speicherns werden vorher entfernt; ist seine Vorgangsart
        /// eine Finanzart, gehen offene Posten und Fibu-Übergabe mit (PurchaseOrderFinancials). Ohne Kurs einer Fremdwährung wird er nicht gespeichert.
        /// Vor und nach dem Speichern geht das Ereignis PurchaseOrder/Save (Parameter -1 = abgeschlossen, 0 = nicht) an die Handler.
        /// </summary>
        public static int glSavePurchaseOrder(ClientInfo oClientInfo, PurchaseOrder oOrder, bool bComplete = false)
        {
            try
            {
                string sMessage = "";
                // Checked before anything is written; a failure reports through the Message
                // property and returns 0.
                if (oOrder.oMember.get_lProp("SupplierID") == 0)
                {
                    oOrder.oMember.set_Prop("Message", Dictionary.gsTranslate(oClientInfo, "Kein Lieferant angegeben."));
                    return 0;
                }
                // As for a sales order saved final: a currency that needs a rate refuses a rate of 0.
                if (bComplete && oOrder.oMember.get_dProp("CurrRate", 0.0) == 0.0 && !oOrder.oMember.get_bProp("NoRateValidate", false)
                    && Currencies.gbRateNeeded(oClientInfo, oOrder.oMember.get_sProp("CurrUnit"), oOrder.oMember.get_lProp("BookingPeriod")))
                {
                    oOrder.oMember.set_Prop("Message", Dictionary.gsTranslate(oClientInfo, "Kein Währungskurs angegeben."));
                    return 0;
                }

                // Sums are recalculated before anything is written, so the stored totals match the
                // positions.
                PurchaseOrderMethods.gbRecalcOrder(oClientInfo, oOrder);
                // As 144's save: a complete order is processed (OrderState 1); one saved incomplete stays new (0), or is changed (2) once it was processed.
                oOrder.oMember.set_Prop("OrderState", bComplete ? 1 : oOrder.lOrderID != 0 && oOrder.oMember.get_lProp("OrderState", 0) > 0 ? 2 : 0);

                int lOrderID = oOrder.oMember.get_lProp("OrderID");
                bool bNew = lOrderID == 0;
                if (bNew)
                {
                    // The ID is drawn before the before-event, so handlers see the final ID and
                    // order number.
                    lOrderID = RecordID.glGetNextRecordID(oClientInfo, "tdPurchaseOrders");
                    oOrder.oMember.set_Prop("OrderID", lOrderID);
                    if (oOrder.oMember.get_sProp("OrderNumber") == "") oOrder.oMember.set_Prop("OrderNumber", lOrderID.ToString());
                }

                if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PurchaseOrder", "Save", bComplete ? "-1" : "0", oOrder, ref sMessage))
                {
                    oOrder.oMember.set_Prop("Message", sMessage);
                    // A veto clears the drawn ID on the object, so a retry is treated as a new
                    // order again.
                    if (bNew) oOrder.oMember.set_Prop("OrderID", 0);
                    return 0;
                }

                // A financial order type: an order saved back incomplete loses its open items and waiting transfer entry.
                int lFincancials = PurchaseOrderFinancials.glGetFincancials(oClientInfo, oOrder);
                // Read before the header update below overwrites OrderState: true when the stored
                // state is neither 2 nor the default 0, e.g. 1.
                bool bWasComplete = !bNew && DataMethods.glGetDBValue(oClientInfo, "OrderState", "tdPurchaseOrders", "OrderID=" + lOrderID.ToString() + " AND OrderState<>2") != 0;
                // An incomplete re-save resets existing financials first; a failure stops before
                // the header is written.
                if (!bComplete && !bNew && !PurchaseOrderFinancials.gbResetPurchaseOrderFinancials(oClientInfo, oOrder, lFincancials))
                {
                    oOrder.oMember.set_Prop("Message", oClientInfo.oErrors.sErrText());
                    return 0;
                }

                if (bNew)
                    mbInsert(oClientInfo, "tdPurchaseOrders", oOrder.oMember);
                else
                    mbUpdate(oClientInfo, "tdPurchaseOrders", oOrder.oMember, "OrderID=" + lOrderID.ToString());
                // The statistics and history of an order saved before go; a complete order writes them anew below.
                if (!bNew) Stat.PurchaseStat.gbDeletePurchaseStat(oClientInfo, lOrderID);

                // All child rows are deleted and inserted again from memory; variants and
                // references go first, while the position rows they are found by still exist.
                DataMethods2.glDBDelete(oClientInfo, "tdPurchaseOrderPosVar", "OrderPosID IN (SELECT OrderPosID FROM tdPurchaseOrderPos WHERE OrderID=" + lOrderID.ToString() + ")");
                DataMethods2.glDBDelete(oClientInfo, "tdPurchaseOrderPosRef", "OrderPosID IN (SELECT OrderPosID FROM tdPurchaseOrderPos WHERE OrderID=" + lOrderID.ToString() + ")");
                DataMethods2.glDBDelete(oClientInfo, "tdPurchaseOrderPos", "OrderID=" + lOrderID.ToString());
                DataMethods2.glDBDelete(oClientInfo, "tdPurchaseOrderTaxes", "OrderID=" + lOrderID.ToString());
                DataMethods2.glDBDelete(oClientInfo, "tdPurchaseOrderPayments", "OrderID=" + lOrderID.ToString());

                int lPosIndex = 0;
                // The order type's StateOutput decides which main-position states a complete save
                // books.
                int lStateOutput = DataMethods.glGetDBValue(oClientInfo, "StateOutput", "tdPurchaseOrderTypes", "OrderType=" + oOrder.oMember.get_lProp("OrderType").ToString());
                foreach (PurchaseOrderPos oPos in oOrder.Positions)
                {
                    // Runs before the deleted check, so a deleted position can take back what it
                    // booked earlier.
                    if (bComplete) mbSavePositionState(oClientInfo, oOrder, oPos, lStateOutput);
                    if (oPos.oMember.get_lProp("PosDeleted") != 0) continue;
                    // Counts only kept positions, so PosIndex runs 1, 2, 3 without gaps.
                    lPosIndex++;
                    // Positions loaded from the database keep their IDs across re-saves; only new
                    // ones draw an ID.
                    if (oPos.oMember.get_lProp("OrderPosID") == 0)
                        oPos.oMember.set_Prop("OrderPosID", RecordID.glGetNextRecordID(oClientInfo, "tdPurchaseOrderPos"));
                    oPos.oMember.set_Prop("OrderID", lOrderID);
                    oPos.oMember.set_Prop("PosIndex", lPosIndex);
                    mbInsert(oClientInfo, "tdPurchaseOrderPos", oPos.oMember);
                    foreach (PurchaseOrderPosVar oVar in oPos.Variants)
                    {
                        // Re-linked to the position's ID, which may have been drawn just above.
                        oVar.oMember.set_Prop("OrderPosID", oPos.oMember.get_lProp("OrderPosID"));
                        mbInsert(oClientInfo, "tdPurchaseOrderPosVar", oVar.oMember);
                    }
                    foreach (PurchaseOrderPosRef oRef in oPos.PosReferences)
                    {
                        QueryParams PQParams = new QueryParams();
                        PQParams.AddParam("OrderPosID", oPos.oMember.get_lProp("OrderPosID"));
                        PQParams.AddParam("ReferenceID", oRef.lReferenceID);
                        PQParams.AddParam("ReferenceType", oRef.lReferenceType);
                        // References are written with a parameterised insert, while the other
                        // child rows go through mbInsert.
                        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdPurchaseOrderPosRef (OrderPosID,ReferenceID,ReferenceType) VALUES (@OrderPosID,@ReferenceID,@ReferenceType)", PQParams);
                    }
                }
                // Taxes and payments are the ones gbRecalcOrder produced above.
                foreach (PurchaseOrderTax oTax in oOrder.Taxes)
                {
                    oTax.oMember.set_Prop("OrderID", lOrderID);
                    mbInsert(oClientInfo, "tdPurchaseOrderTaxes", oTax.oMember);
                }
                foreach (PurchaseOrderPayment oPayment in oOrder.Payments)
                {
                    oPayment.oMember.set_Prop("OrderID", lOrderID);
                    mbInsert(oClientInfo, "tdPurchaseOrderPayments", oPayment.oMember);
                }

                // Statistics are written only on complete saves; the earlier delete already
                // removed those of a previous save.
                if (bComplete) Stat.PurchaseStat.gbAddPurchaseStat(oClientInfo, oOrder);
                // ... and one saved complete goes to accounting (open items, transfer queue), as 144's final sales order.
                if (bComplete && lFincancials != 0 && PurchaseOrderFinancials.gbReadyForFinancials(oClientInfo, oOrder)
                    && !PurchaseOrderFinancials.gbAddPurchaseOrderFinancials(oClientInfo, oOrder, bWasComplete, lFincancials))
                {
                    oOrder.oMember.set_Prop("Message", Dictionary.gsTranslate(oClientInfo, "Fehler bei Fibu-Übergabe:") + " " + oClientInfo.oErrors.sErrText());
                    return 0;
                }
                // The after-event's result is not checked; the order is already stored.
                SysEvents.gbRaiseAfterEventObject(oClientInfo, "PurchaseOrder", "Save", bComplete ? "-1" : "0", oOrder, ref sMessage);
                return lOrderID;
            }
            catch (Exception ex)
            {
                // Any exception ends the save with 0 and the exception text appended to the
                // translated message.
                oOrder.oMember.set_Prop("Message", Dictionary.gsTranslate(oClientInfo, "Unerwarteter Fehler beim Speichern des Einkaufsvorgangs:") + ex.Message);
                return 0;
            }
        }

        /// <summary>
        /// As 144's final save: an article position books its base quantity, less what it booked before (MainPosQuantity), into each
        /// state of its main position that the order type's StateOutput names (bit 1 State1, 2 State2, 4 State3), with StateOutput's sign;
        /// a deleted position takes back what it booked. A position without a main position gets one (InitialOrderID = the order).
        /// </summary>
        private static void mbSavePositionState(ClientInfo oClientInfo, PurchaseOrder oOrder, PurchaseOrderPos oPos, int lStateOutput)
        {
            // No state output, or a position that is not an article, books nothing.
            if (lStateOutput == 0 || oPos.oMember.get_lProp("PosType") != (int)PublicEnums.wfEnumPurchasePosTypes.wfPurchasePosTypeArticle) return;
            bool bDeleted = oPos.oMember.get_lProp("PosDeleted") != 0;
            // A deleted position that never got a main position has nothing to take back.
            if (oPos.oMember.get_lProp("MainPosID") == 0)
            {
                if (bDeleted) return;
                // A new main-position row is created with this order as its origin.
                oPos.oMember.set_Prop("MainPosID", RecordID.glGetNextRecordID(oClientInfo, "tdPurchaseOrderMainPos"));
                QueryParams oNew = new QueryParams("MainPositionID", oPos.oMember.get_lProp("MainPosID"));
                oNew.AddParam("InitialOrderID", oOrder.lOrderID);
                DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdPurchaseOrderMainPos (MainPositionID,InitialOrderID) VALUES (@MainPositionID,@InitialOrderID)", oNew);
            }
            QueryParams PQParams = new QueryParams("MainPositionID", oPos.oMember.get_lProp("MainPosID"));
            // New minus already booked, with StateOutput's sign: BaseQuantity 36 after 24 booked
            // gives +12, or -12 for a negative StateOutput; a deleted position gives -24.
            PQParams.AddParam("Change", Math.Sign(lStateOutput) * ((bDeleted ? 0 : oPos.oMember.get_cProp("BaseQuantity")) - oPos.oMember.get_cProp("MainPosQuantity")));
            string sStates = "";
            for (int i = 0; i < 3; i++)
                if ((Math.Abs(lStateOutput) & (1 << i)) != 0) sStates += (sStates == "" ? "" : ",") + "State" + (i + 1) + "=State" + (i + 1) + "+@Change";
            if (sStates != "") DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdPurchaseOrderMainPos SET " + sStates + " WHERE MainPositionID=@MainPositionID", PQParams);
            // The flags are recomputed after every booking: Completed1 once State2 reaches State1,
            // Completed2 while State3 equals State2.
            DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdPurchaseOrderMainPos SET Completed1=CASE WHEN State1<=State2 THEN -1 ELSE 0 END," +
                "Completed2=CASE WHEN State2=State3 THEN -1 ELSE 0 END WHERE MainPositionID=@MainPositionID", PQParams);
            // Stores what is now booked, so the next complete save books only the difference.
            oPos.oMember.set_Prop("MainPosQuantity", bDeleted ? 0 : oPos.oMember.get_cProp("BaseQuantity"));
        }

        private static void mbInsert(ClientInfo oClientInfo, string sTable, DynamicObject oMember)
        {
            string sFields = "", sValues = "";
            // The 1=2 clause returns no rows, only the table's columns, which the builder gets
            // along with the bag.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTable, "1=2");
            DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oMember, rs, "", ref sFields, ref sValues);
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO " + sTable + "(" + sFields + ") VALUES(" + sValues + ")");
        }

        private static void mbUpdate(ClientInfo oClientInfo, string sTable, DynamicObject oMember, string sClause)
        {
            string sExpression = "";
            // Reads the current row for the builder; an empty expression skips the update.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTable, sClause);
            DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oMember, rs, "", ref sExpression);
            if (sExpression != "") DataMethods2.glDBUpdate(oClientInfo, sTable, sExpression, sClause);
        }
    }

    public class PurchaseOrderPosMethods
    {
        /// <summary>
        /// Setzt Artikel, Nummer, Bezeichnung, Basiseinheit und Steuerschlüssel der Position; bWithPrice holt den Lieferantenpreis.
        /// </summary>
        public static bool gbSetProduct(ClientInfo oClientInfo, PurchaseOrder oOrder, PurchaseOrderPos oPos, int lProductID, bool bWithPrice)
        {
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProducts", "ProductID=" + lProductID.ToString());
            // A missing product adds a translated error and returns false before the position is
            // touched.
            if (rs.EOF)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Der Artikel ist nicht vorhanden."));
                return false;
            }
            oPos.oMember.set_Prop("ProductID", lProductID);
            oPos.oMember.set_Prop("ProductNumber", rs.get_Item("ProductNumber").sValue);
            oPos.oMember.set_Prop("Name1", rs.get_Item("Name1").sValue);
            // Unit goes back to the base unit with conversion 1, so any earlier unit choice is
            // reset.
            oPos.oMember.set_Prop("Unit", rs.get_Item("BaseUnit").sValue);
            oPos.oMember.set_Prop("BaseUnit", rs.get_Item("BaseUnit").sValue);
            oPos.oMember.set_Prop("UnitConversion", 1m);
            // The tax group comes from the product and the order's Taxation; with no group the
            // position keeps its TaxKey.
            int lTaxGroup = Tax.glGetTaxGroup(oClientInfo, false, lProductID, oOrder.oMember.get_lProp("Taxation"), "");
            DateTime dtTaxDate = oOrder.oMember.get_dtProp("OrderDate");
            // An order without a valid date uses today's date to pick the tax key.
            if (!DataTypeFunctions.gbDate(dtTaxDate)) dtTaxDate = DateTime.Today;
            if (lTaxGroup != 0)
                oPos.oMember.set_Prop("TaxKey", Tax.glGetTaxKey(oClientInfo, lTaxGroup, "", dtTaxDate));
            // The price is fetched after the unit reset, so it is the base-unit price.
            if (bWithPrice) gbRefreshProductPrice(oClientInfo, oOrder, oPos);
            return true;
        }

        /// <summary>
        /// Bestelleinheit der Position; Umrechnung und Nachkommastellen (UnitDecimals) aus tdProductUnits, für die Basiseinheit 1 und
        /// BaseDecimals des Artikels; eine Umrechnung 0 zählt als 1. Wie beim Verkaufsbeleg bleibt die Basismenge: die Menge folgt aus ihr,
        /// aufgerundet auf die Nachkommastellen der Position, die Basismenge dann aus der Menge.
        /// </summary>
        public static bool gbSetProductUnit(ClientInfo oClientInfo, PurchaseOrder oOrder, PurchaseOrderPos oPos, string sUnit, bool bKeepPrice = false)
        {
            decimal cConversion = 1;
            QueryParams PQParams = new QueryParams();
            PQParams.AddParam("ProductID", oPos.oMember.get_lProp("ProductID"));
            // The product's BaseDecimals apply to the base unit and to an empty unit.
            int lDecimals = DataMethods.glGetDBValuePQ(oClientInfo, "BaseDecimals", "tdProducts", "ProductID=@ProductID", PQParams, 0);
            // An empty unit is treated like the base unit and skips the lookup.
            if (sUnit != oPos.oMember.get_sProp("BaseUnit") && sUnit != "")
            {
                PQParams.AddParam("Unit", sUnit);
                Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "UnitConversion,UnitDecimals", "tdProductUnits", "ProductID=@ProductID AND Unit=@Unit", PQParams, "", "",
                    dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (rs.EOF)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Einheit ist für den Artikel nicht vorhanden."));
                    return false;
                }
                cConversion = rs.get_Item("UnitConversion").cValue;
                if (cConversion == 0) cConversion = 1;
                lDecimals = rs.get_Item("UnitDecimals").lValue;
            }
            decimal cOldConversion = oPos.oMember.get_cProp("UnitConversion");
            oPos.oMember.set_Prop("Unit", sUnit);
            oPos.oMember.set_Prop("UnitConversion", cConversion);
            oPos.oMember.set_Prop("QuantityDecimals", lDecimals);
            // Rounded up so that the order covers the base quantity: base 30 in boxes of 12 with 0
            // decimals gives 3 boxes, and BaseQuantity becomes 36.
            decimal cQuantity = DataTypeFunctions.gcRound(oPos.oMember.get_cProp("BaseQuantity") / cConversion, oPos.oMember.get_lProp("QuantityDecimals"), DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
            oPos.oMember.set_Prop("Quantity", cQuantity);
            oPos.oMember.set_Prop("BaseQuantity", cQuantity * cConversion);
            // The price scales with the conversion: 2.00 per piece becomes 24.00 per 12-piece box;
            // bKeepPrice or an old conversion of 0 keeps the price.
            if (!bKeepPrice && cOldConversion != 0)
                oPos.oMember.set_Prop("Price", oPos.oMember.get_cProp("Price") / cOldConversion * cConversion);
            return true;
        }

        public static bool gbSetDeliveryDate(ClientInfo oClientInfo, PurchaseOrder oOrder, PurchaseOrderPos oPos, DateTime dtDeliveryDate)
        {
            oPos.oMember.set_Prop("DeliveryDate", dtDeliveryDate);
            // The order's delivery date becomes the earliest date set on a position, or the first
            // one set when the order has none.
            DateTime dtOrder = oOrder.oMember.get_dtProp("DeliveryDate", DataTypeFunctions.dtNull);
            if (dtOrder == DataTypeFunctions.dtNull || dtDeliveryDate < dtOrder)
                oOrder.oMember.set_Prop("DeliveryDate", dtDeliveryDate);
            return true;
        }

        /// <summary>
        /// Einkaufspreis (je Preiseinheit) und Rabatt des Lieferanten (tdProductSuppliers) für die Bestelleinheit.
        /// </summary>
        public static bool gbRefreshProductPrice(ClientInfo oClientInfo, PurchaseOrder oOrder, PurchaseOrderPos oPos)
        {
            QueryParams PQParams = new QueryParams();
            PQParams.AddParam("ProductID", oPos.oMember.get_lProp("ProductID"));
            PQParams.AddParam("SupplierID", oOrder.oMember.get_lProp("SupplierID"));
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdProductSuppliers", "ProductID=@ProductID AND SupplierID=@SupplierID", PQParams, "", "",
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Without a supplier price, returns false and leaves price, price unit and discount
            // unchanged.
            if (rs.EOF) return false;
            decimal cConversion = oPos.oMember.get_cProp("UnitConversion");
            if (cConversion == 0) cConversion = 1;
            // The supplier price is per base unit and scaled to the order unit: 2.00 with
            // conversion 12 gives 24.00.
            oPos.oMember.set_Prop("Price", rs.get_Item("Price").cValue * cConversion);
            oPos.oMember.set_Prop("PriceUnit", rs.get_Item("PriceUnit").cValue);
            if (DataTools.gbExistDBField(oClientInfo, "tdProductSuppliers", "Discount"))
                oPos.oMember.set_Prop("Discount", rs.get_Item("Discount").cValue);
            return true;
        }

        /// <summary>
        /// Linear search by OrderPosID; unsaved positions all have ID 0, so searching for 0 returns
        /// the first of them.
        /// </summary>
        public static PurchaseOrderPos goGetPosition(ClientInfo oClientInfo, PurchaseOrder oOrder, int lOrderPosID)
        {
            foreach (PurchaseOrderPos oPos in oOrder.Positions)
                if (oPos.oMember.get_lProp("OrderPosID") == lOrderPosID) return oPos;
            return null;
        }
    }

    public class PurchaseOrderPosVarTools
    {
        /// <summary>
        /// Hauptvariante: die Variante ohne Lagerdimension (MainVariantID der Variante), sonst die Variante selbst.
        /// </summary>
        public static int glGetMainVariantID(ClientInfo oClientInfo, int lProductID, int lVariantID)
        {
            int lMain = DataMethods.glGetDBValue(oClientInfo, "MainVariantID", "tdProductVariants", "ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString(), 0,
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // A variant without a MainVariantID, or one not found, is its own main variant through
            // the default 0.
            return lMain != 0 ? lMain : lVariantID;
        }
    }

    public class PurchaseOrderApprovals
    {
        /// <summary>
        /// Freigabe, deren Wertgrenze der Vorgang erreicht (tdPurchaseOrderApprovals, höchste Grenze zuerst), 0 = keine.
        /// </summary>
        public static int glGetApprovalID(ClientInfo oClientInfo, PurchaseOrder oOrder)
        {
            QueryParams PQParams = new QueryParams();
            PQParams.AddParam("OrderSum", oOrder.oMember.get_cProp("OrderSum"));
            // Takes the highest threshold not above the sum: with thresholds 0, 1000 and 5000, a
            // sum of 2500 picks the 1000 approval.
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "ApprovalID", "tdPurchaseOrderApprovals", "MinOrderSum<=@OrderSum", PQParams, "", "MinOrderSum DESC",
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            return rs.EOF ? 0 : rs.get_Item("ApprovalID").lValue;
        }

        /// <summary>
        /// Nächste noch offene Freigabestufe nach ApprovalLevelID, 0 = alle Stufen erteilt.
        /// </summary>
        public static int glGetNextLevelID(ClientInfo oClientInfo, PurchaseOrder oOrder)
        {
            QueryParams PQParams = new QueryParams();
            PQParams.AddParam("ApprovalID", oOrder.oMember.get_lProp("ApprovalID"));
            PQParams.AddParam("LevelID", oOrder.oMember.get_lProp("ApprovalLevelID"));
            // Levels ascend by ID and the first one above the current level is next, so
            // ApprovalLevelID 0 gives the first level.
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "LevelID", "tdPurchaseOrderApprovalLevels", "ApprovalID=@ApprovalID AND LevelID>@LevelID", PQParams, "", "LevelID",
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            return rs.EOF ? 0 : rs.get_Item("LevelID").lValue;
        }
    }

    public class QuantityFormulas
    {
        /// <summary>
        /// Namen der Parameter einer Mengenformel: die [Name]-Platzhalter im FormulaText, jeder einmal, in der Reihenfolge des Auftretens.
        /// </summary>
        public static string[] gasGetParameterNames(ClientInfo oClientInfo, int lFormulaID)
        {
            string sFormula = DataMethods.gsGetDBValue(oClientInfo, "FormulaText", "tdQuantityFormulas", "FormulaID=" + lFormulaID.ToString());
            List<string> lstNames = new List<string>();
            // Example: "[Width]*[Height]+[Width]" gives Width, Height; the name is the text
            // between a [ and the next ].
            foreach (System.Text.RegularExpressions.Match oMatch in System.Text.RegularExpressions.Regex.Matches(sFormula, @"\[([^\]]+)\]"))
                if (!lstNames.Contains(oMatch.Groups[1].Value)) lstNames.Add(oMatch.Groups[1].Value);
            return lstNames.ToArray();
        }
    }
}
