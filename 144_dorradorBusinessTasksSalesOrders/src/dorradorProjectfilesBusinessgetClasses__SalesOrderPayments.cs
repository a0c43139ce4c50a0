/*
 * Holds the payment data of a sales order. Each SalesOrderPayment keeps its values as named
 * properties in a lazily created DynamicObject. These are filled from a payment condition record,
 * optionally with credit card details, and can be written out as XML. SalesOrderPayments wraps a
 * Collection that is also created on first use, and picks a default payment among its items. It
 * answers credit card and bank data questions by asking each payment, and each payment queries its
 * condition's collection type in the database.
 */
using System.Collections;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Sales.Orders
{
    public class SalesOrderPayment
    {
        private DynamicObject moDynamic = null;
        public DynamicObject oMember
        {
            get
            {
                if (moDynamic == null) moDynamic = new DynamicObject();
                return moDynamic;
            }
        }

        /// <summary>
        /// This overload passes an empty check number to the full overload.
        /// </summary>
        public bool gbSetCreditCard(ClientInfo oClientInfo, string sCreditCard, string sCreditCardNumber, int lCreditCardValidTo, string sCreditCardPermission = "", string sCreditCardHolder = "")
        {
            return gbSetCreditCard(oClientInfo, sCreditCard, sCreditCardNumber, lCreditCardValidTo, sCreditCardPermission, sCreditCardHolder, "");
        }

        /// <summary>
        /// The card values are stored as given, without validation, and the method always reports
        /// success.
        /// </summary>
        public bool gbSetCreditCard(ClientInfo oClientInfo, string sCreditCard, string sCreditCardNumber, int lCreditCardValidTo, string sCreditCardPermission, string sCreditCardHolder, string sCreditCardCheckNumber)
        {
            this.oMember.set_Prop("CreditCard", sCreditCard);
            this.oMember.set_Prop("CreditCardNumber", sCreditCardNumber);
            this.oMember.set_Prop("CreditCardValidTo", lCreditCardValidTo);
            this.oMember.set_Prop("CreditCardPermission", sCreditCardPermission);
            this.oMember.set_Prop("CreditCardHolder", sCreditCardHolder);
            this.oMember.set_Prop("CreditCardCheckNumber", sCreditCardCheckNumber);
            return true;
        }

        /// <summary>
        /// Reads the condition's fields into oMember and then looks up the customer's bank data. It
        /// returns false, with a translated error added to oClientInfo.oErrors, when no condition
        /// row exists.
        /// </summary>
        public bool gbSetPaymentCondition(ClientInfo oClientInfo, int lPaymentCondition, int lCustomerID)
        {
            string[] saFields = { "ConditionID", "CollectionType", "CashDiscountPercent1", "CashDiscountPercent2", "CashDiscountDuration1", "CashDiscountDuration2", "PaymentTarget" };

            var oRS = DataMethods.grsGetDBRecordset(oClientInfo, string.Join(",", saFields), "tdPaymentConditions",
                                                    "ConditionID=" + lPaymentCondition);

            if (oRS.EOF)
            {
                        oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler bei der Ermittlung der Zahlungskondition."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
            else
            {
                for (int i = 0; i <= BasicFunctions.UBound(saFields); i++)
                {
                    string sField;
                    // ConditionID is stored under the name PaymentCondition, the property that
                    // lDefaultPaymentCondition and the b… lookups below read back. Every other
                    // field keeps its column name.
                    switch (saFields[i]) // conditionID follows the convention of tdSalesOrders
                    {
                        case "ConditionID":
                            sField = "PaymentCondition";
                            break;
                        default:
                            sField = saFields[i];
                            break;
                    }

                    this.oMember.set_Prop(sField, oRS.get_Fields(saFields[i]).Value);
                }

                //BankDataID
                this.oMember.set_Prop("BankDataID", DataMethods.glGetDBValue(oClientInfo, "BankDataID", "tdBankData", "CustomerID=" + lCustomerID + " ORDER BY DefaultBank", 0));
            }

            return true;
        }

        /// <summary>
        /// Emits one element per stored property, named after the property, inside a
        /// tdSalesOrderPayments element. Values are formatted by
        /// SalesOrderTools.gsFormatVariantValue, and each line ends with CR LF.
        /// </summary>
        public string sXml()
        {
            var sbReturn = new FastString();
            sbReturn.bAppend("<tdSalesOrderPayments>" + StringFunctions.vbCrLf());

            foreach (DynamicObjectProperty entry in oMember)
                sbReturn.bAppend("<" + entry.sName + ">" + SalesOrderTools.gsFormatVariantValue(entry.vntValue) + "</" + entry.sName + ">" + StringFunctions.vbCrLf());

            sbReturn.bAppend("</tdSalesOrderPayments>" + StringFunctions.vbCrLf());

            return sbReturn.sString;
        }

        /// <summary>
        /// The four flag queries that follow join the stored PaymentCondition to its collection
        /// type and read one flag, passing false as the default value.
        /// </summary>
        public bool bCreditCard(ClientInfo oClientInfo)
        {
            return DataMethods.gbGetDBValuePQ(oClientInfo, "IsCreditCard", "tdPaymentConditions  INNER JOIN tdCollectionTypes ON tdPaymentConditions.CollectionType = tdCollectionTypes.CollectionTypeID",
                            "ConditionID=@ConditionID", new QueryParams("ConditionID", oMember.get_lProp("PaymentCondition", 0)), false);
        }

        public bool bBankData(ClientInfo oClientInfo)
        {
            return DataMethods.gbGetDBValuePQ(oClientInfo, "HasBankAccount", "tdPaymentConditions  INNER JOIN tdCollectionTypes ON tdPaymentConditions.CollectionType = tdCollectionTypes.CollectionTypeID",
                            "ConditionID=@ConditionID", new QueryParams("ConditionID", oMember.get_lProp("PaymentCondition", 0)), false);
        }
        public bool bDirectPayment(ClientInfo oClientInfo)
        {
            return DataMethods.gbGetDBValuePQ(oClientInfo, "DirectPayment", "tdPaymentConditions  INNER JOIN tdCollectionTypes ON tdPaymentConditions.CollectionType = tdCollectionTypes.CollectionTypeID",
                            "ConditionID=@ConditionID", new QueryParams("ConditionID", oMember.get_lProp("PaymentCondition", 0)), false);
        }
        public bool bHasBankAccountPayment(ClientInfo oClientInfo)
        {
            return DataMethods.gbGetDBValuePQ(oClientInfo, "HasBankAccountPayment", "tdPaymentConditions  INNER JOIN tdCollectionTypes ON tdPaymentConditions.CollectionType = tdCollectionTypes.CollectionTypeID",
                            "ConditionID=@ConditionID", new QueryParams("ConditionID", oMember.get_lProp("PaymentCondition", 0)), false);
        }
    }

    /// <summary>
    /// Starts without a Collection. lCount, bRemove and bClear treat the missing collection as
    /// empty, while bAdd and GetEnumerator create it on demand.
    /// </summary>
    public class SalesOrderPayments : IEnumerable
    {
        private Collection mcolPositions;
        [System.Runtime.CompilerServices.IndexerName("oItem")]
        public SalesOrderPayment this[int lIndex]
        {
            get
            {
                return (SalesOrderPayment)mcolPositions[lIndex];
            }
        }

        public int lCount()
        {
            if (mcolPositions == null) return 0;

            return mcolPositions.Count();
        }

        public bool bAdd(SalesOrderPayment oSalesPayment, int lPos = -1)
        {
            if (mcolPositions == null) mcolPositions = new Collection();

            // A position outside 1 to Count, including the default -1, appends. Otherwise the item
            // is inserted at lPos with an empty key.
            if (lPos < 1 || lPos > mcolPositions.Count()) mcolPositions.Add(oSalesPayment);
            else mcolPositions.Add(oSalesPayment, "", lPos);
            return true;
        }

        public bool bRemove(int lIndex)
        {
            if (mcolPositions == null) return false;
            // Only an index above Count is rejected here. Other indexes go straight to
            // Collection.Remove.
            if (lIndex > mcolPositions.Count()) return false;

            mcolPositions.Remove(lIndex);
            return true;
        }

        public IEnumerator GetEnumerator()
        {
            if (mcolPositions == null) mcolPositions = new Collection();
            return mcolPositions.GetEnumerator();
        }

        public bool bClear()
        {
            // Dropping the collection makes lCount return 0 until bAdd creates a new one.
            mcolPositions = null;
            return true;
        }

        /// <summary>
        /// A single payment is returned without looking at IsDefault. With several, the first one
        /// flagged IsDefault wins. If none is flagged, the getter marks the item at index 0 with
        /// IsDefault = -1, so reading this property can change the data.
        /// </summary>
        public SalesOrderPayment oDefaultPayment
        {
            get
            {
                if (lCount() == 0) return null;
                if (lCount() == 1) return this[0];

                SalesOrderPayment oPayment;

                for (int i = 0; i <= lCount() - 1; i++)
                {
                    oPayment = this[i];

                    if (oPayment.oMember.get_bProp("IsDefault", false)) return oPayment;
                }

                oPayment = this[0];
                oPayment.oMember.set_Prop("IsDefault", -1);
                return oPayment;
            }
        }

        /// <summary>
        /// Yields 0 when there are no payments, otherwise the PaymentCondition of oDefaultPayment,
        /// which may set IsDefault as a side effect.
        /// </summary>
        public int lDefaultPaymentCondition
        {
            get
            {
                SalesOrderPayment oPayment = this.oDefaultPayment;
                if (oPayment != null) return oPayment.oMember.get_lProp("PaymentCondition", 0);
                else return 0;
            }
        }

        public bool get_bCreditCard(ClientInfo oClientInfo)
        {
            return bCreditCard(oClientInfo);
        }
        /// <summary>
        /// True when at least one payment's condition is a credit card type. Each payment checked
        /// costs one database query, and the loop stops at the first match.
        /// </summary>
        public bool bCreditCard(ClientInfo oClientInfo)
        {
            if (lCount() == 0) return false;
            for (int i = 0; i <= lCount() - 1; i++)
            {
                SalesOrderPayment oPayment = this[i];
                if (oPayment.bCreditCard(oClientInfo)) return true;
            }
            return false;
        }

        public bool get_bBankData(ClientInfo oClientInfo)
        {
            return bBankData(oClientInfo);
        }
        public bool bBankData(ClientInfo oClientInfo)
        {
            if (lCount() == 0) return false;
            for (int i = 0; i <= lCount() - 1; i++)
            {
                SalesOrderPayment oPayment = this[i];
                if (oPayment.bBankData(oClientInfo)) return true;
            }
            return false;
        }
        /// <summary>
        /// Copies the card data only into payments whose condition is a credit card type. It
        /// returns false only for an empty list, so true does not mean any payment was updated.
        /// </summary>
        public bool gbSetCreditCard(ClientInfo oClientInfo, string sCreditCard, string sCreditCardNumber, int lCreditCardValidTo, string sCreditCardPermission, string sCreditCardHolder, string sCreditCardCheckNumber)
        {
            if (lCount() == 0) return false;
            for (int i = 0; i <= lCount() - 1; i++)
            {
                SalesOrderPayment oPayment = this[i];
                if (oPayment.bCreditCard(oClientInfo)) oPayment.gbSetCreditCard(oClientInfo, sCreditCard, sCreditCardNumber, lCreditCardValidTo, sCreditCardPermission, sCreditCardHolder, sCreditCardCheckNumber);
            }

            return true;
        }
    }
}
