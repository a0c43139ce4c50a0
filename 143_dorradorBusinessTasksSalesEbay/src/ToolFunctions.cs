/*
 * Static helpers for the eBay sales integration. They build paired ';'-separated description and
 * value lists for selection fields, turn eBay API codes into translated texts, read eBay settings
 * and credentials from the property tables, and record errors. The larger part turns a sold eBay
 * transaction into local records. glGetCustomerID finds or creates an address and a customer
 * cloned from a template customer. glCreateOrder then builds, saves and links a sales order with a
 * product position and a shipping position, and lowers planned stock quantities. The site ID from
 * glGetCurrentSiteId selects the rows read from the site-keyed tdebay tables, the order settings
 * and the error language.
 */
using System;
using System.Collections.Generic;
using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Base.General;
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.BusinessTasks.Stock.StockVariants;
using dorrador.BusinessTasks.Sales.Prices;
using RestSharp;
using Newtonsoft.Json;


namespace dorrador.BusinessTasks.Sales.Ebay
{
    /// <summary>
    /// Every member is static, so the class holds no per-instance state. The only shared value is
    /// the log table name in msLogTable, used by gClearLog and gWriteLog.
    /// </summary>
    public class ToolFunctions
    {

        //==============================================================
        public static void gClearLog(ClientInfo oClientInfo)
        //==============================================================
        {
            // Deletes every log row written under the current user's initials, the same key that
            // gWriteLog stores. Any exception from the delete is swallowed, so a missing table or
            // a failed connection leaves the log untouched without telling the caller.
            try
            {
                DataMethods2.glDBDelete(oClientInfo, msLogTable, "UserInitials = " + oClientInfo.oClientProperties.sCurrentUser.gs2Sql());
            }
            catch (Exception)
            {
            }
        }

        //==============================================================
        public static void gWriteLog(ClientInfo oClientInfo, string sItemID, string sTitle, string sNewItemID, string sMessage)
        //==============================================================
        {
            string sSql;
            // The LogID is drawn before the try block. A failure in RecordID.glGetNextRecordID
            // therefore reaches the caller, while a failed insert further down does not.
            int lLogID = RecordID.glGetNextRecordID(oClientInfo, msLogTable);
            // Each text value is formatted by gs2Sql before being concatenated into the INSERT.
            // UserInitials is the current user, which is what lets gClearLog remove only that
            // user's rows.
            sSql = "INSERT INTO " + msLogTable + "(LogID, UserInitials, ItemID, ItemTitle, NewItemID, MessageText) VALUES (" + lLogID + ", " + oClientInfo.oClientProperties.sCurrentUser.gs2Sql() + ", " + sItemID.gs2Sql() + ", " + sTitle.gs2Sql() + ", " + sNewItemID.gs2Sql() + ", " + sMessage.gs2Sql() + ")";
            try
            {
                // The insert runs outside a transaction. If it fails, the exception is dropped and
                // no log row exists for this message.
                DataMethods2.glDBExecuteNoTrans(oClientInfo, sSql, PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            catch (Exception)
            {
            }
        }

        //==============================================================
        public static void gGetSites(ref string sDesc, ref string sValues)
        //==============================================================
        {
            // Both ref outputs are reset first, so nothing the caller passed in survives into the
            // result.
            sDesc = string.Empty;
            sValues = string.Empty;

            // The two lists are parallel: the n-th description belongs to the n-th value. For
            // example, "Deutschland" is the ninth description and 77 is the ninth value, and
            // goGetSiteCodeType maps 77 to Germany. Adding a site means adding it at the same
            // position in both strings.
            sDesc = "Australien;Österreich;Belgien (Niederlande);Belgien (Frankreich);Kanada;Kanada (FR);eBayMotors;Frankreich;Deutschland;Indien;Irland;Italien;Niederlande;Polen;Singapore;Spanien;Schweden;Schweiz;England;US";
            sValues = "15;16;123;23;2;210;100;71;77;203;205;101;146;212;216;186;218;193;3;0";

        }

        //==============================================================
        public static SiteCodeType goGetSiteCodeType(int lSiteId)
        //==============================================================
        {
            // Turns a numeric site ID from the list in gGetSites into the API's SiteCodeType. It
            // also accepts 201, which that list does not offer. Any other ID falls to US,
            // including the -1 that glGetCurrentSiteId returns when no site is configured.
            switch (lSiteId)
            {
                case 15:
                    return SiteCodeType.Australia;
                case 16:
                    return SiteCodeType.Austria;
                case 123:
                    return SiteCodeType.Belgium_Dutch;
                case 23:
                    return SiteCodeType.Belgium_French;
                case 2:
                    return SiteCodeType.Canada;
                case 210:
                    return SiteCodeType.CanadaFrench;
                case 100:
                    return SiteCodeType.eBayMotors;
                case 71:
                    return SiteCodeType.France;
                case 77:
                    return SiteCodeType.Germany;
                case 201:
                    return SiteCodeType.HongKong;
                case 203:
                    return SiteCodeType.India;
                case 205:
                    return SiteCodeType.Ireland;
                case 101:
                    return SiteCodeType.Italy;
                case 146:
                    return SiteCodeType.Netherlands;
                case 212:
                    return SiteCodeType.Poland;
                case 216:
                    return SiteCodeType.Singapore;
                case 186:
                    return SiteCodeType.Spain;
                case 218:
                    return SiteCodeType.Sweden;
                case 193:
                    return SiteCodeType.Switzerland;
                case 3:
                    return SiteCodeType.UK;
                case 0:
                    return SiteCodeType.US;
                default:
                    return SiteCodeType.US;
            }
        }

        //==============================================================
        public static void gGetCountries(ref string sDesc, ref string sValues)
        //==============================================================
        {
            sDesc = string.Empty;
            sValues = string.Empty;

            // Values come from Enum.GetValues in the order that method returns them. Concatenating
            // the boxed enum value calls its ToString, so sValues receives the member name as
            // well. Both lists therefore end up holding the same names.
            foreach (var oCountry in Enum.GetValues(typeof(CountryCodeType)))
            {
                sDesc = sDesc + Enum.GetName(typeof(CountryCodeType), oCountry) + ";";
                sValues = sValues + oCountry + ";";
            }

            // Each loop iteration appends a ';', which leaves one trailing separator. Keeping the
            // first Length-1 characters drops it, so "A;B;" becomes "A;B". An empty enum leaves
            // both strings empty and skips the trim.
            if (!string.IsNullOrEmpty(sDesc)) sDesc = sDesc.Mid(1, sDesc.Length - 1);
            if (!string.IsNullOrEmpty(sValues)) sValues = sValues.Mid(1, sValues.Length - 1);
        }

        //==============================================================
        public static void gGetDisputeReasons(ClientInfo oClientInfo, ref string sDesc, ref string sValues)
        //==============================================================
        {
            sDesc = string.Empty;
            sValues = string.Empty;

            // Each wfDisputeReason member yields a translated text from gsGetDisputeReasonDesc as
            // its description and its member name as its value. The two lists stay aligned
            // one-to-one.
            foreach (var oDisputeReason in Enum.GetValues(typeof(Items.wfDisputeReason)))
            {
                sDesc = sDesc + gsGetDisputeReasonDesc(oClientInfo, (Items.wfDisputeReason)oDisputeReason) + ";";
                sValues = sValues + oDisputeReason + ";";
            }

            // Same trailing-separator trim as in gGetCountries.
            if (!string.IsNullOrEmpty(sDesc)) sDesc = sDesc.Mid(1, sDesc.Length - 1);
            if (!string.IsNullOrEmpty(sValues)) sValues = sValues.Mid(1, sValues.Length - 1);
        }

        //==============================================================
        public static void gGetSecondChanceDurations(ClientInfo oClientInfo, ref string sDesc, ref string sValues)
        //==============================================================
        {
            sDesc = string.Empty;
            sValues = string.Empty;

            // The values are wfSecondChanceDuration member names. The descriptions are the
            // translated day counts from gsGetSecondChanceDurationTypeDesc.
            foreach (var oDuration in Enum.GetValues(typeof(Items.wfSecondChanceDuration)))
            {
                sDesc = sDesc + gsGetSecondChanceDurationTypeDesc(oClientInfo, (Items.wfSecondChanceDuration)oDuration) + ";";
                sValues = sValues + oDuration + ";";
            }

            if (!string.IsNullOrEmpty(sDesc)) sDesc = sDesc.Mid(1, sDesc.Length - 1);
            if (!string.IsNullOrEmpty(sValues)) sValues = sValues.Mid(1, sValues.Length - 1);
        }

        //==============================================================
        public static void gGetEbayShippingCarriers(ClientInfo oClientInfo, ref string sDesc, ref string sValues)
        //==============================================================
        {
            sDesc = string.Empty;
            sValues = string.Empty;

            // Each carrier's value is its member name and its description comes from
            // gsGetShippingCarrierDesc. For example, DHLEXPRESS pairs with "DHL Express" before
            // translation.
            foreach (var oDuration in Enum.GetValues(typeof(SendTrackingNumber.wfShippingCarrierCodeType)))
            {
                sDesc = sDesc + gsGetShippingCarrierDesc(oClientInfo, (SendTrackingNumber.wfShippingCarrierCodeType)oDuration) + ";";
                sValues = sValues + oDuration + ";";
            }

            if (!string.IsNullOrEmpty(sDesc)) sDesc = sDesc.Mid(1, sDesc.Length - 1);
            if (!string.IsNullOrEmpty(sValues)) sValues = sValues.Mid(1, sValues.Length - 1);
        }


        //==============================================================
        public static void gGetDisputeExplanations(ClientInfo oClientInfo, ref string sDesc, ref string sValues)
        //==============================================================
        {
            sDesc = string.Empty;
            sValues = string.Empty;

            // The loop variable is typed as wfDisputeExplanation, so no cast is needed. As in the
            // other enum lists, the value written is the member name.
            foreach (Items.wfDisputeExplanation oDisputeExplanation in Enum.GetValues(typeof(Items.wfDisputeExplanation)))
            {
                sDesc = sDesc + gsGetDisputeExplanationDesc(oClientInfo, oDisputeExplanation) + ";";
                sValues = sValues + oDisputeExplanation + ";";
            }

            if (!string.IsNullOrEmpty(sDesc)) sDesc = sDesc.Mid(1, sDesc.Length - 1);
            if (!string.IsNullOrEmpty(sValues)) sValues = sValues.Mid(1, sValues.Length - 1);

        }

        //==============================================================
        public static void gGetDisputeActivities(ClientInfo oClientInfo, ref string sDesc, ref string sValues)
        //==============================================================
        {
            sDesc = string.Empty;
            sValues = string.Empty;

            // The descriptions come from gsGetDisputeActivityDesc. Several activities share a text
            // there, so the descriptions need not be unique even though the values are.
            foreach (var oDisputeActivity in Enum.GetValues(typeof(Items.wfDisputeActivity)))
            {
                sDesc = sDesc + gsGetDisputeActivityDesc(oClientInfo, (Items.wfDisputeActivity)oDisputeActivity) + ";";
                sValues = sValues + oDisputeActivity + ";";
            }

            if (!string.IsNullOrEmpty(sDesc)) sDesc = sDesc.Mid(1, sDesc.Length - 1);
            if (!string.IsNullOrEmpty(sValues)) sValues = sValues.Mid(1, sValues.Length - 1);
        }

        //==============================================================
        public static void gGetDispatchTimeMax(ClientInfo oClientInfo, ref string sDesc, ref string sValues)
        //==============================================================
        {
            sDesc = string.Empty;
            sValues = string.Empty;

            foreach (var oDispatchTimeMax in Enum.GetValues(typeof(Items.wfDispatchTimeMax)))
            {
                sDesc = sDesc + gsGetDispatchTimeMaxDesc(oClientInfo, (Items.wfDispatchTimeMax)oDispatchTimeMax) + ";";
                // Unlike the other enum-based lists, the value is cast to int. sValues therefore
                // holds the numeric codes of wfDispatchTimeMax rather than member names.
                sValues = sValues + (int)oDispatchTimeMax + ";";
            }

            if (!string.IsNullOrEmpty(sDesc)) sDesc = sDesc.Mid(1, sDesc.Length - 1);
            if (!string.IsNullOrEmpty(sValues)) sValues = sValues.Mid(1, sValues.Length - 1);
        }

        //==============================================================
        public static void gGetCurrencies(ClientInfo oClientInfo, ref string sDesc, ref string sValues)
        //==============================================================
        {
            sDesc = string.Empty;
            sValues = string.Empty;

            string sDescValue = string.Empty;
            // Only the currencies stored for the current site are listed. An unset site gives -1,
            // which matches rows only if some are stored under that ID.
            int lSiteId = glGetCurrentSiteId(oClientInfo);

            // Rows are ordered by CurrencyName. Column 1 (CurrencyName) is used both as the key
            // into tdCurrencies.CurrUnit and as the list value, while column 0 is read but not
            // used below.
            FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "CurrencyID,CurrencyName", "tdebayCurrencies", "SiteID=" + lSiteId, string.Empty, "CurrencyName", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!frs.EOF)
            {
                // The description is looked up per row, so the list costs one extra query per
                // currency.
                sDescValue = DataMethods.gsGetDBValue(oClientInfo, "CurrDesc", "tdCurrencies", "CurrUnit=" + frs[1].sValue.gsStr2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                // A currency with no CurrDesc in tdCurrencies is left out of both lists. This
                // keeps descriptions and values aligned.
                if (!string.IsNullOrEmpty(sDescValue))
                {
                    sDesc = sDesc + sDescValue + ";";
                    sValues = sValues + frs[1].sValue + ";";
                }
                frs.MoveNext();
            }
            // The recordset is closed only after the loop has read every row; the trailing ';' is
            // then trimmed as in the enum lists.
            frs.Close();

            if (!string.IsNullOrEmpty(sDesc)) sDesc = sDesc.Mid(1, sDesc.Length - 1);
            if (!string.IsNullOrEmpty(sValues)) sValues = sValues.Mid(1, sValues.Length - 1);

        }

        //==============================================================
        public static void gGetRefunds(ClientInfo oClientInfo, ref string sDesc, ref string sValues)
        //==============================================================
        {
            sDesc = string.Empty;
            sValues = string.Empty;
            // Rows are filtered by the current site ID, so switching the configured site changes
            // the offered refund options.
            int lSiteId = glGetCurrentSiteId(oClientInfo);

            // The options are read from tdebayRefunds, with the option code in column 0 and the
            // description in column 1, ordered by Description.
            FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "RefundOption ,Description", "tdebayRefunds", "SiteID=" + lSiteId, string.Empty, "Description", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!frs.EOF)
            {
                // A separator is written before every entry except the first. No trailing ';' is
                // produced, so unlike the enum-based lists no trim is needed afterwards.
                if (Extensions.bIsNotNullOrEmpty(sDesc))
                {
                    sDesc = sDesc + ";";
                    sValues = sValues + ";";
                }
                // The description comes from column 1 and the value from column 0, so position n
                // of both lists is the same row.
                sDesc = sDesc + frs[1].sValue;
                sValues = sValues + frs[0].sValue;
                frs.MoveNext();
            }
            frs.Close();
        }

        //==============================================================
        public static void gGetReturnsAccepted(ClientInfo oClientInfo, ref string sDesc, ref string sValues)
        //==============================================================
        {
            sDesc = string.Empty;
            sValues = string.Empty;
            // Same construction as gGetRefunds, over the site's rows in tdebayReturnsAccepteds.
            int lSiteId = glGetCurrentSiteId(oClientInfo);

            // Column 0 holds the option code used as value and column 1 the description, ordered
            // by Description.
            FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "ReturnsAcceptedOption,Description", "tdebayReturnsAccepteds", "SiteID=" + lSiteId, string.Empty, "Description", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!frs.EOF)
            {
                if (Extensions.bIsNotNullOrEmpty(sDesc))
                {
                    sDesc = sDesc + ";";
                    sValues = sValues + ";";
                }
                sDesc = sDesc + frs[1].sValue;
                sValues = sValues + frs[0].sValue;
                frs.MoveNext();
            }
            frs.Close();
        }

        //==============================================================
        public static void gGetReturnsWithins(ClientInfo oClientInfo, ref string sDesc, ref string sValues)
        //==============================================================
        {
            sDesc = string.Empty;
            sValues = string.Empty;
            // Same construction as gGetRefunds, over the site's rows in tdebayReturnsWithins.
            int lSiteId = glGetCurrentSiteId(oClientInfo);

            FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "ReturnsWithinOption,Description", "tdebayReturnsWithins ", "SiteID=" + lSiteId, string.Empty, "Description", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!frs.EOF)
            {
                if (Extensions.bIsNotNullOrEmpty(sDesc))
                {
                    sDesc = sDesc + ";";
                    sValues = sValues + ";";
                }
                sDesc = sDesc + frs[1].sValue;
                sValues = sValues + frs[0].sValue;
                frs.MoveNext();
            }
            frs.Close();

        }

        //==============================================================
        public static void gGetShippingCostPaidByOption(ClientInfo oClientInfo, ref string sDesc, ref string sValues)
        //==============================================================
        {
            sDesc = string.Empty;
            sValues = string.Empty;
            // Same construction as gGetRefunds, over the site's rows in tdebayShippingCostPaidBy.
            int lSiteId = glGetCurrentSiteId(oClientInfo);

            FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "ShippingCostPaidByOption,Description", "tdebayShippingCostPaidBy ", "SiteID=" + lSiteId, string.Empty, "Description", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!frs.EOF)
            {
                if (Extensions.bIsNotNullOrEmpty(sDesc))
                {
                    sDesc = sDesc + ";";
                    sValues = sValues + ";";
                }
                sDesc = sDesc + frs[1].sValue;
                sValues = sValues + frs[0].sValue;
                frs.MoveNext();
            }
            frs.Close();
        }




        //==============================================================
        internal static void mLogErrors(ClientInfo oClientInfo, ErrorType[] oErrors)
        //==============================================================
        {
            string sError;

            // Each API error is written both to the system event log and to the client's error
            // list. oErrors must not be null, since a foreach over null throws a
            // NullReferenceException.
            foreach (ErrorType oError in oErrors)
            {
                // Only the copy shown to the user is altered: '<' and '>' are padded with spaces,
                // so "<b>" becomes "< b >".
                sError = oError.LongMessage;

                sError = sError.Replace("<", "< ");
                sError = sError.Replace(">", " >");

                // The system event log receives the error code, the short message and, on a new
                // line, the unpadded long message.
                BasicFunctions.LogSysEvent(oError.ErrorCode + " - " + oError.ShortMessage + StringFunctions.vbCrLf() + oError.LongMessage);


                // Both branches add the entry under the source "EBAY" with type wfErrorTypeError.
                // The error code is appended in brackets, giving "text (code)".
                if (oError.SeverityCode == SeverityCodeType.Error) oClientInfo.oErrors.bAdd(0, sError + " (" + oError.ErrorCode + ")", "EBAY", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                else oClientInfo.oErrors.bAdd(0, sError + " (" + oError.ErrorCode + ")", "EBAY", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
            }
        }

        //==============================================================
        internal static void mCreateAuctionError(ClientInfo oClientInfo, int lProductID, DateTime ErrorDate, Item oItem, string ErrorMessage = "", string ErrorTargetSite = "")
        //==============================================================
        {
            // The key for the new error row is drawn before the statement is built.
            int lRecordID = RecordID.glGetNextRecordID(oClientInfo, "tdeBayAuctionsError");
            // The placeholders $01 to $08 are filled one after another by plain text replacement.
            // Each value is first formatted with gs2Sql.
            string sSql = "INSERT tdebayAuctionsErrors(AuctionErrorID,ProductID,ErrorDate,Quantity,EstimatedFees,EstimatedFeesCurrencyUnit,ErrorMessage, ItemInfo)VALUES($01,$02,$03,$04,$05,$06,$07,$08)";

            sSql = sSql.Replace("$01", lRecordID, true);
            sSql = sSql.Replace("$02", lProductID, true);
            // The error date is formatted with gs2Sql(true). The quantity, fee sum and fee
            // currency come from the item as sent.
            sSql = sSql.Replace("$03", ErrorDate.gs2Sql(true), true);
            sSql = sSql.Replace("$04", oItem.lQuantity.gs2Sql());
            sSql = sSql.Replace("$05", oItem.cFeeSum.gs2Sql());
            sSql = sSql.Replace("$06", oItem.sFeeSumCurrUnit.gs2Sql());
            // The message and the target site are combined into one text with a line break between
            // them and stored in the ErrorMessage column.
            sSql = sSql.Replace("$07", ("Message: " + ErrorMessage + StringFunctions.vbCrLf() + "TargetSite: " + ErrorTargetSite).gs2Sql(), true);
            // The whole item is kept as XML from gsXml(false), so the failed listing can be
            // inspected later.
            sSql = sSql.Replace("$08", oItem.gsXml(false).gs2Sql(), true);

            // There is no try block here. Unlike gWriteLog, any exception from the insert reaches
            // the caller.
            DataMethods2.glDBExecute(oClientInfo, sSql);
        }



        //==============================================================
        public static string gsGetCheckoutStatusDesc(ClientInfo oClientInfo, CompleteStatusCodeType oCheckoutStatus)
        //==============================================================
        {
            string sRet;
            // Maps the checkout status to a German base text, then Dictionary.gsTranslate renders
            // it in the client's language. Any status without its own case, including new API
            // values, shows as "unbekannt". The description methods below follow the same pattern.
            switch (oCheckoutStatus)
            {
                case CompleteStatusCodeType.Complete:
                    sRet = "abgeschlossen";
                    break;
                case CompleteStatusCodeType.Pending:
                    sRet = "Betrag gesendet";
                    break;
                case CompleteStatusCodeType.Incomplete:
                    sRet = "offen";
                    break;
                case CompleteStatusCodeType.CustomCode:
                    sRet = "Käuferanfrage/Nicht bekannt";
                    break;
                default:
                    sRet = "unbekannt";
                    break;
            }
            // The translation step runs for every branch, including the "unbekannt" fallback.
            return Dictionary.gsTranslate(oClientInfo, sRet);
        }

        //==============================================================
        public static string gsGetDisputeExplanationDesc(ClientInfo oClientInfo, Items.wfDisputeExplanation oDisputeExplanation)
        //==============================================================
        {
            string sRet;

            // Each explanation code has its own text. Unspecified gets its own wording rather than
            // the fallback used for unlisted values.
            switch (oDisputeExplanation)
            {
                case Items.wfDisputeExplanation.BuyerHasNotResponded:
                    sRet = "Keine Antwort von Käufer erhalten";
                    break;
                case Items.wfDisputeExplanation.BuyerNoLongerRegistered:
                    sRet = "Käufer nicht mehr registriert";
                    break;
                case Items.wfDisputeExplanation.BuyerNoLongerWantsItem:
                    sRet = "Käufer möchte Artikel nicht mehr";
                    break;
                case Items.wfDisputeExplanation.BuyerNotClearedToPay:
                    sRet = "Zahlung für Käufer unklar";
                    break;
                case Items.wfDisputeExplanation.BuyerPurchasingMistake:
                    sRet = "Käufer hat falschen Artikel gekauft";
                    break;
                case Items.wfDisputeExplanation.BuyerRefusedToPay:
                    sRet = "Käufer möchte nicht bezahlen";
                    break;
                case Items.wfDisputeExplanation.BuyerReturnedItemForRefund:
                    sRet = "Käufer hat Artikel für Gutschrift zurückgesendet";
                    break;
                case Items.wfDisputeExplanation.OtherExplanation:
                    sRet = "Andere Erklärung";
                    break;
                case Items.wfDisputeExplanation.PaymentMethodNotSupported:
                    sRet = "Zahlungsmethode wird nicht unterstützt";
                    break;
                case Items.wfDisputeExplanation.ShipCountryNotSupported:
                    sRet = "Lieferland wird nicht unterstützt";
                    break;
                case Items.wfDisputeExplanation.ShippingAddressNotConfirmed:
                    sRet = "Lieferadresse nicht bestätigt";
                    break;
                case Items.wfDisputeExplanation.UnableToResolveTerms:
                    sRet = "Unstimmigkeiten nicht behoben";
                    break;
                case Items.wfDisputeExplanation.Unspecified:
                    sRet = "Nicht angegeben";
                    break;
                default:
                    sRet = "unbekannt";
                    break;
            }
            return Dictionary.gsTranslate(oClientInfo, sRet);
        }

        //==============================================================
        public static string gsGetDisputeReasonDesc(ClientInfo oClientInfo, Items.wfDisputeReason oDisputeReason)
        //==============================================================
        {
            string sRet;

            // Six dispute reasons have texts. Any other value falls to "unbekannt".
            switch (oDisputeReason)
            {
                case Items.wfDisputeReason.BuyerHasNotPaid:
                    sRet = "Käufer hat nicht bezahlt";
                    break;
                case Items.wfDisputeReason.TransactionMutuallyCanceled:
                    sRet = "Streitfall im Einvernehmen geschlossen";
                    break;
                case Items.wfDisputeReason.ItemNotReceived:
                    sRet = "Artikel nicht erhalten";
                    break;
                case Items.wfDisputeReason.NoRefund:
                    sRet = "Keine Gutschrift erhalten";
                    break;
                case Items.wfDisputeReason.ReturnPolicyUnpaidItem:
                    sRet = "Artikel ohne Bezahlung zurückgesendet";
                    break;
                case Items.wfDisputeReason.SignificantlyNotAsDescribed:
                    sRet = "Artikel anders als beschrieben";
                    break;
                default:
                    sRet = "unbekannt";
                    break;
            }
            return Dictionary.gsTranslate(oClientInfo, sRet);
        }

        //==============================================================
        public static string gsGetMessageSourceDesc(ClientInfo oClientInfo, DisputeMessage.wfMessageSource oMessageSource)
        //==============================================================
        {
            string sRet;

            // The message source distinguishes buyer, eBay and seller. The eBay name is still
            // passed through translation like the German texts.
            switch (oMessageSource)
            {
                case DisputeMessage.wfMessageSource.Buyer:
                    sRet = "Käufer";
                    break;
                case DisputeMessage.wfMessageSource.eBay:
                    sRet = "eBay";
                    break;
                case DisputeMessage.wfMessageSource.Seller:
                    sRet = "Verkäufer";
                    break;
                default:
                    sRet = "unbekannt";
                    break;
            }
            return Dictionary.gsTranslate(oClientInfo, sRet);
        }

        //==============================================================
        public static string gsGetDisputeActivityDesc(ClientInfo oClientInfo, Items.wfDisputeActivity oDisputeActivity)
        //==============================================================
        {
            string sRet;

            // CameToAgreementNeedFVFCredit and SellerCompletedTransaction both describe a mutually
            // closed dispute. Their texts differ in whether a credit is needed.
            switch (oDisputeActivity)
            {
                case Items.wfDisputeActivity.CameToAgreementNeedFVFCredit:
                    sRet = "Streitfall im Einvernehmen geschlossen (Gutschrift benötigt)";
                    break;
                case Items.wfDisputeActivity.MutualAgreementOrNoBuyerResponse:
                    sRet = "Kommunikation oder Warten auf Käufer beenden (7 Tage Frist abgelaufen)";
                    break;
                case Items.wfDisputeActivity.SellerAddInformation:
                    sRet = "Neue Informationen";
                    break;
                case Items.wfDisputeActivity.SellerComment:
                    sRet = "Neuer Kommentar";
                    break;
                case Items.wfDisputeActivity.SellerCompletedTransaction:
                    sRet = "Kunde hat bezahlt, oder Streitfall im Einvernehmen geschlossen";
                    break;
                case Items.wfDisputeActivity.SellerEndCommunication:
                    sRet = "Kommunikation oder Warten auf Käufer beenden";
                    break;
                case Items.wfDisputeActivity.SellerOffersRefund:
                    sRet = "Angebot für Gutschrift";
                    break;
                case Items.wfDisputeActivity.SellerPaymentNotReceived:
                    sRet = "Keine Bezahlung erhalten, oder Zahlung unklar";
                    break;
                case Items.wfDisputeActivity.SellerShippedItem:
                    sRet = "Artikel wurde versendet";
                    break;
                default:
                    sRet = "unbekannt";
                    break;
            }
            return Dictionary.gsTranslate(oClientInfo, sRet);
        }

        //==============================================================
        public static string gsGetDisputeRecordTypeDesc(ClientInfo oClientInfo, Items.wfDisputeRecordType oDisputeRecordType)
        //==============================================================
        {
            string sRet;

            // Only the two record types ItemNotReceived and UnpaidItem are named. Any other value
            // shows as "unbekannt".
            switch (oDisputeRecordType)
            {
                case Items.wfDisputeRecordType.ItemNotReceived:
                    sRet = "Artikel nicht erhalten";
                    break;
                case Items.wfDisputeRecordType.UnpaidItem:
                    sRet = "Artikel nicht bezahlt";
                    break;
                default:
                    sRet = "unbekannt";
                    break;
            }
            return Dictionary.gsTranslate(oClientInfo, sRet);
        }

        //==============================================================
        public static string gsGetSecondChanceDurationTypeDesc(ClientInfo oClientInfo, Items.wfSecondChanceDuration oDuration)
        //==============================================================
        {
            string sRet;

            // Maps the four second-chance durations of 1, 3, 5 and 7 days to day texts. Any other
            // member falls to "unbekannt".
            switch (oDuration)
            {
                case Items.wfSecondChanceDuration.Days_1:
                    sRet = "1 Tag";
                    break;
                case Items.wfSecondChanceDuration.Days_3:
                    sRet = "3 Tage";
                    break;
                case Items.wfSecondChanceDuration.Days_5:
                    sRet = "5 Tage";
                    break;
                case Items.wfSecondChanceDuration.Days_7:
                    sRet = "7 Tage";
                    break;
                default:
                    sRet = "unbekannt";
                    break;
            }
            return Dictionary.gsTranslate(oClientInfo, sRet);
        }

        //==============================================================
        public static string gsGetDispatchTimeMaxDesc(ClientInfo oClientInfo, Items.wfDispatchTimeMax oDispatchTimeMax)
        //==============================================================
        {
            string sRet;

            // Covers dispatch times of 1 to 5, 10, 15 and 20 days. gGetDispatchTimeMax pairs these
            // texts with the members' numeric codes.
            switch (oDispatchTimeMax)
            {
                case Items.wfDispatchTimeMax.Days_1:
                    sRet = "1 Tag";
                    break;
                case Items.wfDispatchTimeMax.Days_2:
                    sRet = "2 Tage";
                    break;
                case Items.wfDispatchTimeMax.Days_3:
                    sRet = "3 Tage";
                    break;
                case Items.wfDispatchTimeMax.Days_4:
                    sRet = "4 Tage";
                    break;
                case Items.wfDispatchTimeMax.Days_5:
                    sRet = "5 Tage";
                    break;
                case Items.wfDispatchTimeMax.Days_10:
                    sRet = "10 Tage";
                    break;
                case Items.wfDispatchTimeMax.Days_15:
                    sRet = "15 Tage";
                    break;
                case Items.wfDispatchTimeMax.Days_20:
                    sRet = "20 Tage";
                    break;
                default:
                    sRet = "unbekannt";
                    break;
            }
            return Dictionary.gsTranslate(oClientInfo, sRet);
        }

        //==============================================================
        public static string gsGetBidActionTypeDesc(ClientInfo oClientInfo, Offer.wfAction oAction)
        //==============================================================
        {
            string sRet;

            // Several actions share a text. Absentee and Bid both give "Gebot", AutoCancel and
            // Cancelled both give "Abgebrochen", and AutoRetraction and Retraction both give
            // "Widerrufen". The display text alone therefore cannot identify the action.
            switch (oAction)
            {
                case Offer.wfAction.Absentee:
                    sRet = "Gebot";
                    break;
                case Offer.wfAction.AutoCancel:
                    sRet = "Abgebrochen";
                    break;
                case Offer.wfAction.AutoRetraction:
                    sRet = "Widerrufen";
                    break;
                case Offer.wfAction.Bid:
                    sRet = "Gebot";
                    break;
                case Offer.wfAction.BuyItNow:
                    sRet = "Sofortkaufen";
                    break;
                case Offer.wfAction.Cancelled:
                    sRet = "Abgebrochen";
                    break;
                case Offer.wfAction.NotUsed:
                    sRet = "Nicht verwendet";
                    break;
                case Offer.wfAction.Purchase:
                    sRet = "Gekauft";
                    break;
                case Offer.wfAction.Retraction:
                    sRet = "Widerrufen";
                    break;
                case Offer.wfAction.Unknown:
                    sRet = "unbekannt";
                    break;
                default:
                    sRet = "unbekannt";
                    break;
            }
            return Dictionary.gsTranslate(oClientInfo, sRet);
        }

        //==============================================================
        public static string gsGetDisputeStateDesc(ClientInfo oClientInfo, Items.wfDisputeState oDisputeState)
        //==============================================================
        {
            string sRet;

            // Many states collapse to the same text, for example the four MutualCommunication and
            // MutualWithdrawal states all give "Beidseitige Einigung". The text is meant for
            // display, not for mapping back.
            switch (oDisputeState)
            {
                case Items.wfDisputeState.BuyerFirstResponseNoPayOption:
                    sRet = "Erinnerung gesendet (7 Tage Frist)";
                    break;
                case Items.wfDisputeState.BuyerFirstResponseNoPayOptionLateResponse:
                    sRet = "Erinnerung gesendet (7 Tage Frist vorbei)";
                    break;
                case Items.wfDisputeState.BuyerFirstResponsePayOption:
                    sRet = "Erinnerung gesendet (7 Tage Frist)";
                    break;
                case Items.wfDisputeState.BuyerFirstResponsePayOptionLateResponse:
                    sRet = "Erinnerung gesendet (7 Tage Frist vorbei)";
                    break;
                case Items.wfDisputeState.ClaimClosed:
                    sRet = "Käufer hat nicht geantwortet";
                    break;
                case Items.wfDisputeState.ClaimDenied:
                    sRet = "Keine Erstattung möglich";
                    break;
                case Items.wfDisputeState.ClaimOpened:
                    sRet = "Antrag wurde einem Bearbeiter zugewiesen";
                    break;
                case Items.wfDisputeState.ClaimPaid:
                    sRet = "Erstattet";
                    break;
                case Items.wfDisputeState.ClaimPaymentPending:
                    sRet = "Erstattung in Bearbeitung";
                    break;
                case Items.wfDisputeState.ClaimPending:
                    sRet = "Erstattung in Bearbeitung";
                    break;
                case Items.wfDisputeState.ClaimResolved:
                    sRet = "Streitfall aufgehoben";
                    break;
                case Items.wfDisputeState.ClaimSubmitted:
                    sRet = "Streitfall gemeldet";
                    break;
                case Items.wfDisputeState.Closed:
                    sRet = "Streitfall geschlossen";
                    break;
                case Items.wfDisputeState.Locked:
                    sRet = "Streitfall geblockt";
                    break;
                case Items.wfDisputeState.MutualAgreementOrBuyerReturningItem:
                    sRet = "Beidseitige Einigung oder Artikel wird zurückgesendet";
                    break;
                case Items.wfDisputeState.MutualCommunicationNoPayOption:
                    sRet = "Beidseitige Einigung";
                    break;
                case Items.wfDisputeState.MutualCommunicationPayOption:
                    sRet = "Beidseitige Einigung";
                    break;
                case Items.wfDisputeState.MutualWithdrawalAgreement:
                    sRet = "Beidseitige Einigung";
                    break;
                case Items.wfDisputeState.MutualWithdrawalAgreementLate:
                    sRet = "Beidseitige Einigung";
                    break;
                case Items.wfDisputeState.NoDocumentation:
                    sRet = "Käufer wurde kontaktiert";
                    break;
                case Items.wfDisputeState.NotAsDescribedMutualCommunication:
                    sRet = "Beidseitige Einigung in Bearbeitung";
                    break;
                case Items.wfDisputeState.NotAsDescribedNoSellerResponse:
                    sRet = "Antwort von Verkäufer notwendig";
                    break;
                case Items.wfDisputeState.NotReceivedMutualCommunication:
                    sRet = "Beidseitige Einigung in Bearbeitung";
                    break;
                case Items.wfDisputeState.NotReceivedNoSellerResponse:
                    sRet = "Antwort von Verkäufer notwendig";
                    break;
                case Items.wfDisputeState.PendingResolve:
                    sRet = "Streitfall ungeklärt";
                    break;
                default:
                    sRet = "unbekannt";
                    break;
            }
            return Dictionary.gsTranslate(oClientInfo, sRet);
        }

        //==============================================================
        public static string gsGetDisputeStatusDesc(ClientInfo oClientInfo, Items.wfDisputeStatus oDisputeStatus)
        //==============================================================
        {
            string sRet;

            // ClosedFVFCreditStrike and ClosedNoFVFCreditStrike share the same text, as do
            // ClaimApproved and ClaimInProcess.
            switch (oDisputeStatus)
            {
                case Items.wfDisputeStatus.ClaimApproved:
                    sRet = "Erstattung in Bearbeitung";
                    break;
                case Items.wfDisputeStatus.ClaimClosed:
                    sRet = "Käufer hat nicht geantwortet";
                    break;
                case Items.wfDisputeStatus.ClaimDenied:
                    sRet = "Keine Erstattung möglich";
                    break;
                case Items.wfDisputeStatus.ClaimInProcess:
                    sRet = "Erstattung in Bearbeitung";
                    break;
                case Items.wfDisputeStatus.ClaimOpened:
                    sRet = "Antrag wurde einem Bearbeiter zugewiesen";
                    break;
                case Items.wfDisputeStatus.ClaimPaid:
                    sRet = "Erstattet";
                    break;
                case Items.wfDisputeStatus.ClaimResolved:
                    sRet = "Streitfall aufgehoben";
                    break;
                case Items.wfDisputeStatus.ClaimSubmitted:
                    sRet = "Streitfall gemeldet";
                    break;
                case Items.wfDisputeStatus.Closed:
                    sRet = "Streitfall geschlossen";
                    break;
                case Items.wfDisputeStatus.ClosedFVFCreditNoStrike:
                    sRet = "Streitfall ohne Strafe geschlossen (Erstattung)";
                    break;
                case Items.wfDisputeStatus.ClosedFVFCreditStrike:
                    sRet = "Streitfall mit Strafe geschlossen (keine Erstattung)";
                    break;
                case Items.wfDisputeStatus.ClosedNoFVFCreditNoStrike:
                    sRet = "Streitfall ohne Strafe geschlossen (keine Erstattung)";
                    break;
                case Items.wfDisputeStatus.ClosedNoFVFCreditStrike:
                    sRet = "Streitfall mit Strafe geschlossen (keine Erstattung)";
                    break;
                case Items.wfDisputeStatus.FVFCreditReversedAfterClosing:
                    sRet = "Streitfall geschlossen (Erstattung aufgehoben)";
                    break;
                case Items.wfDisputeStatus.NoDocumentation:
                    sRet = "Käufer wurde kontaktiert";
                    break;
                case Items.wfDisputeStatus.StrikeAppealedAfterClosing:
                    sRet = "Käufer hat Berufung eingelegt";
                    break;
                case Items.wfDisputeStatus.StrikeAppealedAndFVFCreditReversed:
                    sRet = "Streitfall wurde aufgehoben";
                    break;
                case Items.wfDisputeStatus.WaitingForBuyerResponse:
                    sRet = "Noch keine Antwort von Käufer";
                    break;
                case Items.wfDisputeStatus.WaitingForSellerResponse:
                    sRet = "Antwort von Verkäufer notwendig";
                    break;
                default:
                    sRet = "unbekannt";
                    break;
            }
            return Dictionary.gsTranslate(oClientInfo, sRet);
        }

        //==============================================================
        public static string gsGetPaymentMethodDesc(ClientInfo oClientInfo, BuyerPaymentMethodCodeType oPaymentMethod)
        //==============================================================
        {
            string sRet;

            // AmEx is shown by name, while VisaMC, CreditCard and IntegratedMerchantCreditCard all
            // appear as "Kreditkarte". None shows as "offen", and CashInPerson and CashOnPickup
            // share one text.
            switch (oPaymentMethod)
            {
                case BuyerPaymentMethodCodeType.AmEx:
                    sRet = "American Express";
                    break;
                case BuyerPaymentMethodCodeType.CashInPerson:
                    sRet = "bei Abholung";
                    break;
                case BuyerPaymentMethodCodeType.CashOnPickup:
                    sRet = "bei Abholung";
                    break;
                case BuyerPaymentMethodCodeType.COD:
                    sRet = "Nachnahme";
                    break;
                case BuyerPaymentMethodCodeType.MoneyXferAccepted:
                    sRet = "Überweisung";
                    break;
                case BuyerPaymentMethodCodeType.None:
                    sRet = "offen";
                    break;
                case BuyerPaymentMethodCodeType.Other:
                    sRet = "Andere";
                    break;
                case BuyerPaymentMethodCodeType.PayPal:
                    sRet = "PayPal";
                    break;
                case BuyerPaymentMethodCodeType.VisaMC:
                    sRet = "Kreditkarte";
                    break;
                case BuyerPaymentMethodCodeType.CreditCard:
                    sRet = "Kreditkarte";
                    break;
                case BuyerPaymentMethodCodeType.IntegratedMerchantCreditCard:
                    sRet = "Kreditkarte";
                    break;
                default:
                    sRet = "unbekannt";
                    break;
            }

            return Dictionary.gsTranslate(oClientInfo, sRet);
        }

        //==============================================================
        public static string gsGetFeedbackCommentTypeDesc(ClientInfo oClientInfo, Feedbacks.wfFeedbackCommentType oCommentType)
        //==============================================================
        {
            string sRet;

            // Withdrawn and IndependentlyWithdrawn share "zurückgezogen". None yields an empty
            // string, which is still passed to gsTranslate.
            switch (oCommentType)
            {
                case Feedbacks.wfFeedbackCommentType.IndependentlyWithdrawn:
                    sRet = "zurückgezogen";
                    break;
                case Feedbacks.wfFeedbackCommentType.Negative:
                    sRet = "negativ";
                    break;
                case Feedbacks.wfFeedbackCommentType.Neutral:
                    sRet = "neutral";
                    break;
                case Feedbacks.wfFeedbackCommentType.Positive:
                    sRet = "positiv";
                    break;
                case Feedbacks.wfFeedbackCommentType.Withdrawn:
                    sRet = "zurückgezogen";
                    break;
                case Feedbacks.wfFeedbackCommentType.None:
                    sRet = string.Empty;
                    break;
                default:
                    sRet = "unbekannt";
                    break;
            }

            return Dictionary.gsTranslate(oClientInfo, sRet);
        }

        //==============================================================
        public static string gsGetShippingCarrierDesc(ClientInfo oClientInfo, SendTrackingNumber.wfShippingCarrierCodeType oCommentType)
        //==============================================================
        {
            string sRet;

            // Carrier brand names pass through unchanged except SwissPost and the two EXPRESS
            // variants, which gain spaces. Other becomes "Sonstige".
            switch (oCommentType)
            {
                case SendTrackingNumber.wfShippingCarrierCodeType.DHL:
                    sRet = "DHL";
                    break;
                case SendTrackingNumber.wfShippingCarrierCodeType.DHLEXPRESS:
                    sRet = "DHL Express";
                    break;
                case SendTrackingNumber.wfShippingCarrierCodeType.UPS:
                    sRet = "UPS";
                    break;
                case SendTrackingNumber.wfShippingCarrierCodeType.DPD:
                    sRet = "DPD";
                    break;
                case SendTrackingNumber.wfShippingCarrierCodeType.FedEx:
                    sRet = "FedEx";
                    break;
                case SendTrackingNumber.wfShippingCarrierCodeType.GLS:
                    sRet = "GLS";
                    break;
                case SendTrackingNumber.wfShippingCarrierCodeType.Hermes:
                    sRet = "Hermes";
                    break;
                case SendTrackingNumber.wfShippingCarrierCodeType.SwissPost:
                    sRet = "Swiss Post";
                    break;
                case SendTrackingNumber.wfShippingCarrierCodeType.TNT:
                    sRet = "TNT";
                    break;
                case SendTrackingNumber.wfShippingCarrierCodeType.TNTEXPRESS:
                    sRet = "TNT Express";
                    break;
                case SendTrackingNumber.wfShippingCarrierCodeType.USPS:
                    sRet = "USPS";
                    break;
                case SendTrackingNumber.wfShippingCarrierCodeType.Other:
                    sRet = "Sonstige";
                    break;
                default:
                    sRet = "unbekannt";
                    break;
            }

            return Dictionary.gsTranslate(oClientInfo, sRet);
        }

        //==============================================================
        public static string gsGetAlertResolutionStatusDesc(ClientInfo oClientInfo, MyAlert.wfResolutionStatus oResolutionStatus)
        //==============================================================
        {
            string sRet;

            // The three resolution states map to "automatisch erledigt", "erledigt von Benutzer"
            // and "offen".
            switch (oResolutionStatus)
            {
                case MyAlert.wfResolutionStatus.ResolvedByAutoResolution:
                    sRet = "automatisch erledigt";
                    break;
                case MyAlert.wfResolutionStatus.ResolvedByUser:
                    sRet = "erledigt von Benutzer";
                    break;
                case MyAlert.wfResolutionStatus.Unresolved:
                    sRet = "offen";
                    break;
                default:
                    sRet = "unbekannt";
                    break;
            }

            return Dictionary.gsTranslate(oClientInfo, sRet);
        }



        //==============================================================
        public static DynamicObject goGetebayProperties(ClientInfo oClientInfo)
        //==============================================================
        {
            // Collects every eBay setting into one DynamicObject. It then adds the working
            // endpoint URL and credentials for the chosen mode under fixed keys.
            DynamicObject oRet = new DynamicObject();

            // Every tdGeneralProperties row whose name starts with "ebay" is loaded through the
            // cached reader, with no DivisionNr or FiscalYear filter. The name is read as text,
            // and the value is stored as its raw field Value.
            FastRecordset frs = DataMethods.gfrsGetFastRecordsetDirectCache(oClientInfo, "SELECT PropertyName,PropertyValue FROM tdGeneralProperties WHERE PropertyName LIKE " + "ebay%".gsStr2Sql());
            while (!frs.EOF)
            {
                oRet.set_Prop(frs.get_Fields(0).sValue, frs.get_Fields(1).Value);
                frs.MoveNext();
            }
            frs.Close();

           
            // The token, the OAuth access token and the invoice message are held in the memo table
            // and read from there through the cache. Each replaces any regular property of the
            // same name loaded above.
            oRet.set_Prop("ebayToken", DataMethods.gsGetDBValueCache(oClientInfo, "PropertyMemo", "tdGeneralPropertiesMemo", "PropertyName=" + "ebayToken".gsStr2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData));
            oRet.set_Prop("ebayOAuthAccessToken", DataMethods.gsGetDBValueCache(oClientInfo, "PropertyMemo", "tdGeneralPropertiesMemo", "PropertyName=" + "ebayOAuthAccessToken".gsStr2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData));
            oRet.set_Prop("ebayInvoiceMessage", DataMethods.gsGetDBValueCache(oClientInfo, "PropertyMemo", "tdGeneralPropertiesMemo", "PropertyName=" + "ebayInvoiceMessage".gsStr2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData));
            
            // The version numbers come from tsSettings under "ebay"-prefixed keys. They are
            // exposed under the unprefixed names CategoryVersion, AttributeVersion and
            // AttributeXSLVersion.
            oRet.set_Prop("CategoryVersion", DataMethods.gsGetDBValueCache(oClientInfo, "SettingValue", "tsSettings", "Setting=" + "ebayCategoryVersion".gsStr2Sql(), string.Empty, PublicEnums.wfEnumDataSources.wfDataSourceData));
            oRet.set_Prop("AttributeVersion", DataMethods.gsGetDBValueCache(oClientInfo, "SettingValue", "tsSettings", "Setting=" + "ebayAttributeVersion".gsStr2Sql(), string.Empty, PublicEnums.wfEnumDataSources.wfDataSourceData));
            oRet.set_Prop("AttributeXSLVersion", DataMethods.gsGetDBValueCache(oClientInfo, "SettingValue", "tsSettings", "Setting=" + "ebayAttributesXSLVersion".gsStr2Sql(), string.Empty, PublicEnums.wfEnumDataSources.wfDataSourceData));

            // An ebayEndPoint of "Sandbox", or one that is missing or empty, selects the sandbox.
            // Any other value selects production.
            if (oRet.get_sProp("ebayEndPoint", "") == "Sandbox" || string.IsNullOrEmpty(oRet.get_sProp("ebayEndPoint", "")))
            {
                // The mode-specific credentials with the _Dev suffix are copied to the plain keys
                // ebayAppId, ebayDevId and ebayCertId, so callers read the same keys in either
                // mode. ebayType records the chosen mode.
                oRet.set_Prop("ebayEndPointUrl", "https://api.sandbox.ebay.com/wsapi");
                oRet.set_Prop("ebayAppId", oRet.get_sProp("ebayAppId_Dev", ""));
                oRet.set_Prop("ebayDevId", oRet.get_sProp("ebayDevId_Dev", ""));
                oRet.set_Prop("ebayCertId", oRet.get_sProp("ebayCertId_Dev", ""));
                oRet.set_Prop("ebayType", "Sandbox");
            }
            else
            {
                // In production the _Prd credentials are copied to the same plain keys, and the
                // production API URL is set.
                oRet.set_Prop("ebayEndPointUrl", "https://api.ebay.com/wsapi");
                oRet.set_Prop("ebayAppId", oRet.get_sProp("ebayAppId_Prd", ""));
                oRet.set_Prop("ebayDevId", oRet.get_sProp("ebayDevId_Prd", ""));
                oRet.set_Prop("ebayCertId", oRet.get_sProp("ebayCertId_Prd", ""));
                oRet.set_Prop("ebayType", "Production");
            }

            return oRet;

        }

        //==============================================================
        public static string gsGetebayOAuthToken(ClientInfo oClientInfo)
        //==============================================================
        {
            // Service.goGetOAuthAccessToken runs first. The token is then read with the uncached
            // gsGetDBValue rather than the cached variant, so any value that call stored in the
            // memo table is what gets returned.
            Service.goGetOAuthAccessToken(oClientInfo);

            return DataMethods.gsGetDBValue(oClientInfo, "PropertyMemo", "tdGeneralPropertiesMemo", "PropertyName=" + "ebayOAuthAccessToken".gsStr2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        //==============================================================
        public static string gsGetebayToken(ClientInfo oClientInfo)
        //==============================================================
        {
            // Reads the stored token directly from the memo table without the cache and without
            // any service call.
            return DataMethods.gsGetDBValue(oClientInfo, "PropertyMemo", "tdGeneralPropertiesMemo", "PropertyName=" + "ebayToken".gsStr2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        //==============================================================
        public static int glGetCurrentSiteId(ClientInfo oClientInfo)
        //==============================================================
        {
            // The site is stored as text for DivisionNr 0 and FiscalYear 0 and converted with
            // glCInt. When the property is missing, the default "-1" gives -1, which the site
            // switches here treat as US.
            return DataMethods.gsGetDBValueCache(oClientInfo, "PropertyValue", "tdGeneralProperties", "DivisionNr=0 AND FiscalYear=0 AND PropertyName=" + "ebaySiteId".gsStr2Sql(), "-1", PublicEnums.wfEnumDataSources.wfDataSourceData).glCInt();
        }

        //==============================================================
        internal static string msGetXmlElement(string sName, string sValue)
        //==============================================================
        {
            // The value is XML-encoded but the element name is not, so sName must already be a
            // valid element name.
            return "<" + sName + ">" + XmlFunctions.gsXMLEncode(sValue) + "</" + sName + ">";
        }

        //==============================================================
        internal static string msGetCDataXmlElement(string sName, string sValue)
        //==============================================================
        {
            // The value is placed raw inside CDATA, so it must not contain the sequence "]]>".
            return "<" + sName + "><![CDATA[" + sValue + "]]></" + sName + ">";
        }


        //==============================================================
        internal static Boolean mbGetXmlText(XmlNode oNode, string sNodeName)
        //==============================================================
        {
            // Only this helper accepts a null node. It returns false when the node or the child is
            // missing, and otherwise gives the child's text converted by gbCBool.
            if (oNode == null) return false;
            if (oNode.selectSingleNode(sNodeName) != null)
                return DataTypeFunctions.gbCBool(oNode.selectSingleNode(sNodeName).text);
            return false;
        }


        //==============================================================
        internal static string msGetXmlText(XmlNode oNode, string sNodeName)
        //==============================================================
        {
            // oNode must not be null here. A missing child gives an empty string.
            if (oNode.selectSingleNode(sNodeName) != null)
                return oNode.selectSingleNode(sNodeName).text;
            return string.Empty;
        }

        //==============================================================
        internal static int mlGetXmlText(XmlNode oNode, string sNodeName)
        //==============================================================
        {
            // A missing child gives 0. Otherwise the child's text is converted with glCInt.
            if (oNode.selectSingleNode(sNodeName) != null)
                return DataTypeFunctions.glCInt(oNode.selectSingleNode(sNodeName).text);
            return 0;
        }

        //==============================================================
        internal static decimal mcGetXmlText(XmlNode oNode, string sNodeName)
        //==============================================================
        {
            // A missing child gives 0. Otherwise the child's text is converted to decimal with
            // gcCCur.
            if (oNode.selectSingleNode(sNodeName) != null)
                return DataTypeFunctions.gcCCur(oNode.selectSingleNode(sNodeName).text);
            return 0;
        }

        //==============================================================
        internal static Boolean mbSortStringNumberArray(ref string[] asValues)
        //==============================================================
        {
            // Both work buffers have the input's length (Length - 1 + 1), so each can hold every
            // value if all fall into one group. Unused slots stay 0 or null.
            int[] alValues = new int[asValues.Length - 1 + 1];
            string[] asSortValues = new string[asValues.Length - 1 + 1];
            int lC = 1;
            int lS = 1;
            foreach (string sValue in asValues)
            {
                // Only values that convert to a positive integer join the number group. "0",
                // negative numbers and text go to the string group.
                if (sValue.glCInt() > 0)
                {
                    alValues[lC - 1] = sValue.glCInt();
                    lC = lC + 1;
                }
                else
                {
                    asSortValues[lS - 1] = sValue;
                    lS = lS + 1;
                }
            }

            // The two groups are sorted separately, so numbers keep numeric order instead of text
            // order: 2 before 10.
            BasicFunctions.gbOrderIntegerArray(alValues);
            BasicFunctions.gbOrderStringArray(asSortValues);


            lC = 1;
            lS = 1;
            // Since only positive numbers were stored, every 0 in alValues is an unused slot, and
            // skipping zeros drops exactly those.
            foreach (int lValue in alValues)
            {
                if (lValue != 0)
                {
                    asValues[lC - 1] = lValue.gsCStr();
                    lC = lC + 1;
                }
            }
            foreach (string sValue in asSortValues)
            {
                if (!string.IsNullOrEmpty(sValue))
                {
                    // Strings are written after the numbers. lC-1 is the first slot after the last
                    // number and lS-1 counts the strings placed so far. For ["10","a","2"], the
                    // two numbers fill slots 0 and 1 in sorted order and "a" lands in slot 2.
                    asValues[lC - 1 + (lS - 1)] = sValue;
                    lS = lS + 1;
                }
            }
            // The method reports success unconditionally. The sorted values are returned through
            // the ref array.
            return true;
        }


        //==============================================================
        internal static string msGetErrorLanguage(ClientInfo oClientInfo)
        //==============================================================
        {
            string sRet = string.Empty;

            // Turns the configured site into the locale code for API error messages, such as 77 to
            // "de_DE" and 3 to "en_GB". Sites without a case, like 212, 216, 218, 100 and the
            // unset -1, fall to "en_US".
            int lSiteId = glGetCurrentSiteId(oClientInfo);
            switch (lSiteId)
            {
                case 16:
                    sRet = "de_AT";
                    break;
                case 193:
                    sRet = "de_CH";
                    break;
                case 77:
                    sRet = "de_DE";
                    break;
                case 15:
                    sRet = "en_AU";
                    break;
                case 2:
                    sRet = "en_CA";
                    break;
                case 205:
                    sRet = "en_IE";
                    break;
                case 3:
                    sRet = "en_GB";
                    break;
                case 0:
                    sRet = "en_US";
                    break;
                case 186:
                    sRet = "es_ES";
                    break;
                case 23:
                    sRet = "fr_BE";
                    break;
                case 210:
                    sRet = "fr_CA";
                    break;
                case 71:
                    sRet = "fr_FR";
                    break;
                case 101:
                    sRet = "it_IT";
                    break;
                case 123:
                    sRet = "nl_BE";
                    break;
                case 146:
                    sRet = "nl_NL";
                    break;
                case 203:
                    sRet = "en_IN";
                    break;
                default:
                    sRet = "en_US";
                    break;
            }
            return sRet;
        }


        //==============================================================
        public static int glUpdateShippingAddress(ClientInfo oClientInfo, int lMainAddressID, Address oShippingAddress)
        //==============================================================
        {
            try
            {
                // The local address is matched by the eBay address ID. A result of 0 means no such
                // address exists yet.
                int lCheckAddressId = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdAddresses", "ebayAddressID=" + oShippingAddress.sAddressID.gsStr2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lCheckAddressId == 0)
                {
                    // A new address is created with no e-mail, names or VAT ID. Name1 is therefore
                    // the company or, without one, the eBay name. The empty template country
                    // leaves the country-based template lookups in mlCreateAddress without a
                    // match.
                    lCheckAddressId = mlCreateAddress(oClientInfo, oShippingAddress, string.Empty);
                    if (lCheckAddressId == 0) return 0;
                }
                else
                {

                    string sName1 = string.Empty;
                    string sName2 = string.Empty;
                    // With a company, Name1 is the company and Name2 the person. Without one,
                    // Name1 is the person and Name2 stays empty.
                    if (!string.IsNullOrEmpty(oShippingAddress.sCompany))
                    {
                        sName1 = oShippingAddress.sCompany;
                        sName2 = oShippingAddress.sName;
                    }
                    else sName1 = oShippingAddress.sName;
                    string sMatchcode = sName1;
                    if (!string.IsNullOrEmpty(sName2)) sMatchcode = sMatchcode + ", " + sName2;
                    // The matchcode is "Name1, Name2" capped by Left(49). Company "C" with name
                    // "N" gives "C, N".
                    sMatchcode = sMatchcode.Left(49);

                    string sOldName1 = string.Empty;
                    string sOldCity = string.Empty;
                    FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "Name1,City,Matchcode", "tdAddresses", "AddressID = " + lCheckAddressId, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sOldName1 = frs[0].sValue;
                    sOldCity = frs[1].sValue;
                    // If the city is unchanged and the stored Name1 still equals the incoming name
                    // or company, the stored matchcode is kept. A matchcode already in place is
                    // then not overwritten by the generated one.
                    if (sOldCity == oShippingAddress.sCity && (sOldName1 == oShippingAddress.sName || sOldName1 == oShippingAddress.sCompany))
                        sMatchcode = frs[2].sValue;
                    frs.Close();

                    // The placeholders $01 to $11 are filled by text replacement. Strings go
                    // through gsStr2Sql, and ChangeDate and ChangeUser record when and by whom the
                    // address was changed.
                    string sSql = "UPDATE tdAddresses SET Matchcode=$08,Name1=$01,Name2=$02,Street=$03,Street2=$04,PostalCode=$05,City=$06,Country=$07,ChangeDate=$09,ChangeUser=$10 WHERE AddressID=$11";
                    sSql = sSql.Replace("$01", sName1.gsStr2Sql(), true);
                    sSql = sSql.Replace("$02", sName2.gsStr2Sql(), true);
                    sSql = sSql.Replace("$03", oShippingAddress.sStreet.gsStr2Sql(), true);
                    sSql = sSql.Replace("$04", oShippingAddress.sStreet2.gsStr2Sql(), true);
                    sSql = sSql.Replace("$05", oShippingAddress.sPostalCode.gsStr2Sql(), true);
                    sSql = sSql.Replace("$06", oShippingAddress.sCity.gsStr2Sql(), true);
                    sSql = sSql.Replace("$07", oShippingAddress.sCountryName.gsStr2Sql(), true);
                    sSql = sSql.Replace("$08", sMatchcode.gsStr2Sql(), true);
                    sSql = sSql.Replace("$09", DateTime.Now.gsDateTime2Sql(), true);
                    sSql = sSql.Replace("$10", oClientInfo.oClientProperties.sCurrentUser.gsStr2Sql(), true);
                    sSql = sSql.Replace("$11", lCheckAddressId, true);

                    // The update must touch exactly one row. Any other count returns 0 and skips
                    // the delivery-address link.
                    int lRowCount = DataMethods2.glDBExecute(oClientInfo, sSql);

                    if (lRowCount != 1) return 0;
                }

                // The shipping address is linked to the main address only once. An existing pair
                // in tdDeliveryAddresses is left as it is.
                if (!DataMethods.gbDBExists(oClientInfo, "AddressID", "tdDeliveryAddresses", "AddressID=" + lMainAddressID + " AND DeliveryAddressID=" + lCheckAddressId, PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    // The link is stored with LinkType 0.
                    string sSql = "INSERT tdDeliveryAddresses(AddressID,DeliveryAddressID,LinkType)VALUES($01,$02,0)";
                    sSql = sSql.Replace("$01", lMainAddressID, true);
                    sSql = sSql.Replace("$02", lCheckAddressId, true);
                    int lRowCount = DataMethods2.glDBExecute(oClientInfo, sSql);
                    if (lRowCount != 1) return 0;
                }

                // The caller gets the found or created address ID, whether or not the link already
                // existed.
                return lCheckAddressId;
            }
            catch (Exception ex)
            {
                // Any exception is logged as a system event and reported as 0 rather than
                // rethrown.
                oClientInfo.LogSysEvent(ex.Message);
                return 0;
            }
        }

        //==============================================================
        internal static Boolean mbUpdateAddress(ClientInfo oClientInfo, int lAddressID, Address oAddress, string sEMail, string sFirstName, string sLastName, string sEbayUserName = "")
        //==============================================================
        {
            try
            {
                string sName1 = string.Empty;
                string sName2 = string.Empty;
                int isPrivateAddress = 0;
                // When eBayAdressUsername is set, the buyer's first and last names are never used
                // for Name1 and Name2. The eBay address name is used instead.
                bool bebayAddressUser = GeneralProperties.gbGetGeneralProperty(oClientInfo, "eBayAdressUsername", false, 0, 0);
                // Name1 and Name2 follow three cases. With a company, they are the company and the
                // eBay name. With a last name and eBayAdressUsername off, they are the last and
                // first name. Otherwise Name1 is the eBay name alone.
                if (!string.IsNullOrEmpty(oAddress.sCompany))
                {
                    sName1 = oAddress.sCompany;
                    sName2 = oAddress.sName;                    
                }
                else if(string.IsNullOrEmpty(oAddress.sCompany) && sLastName.bIsNotNullOrEmpty() && !bebayAddressUser)
                {
                    sName1 = sLastName;
                    sName2 = sFirstName;                    
                }
                else
                {
                    sName1 = oAddress.sName;                    
                }
                // The matchcode is built as "Name1, Name2", or Name1 alone when Name2 is empty,
                // and capped by Left(49).
                string sMatchcode = sName1;
                if (!string.IsNullOrEmpty(sName2)) sMatchcode = sMatchcode + ", " + sName2;
                sMatchcode = sMatchcode.Left(49);

                string sOldName1 = string.Empty;
                string sOldCity = string.Empty;
                FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "Name1,City,Matchcode", "tdAddresses", "AddressID = " + lAddressID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                sOldName1 = frs[0].sValue;
                sOldCity = frs[1].sValue;
                // The stored matchcode survives when the city and the stored Name1 still match the
                // eBay data. Here Name1 is compared with the eBay name or company, not with the
                // first or last name.
                if (sOldCity == oAddress.sCity && (sOldName1 == oAddress.sName || sOldName1 == oAddress.sCompany))
                    sMatchcode = frs[2].sValue;
                frs.Close();

                // This update uses query parameters, unlike the placeholder replacement in
                // glUpdateShippingAddress.
                QueryParams oQP = new QueryParams();
                string sSql = "UPDATE tdAddresses SET Name1=@Name1,Name2=@Name2,Street=@Street1,Street2=@Street2,Matchcode=@Matchcode,PostalCode=@PostalCode,City=@City,Country=@Country,PhoneNr=@PhoneNr,ChangeDate=@ChangeDate,ChangeUser=@ChangeUser,eBayAddressID=@eBayAddressID,IsPrivateAddress=@IsPrivateAddress ";
                // Name1 and Name2 are capped by Left(49).
                oQP.AddParamString("Name1", sName1.Left(49));
                oQP.AddParamString("Name2", sName2.Left(49));
                // A street of up to 50 characters is stored as given, together with Street2. A
                // longer one is split: Left(49) goes to Street and a Mid slice of the remainder to
                // Street2, replacing the eBay Street2.
                if (!(oAddress.sStreet.ToString().Length > 50))
                {
                    oQP.AddParamString("Street1", oAddress.sStreet);
                    oQP.AddParamString("Street2", oAddress.sStreet2);
                }
                else
                {
                    oQP.AddParamString("Street1", oAddress.sStreet.Left(49));
                    oQP.AddParamString("Street2", oAddress.sStreet.Mid(51, 49));
                }
                oQP.AddParamString("Matchcode", sMatchcode);
                oQP.AddParamString("PostalCode", oAddress.sPostalCode);
                oQP.AddParamString("City", oAddress.sCity);
                // The country is stored as the CountryCodeType member name of the address's
                // country code.
                oQP.AddParamString("Country", Enum.GetName(typeof(CountryCodeType), oAddress.lCountry));
                oQP.AddParamString("PhoneNr", oAddress.sPhoneNr);
                oQP.AddParamDateTime("ChangeDate", DateTime.Now);
                oQP.AddParamString("ChangeUser", oClientInfo.oClientProperties.sCurrentUser);
                oQP.AddParamString("eBayAddressID", oAddress.sAddressID);
                // IsPrivateAddress is written as 0 in every case here, unlike mlCreateAddress.
                oQP.AddParamInt("IsPrivateAddress", isPrivateAddress);

                // EMail is added to the SET list only when one is given, so an empty value never
                // clears a stored address.
                if (!string.IsNullOrEmpty(sEMail))
                {
                    sSql += ",EMail=@EMail";
                    oQP.AddParamString("EMail", sEMail);
                }              
                // The WHERE clause is appended last because the optional EMail assignment must
                // come before it.
                sSql += " WHERE AddressID = @AddressID";                
                oQP.AddParamInt("AddressID", lAddressID);
                int lRowCount = DataMethods2.glDBExecutePQ(oClientInfo, sSql, oQP);
                // Success requires exactly one updated row.
                if (lRowCount != 1)
                {                  
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                // Exceptions are logged and turned into false.
                oClientInfo.LogSysEvent(ex.Message);
                return false;
            }
        }


        //==============================================================
        internal static int mlCreateAddress(ClientInfo oClientInfo, Address oAddress, string sEMail, string sFirstName = "", string sLastName = "")
        //==============================================================
        {
            // Forwards with an empty VAT ID and an empty template country. The country-based
            // template lookups then look for CountryID ''.
            return mlCreateAddress(oClientInfo, oAddress, sEMail, sFirstName, sLastName, "", "");
        }
        /// <summary>
        /// Creates an address row and returns its new AddressID, or 0 when the insert fails or
        /// throws. It copies default fields from the address of a template customer chosen by a
        /// fallback chain, and applies the same name and matchcode rules as mbUpdateAddress.
        /// </summary>
        internal static int mlCreateAddress(ClientInfo oClientInfo, Address oAddress, string sEMail, string sFirstName, string sLastName, string sVATID, string sTemplateCountryID)
        //==============================================================
        {
            try
            {
                int lTemplateCustomerID = 0;
                string sAccessFlag = "";
                string sAdressSource = "";
                string sMarketingAttribute = "";
                // The address group configured in ebayAddressGroup takes precedence. The
                // template's group is used only when that property is empty.
                string sAddressGroup = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "FiscalYear=0 AND DivisionNr=0 AND PropertyName=" + "ebayAddressGroup".gsStr2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                int lAddrRepID = 0;
                int isPrivateAddress = 0;
                // With a VAT ID the country's DefaultCustomerEbayVATID is used, otherwise its
                // DefaultCustomerEbay. sTemplateCountryID is a CountryCodeType name as passed by
                // glGetCustomerID.
                if (sVATID.bIsNotNullOrEmpty())
                {
                    lTemplateCustomerID = DataMethods.glGetDBValue(oClientInfo, "DefaultCustomerEbayVATID", "tdCountries", "CountryID=" + sTemplateCountryID.gsStr2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                else
                {
                    lTemplateCustomerID = DataMethods.glGetDBValue(oClientInfo, "DefaultCustomerEbay", "tdCountries", "CountryID=" + sTemplateCountryID.gsStr2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                    // The first non-zero result wins, in this order: the country's eBay template,
                    // ebayPriceCustomerID, the division's template customer, the country's
                    // DefaultCustomer, the DefaultCustomer of the country's group, and finally
                    // Template_WebShopCustomer.
                    if (lTemplateCustomerID == 0) lTemplateCustomerID = GeneralProperties.glGetGeneralProperty(oClientInfo, "ebayPriceCustomerID", null, 0, 0);
                if (lTemplateCustomerID == 0) lTemplateCustomerID = DataMethods.glGetDBValue(oClientInfo, "DivisionTemplateCustomer", "tdDivisions", "DivisionID=" + oClientInfo.oClientProperties.lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lTemplateCustomerID == 0) lTemplateCustomerID = DataMethods.glGetDBValue(oClientInfo, "DefaultCustomer", "tdCountries", "CountryID=" + sTemplateCountryID.gsStr2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lTemplateCustomerID == 0) lTemplateCustomerID = DataMethods.glGetDBValue(oClientInfo, "cg.DefaultCustomer", "tdCountryGroups cg INNER JOIN tdCountries c ON c.CountryGroup=cg.CountryGroupName", "c.CountryID=" + sTemplateCountryID.gsStr2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lTemplateCustomerID == 0) lTemplateCustomerID = GeneralProperties.glGetGeneralProperty(oClientInfo, "Template_WebShopCustomer", 0, 0, 0);

                // Without any template customer the copied fields stay empty or 0, and the address
                // is still created.
                if (lTemplateCustomerID > 0)
                {
                    // AccessFlag, AdressSource, MarketingAttribute, AddressGroup and
                    // AddrRepresentativeID are taken from the template customer's address.
                    Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "a.AccessFlag,a.AdressSource,a.MarketingAttribute,a.AddressGroup,a.AddrRepresentativeID", " tdcustomers AS c INNER JOIN tdAddresses AS a ON c.AddressID = a.AddressID", "CustomerID=" + lTemplateCustomerID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sAccessFlag = rs["AccessFlag"].sValue;
                    sAdressSource = rs["AdressSource"].sValue;
                    sMarketingAttribute = rs["MarketingAttribute"].sValue;
                    if (sAddressGroup.bIsNullOrEmpty())
                    {
                        sAddressGroup = rs["AddressGroup"].sValue;
                    }
                    lAddrRepID = rs["AddrRepresentativeID"].lValue;
                }

                // The new ID and address number are drawn before the insert. The number comes from
                // the Template_WebshopAddressNumber pattern, default "*", formatted by
                // gsFormatBaseNumberNew for "Addresses".
                int lNextID = RecordID.glGetNextRecordID(oClientInfo, "tdAddresses");
                string sAddrNumber = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Template_WebshopAddressNumber", "*", 0, 0);
                sAddrNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, sAddrNumber, "Addresses");

                bool bebayAddressUser = GeneralProperties.gbGetGeneralProperty(oClientInfo, "eBayAdressUsername", false, 0, 0);

                // The 22 placeholders $01 to $22 are filled in the steps below by text
                // replacement.
                string sSql = "INSERT tdAddresses(AddressID,AddressNumber,Matchcode,Name1,Name2,Street,Street2,Postalcode,City,Country,PhoneNr,EMail,CreationDate,CreationUser,Language,AddressGroup,ebayAddressID,IsPrivateAddress,AccessFlag,AdressSource,MarketingAttribute,AddrRepresentativeID)VALUES($01,$02,$03,$04,$05,$06,$07,$08,$09,$10,$11,$12,$13,$14,$15,$16,$17,$18,$19,$20,$21,$22)";
                sSql = sSql.Replace("$01", lNextID, true);
                sSql = sSql.Replace("$02", sAddrNumber.gsStr2Sql(), true);

                string sName1 = string.Empty;
                string sName2 = string.Empty;
                if (!string.IsNullOrEmpty(oAddress.sCompany))
                {
                    sName1 = oAddress.sCompany;
                    sName2 = oAddress.sName;
                }
                else if (string.IsNullOrEmpty(oAddress.sCompany) && sLastName.bIsNotNullOrEmpty() && !bebayAddressUser && sVATID.bIsNullOrEmpty())
                {
                    sName1 = sLastName;
                    sName2 = sFirstName;
                    isPrivateAddress = -1;
                }
                else
                {
                    sName1 = oAddress.sName;
                }
                string sMatchCode = sName1;
                if (!string.IsNullOrEmpty(sName2)) sMatchCode = sMatchCode + ", " + sName2;
                // The matchcode is built as "Name1, Name2", or Name1 alone, and capped by
                // Left(49), the same rule as in the update paths.
                sMatchCode = sMatchCode.Left(49);

                sSql = sSql.Replace("$03", sMatchCode.gsStr2Sql(), true);
                sSql = sSql.Replace("$04", sName1.Left(49).gsStr2Sql(), true);
                sSql = sSql.Replace("$05", sName2.Left(49).gsStr2Sql(), true);

                // Streets up to 50 characters are kept, with Street2 capped by Left(49). Longer
                // streets are split into a Left(49) part and a Mid slice of the rest, and the eBay
                // Street2 is dropped.
                if (!(oAddress.sStreet.ToString().Length > 50))
                {
                    sSql = sSql.Replace("$06", oAddress.sStreet.gsStr2Sql(), true);
                    sSql = sSql.Replace("$07", oAddress.sStreet2.Left(49).gsStr2Sql(), true);
                }
                else
                {
                    sSql = sSql.Replace("$06", oAddress.sStreet.Left(49).gsStr2Sql(), true);
                    sSql = sSql.Replace("$07", oAddress.sStreet.Mid(51, 49).gsStr2Sql(), true);
                }

                sSql = sSql.Replace("$08", oAddress.sPostalCode.gsStr2Sql(), true);
                sSql = sSql.Replace("$09", oAddress.sCity.gsStr2Sql(), true);
                // The country is stored as the CountryCodeType member name, as in mbUpdateAddress.
                sSql = sSql.Replace("$10", Enum.GetName(typeof(CountryCodeType), oAddress.lCountry).gsStr2Sql(), true);
                sSql = sSql.Replace("$11", oAddress.sPhoneNr.gsStr2Sql(), true);

                // An empty e-mail is written as SQL NULL rather than as an empty string.
                if (!string.IsNullOrEmpty(sEMail))
                {
                    sSql = sSql.Replace("$12", sEMail.gsStr2Sql(), true);
                }
                else {
                    sSql = sSql.Replace("$12", "NULL", true);
                }

                sSql = sSql.Replace("$13", DateTime.Now.gsDateTime2Sql(), true);
                sSql = sSql.Replace("$14", oClientInfo.oClientProperties.sCurrentUser.gsStr2Sql(), true);
                // Language is always inserted as NULL.
                sSql = sSql.Replace("$15", "NULL", true);
                sSql = sSql.Replace("$16", sAddressGroup.gsStr2Sql(), true);
                sSql = sSql.Replace("$17", oAddress.sAddressID.gsStr2Sql(), true);
                sSql = sSql.Replace("$18", isPrivateAddress, true);
                sSql = sSql.Replace("$19", sAccessFlag.gsStr2Sql(), true);
                sSql = sSql.Replace("$20", sAdressSource.gsStr2Sql(), true);
                sSql = sSql.Replace("$21", sMarketingAttribute.gsStr2Sql(), true);
                sSql = sSql.Replace("$22", lAddrRepID, true);

                // Exactly one inserted row counts as success. Otherwise 0 is returned and the
                // drawn ID stays unused.
                int lRowCount = DataMethods2.glDBExecute(oClientInfo, sSql);
                if (lRowCount != 1) return 0;

                return lNextID;
            }
            catch (Exception ex)
            {
                // Exceptions are logged and reported as 0, never rethrown.
                oClientInfo.LogSysEvent(ex.Message);
                return 0;
            }
        }


        //==============================================================
        internal static int mlCreateCustomerFromTemplate(ClientInfo oClientInfo, int lAddressID, string sTemplateCountryID, string sVATID = "")
        //==============================================================
        {
            // Forwards with an empty eBay user name, so MatchcodeAdd is not filled.
            return mlCreateCustomerFromTemplate(oClientInfo, lAddressID, sTemplateCountryID, "", sVATID);
        }
        /// <summary>
        /// Creates a customer as a copy of the template customer's row, pointed at lAddressID, and
        /// returns the new CustomerID. It then copies the template address's attribute values onto
        /// the new address. It returns 0 on any failure.
        /// </summary>
        internal static int mlCreateCustomerFromTemplate(ClientInfo oClientInfo, int lAddressID, string sTemplateCountryID, string sEbayUserName, string sVATID = "")
        //==============================================================
        {
            int lNewCustomerID = 0;
            int lTemplateAdressID = 0;
            Recordset rs = null;
            FastString oSb = new FastString();
            string sAddrTemplateAdressID = "";
            try
            {
                int lTemplateCustomerID;
                // The template customer is chosen by the same fallback chain as in
                // mlCreateAddress. The two must stay in step so that the address defaults and the
                // customer come from the same template.
                if (sVATID.bIsNotNullOrEmpty())
                {
                    lTemplateCustomerID = DataMethods.glGetDBValue(oClientInfo, "DefaultCustomerEbayVATID", "tdCountries", "CountryID=" + sTemplateCountryID.gsStr2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                else
                {
                    lTemplateCustomerID = DataMethods.glGetDBValue(oClientInfo, "DefaultCustomerEbay", "tdCountries", "CountryID=" + sTemplateCountryID.gsStr2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                if (lTemplateCustomerID == 0) lTemplateCustomerID = GeneralProperties.glGetGeneralProperty(oClientInfo, "ebayPriceCustomerID", null, 0, 0);
                if (lTemplateCustomerID == 0) lTemplateCustomerID = DataMethods.glGetDBValue(oClientInfo, "DivisionTemplateCustomer", "tdDivisions", "DivisionID=" + oClientInfo.oClientProperties.lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lTemplateCustomerID == 0) lTemplateCustomerID = DataMethods.glGetDBValue(oClientInfo, "DefaultCustomer", "tdCountries", "CountryID=" + sTemplateCountryID.gsStr2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lTemplateCustomerID == 0) lTemplateCustomerID = DataMethods.glGetDBValue(oClientInfo, "cg.DefaultCustomer", "tdCountryGroups cg INNER JOIN tdCountries c ON c.CountryGroup=cg.CountryGroupName", "c.CountryID=" + sTemplateCountryID.gsStr2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lTemplateCustomerID == 0) lTemplateCustomerID = GeneralProperties.glGetGeneralProperty(oClientInfo, "Template_WebShopCustomer", 0, 0, 0);

                // The exceptions thrown here are caught below. They are logged and the method
                // returns 0.
                if (lTemplateCustomerID == 0) throw new Exception("Es existiert kein Vorlagekunde!");

                // All columns of the template row are loaded, so the new customer inherits every
                // field not overwritten below.
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCustomers", "CustomerID=" + lTemplateCustomerID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (rs.EOF) throw new Exception("Der Vorlagekunde konnte nicht ermittelt werden!");

                // The new ID replaces the template's CustomerID in the loaded row before the
                // insert is generated.
                lNewCustomerID = RecordID.glGetNextRecordID(oClientInfo, "tdCustomers");
                rs.get_Fields("CustomerID").Value = lNewCustomerID;

                // The customer number comes from the Template_WebshopCustomerNumber pattern,
                // default "*", formatted by gsFormatBaseNumberNew for "Customers".
                string sCustNumber = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Template_WebshopCustomerNumber", "*", 0, 0);
                string sNewCustNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, sCustNumber, "Customers");
                rs.get_Fields("CustomerNumber").Value = sNewCustNumber;

                // The template's AddressID must be read before the next line overwrites it with
                // the new address. It is needed later to copy the attribute values.
                lTemplateAdressID = rs.get_Fields("AddressID").lValue;

                rs.get_Item("AddressID").Value = lAddressID;

                // The eBay user name becomes MatchcodeAdd only when one is given and
                // ebayUseEbayNameForMatchcodeAdd is set.
                if (!string.IsNullOrEmpty(sEbayUserName) && GeneralProperties.gbGetGeneralProperty(oClientInfo, "ebayUseEbayNameForMatchcodeAdd", false, 0, 0)) rs.get_Item("MatchcodeAdd").Value = sEbayUserName;

                // A VAT ID starting with "DE" is stored as EUVATNumber only, without a
                // TaxEUCountry.
                if (sVATID.gsLeft(2).Equals("DE"))
                {
                    rs.get_Fields("EUVATNumber").Value = sVATID;
                }
                else if (sVATID.bIsNotNullOrEmpty())
                {
                    // For other VAT IDs the first two characters are looked up as a CountryID in
                    // tdTaxEUCountries. A VAT ID beginning "FR" is stored, with TaxEUCountry "FR",
                    // only if that table has the row. Otherwise the VAT ID is not stored.
                    string sVATCountryID = DataMethods.gsGetDBValue(oClientInfo, "EUVATCountry", "(select left(" + sVATID.gs2Sql() + ", 2) as EUVATCountry) as VAT inner join tdTaxEUCountries AS coun on coun.CountryID = VAT.EUVATCountry", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sVATCountryID.bIsNotNullOrEmpty())
                    {
                        rs.get_Fields("EUVATNumber").Value = sVATID;
                        rs.get_Fields("TaxEUCountry").Value = sVATCountryID;
                    }
                }

                // The creation date and user are set to now and the current user, replacing the
                // template's values.
                rs.get_Fields("CreationDate").Value = DateTime.Now;
                rs.get_Fields("CreationUser").Value = oClientInfo.oClientProperties.sCurrentUser;

                // The INSERT is generated from the modified recordset, so every copied column is
                // written.
                string sTsql = DataTools.gsGetInsertStmt(rs, "tdCustomers");

                int lRowsAffected = DataMethods2.glDBExecute(oClientInfo, sTsql);
                // An insert touching anything but one row is treated as failure. The exception is
                // caught below and 0 is returned.
                if (lRowsAffected != 1) throw new Exception("Fehler bei der Anlage des Kunden!");

                // An attribute row for the new address with EntityID 1000 is created only if none
                // exists, so the copy that follows has a target.
                oSb.bAppend("IF NOT EXISTS (SELECT * from tdAttributeValues where (RecordID = " + lAddressID + " AND EntityID=1000))");
                oSb.bAppend("BEGIN ");
                oSb.bAppend("INSERT INTO tdAttributeValues ([RecordID],[EntityID]) ");
                oSb.bAppend("VALUES (" + lAddressID + ",1000) ");
                oSb.bAppend("END");
                DataMethods2.glDBExecute(oClientInfo, oSb.sString);

                oSb.bClear();
                // A comma-separated list "col = a2.col" is built for every tdAttributeValues
                // column except RecordID. FOR XML PATH concatenates the parts and STUFF removes
                // the leading comma.
                oSb.bAppend("STUFF((SELECT ','+ COLUMN_NAME + ' = a2.' + COLUMN_NAME ");
                oSb.bAppend("FROM INFORMATION_SCHEMA.COLUMNS ");
                oSb.bAppend("WHERE TABLE_NAME = 'tdAttributeValues' AND COLUMN_NAME <> 'RecordID' ");
                oSb.bAppend("FOR XML PATH('')),1,1,'');");
                sAddrTemplateAdressID = DataMethods.gsGetDBValue(oClientInfo, oSb.sString, "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                // Every listed column of the new address's attribute row is set from the template
                // address's row, a2, matched on EntityID 1000.
                DataMethods2.glDBUpdate(oClientInfo, "tdAttributeValues", sAddrTemplateAdressID, "(SELECT * FROM tdAttributeValues WHERE RecordID = " + lTemplateAdressID + " AND EntityID = 1000) as a2", "tdAttributeValues.RecordID = " + lAddressID + " AND tdAttributeValues.EntityID = 1000");

                return lNewCustomerID;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.Message);
                return 0;
            }
            finally
            {
                // The template recordset is closed on every path, including after exceptions.
                if (rs != null)
                {
                    rs.Close();
                    rs = null;
                }
            }
        }

        //==============================================================
        public static int glCreateOrder(ClientInfo oClientInfo, int lCustomerID, TransactionItem oItem, string sVariantInfo, SalesOrder oOrderFirst)
        //==============================================================
        {
            // Turns one eBay transaction into sales order positions and returns the saved order
            // ID. When oOrderFirst is given, the positions are added to that order object and the
            // whole order is saved again. Failures throw exceptions rather than returning 0.
            SalesOrder oOrder = new SalesOrder();
            int lSiteId = glGetCurrentSiteId(oClientInfo);

            // OrderSource is written on every call, whether the order is new or passed in.
            string sOrderSource = GeneralProperties.gsGetGeneralProperty(oClientInfo, "ebayOrderSource", null, 0, 0);

            bool doFullAdressMemoText;
            bool bProductNrAddSearch;
            bool bWithProductMatchcodeAddSearch;
            // The variant SKU attribute name comes from ebayVariationSKUAttribute, or from
            // ebayVariationSKUAttributeExt when the first is empty. It names an Attr_ column used
            // in the SKU lookups below.
            string sVariantSKUAttributeName = GeneralProperties.gsGetGeneralProperty(oClientInfo, "ebayVariationSKUAttribute", null, 0, 0);
            if (sVariantSKUAttributeName.bIsNullOrEmpty())
            {
                sVariantSKUAttributeName = GeneralProperties.gsGetGeneralProperty(oClientInfo, "ebayVariationSKUAttributeExt", null, 0, 0);
            }
            bProductNrAddSearch = GeneralProperties.gbGetGeneralProperty(oClientInfo, "ebaySKUProductNumberAddSearch", false, 0, 0);
            bWithProductMatchcodeAddSearch = GeneralProperties.gbGetGeneralProperty(oClientInfo, "ebayWithProductMatchcodeAddSearch", false, 0, 0);
            doFullAdressMemoText = GeneralProperties.gbGetGeneralProperty(oClientInfo, "eBayFullAdressMemoText", false, 0, 0);

            // The eBay order ID is found by item and transaction in tsTempEbaySoldProducts. It
            // becomes ReferenceOrderNumber on new orders only.
            string sOrderNumberForOrder = DataMethods.gsGetDBValue(oClientInfo, "eBayOrderID", "tsTempEbaySoldProducts", "ItemID = " + oItem.oItem.sItemID.gsStr2Sql() + " and TransactionID = " + oItem.sTransactionID.gsStr2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (oOrderFirst == null)
            {
                // The payment condition and the order type are both taken from
                // tdebayPaymentConditions for the current site and the integer code of the buyer's
                // payment method.
                int lPaymentConditionID = DataMethods.glGetDBValue(oClientInfo, "PaymentConditionID", "tdebayPaymentConditions", "SiteID=" + lSiteId + " AND OptionID=" + (int)oItem.oPaymentMethodUsed, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                int lBelegtypID = DataMethods.glGetDBValue(oClientInfo, "SalesOrderTypeID", "tdebayPaymentConditions", "SiteID=" + lSiteId + " AND OptionID=" + (int)oItem.oPaymentMethodUsed, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                // When no order type is found there, the ebayOrderTypeID property is tried next.
                if (lBelegtypID == 0) lBelegtypID = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "FiscalYear=0 " + " AND DivisionNr=0 " + " AND PropertyName=" + "ebayOrderTypeID".gsStr2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                oOrder = new SalesOrder();

                // If both sources give 0, type 5 is used.
                if (lBelegtypID == 0) lBelegtypID = 5;
                // The order is initialized first, then its type is set and then the customer is
                // assigned. Each failure aborts with an exception.
                if (!oOrder.gbNew(oClientInfo)) throw new Exception("Beleg konnte nicht initialisiert werden!");
                if (!oOrder.gbInitOrderType(oClientInfo, lBelegtypID)) throw new Exception("Belegtyp konnte nicht gesetzt werden!");
                if (!SalesOrderMethods.gbSetCustomer(oClientInfo, oOrder, lCustomerID)) throw new Exception("Kunde konnte nicht gesetzt werden!");

                // The delivery address is set only when the customer has a DefaultShipmentAddress.
                // Even then the eBay shipping fields are written, with name and company capped by
                // Left(49), rather than that stored address.
                int lDeliveryAddresseID = DataMethods.glGetDBValue(oClientInfo, "DefaultShipmentAddress", "tdCustomers", "CustomerID=" + lCustomerID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lDeliveryAddresseID > 0)
                    SalesOrderMethods.gbSetDeliveryAddress(oClientInfo, ref oOrder, oItem.oShippingAddress.sName.Left(49), oItem.oShippingAddress.sCompany.Left(49), oItem.oShippingAddress.sStreet,
                                                           oItem.oShippingAddress.sStreet2, oItem.oShippingAddress.sPostalCode, oItem.oShippingAddress.sCity, Enum.GetName(typeof(CountryCodeType), oItem.oShippingAddress.lCountry));


                // A payment condition is set only when one is configured for the site and payment
                // method.
                if (lPaymentConditionID != 0)
                {
                    if (!SalesOrderMethods.gbSetPayment(oClientInfo, oOrder, lPaymentConditionID)) throw new Exception("Zahlungskondition konnte nicht gesetzt werden!");
                }

                oOrder.oMember.set_Prop("ReferenceOrderNumber", sOrderNumberForOrder);

                // With eBayFullAdressMemoText set, the full eBay shipping address is written as a
                // labelled text block into the order's MemoText.
                if (doFullAdressMemoText)
                {
                    string sAdressText = "eBay Addresse" + Environment.NewLine;
                    sAdressText += Environment.NewLine;
                    sAdressText = sAdressText + "Name:" + oItem.oShippingAddress.sName + Environment.NewLine;
                    sAdressText = sAdressText + "Street1: " + oItem.oShippingAddress.sStreet + Environment.NewLine;
                    sAdressText = sAdressText + "Street2: " + oItem.oShippingAddress.sStreet2 + Environment.NewLine;
                    sAdressText = sAdressText + "PostalCode: " + oItem.oShippingAddress.sPostalCode + Environment.NewLine;
                    sAdressText = sAdressText + "City: " + oItem.oShippingAddress.sCity + Environment.NewLine;
                    sAdressText = sAdressText + "Country: " + Enum.GetName(typeof(CountryCodeType), oItem.oShippingAddress.lCountry);
                    oOrder.oMember.set_Prop("MemoText", sAdressText);
                }
            }
            else {
                // A passed order keeps its header settings. Customer, payment and memo are not
                // touched again.
                oOrder = oOrderFirst;
            }


            // ReferenceText is "ItemID-TransactionID". On a reused order each call overwrites it,
            // so the last transaction's reference remains.
            oOrder.oMember.set_Prop("ReferenceText", oItem.oItem.sItemID + "-" + oItem.sTransactionID);
            oOrder.oMember.set_Prop("OrderSource", sOrderSource);

            // Versandservice finden
            int lShipmentServiceId = DataMethods.glGetDBValue(oClientInfo, "ServiceID", "tdebayShippingServices", "SiteID=" + lSiteId + " AND ServiceName=" + oItem.sSelectedShippingService.gsStr2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // When no service of that name exists for the current site, the first match from any
            // site is used.
            if (lShipmentServiceId == 0)
            {
                lShipmentServiceId = DataMethods.glGetDBValue(oClientInfo, "Top 1 ServiceID", "tdebayShippingServices", "ServiceName=" + oItem.sSelectedShippingService.gsStr2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            }

            // Versandart finden
            string sShipmentCond = DataMethods.gsGetDBValue(oClientInfo, "ShipmentConditionName", "tdebayShipmentConditions", "SiteID=" + lSiteId + " AND ShippingServiceID=" + lShipmentServiceId, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            oOrder.oMember.set_Prop("ShipmentCondition", sShipmentCond);

            // Position anfügen
            int lProductID = 0;
            // The product, variant, reservation and planning data start empty and are filled by
            // the lookup chain below.
            int lVariantID = 0;
            VariantInfo oVarInfo = new VariantInfo();
            oVarInfo = goGetVariantInfo(sVariantInfo);

            string sReserUnit = "";
            int lReservationPosID = 0;
            int lPlanningID = 0;

            int lEbayAuctionID = 0;

            // The first source is the listing record in tdEbayAuctions for the item ID. It
            // supplies the product, the reservation unit and position, the planning ID and the
            // auction key.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdEbayAuctions", "ItemID=" + oItem.oItem.sItemID.gsStr2Sql(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!rs.EOF)
            {
                lProductID = rs["ProductID"].lValue;
                if (oItem.oVariation != null)
                {
                    int variantId = 0;
                    // The variant ID is the part after the first '/' of the variation SKU.
                    // "4711/23" gives 23, the format grsGetProductVariations produces. Without a
                    // '/', IndexOf gives -1 and the whole SKU is parsed instead. Non-numeric text
                    // leaves the variant at 0.
                    if(int.TryParse(oItem.oVariation.SKU.Substring(oItem.oVariation.SKU.IndexOf("/") + 1), out variantId)) {
                        lVariantID = variantId;
                    }
                }
                

                sReserUnit = rs["Unit"].sValue;
                lReservationPosID = rs["ReservationPosID"].lValue;
                lPlanningID = rs["PlanningID"].lValue;

                lEbayAuctionID = rs["EbayAuctionID"].lValue;
            }

            if (oItem.oVariation != null)
            {
                // When no listing matched, the variation SKU is looked up in the Attr_ column
                // named by the SKU attribute property, on attribute rows with EntityID 2200. This
                // gives both the variant and its product.
                if (lProductID == 0 && sVariantSKUAttributeName.bIsNotNullOrEmpty() && lVariantID == 0)
                {
                    lVariantID = DataMethods.glGetDBValue(oClientInfo, "VariantID", "tdProductVariants INNER JOIN tdAttributeValues ON tdAttributeValues.RecordID = tdProductVariants.VariantID", "tdAttributeValues.EntityID = 2200 AND tdAttributeValues.Attr_" + sVariantSKUAttributeName + " like " + oItem.oVariation.SKU.gs2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    lProductID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdProductVariants INNER JOIN tdAttributeValues ON tdAttributeValues.RecordID = tdProductVariants.VariantID", "tdAttributeValues.EntityID = 2200 AND tdAttributeValues.Attr_" + sVariantSKUAttributeName + " like " + oItem.oVariation.SKU.gs2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
            }
            // If still nothing is found, the same attribute lookup runs with the item SKU.
            if (lProductID == 0 && sVariantSKUAttributeName.bIsNotNullOrEmpty() && lVariantID == 0)
            {
                lVariantID = DataMethods.glGetDBValue(oClientInfo, "VariantID", "tdProductVariants INNER JOIN tdAttributeValues ON tdAttributeValues.RecordID = tdProductVariants.VariantID", "tdAttributeValues.EntityID = 2200 AND tdAttributeValues.Attr_" + sVariantSKUAttributeName + " like " + oItem.oItem.sSKU.gs2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                lProductID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdProductVariants INNER JOIN tdAttributeValues ON tdAttributeValues.RecordID = tdProductVariants.VariantID", "tdAttributeValues.EntityID = 2200 AND tdAttributeValues.Attr_" + sVariantSKUAttributeName + " like " + oItem.oItem.sSKU.gs2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            // With ebayWithProductMatchcodeAddSearch set, a product whose MatchcodeAdd matches the
            // item ID is used. Reservation, planning and auction data are cleared because the
            // product no longer comes from the listing record.
            if (lProductID == 0 & bWithProductMatchcodeAddSearch)
            {
                Recordset rsArt = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProducts", "MatchcodeAdd LIKE " + oItem.oItem.sItemID.gsStr2Sql(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (!rsArt.EOF)
                {
                    lProductID = rsArt["ProductID"].lValue;
                    lVariantID = 0;
                    sReserUnit = "";
                    lReservationPosID = 0;
                    lPlanningID = 0;
                    lEbayAuctionID = 0;
                }
            }
            // With ebaySKUProductNumberAddSearch set, ProductNumber is matched against the item
            // SKU and, for variations, also against the variation SKU. A hit clears the same data
            // as above.
            if (lProductID == 0 & bProductNrAddSearch)
            {
                Recordset rsArt;
                if (oItem.oVariation != null)
                {
                    rsArt = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProducts", "ProductNumber like " + oItem.oItem.sSKU.gsStr2Sql() + " or ProductNumber like " + oItem.oVariation.SKU.gsStr2Sql(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                } else
                {
                    rsArt = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProducts", "ProductNumber like " + oItem.oItem.sSKU.gsStr2Sql(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                if (!rsArt.EOF)
                {
                    lProductID = rsArt["ProductID"].lValue;
                    lVariantID = 0;
                    sReserUnit = "";
                    lReservationPosID = 0;
                    lPlanningID = 0;
                    lEbayAuctionID = 0;
                }
            }
            // The last fallback is the manual-position product from Sales_ManualPosProduct.
            // Without one, order creation aborts.
            if (lProductID == 0)
            {
                lProductID = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "FiscalYear=0 AND DivisionNr=0 AND PropertyName=" + "Sales_ManualPosProduct".gsStr2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (lProductID == 0) throw new Exception("Es wurde kein Standardartikel in den Grundlagen hinterlegt!");
            }

            // The customer's currency is the target, and each position price is converted into it
            // in mbAddPosition when the eBay currency differs.
            string sTargetCurrency = DataMethods.gsGetDBValue(oClientInfo, "CurrencyUnit", "tdCustomers", "CustomerID=" + lCustomerID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The product position carries the eBay title and subtitle, the transaction price and
            // currency, the purchased quantity, the description as memo, the reservation unit and
            // position, and the item ID.
            if (!mbAddPosition(oClientInfo, ref oOrder, lProductID, lVariantID, oItem.oItem.sTitle, oItem.oItem.sSubTitle, oItem.cTransactionPrice, oItem.sTransactionPriceCurrency, sTargetCurrency, oItem.lQuantityPurchased, oItem.oItem.sDescription, sReserUnit, lReservationPosID, sVariantInfo, oItem.oItem.sItemID)) throw new Exception("Position konnte nicht gesetzt werden!");

            // The shipping product comes from the shipment condition's ShipmentCondProductID. Then
            // ebayStandardShipmentProductID is tried, and finally Sales_ManualPosProduct.
            int lShipmentProdId = DataMethods.glGetDBValue(oClientInfo, "ShipmentCondProductID", "tdShipmentConditions", "ShipmentCondName=" + sShipmentCond.gsStr2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lShipmentProdId == 0) lShipmentProdId = GeneralProperties.glGetGeneralProperty(oClientInfo, "ebayStandardShipmentProductID", 0, 0, 0);
            if (lShipmentProdId == 0)
            {
                lShipmentProdId = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "FiscalYear=0 AND DivisionNr=0 AND PropertyName=" + "Sales_ManualPosProduct".gsStr2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (lShipmentProdId == 0) throw new Exception("Es wurde kein Standardartikel in den Grundlagen hinterlegt!");
            }

            // The shipping location name and the shipment condition are passed to Delivery to get
            // the purchase cost of the delivery. The cost is stored as the shipping position's
            // valuation price.
            string sShipmentCountryname = DataMethods.gsGetDBValue(oClientInfo, "ShippingLocationName", "tdebayShipmentConditions", "SiteID=" + lSiteId + " AND ShippingServiceID=" + lShipmentServiceId, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            decimal cShipmentCost = Delivery.gsGetDeliveryPurchaseCosts(oClientInfo, sShipmentCond, sShipmentCountryname, lProductID, lVariantID).gcCCur();

            // An unmatched shipping service aborts here. The message includes the eBay service
            // name so the mapping can be added.
            if (sShipmentCond.bIsNullOrEmpty())
            {
                throw new Exception("Versandart konnte nicht zugeordnet werden! Versandarten eBay prüfen auf Versandservice:" + StringFunctions.vbCrLf() + oItem.sSelectedShippingService.gsStr2Sql());
            }

            // The shipping position has quantity 1, the eBay shipping price and no names, so the
            // product's own names are kept. It has no unit or reservation, and its eBay item ID is
            // empty.
            if (!mbAddPosition(oClientInfo, ref oOrder, lShipmentProdId, 0, "", "", oItem.cSelectedShippingServicePrice, oItem.sSelectedShippingServicePriceCurrency,
                               sTargetCurrency, 1, "", cShipmentCost, "", 0, sVariantInfo, "")) throw new Exception("Position konnte nicht gesetzt werden!");

            // Positions are renumbered before saving, so the product and shipping positions get
            // consecutive numbers.
            if (!SalesOrderMethods.gbRenumberPos(oClientInfo, oOrder)) throw new Exception("Beleg konnte nicht nummeriert werden!");

            // The order is saved with the final flag true. A result of 0 aborts with the order's
            // Message property appended.
            int lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true);
            if (lOrderID == 0) throw new Exception("Beleg konnte nicht gespeichert werden!" + StringFunctions.vbCrLf() + oOrder.oMember.get_sProp("Message", ""));

            // Only after a successful save is the sold item recorded. Its row in tdebayItems is
            // then stamped with the new order ID.
            if (!Items.mbCreateEbayItem(oClientInfo, oItem.oItem.sItemID, oItem.sTransactionID)) throw new Exception("Verkaufter Artikel konnte nicht angelegt werden!");

            string sSqlUpd = "UPDATE tdebayItems SET OrderID=$03 WHERE ItemID=$01 AND TransactionID=$02";
            sSqlUpd = sSqlUpd.Replace("$01", oItem.oItem.sItemID.gsStr2Sql(), true);
            sSqlUpd = sSqlUpd.Replace("$02", oItem.sTransactionID.gsStr2Sql(), true);
            sSqlUpd = sSqlUpd.Replace("$03", lOrderID, true);
            int lRowCount = DataMethods2.glDBExecute(oClientInfo, sSqlUpd);
            // The stamp must hit exactly one row for this item and transaction.
            if (lRowCount != 1) throw new Exception("Verkaufter Artikel konnte nicht aktualisiert werden!");

            // bei Mengenbewirtschaftung Planung minimieren
            if (lPlanningID != 0)
            {
                // The purchased quantity is converted into the product's base unit before the
                // planning row for this auction is reduced.
                decimal Menge;
                Menge = 0;
                ProductUnit.gbConvertToBaseUnit(oClientInfo, oItem.lQuantityPurchased, sReserUnit, lProductID, ref Menge);
                // For 3 base units the SET clause becomes "Quantity = Quantity + -3". A planning
                // row holding 3 drops to 0 and is then deleted below.
                string sSetPlanung = "Quantity = Quantity + " + DataTypeFunctions.Str(-1 * Menge);

                // A planning ID of -1 with a known variant limits the reduction to that variant's
                // row. Otherwise all rows of the product for this auction are reduced.
                if (lPlanningID == -1 && lVariantID != 0)
                {
                    DataMethods2.glDBUpdate(oClientInfo, "tdProductPlanning", sSetPlanung, "ProductID=" + lProductID + " and OrderPosID=" + lEbayAuctionID + " and VariantID=" + lVariantID);
                }
                else
                {
                    DataMethods2.glDBUpdate(oClientInfo, "tdProductPlanning", sSetPlanung, "ProductID=" + lProductID + " and OrderPosID=" + lEbayAuctionID);
                }

                // Planning rows that reached zero or below for this product and auction are
                // removed.
                DataMethods2.glDBDelete(oClientInfo, "tdProductPlanning", "ProductID=" + lProductID + " and OrderPosID =" + lEbayAuctionID + " AND Quantity<=0");
            }

            // The event data carries the item ID, the order object and the whole transaction.
            // Handlers registered for "SalesEbay"/"CreateSalesOrder" can work with the created
            // order.
            DynamicObject oEvent = new DynamicObject();
            oEvent.set_Prop("EbayAuctionID", oItem.oItem.sItemID);
            oEvent.set_Prop("SalesOrder", oOrder);
            oEvent.set_Prop("EbayTransaction", oItem);

            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesEbay", "CreateSalesOrder", ("" + DataTypeFunctions.gsCStr(oOrder.lOrderID)), oEvent);

            return lOrderID;
        }


        //==============================================================
        public static string gsGetCustomStoreCategorie(ClientInfo oClientInfo)
        //==============================================================
        {
            // Anfrage zusammenstellen
            GetStoreRequestType oRequest = new GetStoreRequestType();
            // Reads the seller's store categories and returns "ids;;descs", with the two lists
            // separated by a double ';'. For leaves 10 "A" and 20 "B" the result is "10;20;;A;B".
            GetStoreResponseType oResponse;
            string sIDs = "";
            string sDescs = "";

            oRequest.Version = Service.sVersionId;
            // CategoryStructureOnly limits the response to the category tree.
            oRequest.CategoryStructureOnly = true;

            eBayAPIInterfaceService oService = Service.moGetService(oClientInfo, "GetStore");

            oResponse = oService.GetStore(oRequest);

            // Any error in the response yields an empty string rather than a partial list.
            if (oResponse.Errors != null) return "";

            foreach (StoreCustomCategoryType oCat in oResponse.Store.CustomCategories)
            {
                // A category with children contributes only its leaf descendants, collected
                // recursively by mAddChildCategory. A category without children is added itself.
                if (oCat.ChildCategory != null) mAddChildCategory(oClientInfo, oCat, ref sIDs, ref sDescs);
                else
                {
                    if (!string.IsNullOrEmpty(sIDs))
                    {
                        sIDs += ";";
                        sDescs += ";";
                    }
                    sIDs += oCat.CategoryID;
                    sDescs += oCat.Name;
                }
            }
            return sIDs + ";;" + sDescs;
        }

        //==============================================================
        public static string gsGetProductConditions(ClientInfo oCLientInfo, int lCategoryID)
        //==============================================================
        {

            // Anfrage zusammenstellen
            GetCategoryFeaturesRequestType oRequest = new GetCategoryFeaturesRequestType();
            // Asks eBay for every feature of one category. It returns the allowed item conditions
            // as "ids;;descs", the same format as gsGetCustomStoreCategorie.
            oRequest.CategoryID = lCategoryID.gsCStr();
            oRequest.Version = Service.sVersionId;
            oRequest.AllFeaturesForCategory = true;
            oRequest.ViewAllNodes = true;
            // DetailLevel is a one-element array holding the enum's default value.
            oRequest.DetailLevel = new DetailLevelCodeType[1];


            eBayAPIInterfaceService oService = Service.moGetService(oCLientInfo, "GetCategoryFeatures");

            GetCategoryFeaturesResponseType oResponse = oService.GetCategoryFeatures(oRequest);

            CategoryFeatureType oCatResponse;

            string sIDs = "";
            string sDescs = "";

            // A missing category or condition list throws inside this block. The exception is
            // swallowed, and the built-in list below is used instead.
            try
            {
                oCatResponse = oResponse.Category[0];

                if (oCatResponse != null)
                {
                    foreach (ConditionType oConType in oCatResponse.ConditionValues.Condition)
                    {
                        // Separators are added before each entry except the first, so neither list
                        // ends with ';'.
                        if (!string.IsNullOrEmpty(sDescs)) sDescs += ";";
                        if (!string.IsNullOrEmpty(sIDs)) sIDs += ";";
                        sDescs += oConType.DisplayName;
                        sIDs += oConType.ID.gsCStr();
                    }
                }
            }
            catch (Exception) { }

            // The fallback list is used whenever no condition was read. It pairs ten fixed IDs
            // with German descriptions by position.
            if (string.IsNullOrEmpty(sDescs))
            {
                sDescs = "Neu;Neu(siehe Artikelbeschreibung);Neu(zweite Wahl);Vom Hersteller generalüberholt;Vom Verkäufer generalüberholt;Gebraucht;Sehr Gut;Gut;Akzeptabel;Als Ersatzteil / defekt";
                sIDs = "1000;1500;1750;2000;2500;3000;4000;5000;6000;7000";
            }

            return sIDs + ";;" + sDescs;

        }


        //==============================================================
        public static void gLogRequestXML(ClientInfo oClientInfo, object oRequest, System.Type oType)
        //==============================================================

        {
            // Serializes the request with an XmlSerializer for the given type. The last XML sent
            // is kept as a client value for later inspection.
            System.Xml.Serialization.XmlSerializer oSer = new System.Xml.Serialization.XmlSerializer(oType);
            System.IO.MemoryStream oStream = new System.IO.MemoryStream();
            oSer.Serialize(oStream, oRequest);
            // The buffer has exactly the stream's length (Length - 1 + 1), so the whole serialized
            // request is copied.
            byte[] BufferSer = new byte[DataTypeFunctions.glCInt(oStream.Length) - 1 + 1];
            oStream.Position = 0;
            oStream.Read(BufferSer, 0, DataTypeFunctions.glCInt(oStream.Length));
            // The bytes are decoded as ASCII, so any character outside ASCII appears as '?'.
            string sXml = System.Text.Encoding.ASCII.GetString(BufferSer);
            // Each call overwrites SalesEbay_LastRequestXML, so only the most recent request is
            // kept.
            ClientValues.gbSetClientValue(oClientInfo, "SalesEbay_LastRequestXML", sXml);
        }


        //==============================================================
        private static Boolean mbAddPosition(ClientInfo oClientInfo, ref SalesOrder oOrder, int lProductID, int lVariantID, string sName1, string sName2, decimal cPrice,
                                            string sPriceCurr, string sPriceTargetCurr, int lQuantity, string sMemo,  decimal cPurchasePrice, string sUnit, int lReservationPosID,
                                            string sVariantInfo, string sItemID)
        //==============================================================
        {
            // Adds one product position to the order and returns false if the position cannot be
            // created or its product cannot be set. The order's positions are appended in call
            // order.
            SalesOrderPos oPos = new SalesOrderPos();
            bool bUseDorradorProductNames;
            bool bItemIDReferenceNumber;
            // ebayUseDorradorProductNames and eBayItemIDReferenceNumber are read on every call, so
            // a changed property takes effect on the next position.
            bUseDorradorProductNames = GeneralProperties.gbGetGeneralProperty(oClientInfo, "ebayUseDorradorProductNames", false, 0, 0);
            bItemIDReferenceNumber = GeneralProperties.gbGetGeneralProperty(oClientInfo, "eBayItemIDReferenceNumber", false, 0, 0);

            if (!oPos.gbNew(oClientInfo, Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct)) return false;
            if (!SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, lProductID, true)) return false;

            // A variant is attached as a sub-entry carrying the same quantity, and the position
            // weight is refreshed from it. Variant 0 means no sub-entry.
            if (lVariantID != 0)
            {
                SalesOrderPosVar oVar = new SalesOrderPosVar();
                oVar.oMember.set_Prop("VariantID", lVariantID);
                oVar.oMember.set_Prop("Quantity", lQuantity);
                oPos.Variants.Add(oVar, "", -1, -1);
                SalesOrderPosMethods.gbRefreshPosVariantsWeight(oClientInfo, oPos);
                oVar = null;
            }

            // When the ebayUseDorradorProductNames option is set, the names set from the product
            // are kept, and the marketplace title and subtitle are ignored.
            if (!bUseDorradorProductNames && !string.IsNullOrEmpty(sName1)) oPos.oMember.set_Prop("Name1", sName1);
            if (!bUseDorradorProductNames && !string.IsNullOrEmpty(sName2)) oPos.oMember.set_Prop("Name2", sName2);
            // Prices in another currency are converted at the client's booking date. The same
            // currency leaves the price untouched.
            if (sPriceCurr != sPriceTargetCurr) cPrice = Currencies.gcCurrConvert(oClientInfo, cPrice, oClientInfo.oClientProperties.dtBookingDate, sPriceCurr, 0, sPriceTargetCurr, 0);

            int lQuantDecimalsTemp = 0;
            decimal cUnitConversionTemp = 0;
            decimal dQuantityTemp = 0;
            string sUnitTemp = "";
            // The base-unit conversion is run even without a unit. Its decimals and conversion
            // factor are written to the position only when a unit is given.
            ProductUnit.gbConvertToBaseUnit(oClientInfo, lQuantity, sUnit, lProductID, ref dQuantityTemp, ref sUnitTemp, ref cUnitConversionTemp, ref lQuantDecimalsTemp);

            oPos.oMember.set_Prop("ReservationPosID", lReservationPosID);            
            oPos.oMember.set_Prop("Price", cPrice);
            oPos.oMember.set_Prop("Quantity", lQuantity);
            if (sUnit.bIsNotNullOrEmpty())
            {
                oPos.oMember.set_Prop("Unit", sUnit);
                oPos.oMember.set_Prop("QuantityDecimals", lQuantDecimalsTemp);
                oPos.oMember.set_Prop("UnitConversion", cUnitConversionTemp);
            }

            if (!string.IsNullOrEmpty(sMemo)) oPos.oMember.set_Prop("Memo", sMemo);
            // A purchase price of 0 leaves ValuationPrice unset, which is what the overload below
            // relies on.
            if (cPurchasePrice != 0) oPos.oMember.set_Prop("ValuationPrice", cPurchasePrice);
            // With eBayItemIDReferenceNumber set, the eBay item ID also becomes the position's
            // ReferenceNumber.
            if (bItemIDReferenceNumber)
            {
                oPos.oMember.set_Prop("ReferenceNumber", sItemID);
            }
            
            // The eBayItemID property is always written, and is empty for shipping positions.
            oPos.oMember.set_Prop("eBayItemID", sItemID);

            oOrder.Positions.bAdd(oPos, -1);
            return true;
        }



        //==============================================================
        private static Boolean mbAddPosition(ClientInfo oClientInfo, ref SalesOrder oOrder, int lProductID, int lVariantID, string sName1, string sName2, decimal cPrice,
                                            string sPriceCurr, string sPriceTargetCurr, int lQuantity, string sMemo, string sUnit, int lReservationPosID,
                                            string sVariantInfo, string sItemID)
        //==============================================================
        {
            // Forwards with a purchase price of 0, so the product position gets no ValuationPrice.
            return mbAddPosition(oClientInfo, ref oOrder, lProductID, lVariantID, sName1, sName2, cPrice, sPriceCurr, sPriceTargetCurr, lQuantity, sMemo, 0, sUnit, lReservationPosID, sVariantInfo, sItemID);
        }

        //==============================================================
        private static void mAddChildCategory(ClientInfo oClientInfo, StoreCustomCategoryType oCat, ref string sIDs, ref string sDescs)
        //==============================================================
        {
            // Descends depth-first through child categories and appends only leaves. The ID and
            // name lists stay aligned position by position.
            if (oCat.ChildCategory != null)
            {
                foreach (StoreCustomCategoryType oCat2 in oCat.ChildCategory) mAddChildCategory(oClientInfo, oCat2, ref sIDs, ref sDescs);
            }
            else
            {
                // A separator is added only after the first entry, so the lists never start or end
                // with ';'.
                if (!string.IsNullOrEmpty(sIDs))
                {
                    sIDs = sIDs + ";";
                    sDescs = sDescs + ";";
                }
                sIDs = sIDs + oCat.CategoryID;
                sDescs = sDescs + oCat.Name;
            }
        }


        //==============================================================
        public static int glGetCustomerID(ClientInfo oClientInfo, Address oAddress, string sEmail, string sFirstName = "", string sLastname = "", string sVATID = "", string sEbayUserName = "")
        //==============================================================
        {
            // Finds the local customer for an eBay buyer through the duplicate check, or creates a
            // new address and customer. It returns the CustomerID, or 0 when creation fails.
            DynamicObject oCriteria = new DynamicObject();
            string sActionText = "";
            int lAddressID = 0;
            int lCustomerID = 0;

            try
            {
                // The search criteria use the same company and name split as the address writers,
                // so a stored address can match on Name1 and Name2.
                if (!string.IsNullOrEmpty(oAddress.sCompany))
                {
                    oCriteria.set_Prop("Name1", oAddress.sCompany);
                    oCriteria.set_Prop("Name2", oAddress.sName);
                }
                else
                {
                    oCriteria.set_Prop("Name1", oAddress.sName);
                }
                // Long streets are split for the search the same way as when the address is
                // stored.
                if (!(oAddress.sStreet.ToString().Length > 50))
                {
                    oCriteria.set_Prop("Street", oAddress.sStreet);
                    oCriteria.set_Prop("Street2", oAddress.sStreet2.Left(49));
                }
                else
                {
                    oCriteria.set_Prop("Street", oAddress.sStreet.Left(49));
                    oCriteria.set_Prop("Street2", oAddress.sStreet.Mid(50, 49));
                }

                oCriteria.set_Prop("PostalCode", oAddress.sPostalCode);
                oCriteria.set_Prop("City", oAddress.sCity);
                oCriteria.set_Prop("Country", Enum.GetName(typeof(CountryCodeType), oAddress.lCountry));
                oCriteria.set_Prop("PhoneNr", oAddress.sPhoneNr);
                oCriteria.set_Prop("EMail", sEmail);

                // The duplicate check runs for entity 1000. It reports its findings as text in
                // sActionText, and a single entry is read as an address ID.
                DoubleCheck.gbDoubleCheck(oClientInfo, 1000, oCriteria, ref sActionText);
                if (!string.IsNullOrEmpty(sActionText))
                {
                    lAddressID = 0;
                    // Exactly one match, with no ';' in the text, is treated as the buyer's
                    // address. Several matches fall through and a new address and customer are
                    // created.
                    if (sActionText.Split(';').Length == 1)
                    {
                        // If the text does not parse, lAddressID stays 0, the customer lookup is
                        // skipped and 0 is returned after mbUpdateAddress runs. A parsed ID
                        // returns its customer, or 0 if the address has none.
                        if (int.TryParse(sActionText,out lAddressID))
                        lCustomerID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdCustomers", "AddressID=" + lAddressID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        // A matched address is refreshed from the eBay data before returning. The
                        // result of the update does not affect the return value.
                        mbUpdateAddress(oClientInfo, lAddressID, oAddress, sEmail, sFirstName, sLastname, sEbayUserName);
                        return lCustomerID;
                    }                   
                }

                int lNewAddressID = 0;
                
                // The country's CountryCodeType name is passed as the template country, so the
                // country-based template customers apply.
                lNewAddressID = mlCreateAddress(oClientInfo, oAddress, sEmail, sFirstName, sLastname, sVATID, Enum.GetName(typeof(CountryCodeType), oAddress.lCountry));
                if (lNewAddressID == 0) return 0;

                // The ?? operator substitutes the e-mail only when sEbayUserName is null. The
                // default empty string is passed on as it is, and then no MatchcodeAdd is set.
                lCustomerID = mlCreateCustomerFromTemplate(oClientInfo, lNewAddressID, Enum.GetName(typeof(CountryCodeType), oAddress.lCountry), sEbayUserName ?? sEmail, sVATID);
                return lCustomerID;
            }
            catch
            {
                // Any exception, including one from the creation steps, is replaced by this
                // generic message, and the original exception is not passed on.
                throw new Exception("Adresse kann nicht ausgelesen werden für DoubleCheck!");
            }

        }


        //==============================================================
        public static object goDeserializeObject(System.Type Type, string sXmlRootElement, string sXmlString)
        //==============================================================
        {
            // The root element name is given explicitly, so XML whose root differs from the type's
            // default name can still be read. A mismatching root or invalid XML makes Deserialize
            // throw.
            System.Xml.Serialization.XmlSerializer oSerializer = new System.Xml.Serialization.XmlSerializer(Type, new System.Xml.Serialization.XmlRootAttribute(sXmlRootElement));
            System.IO.StringReader oXmlString = new System.IO.StringReader(sXmlString);
            object ret = oSerializer.Deserialize(oXmlString);
            return ret;
        }


        //==============================================================
        public static VariantInfo goGetVariantInfo(string sVariantInfo)
        //==============================================================
        {
            VariantInfo oVarInfo = new VariantInfo();
            // The variant information is parsed from its XML form by bSetXml.
            oVarInfo.bSetXml(sVariantInfo, true);

            return oVarInfo;
        }


        //==============================================================
        public static Recordset grsGetProductVariations(ClientInfo oClientInfo, int lProductID)
        //==============================================================
        {
            QueryParams oQP = new QueryParams();
            Recordset rs = new Recordset();

            // The current user's initials limit the exclusion below to that user's temporary rows.
            string sUser = oClientInfo.oClientProperties.sCurrentUser;


            // Each row gives the product and variant IDs, a price and the variant text. Its SKU is
            // "ProductNumber/VariantID", the form glCreateOrder splits at '/'.
            string sVals = "@UserInitials as UserInitials, pv.ProductID, pv.VariantID, ISNULL(plp.Price,plpProductPrice.Price) as Price, VariantDesc , (CAST(p.ProductNumber as nvarchar(max)) + '/' + CAST(pv.VariantID as nvarchar(max))) as SKU , pv.EANNumber";
            // The price comes from price list 1 for the variant when present. Otherwise the
            // product-level row is used, meaning Quantity 0 and VariantID 0 in the same list, via
            // ISNULL.
            string sFrom = "tdProductVariants As pv LEFT JOIN "
                         + "(Select * from tdPriceListProducts where pricelistid = 1) As plp ON plp.productid = pv.ProductID AND plp.variantid = pv.variantid "
                         + "LEFT JOIN (Select ProductID,Price from tdPriceListProducts where pricelistid = 1 and Quantity = 0 and VariantID = 0) AS plpProductPrice On plpProductPrice.ProductID = pv.ProductID "
                         + "LEFT JOIN tdProducts p ON p.ProductID = pv.ProductID "
                         + "LEFT JOIN tsTempgeneral ON tsTempGeneral.ID1 = pv.ProductID and tsTempGeneral.ID2 = pv.VariantID and TempType = 'eBayAddVariations' and UserInitials=@UserInitials";
            // Expired variants are excluded. The join on tsTempGeneral with TempType
            // 'eBayAddVariations' removes any variant already listed there for this user, because
            // only rows with no match keep a null MainID.
            string sWhere = "pv.productid = " + lProductID + "  And pv.IsExpired = 0 AND tsTempGeneral.MainID is null ";
            // UserInitials is bound as a parameter and used both as a selected column and in the
            // join condition.
            oQP.AddParamString("UserInitials", sUser);
            rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, sVals, sFrom, sWhere, oQP, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            return rs;
        }


        #region -------------------------- Error-Log-----------------------------------------

        /// <summary>
        /// Name of the per-user message log table that gWriteLog inserts into and gClearLog deletes
        /// from.
        /// </summary>
        private static string msLogTable = "tdEbayMessageLog";

        //########################################################################################
        #endregion


    }

}
