/*
 * Refreshes the locally stored eBay reference data for the client's current site by calling the
 * eBay Trading API and rewriting per-site database tables. Site details cover currencies, default
 * payment methods, shipping locations and services, three URL types and return-policy options.
 * Category information rebuilds the category tree when eBay's category version differs from the
 * one kept in tsSettings, then reloads the listing-duration tables. Most sections follow one
 * pattern: request, stop on any reported error, delete the site's rows, then insert one row per
 * returned item. gbGetAllSiteWideInformation chains the steps and stops at the first false, and
 * exceptions are logged and turned into false.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection.Emit;
using System.Security.Cryptography;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Base.General;

using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;
using static dorrador.Sys.Data.Extensions;
using dorrador.Sys.Document;
using Newtonsoft.Json;

namespace dorrador.BusinessTasks.Sales.Ebay
{
    /// <summary>
    /// Holds only static routines and no fields of its own. Each method gets the current site,
    /// error language, service connection and error list from the ClientInfo it is passed.
    /// </summary>
    public class Transfers
    {
        /// <summary>
        /// Returns true only when the five GeteBayDetails passes and the GetCategoryFeatures pass
        /// all succeed. A section deletes its site rows only after its own response has passed the
        /// error check. A false midway therefore leaves the earlier sections refreshed and the
        /// later ones untouched.
        /// </summary>
        public static bool gbGeteBaySiteDetails(ClientInfo oClientInfo)
        {

            // One request object serves every GeteBayDetails pass below. Only DetailName[0] is
            // swapped before each call, so the Version, ErrorLanguage and DetailLevel set here
            // apply to all of them.
            GeteBayDetailsRequestType oReq = new GeteBayDetailsRequestType();
            oReq.Version = Service.sVersionId;
            oReq.ErrorLanguage = ToolFunctions.msGetErrorLanguage(oClientInfo);

            oReq.DetailLevel       = new DetailLevelCodeType[1];
            oReq.DetailLevel[0]    = DetailLevelCodeType.ReturnAll;
            // Sized for exactly one detail name; the slot is filled inside the try just before
            // each call.
            oReq.DetailName        = new DetailNameCodeType[1];

            try
            {
                //Get the web service 
                eBayAPIInterfaceService oService = Service.moGetService(oClientInfo, "GeteBayDetails");

                // The first pass asks only for currency details.
                oReq.DetailName[0] = DetailNameCodeType.CurrencyDetails;
                GeteBayDetailsResponseType oRes = oService.GeteBayDetails(oReq);

                // Any non-empty Errors array counts as failure, with no look at severity. The
                // errors are logged and the method returns before the currency table is touched.
                if (oRes.Errors != null && oRes.Errors.Length > 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, oRes.Errors);

                    return false;
                }

                // sInsert is shared by every section below. Each insert rebuilds it from a fresh
                // template because the previous value holds an already substituted statement.
                string sInsert  = string.Empty;
                // The site id is written into every SiteID column and used as the delete filter in
                // each table, so rows belonging to other sites are left alone.
                int    slSiteID = ToolFunctions.glGetCurrentSiteId(oClientInfo);

                // Clears this site's currencies before reinserting, so the table mirrors the
                // latest response. A null CurrencyDetails leaves the site with no currency rows.
                DataMethods2.glDBDelete(oClientInfo, TableNames.tdebayCurrencies, "SiteID=" + slSiteID.ToString(), wfEnumDataSources.wfDataSourceData);

                if (oRes.CurrencyDetails != null)
                {
                    foreach (CurrencyDetailsType oCurrencyDetail in oRes.CurrencyDetails)
                    {
                        // SQL template with numbered placeholders $01 to $03, which the following
                        // Replace calls substitute one at a time.
                        sInsert = "INSERT " + TableNames.tdebayCurrencies +
                                              "(SiteID,CurrencyID,CurrencyName)" + 
                                              "VALUES($01,$02,$03)";

                        sInsert = sInsert.Replace("$01", slSiteID,                                                                                     true);
                        // CurrencyID stores the enum's numeric value and CurrencyName stores the
                        // member name from Enum.GetName, so both forms of the same code land in
                        // one row.
                        sInsert = sInsert.Replace("$02", (int)oCurrencyDetail.Currency,                                                                true);
                        // Text values go through gsStr2Sql before substitution, while the numeric
                        // ones are substituted directly.
                        sInsert = sInsert.Replace("$03", DataTools.gsStr2Sql(Enum.GetName(typeof(CurrencyCodeType), oCurrencyDetail.Currency)),        true);

                        // Runs once per currency, so a response with N currencies produces N
                        // single-row inserts.
                        DataMethods2.glDBExecute(oClientInfo, sInsert, wfEnumDataSources.wfDataSourceData);
                    }
                }


                // GetCategoryFeatures
                GetCategoryFeaturesRequestType oFeaturesReq     = new GetCategoryFeaturesRequestType();
                // A separate GetCategoryFeatures request with its own service object. Of its
                // response, only SiteDefaults.PaymentMethod is read below.
                oFeaturesReq.Version                            = Service.sVersionId;
                oFeaturesReq.ErrorLanguage                      = ToolFunctions.msGetErrorLanguage(oClientInfo);
                oFeaturesReq.DetailLevel                        = new DetailLevelCodeType[1];
                oFeaturesReq.DetailLevel[0]                     = DetailLevelCodeType.ReturnAll;
                oFeaturesReq.FeatureID                          = new FeatureIDCodeType[1];
                oFeaturesReq.FeatureID[0]                       = FeatureIDCodeType.PaymentMethods;
                // LevelLimit and AllFeaturesForCategory shape this request; the code below uses
                // only the site defaults from it.
                oFeaturesReq.LevelLimit                         = 1;
                oFeaturesReq.AllFeaturesForCategory             = true;

                eBayAPIInterfaceService oFeaturesService = Service.moGetService(oClientInfo, "GetCategoryFeatures");

                GetCategoryFeaturesResponseType oFeaturesRes = oFeaturesService.GetCategoryFeatures(oFeaturesReq);

                // Same error rule as the GeteBayDetails passes: any reported error aborts before
                // the payment table is cleared.
                if (oFeaturesRes.Errors != null && oFeaturesRes.Errors.Length > 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, oFeaturesRes.Errors);
                    return false;
                }

                // Payment options are cleared even when the response carries no payment-method
                // list, which leaves this site with no payment rows.
                DataMethods2.glDBDelete(oClientInfo, TableNames.tdebayPaymentOptions, "SiteID=" + slSiteID.ToString(), wfEnumDataSources.wfDataSourceData);

                if (oFeaturesRes.SiteDefaults.PaymentMethod != null)
                {
                    foreach (BuyerPaymentMethodCodeType oPayOption in oFeaturesRes.SiteDefaults.PaymentMethod)
                    {
                        sInsert = "INSERT " + TableNames.tdebayPaymentOptions +
                                              "(SiteID,OptionID,OptionDesc)" +
                                              "VALUES($01,$02,$03)";

                        sInsert = sInsert.Replace("$01", slSiteID,                                                      true);
                        // OptionID is the numeric enum value and OptionDesc is the enum name from
                        // ToString, so CreditCard is stored as its number plus the text
                        // CreditCard.
                        sInsert = sInsert.Replace("$02", (int)oPayOption,                                               true);
                        sInsert = sInsert.Replace("$03", DataTools.gsStr2Sql(oPayOption.ToString()), true);

                        DataMethods2.glDBExecute(oClientInfo, sInsert, wfEnumDataSources.wfDataSourceData);
                    }

                    // try to insert option "CreditCard", might already exist
                    try
                    {
                        // Any exception from this extra CreditCard row is swallowed by the empty
                        // catch below. It therefore never reaches the outer catch, which would
                        // turn the whole refresh into false. The row is attempted only when the
                        // site returned a payment-method list.
                        sInsert = "INSERT " + TableNames.tdebayPaymentOptions +
                                              "(SiteID,OptionID,OptionDesc)" +
                                              "VALUES($01,$02,$03)";

                        sInsert = sInsert.Replace("$01", slSiteID,                                                      true);
                        sInsert = sInsert.Replace("$02", (int)BuyerPaymentMethodCodeType.CreditCard,                    true);
                        sInsert = sInsert.Replace("$03", DataTools.gsStr2Sql(BuyerPaymentMethodCodeType.CreditCard.ToString()), true);

                        DataMethods2.glDBExecute(oClientInfo, sInsert, wfEnumDataSources.wfDataSourceData);
                    }
                    catch
                    {
                    }
                }


                // The third pass reuses the same request and service objects with only the detail
                // name changed to shipping locations.
                oReq.DetailName[0] = DetailNameCodeType.ShippingLocationDetails;
                oRes = oService.GeteBayDetails(oReq);

                if (oRes.Errors != null && oRes.Errors.Length > 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, oRes.Errors);

                    return false;
                }

                // The delete happens after the error check, so a failed shipping-location call
                // keeps the previous rows for this site.
                DataMethods2.glDBDelete(oClientInfo, TableNames.tdebayShippingLocations, "SiteID=" + slSiteID.ToString(), wfEnumDataSources.wfDataSourceData);

                if (oRes.ShippingLocationDetails != null)
                {
                    foreach (ShippingLocationDetailsType oShippingLocation in oRes.ShippingLocationDetails)
                    {
                        sInsert = "INSERT " + TableNames.tdebayShippingLocations +
                                              "(SiteID,LocationName,LocationDesc)" + 
                                              "VALUES($01,$02,$03)";

                        sInsert = sInsert.Replace("$01", slSiteID,                                                            true);
                        // The location enum value is turned into text with gsCStr before quoting,
                        // the same treatment the URL type gets further down.
                        sInsert = sInsert.Replace("$02", DataTools.gsStr2Sql(DataTypeFunctions.gsCStr(oShippingLocation.ShippingLocation)), true);
                        sInsert = sInsert.Replace("$03", DataTools.gsStr2Sql(oShippingLocation.Description),        true);

                        DataMethods2.glDBExecute(oClientInfo, sInsert, wfEnumDataSources.wfDataSourceData);
                    }
                }



                // The fourth pass fetches shipping services, which carry flags and deprecation
                // data besides ID, name and description.
                oReq.DetailName[0] = DetailNameCodeType.ShippingServiceDetails;
                oRes = oService.GeteBayDetails(oReq);

                if (oRes.Errors != null && oRes.Errors.Length > 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, oRes.Errors);

                    return false;
                }

                DataMethods2.glDBDelete(oClientInfo, TableNames.tdebayShippingServices, "SiteID=" + slSiteID.ToString(), wfEnumDataSources.wfDataSourceData);

                if (oRes.ShippingServiceDetails != null)
                {
                    foreach (ShippingServiceDetailsType oShippingServices in oRes.ShippingServiceDetails)
                    {
                        // Nine columns. $01 to $04 come straight from the service, while $05 to
                        // $09 depend on the flags and the deprecation branch below.
                        sInsert = "INSERT " + TableNames.tdebayShippingServices +
                                              "(SiteID,ServiceID,ServiceName,ServiceDesc,Expedited,International,DeprecationDate,MappedToServiceID,InActive)" + 
                                              "VALUES($01,$02,$03,$04,$05,$06,$07,$08,$09)";

                        sInsert = sInsert.Replace("$01", slSiteID,                                                            true);
                        sInsert = sInsert.Replace("$02", oShippingServices.ShippingServiceID,                                 true);
                        sInsert = sInsert.Replace("$03", DataTools.gsStr2Sql(oShippingServices.ShippingService),              true);
                        sInsert = sInsert.Replace("$04", DataTools.gsStr2Sql(oShippingServices.Description),                  true);

                        // Flags are written as -1 for true and 0 for false, and an unspecified
                        // flag counts as false. For example, ExpeditedService true with
                        // ExpeditedServiceSpecified false gives 0.
                        if (oShippingServices.ExpeditedServiceSpecified && oShippingServices.ExpeditedService)
                            sInsert = sInsert.Replace("$05", "-1",                                                            true);
                        else
                            sInsert = sInsert.Replace("$05", "0",                                                             true);

                        // The international flag follows the same -1/0 rule as the expedited flag.
                        if (oShippingServices.InternationalServiceSpecified && oShippingServices.InternationalService)
                            sInsert = sInsert.Replace("$06", "-1",                                                            true);
                        else
                            sInsert = sInsert.Replace("$06", "0",                                                             true);

                        


                        // Only the first DeprecationDetails entry is examined. DeprecationDate
                        // ($07) takes the announcement start time when one is present. If the
                        // event time is present too, $07 has already been consumed, so the
                        // announcement time stays. InActive ($09) becomes -1 once either time has
                        // been reached.
                        if (oShippingServices.DeprecationDetails != null && oShippingServices.DeprecationDetails.Length > 0)
                        {
                            if (oShippingServices.DeprecationDetails[0].AnnouncementStartTimeSpecified)
                            {
                                // The announcement time is formatted with gs2Sql and substituted
                                // for $07.
                                sInsert = sInsert.Replace("$07", oShippingServices.DeprecationDetails[0].AnnouncementStartTime.gs2Sql(), true);

                                // Substituting -1 consumes $09, so the later fallback to 0 no
                                // longer finds the placeholder. For example, an announcement dated
                                // yesterday yields InActive -1 even when the event time lies next
                                // month.
                                if (oShippingServices.DeprecationDetails[0].AnnouncementStartTime <= DateTime.Now)
                                    sInsert = sInsert.Replace("$09", -1,                                                              true);
                            }

                            if (oShippingServices.DeprecationDetails[0].EventTimeSpecified)
                            {
                                // Reached after the announcement branch. The event time is
                                // substituted here only if the announcement start time was not
                                // specified.
                                sInsert = sInsert.Replace("$07", oShippingServices.DeprecationDetails[0].EventTime.gs2Sql(),          true);

                                if (oShippingServices.DeprecationDetails[0].EventTime <= DateTime.Now)
                                    sInsert = sInsert.Replace("$09", -1,                                                              true);
                            }

                            // MappedToServiceID is filled only in this deprecated branch; services
                            // without deprecation data always get NULL.
                            if (oShippingServices.MappedToShippingServiceIDSpecified)
                                sInsert = sInsert.Replace("$08", oShippingServices.MappedToShippingServiceID,                     true);
                            else
                                sInsert = sInsert.Replace("$08", "NULL",                                                          true);

                            // Takes effect only when neither time has passed, since a -1 written
                            // above has already replaced $09.
                            sInsert = sInsert.Replace("$09", 0,                                                               true);
                        }
                        else
                        {
                            sInsert = sInsert.Replace("$07", "NULL",                                                              true);
                            sInsert = sInsert.Replace("$08", "NULL",                                                              true);

                            // With no deprecation data, a service explicitly marked not valid for
                            // the selling flow is stored as inactive. A missing
                            // ValidForSellingFlow counts as active.
                            if (oShippingServices.ValidForSellingFlowSpecified && !oShippingServices.ValidForSellingFlow)
                                sInsert = sInsert.Replace("$09", -1,                                                              true); // in active
                            else
                                sInsert = sInsert.Replace("$09", 0,                                                               true);
                        }

                        DataMethods2.glDBExecute(oClientInfo, sInsert, wfEnumDataSources.wfDataSourceData);
                    }
                }


                // The fifth pass fetches URL details.
                oReq.DetailName[0] = DetailNameCodeType.URLDetails;
                oRes = oService.GeteBayDetails(oReq);

                if (oRes.Errors != null && oRes.Errors.Length > 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, oRes.Errors);

                    return false;
                }


                // URLs for this site are cleared before the filtered inserts below.
                DataMethods2.glDBDelete(oClientInfo, TableNames.tdebayUrls, "SiteID=" + slSiteID.ToString(), wfEnumDataSources.wfDataSourceData);

                if (oRes.URLDetails != null)
                {
                    foreach (URLDetailsType oURLDetail in oRes.URLDetails)
                    {
                        // Only these three URL types are stored; every other type in the response
                        // is skipped.
                        if (oURLDetail.URLType == URLTypeCodeType.ViewItemURL                    ||
                            oURLDetail.URLType == URLTypeCodeType.ViewUserURL                    ||
                            oURLDetail.URLType == URLTypeCodeType.MyeBayURL)
                        {
                            sInsert = "INSERT " + TableNames.tdebayUrls +
                                                  "(SiteID,UrlType,Url)" + 
                                                  "VALUES($01,$02,$03)";


                            sInsert = sInsert.Replace("$01", slSiteID,                                                                        true);
                            // The URL type enum is stored as text via gsCStr, and the URL itself
                            // is quoted as is.
                            sInsert = sInsert.Replace("$02", DataTools.gsStr2Sql(DataTypeFunctions.gsCStr(oURLDetail.URLType)),          true);
                            sInsert = sInsert.Replace("$03", DataTools.gsStr2Sql(oURLDetail.URL),                                         true);

                            DataMethods2.glDBExecute(oClientInfo, sInsert, wfEnumDataSources.wfDataSourceData);
                        }
                    }
                }


                // The sixth pass fetches return-policy details, which feed four separate tables.
                oReq.DetailName[0] = DetailNameCodeType.ReturnPolicyDetails;
                oRes               = oService.GeteBayDetails(oReq);

                if (oRes.Errors != null && oRes.Errors.Length > 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, oRes.Errors);

                    return false;
                }

                // All four tables are cleared up front. A null ReturnPolicyDetails, or a null list
                // within it, therefore leaves the matching table empty for this site.
                DataMethods2.glDBDelete(oClientInfo, TableNames.tdebayRefunds,              "SiteID=" + slSiteID.ToString(), wfEnumDataSources.wfDataSourceData);
                DataMethods2.glDBDelete(oClientInfo, TableNames.tdebayReturnsAccepteds,     "SiteID=" + slSiteID.ToString(), wfEnumDataSources.wfDataSourceData);
                DataMethods2.glDBDelete(oClientInfo, TableNames.tdebayReturnsWithins,       "SiteID=" + slSiteID.ToString(), wfEnumDataSources.wfDataSourceData);
                DataMethods2.glDBDelete(oClientInfo, TableNames.tdebayShippingCostPaidBy,   "SiteID=" + slSiteID.ToString(), wfEnumDataSources.wfDataSourceData);

                if (oRes.ReturnPolicyDetails != null)
                {

                    if (oRes.ReturnPolicyDetails.Refund != null)
                    {
                        foreach (RefundDetailsType oRefund in oRes.ReturnPolicyDetails.Refund)
                        {
                            // Each return-policy list is stored as an option token plus a
                            // description, both as quoted text, and this same shape repeats for
                            // the next three lists.
                            sInsert = "INSERT " + TableNames.tdebayRefunds +
                                                  "(SiteID,RefundOption,Description)" +
                                                  "VALUES($01,$02,$03)";

                            sInsert = sInsert.Replace("$01", slSiteID,                                                              true);
                            sInsert = sInsert.Replace("$02", DataTools.gsStr2Sql(oRefund.RefundOption),                            true);
                            sInsert = sInsert.Replace("$03", DataTools.gsStr2Sql(oRefund.Description),                             true);

                            DataMethods2.glDBExecute(oClientInfo, sInsert, wfEnumDataSources.wfDataSourceData);
                        }
                    }


                    if (oRes.ReturnPolicyDetails.ReturnsAccepted != null)
                    {
                        foreach (ReturnsAcceptedDetailsType oReturnAccepted in oRes.ReturnPolicyDetails.ReturnsAccepted)
                        {
                            sInsert = "INSERT " + TableNames.tdebayReturnsAccepteds +
                                                  "(SiteID,ReturnsAcceptedOption,Description)" +
                                                  "VALUES($01,$02,$03)";

                            sInsert = sInsert.Replace("$01", slSiteID,                                                              true);
                            sInsert = sInsert.Replace("$02", DataTools.gsStr2Sql(oReturnAccepted.ReturnsAcceptedOption),          true);
                            sInsert = sInsert.Replace("$03", DataTools.gsStr2Sql(oReturnAccepted.Description),                     true);

                            DataMethods2.glDBExecute(oClientInfo, sInsert, wfEnumDataSources.wfDataSourceData);
                        }
                    }


                    if (oRes.ReturnPolicyDetails.ReturnsWithin != null)
                    {
                        foreach (ReturnsWithinDetailsType oReturnsWithin in oRes.ReturnPolicyDetails.ReturnsWithin)
                        {
                            sInsert = "INSERT " + TableNames.tdebayReturnsWithins +
                                                  "(SiteID,ReturnsWithinOption,Description)" +
                                                  "VALUES($01,$02,$03)";

                            sInsert = sInsert.Replace("$01", slSiteID,                                                              true);
                            sInsert = sInsert.Replace("$02", DataTools.gsStr2Sql(oReturnsWithin.ReturnsWithinOption),              true);
                            sInsert = sInsert.Replace("$03", DataTools.gsStr2Sql(oReturnsWithin.Description),                      true);

                            DataMethods2.glDBExecute(oClientInfo, sInsert, wfEnumDataSources.wfDataSourceData);
                        }
                    }


                    if (oRes.ReturnPolicyDetails.ShippingCostPaidBy != null)
                    {
                        foreach (ShippingCostPaidByDetailsType oShippingCostPaidBy in oRes.ReturnPolicyDetails.ShippingCostPaidBy)
                        {
                            sInsert = "INSERT " + TableNames.tdebayShippingCostPaidBy +
                                                  "(SiteID,ShippingCostPaidByOption,Description)" +
                                                  "VALUES($01,$02,$03)";

                            sInsert = sInsert.Replace("$01", slSiteID,                                                              true);
                            sInsert = sInsert.Replace("$02", DataTools.gsStr2Sql(oShippingCostPaidBy.ShippingCostPaidByOption),    true);
                            sInsert = sInsert.Replace("$03", DataTools.gsStr2Sql(oShippingCostPaidBy.Description),                 true);

                            DataMethods2.glDBExecute(oClientInfo, sInsert, wfEnumDataSources.wfDataSourceData);
                        }
                    }

                }

                // Reached only after every pass has succeeded.
                return true;
            }
            catch (Exception e)
            {
                // An exception from either a service call or a database write is logged as a
                // system event and added to the client's error list, and the caller gets false.
                // Rows written before the exception stay in place.
                oClientInfo.LogSysEvent(e.Message);
                oClientInfo.oErrors.bAdd(e.Message);
                return false;
            }
        }




         ///***********************************
         // * CATEGORY
         // ***********************************/

        ///*
        // * Get the current version of the category DB for the current site
        // */
        private static string gsGetCurrentCategoryVersion(ClientInfo oClientInfo)
        {
            // Current site
            int slCurrentSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);

            // Looks up SettingValue in tsSettings under a key made of a fixed prefix and the site
            // id. For example, site 3 reads the setting ebayCategoryVersion3.
            return DataMethods.gsGetDBValue(oClientInfo, 
                                                    "SettingValue", 
                                                    "tsSettings", 
                                                    "Setting=" + DataTools.gsStr2Sql("ebayCategoryVersion" + slCurrentSiteId.ToString()),
                                                    string.Empty,
                                                    wfEnumDataSources.wfDataSourceData);
        }



        ///*
        // * Sets the new version id for the categories
        // */
        private static bool gbSetCurrentCategoryVersion(ClientInfo oClientInfo, string sVersionID)
        {
            // Replaces this site's stored category version. The old tsSettings row with the same
            // key is deleted first, so repeated calls do not pile up rows. The result is true only
            // when the insert reports exactly one affected row.
            string sInsert;
            int    slCurrentSiteId    = ToolFunctions.glGetCurrentSiteId(oClientInfo);

            sInsert = "INSERT tsSettings(Setting,SettingValue)VALUES($01,$02)";

            sInsert = sInsert.Replace("$01", DataTools.gsStr2Sql("ebayCategoryVersion" + slCurrentSiteId.ToString()),                true);
            sInsert = sInsert.Replace("$02", DataTools.gsStr2Sql(sVersionID),                                                   true);

            DataMethods2.glDBDelete(oClientInfo, TableNames.tsSettings, "Setting=" + DataTools.gsStr2Sql("ebayCategoryVersion" + slCurrentSiteId.ToString()), wfEnumDataSources.wfDataSourceData);

            if (DataMethods2.glDBExecute(oClientInfo, sInsert, wfEnumDataSources.wfDataSourceData) == 1)
                return true;
            else
                return false;
        }



        ///*
        // * Get the current version of the category attributes DB for the current site
        // */
        private static string gsGetCurrentAttributeVersion(ClientInfo oClientInfo)
        {
            // Current site
            int slCurrentSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);

            // Same lookup scheme as the category version, under the prefix ebayAttributeVersion
            // plus the site id.
            return DataMethods.gsGetDBValue(oClientInfo,
                                                    "SettingValue",
                                                    "tsSettings",
                                                    "Setting=" + DataTools.gsStr2Sql("ebayAttributeVersion" + slCurrentSiteId.ToString()),
                                                    string.Empty,
                                                    wfEnumDataSources.wfDataSourceData);
        }



        ///*
        // * Sets the new version id for the attributes
        // */
        private static bool gbSetCurrentAttributeVersion(ClientInfo oClientInfo, string sVersionID)
        {
            // Mirrors gbSetCurrentCategoryVersion for the attribute key: delete the old setting,
            // insert the new one, and return true only on one inserted row.
            string sInsert;
            int    slCurrentSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);

            sInsert = "INSERT tsSettings(Setting,SettingValue)VALUES($01,$02)";

            sInsert = sInsert.Replace("$01", DataTools.gsStr2Sql("ebayAttributeVersion" + slCurrentSiteId.ToString()),            true);
            sInsert = sInsert.Replace("$02", DataTools.gsStr2Sql(sVersionID),                                                   true);

            DataMethods2.glDBDelete(oClientInfo, TableNames.tsSettings, "Setting=" + DataTools.gsStr2Sql("ebayAttributeVersion" + slCurrentSiteId.ToString()), wfEnumDataSources.wfDataSourceData);

            if (DataMethods2.glDBExecute(oClientInfo, sInsert, wfEnumDataSources.wfDataSourceData) == 1)
                return true;
            else
                return false;
        }




        ///*
        // * Check if the category table was changed on eBay
        // */
        private static bool gbCategoryChangesExists(ClientInfo oClientInfo)
        {
            // A lightweight request without DetailLevel, sent only to learn the current
            // CategoryVersion.
            GetCategoriesRequestType oReq   = new GetCategoriesRequestType();
            oReq.Version                    = Service.sVersionId;
            oReq.ErrorLanguage              = ToolFunctions.msGetErrorLanguage(oClientInfo);
                        
            try
            {
                //Get the web service 
                eBayAPIInterfaceService oService = Service.moGetService(oClientInfo, "GetCategories");

                GetCategoriesResponseType oRes = oService.GetCategories(oReq);

                // An API error yields false here, as an exception does below. gbGetAllCategories
                // reads that false as no change and returns true without rebuilding.
                if (oRes.Errors != null && oRes.Errors.Length > 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, oRes.Errors);
                    return false;
                }

                // Compare the versions
                return oRes.CategoryVersion != gsGetCurrentCategoryVersion(oClientInfo);
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent(e.Message);
                oClientInfo.oErrors.bAdd(e.Message);
                return false;
            }
        }



        ///*
        // * Check if attribute table was changed on eBay
        // */
        private static bool gbAttributeChangesExists(ClientInfo oClientInfo)
        {
			// No easy way to check.  This information is not sent in GetCategories.
			// Must use GetCategoryFeatures - does not return the total number attribute values.
            return true;
        }



        ///*
        //  * Get all the categories, CSIDs and listing durations
        // */
        public static bool gbGetAllCategoryInformation(ClientInfo oClientInfo)
        {
            // Steps run in order and stop at the first false: the category tree, then CSIDs, then
            // listing durations.
            if (!gbGetAllCategories(oClientInfo))           return false;
            if (!gbGetAllCategoryCSID(oClientInfo))         return false;
            if (!gbGetAllCategoryListingDurations(oClientInfo)) return false;

            return true;
        }




        ///*
        //  * Get all the categories
        // */
        private static bool gbGetAllCategories(ClientInfo oClientInfo)
        {
            // Created before the change check but filled in only once a change is confirmed, so an
            // unchanged version costs one light GetCategories call.
            GetCategoriesRequestType oReq   = new GetCategoriesRequestType();
            
            // Not changed, exit.
            if (!gbCategoryChangesExists(oClientInfo)) return true;

            // This time ReturnAll asks for the full category array, not just the version.
            oReq.Version                    = Service.sVersionId;
            oReq.ErrorLanguage              = ToolFunctions.msGetErrorLanguage(oClientInfo);
            oReq.DetailLevel                = new DetailLevelCodeType[1];
            oReq.DetailLevel[0]             = DetailLevelCodeType.ReturnAll;
                        
            try
            {
                //Get the web service 
                eBayAPIInterfaceService oService = Service.moGetService(oClientInfo, "GetCategories");

                GetCategoriesResponseType oRes = oService.GetCategories(oReq);

                if (oRes.Errors != null && oRes.Errors.Length > 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, oRes.Errors);

                    return false;
                }

                string                       sInsert          = string.Empty;
                CategoryType                 oCategory        = null;
                bool                         bLeafCategory    = false;
                bool                         bInCheckout      = false;

                // The tree is rebuilt only when the response states a category count above zero
                // and its version still differs from the stored one. Otherwise nothing is deleted
                // and the method returns true.
                if (oRes.CategoryCountSpecified)
                {
                    if (oRes.CategoryCount > 0)
                    {
                        if (oRes.CategoryVersion != gsGetCurrentCategoryVersion(oClientInfo))
                        {
                            // Existing categories are deleted before any insert. If an insert
                            // later fails, the method returns false before the new version is
                            // stored, so the next run sees a mismatch and rebuilds again.
                            if (!Categories.mbDeleteCategories(oClientInfo)) return false;

                            for (int i = 0; i <= oRes.CategoryArray.Length - 1; i++)
                            {
                                oCategory = oRes.CategoryArray[i];

                                if ((oCategory.ExpiredSpecified) && (oCategory.Expired))
                                    continue; // Cat is no longer valid


                                if ((oCategory.VirtualSpecified) && (oCategory.Virtual))
                                    continue; // Only valid for a User ID who has been specifically enabled to list in this category.

                                // A category whose first parent ID equals its own ID is stored
                                // with an empty parent, and only the first entry of
                                // CategoryParentID is used. For example, ID 20081 with parent
                                // 20081 gets an empty parent, while ID 20082 with parent 20081
                                // stores 20081.
                                string sParent = string.Empty;

                                if (oCategory.CategoryID != oCategory.CategoryParentID[0])
                                    sParent = oCategory.CategoryParentID[0];

                                // An unspecified leaf flag is stored as not a leaf.
                                if (oCategory.LeafCategorySpecified)
                                    bLeafCategory = oCategory.LeafCategory;
                                else
                                    bLeafCategory = false;

                                // OverallRepricingPolicyApplicable
                                if (oRes.ReservePriceAllowedSpecified)
                                {
                                    // bInCheckout starts from the site-wide ReservePriceAllowed
                                    // and is flipped when the category sets ORPA. Site true with
                                    // ORPA true gives false, and site false with ORPA true gives
                                    // true. When the site-wide flag is unspecified, the value is
                                    // false regardless of ORPA.
                                    bInCheckout = oRes.ReservePriceAllowed;

                                    if (oCategory.ORPASpecified)
                                    {
                                        if (oCategory.ORPA)
                                            bInCheckout = !bInCheckout;
                                    }
                                }
                                else
                                    bInCheckout = false;

                                // Insert
                                if (!Categories.mbInsertCategory(oClientInfo, oCategory.CategoryID, oCategory.CategoryName, sParent, bLeafCategory, bInCheckout))
                                    return false;
                            }

                            // The version is stored last to mark the rebuild complete. A false
                            // here fails the step even though the new categories are already
                            // written.
                            if (!gbSetCurrentCategoryVersion(oClientInfo, oRes.CategoryVersion))
                                return false;
                        }
                    }
                }

                return true;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent(e.Message);
                oClientInfo.oErrors.bAdd(e.Message);
                return false;
            }
        }


        /// <summary>
        /// Returns true without doing any work, so gbGetAllCategoryInformation goes on to the
        /// listing durations.
        /// </summary>
        private static bool gbGetAllCategoryCSID(ClientInfo oClientInfo)
        {
            return true;
        }



        ///*
        //  * Get all the listing durations
        // */
        public static bool gbGetAllCategoryListingDurations(ClientInfo oClientInfo)
        {
            // Asks for two features in one call, VariationsEnabled and ListingDurations, at full
            // detail.
            GetCategoryFeaturesRequestType oReq   = new GetCategoryFeaturesRequestType();
            oReq.Version                    = Service.sVersionId;
            oReq.ErrorLanguage              = ToolFunctions.msGetErrorLanguage(oClientInfo);
            oReq.FeatureID                  = new FeatureIDCodeType[2];
            oReq.FeatureID[0]               = FeatureIDCodeType.VariationsEnabled;
            oReq.FeatureID[1]               = FeatureIDCodeType.ListingDurations;
            oReq.DetailLevel                = new DetailLevelCodeType[1];
            oReq.DetailLevel[0]             = DetailLevelCodeType.ReturnAll;
                        
            try
            {
                //Get the web service 
                eBayAPIInterfaceService oService = Service.moGetService(oClientInfo, "GetCategoryFeatures");

                GetCategoryFeaturesResponseType oRes = oService.GetCategoryFeatures(oReq);

                if (oRes.Errors != null && oRes.Errors.Length > 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, oRes.Errors);

                    return false;
                }


                // Insert the codes and descriptions for listing duration
                string sInsert  = string.Empty;
                // Three tables are filled from this one response: duration types from
                // SiteDefaults, duration sets from FeatureDefinitions, and per-category rows from
                // Category.
                int    slSiteID = ToolFunctions.glGetCurrentSiteId(oClientInfo);

                DataMethods2.glDBDelete(oClientInfo, TableNames.tdebayListingDurationTypes, "SiteID=" + slSiteID.ToString(), wfEnumDataSources.wfDataSourceData);

                // Site defaults map each listing type to a duration set. DurationType holds the
                // listing type's enum member name and DurationSetID holds the reference's numeric
                // Value.
                if (oRes.SiteDefaults.ListingDuration != null)
                {
                    foreach (ListingDurationReferenceType oListingDuration in oRes.SiteDefaults.ListingDuration)
                    {
                        sInsert = "INSERT " + TableNames.tdebayListingDurationTypes +
                                              "(SiteID,DurationType,DurationSetID)" + 
                                              "VALUES($01,$02,$03)";
                            
                        sInsert = sInsert.Replace("$01", slSiteID,                                                                  true);
                        sInsert = sInsert.Replace("$02", DataTools.gsStr2Sql(Enum.GetName(typeof(ListingTypeCodeType), oListingDuration.type)),
                                                                          true);
                        sInsert = sInsert.Replace("$03", oListingDuration.Value,                                                    true);

                        DataMethods2.glDBExecute(oClientInfo, sInsert, wfEnumDataSources.wfDataSourceData);
                    }
                }


                // Insert the listing durations
                DataMethods2.glDBDelete(oClientInfo, TableNames.tdebayListingDurationSets, "SiteID=" + slSiteID.ToString(), wfEnumDataSources.wfDataSourceData);

                // Each definition expands into one row per duration string, all sharing its
                // durationSetID. A set with three durations therefore yields three rows.
                if (oRes.FeatureDefinitions.ListingDurations.ListingDuration != null)
                {
                    foreach (ListingDurationDefinitionType oListingDuration in oRes.FeatureDefinitions.ListingDurations.ListingDuration)
                    {
                        foreach (string sDuration in oListingDuration.Duration)
                        {
                            sInsert = "INSERT " + TableNames.tdebayListingDurationSets +
                                                  "(SiteID,DurationSetID,Duration)" + 
                                                  "VALUES($01,$02,$03)";

                            sInsert = sInsert.Replace("$01", slSiteID,                                                            true);                                    
                            sInsert = sInsert.Replace("$02", oListingDuration.durationSetID,                                      true);
                            sInsert = sInsert.Replace("$03", DataTools.gsStr2Sql(sDuration),                                      true);

                            DataMethods2.glDBExecute(oClientInfo, sInsert, wfEnumDataSources.wfDataSourceData);
                        }
                    }
                }

                
                
                
                // Insert the listing durations per category
                DataMethods2.glDBDelete(oClientInfo, TableNames.tdebayListingDurationCategories, "SiteID=" + slSiteID.ToString(), wfEnumDataSources.wfDataSourceData);

                // The table was emptied just above, so the existence check only sees rows written
                // earlier in this loop. The first listing-duration reference of a category is
                // stored, and any later reference for that category, or a repeat of the category,
                // is skipped.
                if (oRes.Category != null)
                {
                    foreach (CategoryFeatureType oElement in oRes.Category)
                    {
                        if (oElement.ListingDuration != null)
                        {
                            foreach (ListingDurationReferenceType oListingDuration in oElement.ListingDuration)
                            {
                                if (!DataMethods.gbDBExists(oClientInfo, "*",
                                                                            TableNames.tdebayListingDurationCategories,
                                                                            "SiteID=" + slSiteID.ToString() + 
                                                                            " AND CategoryID=" + DataTools.gsStr2Sql(oElement.CategoryID),
                                                                            wfEnumDataSources.wfDataSourceData))
                                {
                                    // Unlike the other inserts, this one uses named parameters
                                    // collected in QueryParams and executed through glDBExecutePQ.
                                    QueryParams oParams = new QueryParams();

                                    sInsert = "INSERT "             + TableNames.tdebayListingDurationCategories               + 
                                    "(SiteID,CategoryID,DurationType,DurationSetID,VariationsEnabled)" + 
                                    "VALUES(@SiteID,@CategoryID,@DurationType,@DurationSetID,";

                                    oParams.AddParamInt("SiteID",         slSiteID);
                                    oParams.AddParamString("CategoryID",  oElement.CategoryID);
                                    oParams.AddParamString("DurationType",Enum.GetName(typeof(ListingTypeCodeType), oListingDuration.type));
                                    oParams.AddParamInt("DurationSetID",  oListingDuration.Value);

                                    // VariationsEnabled is stored as 1 or 0 via Convert.ToInt16,
                                    // unlike the -1/0 flags in the shipping table. When it is
                                    // unspecified, a literal 0 closes the VALUES list instead of a
                                    // parameter.
                                    if (oElement.VariationsEnabledSpecified)
                                    {
                                        sInsert += "@VariationsEnabled)";
                                        oParams.AddParamInt("VariationsEnabled",Convert.ToInt16(oElement.VariationsEnabled));
                                    }
                                    else
                                    {                
                                        sInsert += "0)";
                                    }


                                    DataMethods2.glDBExecutePQ(oClientInfo, sInsert, oParams, wfEnumDataSources.wfDataSourceData);
                                }
                            }
                        }
                    }
                }

                return true;
            }
            catch (Exception e)
            {
                // Same handling as the other steps: log, record on the client's error list, and
                // return false. Tables already rewritten stay as they are.
                oClientInfo.LogSysEvent(e.Message);
                oClientInfo.oErrors.bAdd(e.Message);
                return false;
            }
        }


        /***********************************
         * ATTRIBUTE
         * ********************************/
        public static bool gbGetAllAttributeInformation(ClientInfo oClientInfo)
        {
            // The attribute refresh consists of the XSL step alone, and that step's result becomes
            // this method's result.
            if (!gbGetAttributesXSL(oClientInfo))   return false;

			return true;
        }


        /// <summary>
        /// Reads the stored attributes-XSL version under ebayAttributesXSLVersion plus the site id,
        /// using the same tsSettings scheme as the category version.
        /// </summary>
        private static string gsGetCurrentAttributesXSLVersion(ClientInfo oClientInfo)
        {
            // Current site
            int slCurrentSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);

            return DataMethods.gsGetDBValue(oClientInfo,
                                                    "SettingValue",
                                                    "tsSettings",
                                                    "Setting=" + DataTools.gsStr2Sql("ebayAttributesXSLVersion" + slCurrentSiteId.ToString()),
                                                    string.Empty,
                                                    wfEnumDataSources.wfDataSourceData);
        }


        ///*
        // * Sets the new version id for the attributes
        // */
        private static bool gbSetCurrentAttributesXSLVersion(ClientInfo oClientInfo, string sVersionID)
        {
            // Same delete-then-insert pattern as the other version setters, returning true only
            // when one row was inserted.
            string sInsert;
            int    slCurrentSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);

            sInsert = "INSERT tsSettings(Setting,SettingValue)VALUES($01,$02)";

            sInsert = sInsert.Replace("$01", DataTools.gsStr2Sql("ebayAttributesXSLVersion" + slCurrentSiteId.ToString()), true);
            sInsert = sInsert.Replace("$02", DataTools.gsStr2Sql(sVersionID),                                               true);

            DataMethods2.glDBDelete(oClientInfo, TableNames.tsSettings, "Setting=" + DataTools.gsStr2Sql("ebayAttributesXSLVersion" + slCurrentSiteId.ToString()), wfEnumDataSources.wfDataSourceData);

            if (DataMethods2.glDBExecute(oClientInfo, sInsert, wfEnumDataSources.wfDataSourceData) == 1)
                return true;
            else
                return false;
        }


        /*
         * Check if the attributes XSL was changed on eBay
         */
        private static bool gbAttributesXSLChangesExists(ClientInfo oClientInfo)
        {
			// No easy way to check.  This information is not sent in GetCategories.
            return true;
        }


        /*
         * Get the attributes XSL
        */
        private static bool gbGetAttributesXSL(ClientInfo oClientInfo)
        {
            // Returns true without any request, so gbGetAllAttributeInformation and the site-wide
            // chain carry on.
            return true;
        }

        /// <summary>
        /// Runs three refreshes in order: site details, categories, then attributes. It stops at
        /// the first false, so a failure in site details leaves the category tables untouched.
        /// </summary>
        public static bool gbGetAllSiteWideInformation(ClientInfo oClientInfo)
        {
            if (!gbGeteBaySiteDetails(oClientInfo))     return false;

            if (!gbGetAllCategoryInformation(oClientInfo)) return false;

            if (!gbGetAllAttributeInformation(oClientInfo)) return false;

            return true;
         }

        
	}
}
