/*
 * Loads one open item row from the debit, accounting-document or credit main table into a dynamic
 * property bag and derives figures from it: the remaining cash discount at a given date, and the
 * open amount in a requested currency. One of the three load methods must run first. It stores the
 * client context used for currency conversion and sets the flags that tell which kind of item was
 * loaded. The calculation methods then read the loaded columns by name from oMember. Accounting
 * documents are handled apart: they get no cash discount, and their open amount comes from debt
 * and credit sums. The payment text method is static and works only from its arguments and
 * database lookups.
 */
using System;
using System.Text;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.OpenItems.Accounting
{
    /// <summary>
    /// Zusätzliche Offene-Posten-Informationen
    /// </summary>
    public class OpenItemInfo
    {
        /// <summary>
        /// Dynmaischer Member
        /// </summary>
        private DynamicObject moDyn = null;

        /// <summary>
        /// Mandanteninformationen
        /// </summary>
        private ClientInfo moClientInfo;
        /// <summary>
        /// Set by the load methods. After any load, exactly one of mbCustomer, mbSupplier and
        /// bAccount is true, matching the table that was read. Before any load, all three are
        /// false.
        /// </summary>
        private bool mbCustomer;
        private bool mbSupplier;

        /// <summary>
        /// Dynamischer Member
        /// </summary>
        public DynamicObject oMember
        {
            // Created on first access, so the load methods and the calculations always share the
            // same instance.
            get
            {
                if (moDyn == null)
                {
                    moDyn = new DynamicObject();
                }
                return moDyn;
            }
        }

        public bool bCustomer
        {
            get { return mbCustomer; }
        }

        public bool bSupplier
        {
            get { return mbSupplier; }
        }

        public bool bAccount
        {
            get;
            private set;
        }

        /// <summary>
        /// Lädt offenen Posten Debit
        /// </summary>
        public bool bLoadOpenItemDebt(ClientInfo oClientInfo, int lOpenItemID)
        {
            // The client context and kind flags are stored before the query, so they reflect this
            // call even when it returns false for a missing row.
            this.moClientInfo = oClientInfo;
            this.mbCustomer = true;
            this.mbSupplier = false;
            this.bAccount = false;

            // All columns of the row with this OpenItemID become oMember properties under their
            // column names, which cGetMaxCashDiscount and cGetOpenAmount read back.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdOpenItemsDebtMain",
                "OpenItemID="+lOpenItemID.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // No row gives false; otherwise the result of copying the recordset into oMember is
            // returned.
            if (rs.EOF)
                return false;
            else
                return dorrador.Sys.Data.DynamicObjectTools.gbInit(this.oMember, rs);
        }

        /// <summary>
        /// Lädt offenen Posten Debit Buchhaltungsbeleg
        /// </summary>
        public bool bLoadOpenItemAcc(ClientInfo oClientInfo, int lOpenItemID)
        {
            // Marks an accounting document: cGetMaxCashDiscount then returns zero, and
            // cGetOpenAmount uses SumDebt minus SumCred.
            this.mbCustomer = false;
            this.mbSupplier = false;
            this.bAccount = true;
            this.moClientInfo = oClientInfo;

            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdOpenItemsImpAcMain",
                "OpenItemID=" + lOpenItemID.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (rs.EOF)
                return false;
            else
                return dorrador.Sys.Data.DynamicObjectTools.gbInit(this.oMember, rs);
        }

        /// <summary>
        /// Lädt offenen Posten Kredit
        /// </summary>
        public bool bLoadOpenItemCred(ClientInfo oClientInfo, int lOpenItemID)
        {
            this.moClientInfo = oClientInfo;
            this.mbCustomer = false;
            this.mbSupplier = true;
            this.bAccount = false;

            // Same pattern as the debit load, against the credit main table. The calculations
            // treat credit and debit items alike, because they test only bAccount.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdOpenItemsCredMain",
                "OpenItemID=" + lOpenItemID.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (rs.EOF)
                return false;
            else
                return dorrador.Sys.Data.DynamicObjectTools.gbInit(this.oMember, rs); 
        }

        /// <summary>
        /// Maximalen Skontobetrag zum Stichtag berechnen
        /// </summary>
        public decimal cGetMaxCashDiscount(DateTime dtDate, string sCurrUnit)
        {
            // Accounting documents carry no cash discount here, so the result is zero whatever the
            // date or currency.
            if (this.bAccount)
                return System.Decimal.Zero;

            int lOffDays = 0;
            decimal cPercentage = 0;
            decimal cCashDiscount = 0;

            // lOffDays is zero, so the date is not moved. The first discount deadline is checked
            // before the second, and the first one that is on or after dtDate supplies the
            // percentage. If a deadline property is missing, the fallback is a DateTime of 9999
            // ticks, which lies before any ordinary date, so that stage is not taken. If neither
            // stage matches, the percentage stays zero and zero is returned.
            dtDate = dtDate.AddDays(lOffDays);

            // Skonbto 1 prüfen
            if (dtDate <= oMember.get_dtProp("DueDateCashDiscount1", new DateTime(9999L)))
                cPercentage = oMember.get_cProp("CashDiscountPercentage1", 0);
            // Skonbto 2 prüfen
            else if (dtDate <= oMember.get_dtProp("DueDateCashDiscount2", new DateTime(9999L)))	
                cPercentage = oMember.get_cProp("CashDiscountPercentage2", 0);
            
            // Ermitteln skontierfähigen Betrags
            if (cPercentage == 0)
                return Decimal.Zero;

            decimal cSumInvCashDiscount;

            // When the source document had at least one discountable position, only the
            // discountable sum is the base; otherwise the full invoiced sum is.
            if (oMember.get_bProp("HasSumCashDiscountable", false))
            {
                cSumInvCashDiscount = oMember.get_cProp("SumInvoicedCashDiscountable", Decimal.Zero);
            }
            else
            {
                // Rechnungsbetrag 
                cSumInvCashDiscount = oMember.get_cProp("SumInvoiced", Decimal.Zero);
            }

            // Example: a base of 400 at 2 percent gives 8; with 3 already taken as discount, 5
            // remains. If the discount already taken reaches or exceeds the computed amount, zero
            // is returned.
            cCashDiscount = (cSumInvCashDiscount * cPercentage) / 100;

            // Abzüglich evt. teilweise bereits gezahlten Skontos
            cCashDiscount -= oMember.get_cProp("SumCashDiscount", Decimal.Zero);

            if (cCashDiscount <= Decimal.Zero)
                return Decimal.Zero;

            // The net amount (base minus discount) is first converted into the requested currency.
            cCashDiscount = Currencies.gcCurrConvert(this.moClientInfo, cSumInvCashDiscount-cCashDiscount, 
                moClientInfo.oClientProperties.dtBookingDate, oMember.get_sProp("CurrUnit", ""), 0, sCurrUnit, 0, true);
            // The discount is then the converted base minus the converted net amount.
            cCashDiscount = Currencies.gcCurrConvert(this.moClientInfo, cSumInvCashDiscount, moClientInfo.oClientProperties.dtBookingDate, 
            oMember.get_sProp("CurrUnit", ""), 0, sCurrUnit, 0, true) - cCashDiscount;

            // With a conversion rate of 1: base 400, discount 8, net 392. The converted base 400
            // minus the converted net 392 gives 8. Both conversions use the client's booking date,
            // not the item's own date.
            return cCashDiscount;
        }

        /// <summary>
        ///  Offener Betrag in der entsprechend angegebenen Währung
        /// </summary>
        public decimal cGetOpenAmount(string sCurrUnit)
        {
            decimal cAmount;

            // Accounting documents use SumDebt minus SumCred. Other items use SumInvoiced minus
            // SumPayed minus SumCashDiscount; for example, 400 - 392 - 8 gives 0.
            if (this.bAccount)
            {
                cAmount = oMember.get_cProp("SumDebt", Decimal.Zero) - oMember.get_cProp("SumCred", Decimal.Zero);
            }
            else
            {
                cAmount = oMember.get_cProp("SumInvoiced", Decimal.Zero) -
                          oMember.get_cProp("SumPayed", Decimal.Zero) -
                          oMember.get_cProp("SumCashDiscount", Decimal.Zero);
            }

            // Zero is returned without calling the conversion. A non-zero amount is converted from
            // the item's CurrUnit at the client's booking date.
            if (cAmount != Decimal.Zero)
                cAmount = Currencies.gcCurrConvert(this.moClientInfo, cAmount, moClientInfo.oClientProperties.dtBookingDate,
                oMember.get_sProp("CurrUnit", ""), 0, sCurrUnit, 0, true);

            return cAmount;
        }

        /// <summary>
        /// Zahlungstext zusammenstellen
        /// </summary>
        /// <remarks>
        /// Beispiel: 
        /// 
        /// Überweisung (Bankkonto)
        /// 
        /// 10 Tag ( bis 17.08.2005 ) 2% Skonto
        ///  392,03 €
        /// 30 Tag ( bis 08.09.2005 ) ohne Abzug
        ///  400,00 €
        /// </remarks>
        public static string sGetPaymentText(ClientInfo oClientInfo, string sCollectionType, decimal cSum, string sCurrUnit, int lPaymentTarget, DateTime dtDueDate,
                                      DateTime dtDiscount1, decimal cPercentage1, int lDuration1, DateTime dtDiscount2, decimal cPercentage2, int lDuration2)
        {
            // Lines are separated by <BR> markers. Nothing is appended unless sCollectionType
            // passes bIsNotNullOrEmpty; otherwise an empty string is returned.
            StringBuilder sbTemp = new StringBuilder();

            if (sCollectionType.bIsNotNullOrEmpty())
            {
                // The currency sign is looked up once and appended after every formatted amount.
                string sCurrSign = DataMethods.gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies",
                    "CurrUnit=" + sCurrUnit.gs2Sql(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                // Übersetzen
                string sTage = Dictionary.gsTranslate(oClientInfo, "Tage");
                string sTag = Dictionary.gsTranslate(oClientInfo, "Tag");
                string sSkonto = Dictionary.gsTranslate(oClientInfo, "Skonto");
                string sOhneAbzug = Dictionary.gsTranslate(oClientInfo, "ohne Abzug");
                string sBis = Dictionary.gsTranslate(oClientInfo, "bis");

                // A header line is written only when the general property Sales_PaymentText is
                // set. It is followed by the translated description of the collection type.
                string sText = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_PaymentText", "");

                string sPaymentDesc = DataMethods.gsGetDBValue(oClientInfo, "CollectionTypeDesc", "tdCollectionTypes", "CollectionTypeID=" + sCollectionType.gs2Sql(), "",
                    dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (!String.IsNullOrEmpty(sText))
                {
                    sbTemp.Append(Dictionary.gsTranslate(oClientInfo, sText));
                    sbTemp.Append(" " + Dictionary.gsTranslate(oClientInfo, sPaymentDesc));
                    sbTemp.Append("<BR>");
                }

                //  Text für Skonto 1
                if (cPercentage1 > decimal.Zero && dtDiscount1 > DateTime.MinValue)
                {
                    // A discount line appears only when both a positive percentage and a date are
                    // given. The singular day word is used only for exactly one day. The date is
                    // printed with DateTime.ToString(), in the current culture's default format
                    // with its time part. Example from the remarks: 400 at 2 percent gives 400 *
                    // 98 / 100 = 392, which is then cash-rounded and formatted.
                    if (lDuration1 == 1)
                        sbTemp.Append(lDuration1.ToString() + " " + sTag);
                    else
                        sbTemp.Append(lDuration1.ToString() + " " + sTage);

                    //  Falls Datum angegeben ist, Datum ausgeben
                    sbTemp.Append(" ( " + sBis + " " + dtDiscount1.ToString() + " ) ");

                    sbTemp.Append(DataTypeFunctions.gsCStr(cPercentage1) + " % " + sSkonto);
                    sbTemp.Append(" ");

                    sbTemp.Append(Currencies.gsCurrFormat(oClientInfo, Currencies.gcCurrRoundCash(oClientInfo,
                      (cSum * (100m - cPercentage1) / 100m), sCurrUnit), sCurrUnit, -1)
                      + " " + sCurrSign);
                    sbTemp.Append("<BR>");
                }

                // Text für Skonto 2
                if (cPercentage2 > decimal.Zero && dtDiscount2 > DateTime.MinValue)
                {
                    // The second stage follows the same rules with its own percentage, date and
                    // duration. Both stages can appear together, first stage first.
                    if (lDuration2 == 1)
                        sbTemp.Append(lDuration2.ToString() + " " + sTag);
                    else
                        sbTemp.Append(lDuration2.ToString() + " " + sTage);

                    //  Falls Datum angegeben ist, Datum ausgeben
                    sbTemp.Append(" ( " + sBis + " " + dtDiscount2.ToString() + " ) ");

                    sbTemp.Append(DataTypeFunctions.gsCStr(cPercentage2) + " % " + sSkonto);
                    sbTemp.Append(" ");

                    sbTemp.Append(Currencies.gsCurrFormat(oClientInfo, Currencies.gcCurrRoundCash(oClientInfo,
                      (cSum * (100m - cPercentage2) / 100m), sCurrUnit), sCurrUnit, -1)
                      + " " + sCurrSign);
                    sbTemp.Append("<BR>");
                }

                //  Text für Fälligkeit
                if (dtDueDate > DateTime.MinValue)
                {
                    // The due-date line is added only when a due date is given. It shows
                    // lPaymentTarget as the day count and the full amount, cash-rounded, without
                    // deduction.
                    if (lPaymentTarget == 1)
                        sbTemp.Append(lPaymentTarget.ToString() + " " + sTag);
                    else
                        sbTemp.Append(lPaymentTarget.ToString() + " " + sTage);

                    //  Falls Datum angegeben ist, Datum ausgeben
                    sbTemp.Append(" ( " + sBis + " " + dtDueDate.ToString() + " ) ");

                    sbTemp.Append(sOhneAbzug);
                    sbTemp.Append(" ");

                    sbTemp.Append(Currencies.gsCurrFormat(oClientInfo, Currencies.gcCurrRoundCash(oClientInfo, cSum, sCurrUnit), sCurrUnit, -1)
                        + " " + sCurrSign);
                    sbTemp.Append("<BR>");
                }
            }

            return sbTemp.ToString();
        }
    }
}
