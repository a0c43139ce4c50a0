//------------------------------------------------------------------------------------------------
//	System	: sales processing
//	File	: Categories.cs
// -----------------------------------------------------------------------------------------------
//	July 2010
// -----------------------------------------------------------------------------------------------
using System;
using System.Net.Http;
using System.Xml.Serialization;

using dorrador.Sys;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using dorrador.BusinessTasks;

using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;

namespace dorrador.BusinessTasks.Sales.Ebay
{
#region Modul Categories
/// <summary>
/// Mirrors eBay category data for the current site into local tables and answers lookups from them:
/// the category tree, sets excluded per category, site-wide and category-specific attribute sets,
/// and listing durations. Every query and insert is scoped by the SiteID from glGetCurrentSiteId,
/// so rows for different eBay sites can share one table. Suggested categories are fetched live from
/// the eBay API rather than read from these tables.
/// </summary>
public class Categories {
	/// <summary>
	/// Removes every tdebayCategories row of the current site and returns true whatever glDBDelete
	/// reports. Clearing first lets a later series of mbInsertCategory calls rebuild the site's
	/// tree without meeting rows already stored.
	/// </summary>
	internal static bool mbDeleteCategories(ClientInfo oClientInfo)
	{
		int iSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);
		DataMethods2.glDBDelete(oClientInfo, "tdebayCategories", "SiteID=" + System.Convert.ToString(iSiteId), PublicEnums.wfEnumDataSources.wfDataSourceData);
		return true;
	}

	/// <summary>
	/// Adds one category row for the current site. LeafCategory and ReservePriceAllowed are stored
	/// as the integers glCInt gives for the two flags.
	/// </summary>
	internal static bool mbInsertCategory(ClientInfo oClientInfo, string sCategoryID, string sCategoryName, string sCategoryParentID, bool bLeafCategory, bool bReservePriceAllowed)
	{
		// The $nn markers are placeholders filled by the Replace calls below. They are not in
		// column order: $05 is SiteID and $06 is ReservePriceAllowed.
		string sSql = "INSERT tdebayCategories(SiteID,CategoryID,CategoryName,CategoryParentID,LeafCategory,ReservePriceAllowed)VALUES($05,$01,$02,$03,$04,$06)";
		int iSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);
		// String values go through gsStr2Sql before they are placed in the statement; the numeric
		// SiteID and the flag integers are inserted as they are.
		sSql = StringFunctions.Replace(sSql, "$01", DataTools.gsStr2Sql(sCategoryID), true);
		sSql = StringFunctions.Replace(sSql, "$02", DataTools.gsStr2Sql(sCategoryName), true);
		sSql = StringFunctions.Replace(sSql, "$03", DataTools.gsStr2Sql(sCategoryParentID), true);
		sSql = StringFunctions.Replace(sSql, "$04", DataTypeFunctions.glCInt(bLeafCategory), true);
		sSql = StringFunctions.Replace(sSql, "$05", iSiteId, true);
		sSql = StringFunctions.Replace(sSql, "$06", DataTypeFunctions.glCInt(bReservePriceAllowed), true);
		// Succeeds only when exactly one row was affected. Any other count, including 0, gives
		// false.
		return DataMethods2.glDBExecute(oClientInfo, sSql, PublicEnums.wfEnumDataSources.wfDataSourceData) == 1;
	}

	/// <summary>
	/// Clears the current site's exclusion rows and always returns true. msGetCategoryCSID reads
	/// these rows to drop site-wide sets for particular categories.
	/// </summary>
	internal static bool mbDeleteExcludeCategories(ClientInfo oClientInfo)
	{
		int iSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);
		DataMethods2.glDBDelete(oClientInfo, "tdebayExcludeCategories", "SiteID=" + System.Convert.ToString(iSiteId), PublicEnums.wfEnumDataSources.wfDataSourceData);
		return true;
	}

	/// <summary>
	/// Records that attribute set lAttributeSetID does not apply to category sExcludeCategoryID on
	/// the current site. Returns true only when one row was inserted.
	/// </summary>
	internal static bool mbInsertExcludeCategory(ClientInfo oClientInfo, int lAttributeSetID, string sExcludeCategoryID)
	{
		string sSql = "INSERT tdebayExcludeCategories(SiteID,AttributeSetID,ExcludeCategoryID)VALUES($03,$01,$02)";
		int iSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);
		sSql = StringFunctions.Replace(sSql, "$01", lAttributeSetID, true);
		sSql = StringFunctions.Replace(sSql, "$02", DataTools.gsStr2Sql(sExcludeCategoryID), true);
		sSql = StringFunctions.Replace(sSql, "$03", iSiteId, true);
		return DataMethods2.glDBExecute(oClientInfo, sSql, PublicEnums.wfEnumDataSources.wfDataSourceData) == 1;
	}

	/// <summary>
	/// Clears the site-wide attribute sets of the current site and always returns true.
	/// </summary>
	internal static bool mbDeleteSiteWideCharacteristics(ClientInfo oClientInfo)
	{
		int iSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);
		DataMethods2.glDBDelete(oClientInfo, "tdebaySiteWideCharacteristics", "SiteID=" + System.Convert.ToString(iSiteId), PublicEnums.wfEnumDataSources.wfDataSourceData);
		return true;
	}

	/// <summary>
	/// Stores one site-wide attribute set with its name. msGetCategoryCSID can filter on that name
	/// as well as on the ID.
	/// </summary>
	internal static bool mbInsertSiteWideCharacteristic(ClientInfo oClientInfo, int lAttributeSetID, string sAttributeSetName)
	{
		string sSql = "INSERT tdebaySiteWideCharacteristics(SiteID,AttributeSetID,AttributeSetName)VALUES($03,$01,$02)";
		int iSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);
		sSql = StringFunctions.Replace(sSql, "$01", lAttributeSetID, true);
		sSql = StringFunctions.Replace(sSql, "$02", DataTools.gsStr2Sql(sAttributeSetName), true);
		sSql = StringFunctions.Replace(sSql, "$03", iSiteId, true);
		return DataMethods2.glDBExecute(oClientInfo, sSql, PublicEnums.wfEnumDataSources.wfDataSourceData) == 1;
	}

	/// <summary>
	/// Clears the category-specific attribute set links of the current site and always returns
	/// true.
	/// </summary>
	internal static bool mbDeleteCharacteristicSets(ClientInfo oClientInfo)
	{
		int iSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);
		DataMethods2.glDBDelete(oClientInfo, "tdebayCharacteristicSets", "SiteID=" + System.Convert.ToString(iSiteId), PublicEnums.wfEnumDataSources.wfDataSourceData);
		return true;
	}

	/// <summary>
	/// Links attribute set lAttributeSetID to one category on the current site. Returns true only
	/// when one row was inserted.
	/// </summary>
	internal static bool mbInsertCharacteristicSet(ClientInfo oClientInfo, int lAttributeSetID, string sCategoryID)
	{
		string sSql = "INSERT tdebayCharacteristicSets(SiteID,AttributeSetID,CategoryID)VALUES($03,$01,$02)";
		int iSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);
		sSql = StringFunctions.Replace(sSql, "$01", lAttributeSetID, true);
		sSql = StringFunctions.Replace(sSql, "$02", DataTools.gsStr2Sql(sCategoryID), true);
		sSql = StringFunctions.Replace(sSql, "$03", iSiteId, true);
		return DataMethods2.glDBExecute(oClientInfo, sSql, PublicEnums.wfEnumDataSources.wfDataSourceData) == 1;
	}

	/// <summary>
	/// Returns the attribute set IDs that apply to a category: first the site-wide sets not
	/// excluded for it, then the sets linked to it directly. For example, 2 site-wide sets plus 1
	/// linked set give an array of 3 with the site-wide IDs at indexes 0 and 1. Returns null, not
	/// an empty array, when neither query finds a row.
	/// </summary>
	internal static int[] msGetCategoryCSID(ClientInfo oClientInfo, string sCategoryID, bool bReturnPolicy)
	{
		int iSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);
		// The NOT IN subquery drops a site-wide set when tdebayExcludeCategories lists this
		// category for that same set and site.
		string sClause = "sw.SiteID=" + System.Convert.ToString(iSiteId) + " AND " + DataTools.gsStr2Sql(sCategoryID) + " NOT IN (SELECT ExcludeCategoryID FROM tdebayExcludeCategories ec WHERE ec.AttributeSetID=sw.AttributeSetID AND ec.SiteID=" + System.Convert.ToString(iSiteId) + ")";
		// When bReturnPolicy is false, set 2136 and any set named "Return Policy" are left out as
		// well.
		if (!bReturnPolicy) sClause = DataTools.gsClauseAnd(sClause, "AttributeSetID<>2136 AND AttributeSetName<>" + DataTools.gsStr2Sql("Return Policy"));
		FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "AttributeSetID", "tdebaySiteWideCharacteristics sw", sClause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
		int[] lRet = null;
		int iCount = 0;
		// If there are no site-wide rows, lRet stays null and iCount stays 0, so the second pass
		// writes from index 0.
		if (!frs.EOF) {
			iCount = frs.RecordCount;
			lRet = new int[iCount];
			while (!frs.EOF) {
				// Each value is placed at the recordset's AbsolutePosition rather than at a
				// separate counter.
				lRet[frs.AbsolutePosition] = frs[0].lValue;
				frs.MoveNext();
			}
		}
		frs.Close();
		frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "AttributeSetID", "tdebayCharacteristicSets", "SiteID=" + System.Convert.ToString(iSiteId) + " AND CategoryID=" + DataTools.gsStr2Sql(sCategoryID), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
		if (!frs.EOF) {
			// Keeps the site-wide result so it can be copied into the front of a larger array.
			// Category-specific IDs are then written after it at iCount plus their position.
			int[] lSiteWide = lRet;
			lRet = new int[iCount + frs.RecordCount];
			if (lSiteWide != null) Array.Copy(lSiteWide, lRet, iCount);
			while (!frs.EOF) {
				lRet[iCount + frs.AbsolutePosition] = frs[0].lValue;
				frs.MoveNext();
			}
		}
		frs.Close();
		return lRet;
	}

	/// <summary>
	/// Builds the path of names from the root down to the given category, joined with " &gt; ", by
	/// walking CategoryParentID upward one query at a time. For example, C with parent B, and B
	/// with parent A whose parent is empty, gives "A &gt; B &gt; C".
	/// </summary>
	public static string gsGetCategoryFullPath(ClientInfo oClientInfo, string sCategoryID)
	{
		FastRecordset frs = null;
		string sRet = "";
		int iSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);
		while (!string.IsNullOrEmpty(sCategoryID)) {
			frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "CategoryParentID,CategoryName", "tdebayCategories", "SiteID=" + System.Convert.ToString(iSiteId) + " AND CategoryID=" + DataTools.gsStr2Sql(sCategoryID), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			// A category missing from the table ends the walk, so the path holds only the names
			// found up to that point. An unknown starting ID gives "".
			if (frs.EOF) {
				sCategoryID = "";
			} else {
				sCategoryID = frs[0].sValue;
				if (!string.IsNullOrEmpty(sRet)) {
					// Each parent found is put in front, because the walk goes from the leaf
					// toward the root.
					sRet = frs[1].sValue + " > " + sRet;
				} else {
					sRet = frs[1].sValue;
				}
			}
			frs.Close();
		}
		return sRet;
	}

  /// <summary>
  /// Asks eBay's GetSuggestedCategories for categories that match a free-text query and returns
  /// them as an XML string: a Categories element with TotalCount, then one Category element with
  /// ID, Name and PercentItemFound for each suggestion kept. Returns "" when eBay reports errors or
  /// any exception is thrown.
  /// </summary>
  public static string gsGetSuggestedCategories(ClientInfo oClientInfo, string sQuery)
  {
    GetSuggestedCategoriesRequestType oRequest = new GetSuggestedCategoriesRequestType();
    oRequest.Version = Service.sVersionId;
    oRequest.ErrorLanguage = ToolFunctions.msGetErrorLanguage(oClientInfo);
    oRequest.Query = sQuery;
    eBayAPIInterfaceService oService;
    try {
			oService = Service.moGetService(oClientInfo,"GetSuggestedCategories");
      GetSuggestedCategoriesResponseType oResponse = oService.GetSuggestedCategories(oRequest);
      // Any error entry in the response is logged and the whole result is dropped, even if
      // categories came back too.
      if (oResponse.Errors != null && oResponse.Errors.Length >0) {
        ToolFunctions.mLogErrors(oClientInfo, oResponse.Errors);
        return "";
      } else {
	      FastString sbOut = new FastString();
				string sCategoryName = "";
				CategoryType oCat = null;
				sbOut.bAppend("<Categories>");
		    // TotalCount is eBay's CategoryCount. It can be larger than the number of Category
		    // elements, because expired and virtual categories are skipped below. When no count is
		    // given, TotalCount 0 is written and the array is not read.
		    if (oResponse.CategoryCountSpecified == true) {
					sbOut.bAppend(ToolFunctions.msGetXmlElement("TotalCount", DataTypeFunctions.gsCStr(oResponse.CategoryCount)));
					if (oResponse.CategoryCount > 0) {
						for (int i=0; i<=oResponse.SuggestedCategoryArray.SuggestedCategory.Length-1; i++) {
							oCat = oResponse.SuggestedCategoryArray.SuggestedCategory[i].Category;
							sCategoryName = "";
							if (oCat.ExpiredSpecified && oCat.Expired == true) continue;
							if (oCat.VirtualSpecified && oCat.Virtual == true) continue;
							sbOut.bAppend("<Category>");
							if (oCat.CategoryParentName != null) {
								foreach (var sParentName in oCat.CategoryParentName) {
									// Parent names come first, each followed by " > ", so the name
									// reads as a full path ending in the category's own name.
									sCategoryName += sParentName + " > ";
								}
							}
							sCategoryName += oCat.CategoryName;
							// Only the name is XML-encoded here, because it is free text; the ID
							// and percentage are passed to msGetXmlElement as they are.
							sCategoryName = XmlFunctions.gsXMLEncode(sCategoryName);
							sbOut.bAppend(ToolFunctions.msGetXmlElement("ID", oCat.CategoryID));
							sbOut.bAppend(ToolFunctions.msGetXmlElement("Name", sCategoryName));
							sbOut.bAppend(ToolFunctions.msGetXmlElement("PercentItemFound", DataTypeFunctions.gsCStr(oResponse.SuggestedCategoryArray.SuggestedCategory[i].PercentItemFound)));
							sbOut.bAppend("</Category>");
						}
					}
		    } else sbOut.bAppend(ToolFunctions.msGetXmlElement("TotalCount", "0"));
				sbOut.bAppend("</Categories>");
        return sbOut.sString;
      }
    }
    catch (System.Exception oError) {
      // Errors are logged as a system event and not rethrown; callers only see an empty string.
      oClientInfo.LogSysEvent(oError.Message);
      return "";
    }
  }

  /// <summary>
  /// Joins the listing durations of gsGetCategoryListingDurations with ";". For example, two
  /// entries "3 X" and "7 X" give "3 X;7 X;" and then lose the trailing semicolon.
  /// </summary>
  public static string gsGetCategoryListingDurationsString(ClientInfo oClientInfo, string sCategoryID, string sDurationType)
  {
    string sListingDurations = "";
    string[] sLDArr = gsGetCategoryListingDurations(oClientInfo, sCategoryID, sDurationType);
    foreach (string s in sLDArr) {
      sListingDurations += s + ";";
    }
    // The trailing ";" is removed only when the joined text is longer than 3 characters. An empty
    // list gives "".
    if (sListingDurations.Length > 3) sListingDurations = sListingDurations.Substring(0, sListingDurations.Length-1);
    return sListingDurations;
  }

  /// <summary>
  /// Returns the listing durations allowed for a category and duration type, sorted, with the
  /// translated day word added to non-zero numeric entries. It uses the durations linked to the
  /// category itself, or else to its nearest ancestor that has a link for this duration set.
  /// Without such a link it falls back to every duration in the set. It returns an empty array,
  /// never null.
  /// </summary>
  public static string[] gsGetCategoryListingDurations(ClientInfo oClientInfo, string sCategoryID, string sDurationType)
  {
    string[] sRet = null;
    FastRecordset frs = null;
		string sReferenceCategory = "";
    string sDays = Dictionary.gsTranslate(oClientInfo, "Tage");
		int iSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);
    // Resolves the duration type to its DurationSetID for the current site. 0 is used when no row
    // matches.
    int iSetID = DataMethods.glGetDBValue(oClientInfo, "DurationSetID", "tdebayListingDurationTypes", "SiteID=" + System.Convert.ToString(iSiteId) + " AND DurationType=" + DataTools.gsStr2Sql(sDurationType), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
		if (DataMethods.gbDBExists(oClientInfo, "DurationSetID", "tdebayListingDurationCategories", "SiteID=" + System.Convert.ToString(iSiteId) + " AND DurationSetID=" + System.Convert.ToString(iSetID) + " AND CategoryID=" + DataTools.gsStr2Sql(sCategoryID), PublicEnums.wfEnumDataSources.wfDataSourceData)) {
			sReferenceCategory = sCategoryID;
		} else {
			string sParentCategoryID = sCategoryID;
			// Climbs the parent chain one level per query and stops at the first ancestor that has
			// a link for the set. The loop also ends when a category has no parent row, because
			// gsGetDBValue then returns the "" default.
			while (!string.IsNullOrEmpty(sParentCategoryID)) {
				sParentCategoryID = DataMethods.gsGetDBValue(oClientInfo, "CategoryParentID", "tdebayCategories", "SiteID=" + System.Convert.ToString(iSiteId) + " AND CategoryID=" + DataTools.gsStr2Sql(sParentCategoryID), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (DataMethods.gbDBExists(oClientInfo, "DurationSetID", "tdebayListingDurationCategories", "SiteID=" + System.Convert.ToString(iSiteId) + " AND DurationSetID=" + System.Convert.ToString(iSetID) + " AND CategoryID=" + DataTools.gsStr2Sql(sParentCategoryID), PublicEnums.wfEnumDataSources.wfDataSourceData)) {
					sReferenceCategory = sParentCategoryID;
					sParentCategoryID = "";
				}
			}
		}
    if (!string.IsNullOrEmpty(sReferenceCategory)) {
      // Reads the durations through the link table joined to the set table, ordered by Duration.
      frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "elds.Duration", "tdebayListingDurationCategories eldc INNER JOIN tdebayListingDurationSets elds ON eldc.SiteID=elds.SiteID AND eldc.DurationSetID=elds.DurationSetID", "eldc.SiteID="+System.Convert.ToString(iSiteId) + " AND eldc.DurationSetID=" + iSetID + " AND eldc.CategoryID=" + DataTools.gsStr2Sql(sReferenceCategory), "", "Duration", PublicEnums.wfEnumDataSources.wfDataSourceData);
      if (!frs.EOF) {
        sRet = new string[frs.RecordCount];
        while (!frs.EOF) {
          // A value containing "_" is reduced to the part after its first underscore, so "Days_7"
          // becomes "7". Values without an underscore are kept whole.
          if (StringFunctions.InStr(-1, frs[0].sValue, "_", true) > 0)
            sRet[frs.AbsolutePosition] = StringFunctions.Split(frs[0].sValue, "_")[1];
          else
            sRet[frs.AbsolutePosition] = frs[0].sValue;
          frs.MoveNext();
        }
      }
      frs.Close();
    }
    // This fallback runs when no category or ancestor was linked, and also when the linked query
    // returned no rows.
    if (sRet == null) {
      frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "Duration", "tdebayListingDurationSets", "SiteID=" + System.Convert.ToString(iSiteId) + " AND DurationSetID=" + iSetID, "", "Duration", PublicEnums.wfEnumDataSources.wfDataSourceData);
      if (!frs.EOF) {
        sRet = new string[frs.RecordCount];
        while (!frs.EOF) {
          if (StringFunctions.InStr(-1, frs[0].sValue, "_", true) > 0)
            sRet[frs.AbsolutePosition] = StringFunctions.Split(frs[0].sValue, "_")[1];
          else
            sRet[frs.AbsolutePosition] = frs[0].sValue;
          frs.MoveNext();
        }
      }
      frs.Close();
    }
		// sort...
		if (sRet != null) {
			// Sorting happens before the day word is added, so the helper compares the bare
			// values.
			ToolFunctions.mbSortStringNumberArray(ref sRet);
			for (int i=sRet.Length-1; i>=0; i--) {
				// Entries whose glCInt value is 0 are left without the day word.
				if (DataTypeFunctions.glCInt(sRet[i]) != 0)
					sRet[i] = sRet[i] + " " + sDays;
			}
		} else sRet = new string[0];
    return sRet;
  }
}
#endregion

#region Modul SendTrackingNumber
/// <summary>
/// Sends shipment tracking data for a sold item to eBay through the CompleteSale call.
/// </summary>
public class SendTrackingNumber {
	/// <summary>
	/// Numeric carrier codes. gbSendTrackingNumber does not use them; it takes the carrier as a
	/// string.
	/// </summary>
	public enum wfShippingCarrierCodeType
	{
		DHL = 1,
		DHLEXPRESS = 2,
		DPD = 3,
		FedEx = 4,
		GLS = 5,
		Hermes = 6,
		UPS = 7,
		USPS = 8,
		SwissPost = 9,
		TNT = 10,
		TNTEXPRESS = 11,
		Other = 12
	}

  /// <summary>
  /// Sends one tracking number and carrier for the sale identified by item ID and transaction ID.
  /// Returns true only when eBay's response has no errors.
  /// </summary>
  public static bool gbSendTrackingNumber(ClientInfo oClientInfo, string sItemID, string sTransactionID, string sTrackingNumber, string sCarrierUsed)
  {
    CompleteSaleRequestType oRequest = new CompleteSaleRequestType();
    CompleteSaleResponseType oResponse = new CompleteSaleResponseType();
    eBayAPIInterfaceService oService = new eBayAPIInterfaceService();
		// CompleteSale takes an array of tracking details; this call always sends exactly one
		// entry.
		ShipmentTrackingDetailsType[] oShipmentTrackingDetails = new ShipmentTrackingDetailsType[1] {new ShipmentTrackingDetailsType()};
		ShipmentType oShipmentType = new ShipmentType();

    oRequest.Version = Service.sVersionId;
    oRequest.ErrorLanguage = ToolFunctions.msGetErrorLanguage(oClientInfo);
    oShipmentTrackingDetails[0].ShipmentTrackingNumber = sTrackingNumber;
    oShipmentTrackingDetails[0].ShippingCarrierUsed = sCarrierUsed;
    oShipmentType.ShipmentTrackingDetails = oShipmentTrackingDetails;
    oRequest.Shipment = oShipmentType;
    oRequest.ItemID = sItemID;
    oRequest.TransactionID = sTransactionID;

    try {
	    // The service comes from moGetService for this client and call name, replacing the plain
	    // instance created above.
	    oService = Service.moGetService(oClientInfo,"CompleteSale");
	    oResponse = oService.CompleteSale(oRequest);
      if (oResponse.Errors != null && oResponse.Errors.Length>0) {
        ToolFunctions.mLogErrors(oClientInfo, oResponse.Errors);
        return false;
      } else {
	      return true;
      }
    }
    catch (System.SystemException oError) {
      oClientInfo.LogSysEvent(oError.Message);
			oClientInfo.oErrors.bAdd(oError.Message);
      return false;
    }
  }
}
#endregion

#region Modul OrderItem
/// <summary>
/// Holds the state of an eBay order as read from an OrderType. Most members are read-only
/// properties backed by private fields.
/// </summary>
public class OrderItem {
	public enum wfCheckoutStatus
	{
		/// <summary>
		/// Values match the eBay checkout status codes through a direct cast in
		/// gbInitializeItemOrderType, so their numbers must keep eBay's order.
		/// </summary>
		BuyerRequestsTotal = 2,
		CheckoutComplete = 0,
		CheckoutInComplete = 1,
		SellerResponded = 3
	}

	public enum wfPaymentMethodUsed
	{
		/// <summary>
		/// These values are also taken from eBay's payment method enum by a direct numeric cast; an
		/// unmatched number gives an enum value without a name.
		/// </summary>
		AmEx = 2,
		CashInPerson = 22,
		CashOnPickup = 12,
		COD = 6,
		MoneyXferAccepted = 13,
		MoneyXferAcceptedInCheckout = 14,
		Other = 9,
		None = 0,
		PayPal = 10,
		VisaMC = 7,
		ELV = 23,
		Moneybookers = 27
	}

  /// <summary>
  /// Within this class, only the fields assigned in gbInitializeItemOrderType and moItem, through
  /// the oItem setter, ever receive values. Every other field keeps its default.
  /// </summary>
  private ListedItem moItem;
  private string msBuyerMessage;
  private DateTime mdtPaidTime;
  private DateTime mdtCreateTime;
  private string msPayPalEMail;
  private int mlQuantityPurchased;
  private DateTime mdtShippedTime;
  private decimal mcAmountPaid;
  private User moBuyer;
  private string msTransactionID;
  private decimal mcTransactionPrice;
  private string msTransactionPriceCurrency;
  private wfCheckoutStatus moCheckoutStatus;
  private wfPaymentMethodUsed moPaymentMethodUsed;
  private System.DateTime mdtLastTimeModified;
  private int mlOrderID;
  private bool mbPaid;
  private bool mbShipped;
  private Address moShippingAddress;
  private string msSelectedShippingService;
  private string msSelectedShippingServiceDesc;
  private decimal mcSelectedShippingServicePrice;
  private string msSelectedShippinServicePriceCurrency;
  private TransactionItem[] moTransactionItems;

  public ListedItem oItem { 
    get { return moItem; } 
    set { moItem = value; }
  }
  public string sBuyerMessage { 
    get { return msBuyerMessage; } 
  }
  public DateTime dtPaidTime { 
    get { return mdtPaidTime; } 
  }
  public DateTime dtCreateTime { 
    get { return mdtCreateTime; } 
  }
  public string sPayPalEMail { 
    get { return msPayPalEMail; } 
  }
  public int lQuantityPurchased { 
    get { return mlQuantityPurchased; } 
  }
  public DateTime dtShippedTime { 
    get { return mdtShippedTime; } 
  }
  public decimal cAmountPaid { 
    get { return mcAmountPaid; } 
  }
  public User oBuyer { 
    get { return moBuyer; } 
  }
  public string sTransactionID { 
    get { return msTransactionID; } 
  }
  public decimal cTransactionPrice { 
    get { return mcTransactionPrice; } 
  }
  public string sTransactionPriceCurrency { 
    get { return msTransactionPriceCurrency; } 
  }
  public wfCheckoutStatus oCheckoutStatus { 
    get { return moCheckoutStatus; } 
  }
  public wfPaymentMethodUsed oPaymentMethodUsed { 
    get { return moPaymentMethodUsed; } 
  }
  public System.DateTime dtLastTimeModified { 
    get { return mdtLastTimeModified; } 
  }
  public int lOrderID { 
    get { return mlOrderID; } 
  }
  public bool bPaid { 
    get { return mbPaid; } 
  }
  public bool bShipped { 
    get { return mbShipped; } 
  }
  public Address oShippingAddress { 
    get { return moShippingAddress; } 
  }
  public string sSelectedShippingService { 
    get { return msSelectedShippingService; } 
  }
  public string sSelectedShippingServiceDesc { 
    get { return msSelectedShippingServiceDesc; } 
  }
  public decimal cSelectedShippingServicePrice { 
    get { return mcSelectedShippingServicePrice; } 
  }
  public string sSelectedShippingServicePriceCurrency { 
    get { return msSelectedShippinServicePriceCurrency; } 
  }
  public TransactionItem[] oTransactionItems { 
    get { return moTransactionItems; } 
  }

  /// <summary>
  /// Copies the optional parts of an eBay order into the fields. Each value is taken only when it
  /// is non-null or its Specified flag is set, so a field that eBay leaves unset keeps its previous
  /// value. Always returns true.
  /// </summary>
  public bool gbInitializeItemOrderType(ClientInfo oClientInfo, OrderType oOrderItem)
  {
		int iSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);
    // The eBay OrderID is stored as the transaction ID.
    if (oOrderItem.OrderID != null) msTransactionID = oOrderItem.OrderID;
    if (oOrderItem.BuyerCheckoutMessage != null) msBuyerMessage = oOrderItem.BuyerCheckoutMessage;
    if (oOrderItem.CheckoutStatus.StatusSpecified == true) moCheckoutStatus = (wfCheckoutStatus)oOrderItem.CheckoutStatus.Status;
    if (oOrderItem.CheckoutStatus.PaymentMethodSpecified == true) {
      // If the cast throws, the payment method falls back to None instead of failing the whole
      // copy.
      try {
        moPaymentMethodUsed = (wfPaymentMethodUsed)oOrderItem.CheckoutStatus.PaymentMethod;
      } catch {
        moPaymentMethodUsed = wfPaymentMethodUsed.None;
      }
    }
    if (oOrderItem.CheckoutStatus.LastModifiedTimeSpecified == true) mdtLastTimeModified = oOrderItem.CheckoutStatus.LastModifiedTime;
    if (oOrderItem.CreatedTimeSpecified == true) mdtCreateTime = oOrderItem.CreatedTime;
    if (oOrderItem.PaidTimeSpecified == true) mdtPaidTime = oOrderItem.PaidTime;
    return true;
  }
}
#endregion

#region Custom Event classes
/// <summary>
/// Handles events on payments recorded for open items. When the "ebayOpenItemSetPaid" property is
/// on and the open item is fully settled, it marks the matching eBay sales as paid.
/// </summary>
public class EventOpenItemAddPaymentDebt : dorrador.Sys.Main.ISysEvents2 {
	/// <summary>
	/// Runs after a payment is posted. It returns quietly when the feature is off, the item still
	/// has an amount due, or no sales order matches. Otherwise, for each position of the order, it
	/// marks every eBay item row with that reference number and the same customer as paid.
	/// </summary>
	public void OnAfter(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
	{
		dorrador.Sys.Tools.DynamicObject oEventParams = new dorrador.Sys.Tools.DynamicObject();
		try {
			int lOpenItemId;
			int lOpenItemSubId;
			System.DateTime pdtPaymentDate;
			string sCurrUnitExternal;
			decimal cPaymentExternal;
			decimal cCashDiscountExternal;
			bool bCompleted;
			int lAccountID;
			string sDocumentNumber;
			dorrador.Sys.Data.Recordset oPayRs;
			int lOrderId;
			dorrador.Sys.Data.Recordset oOrderPosRs;
			dorrador.Sys.Data.Recordset oOrderRs;
			// A general property value of 0 turns the feature off. 0 is also the default passed
			// here.
			int lSetPaid = dorrador.Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "ebayOpenItemSetPaid", null, 0, 0);
			// feature is disabled
			if (lSetPaid == 0) return;
			// get param
			oEventParams = ((dorrador.Sys.Tools.DynamicObject)oParam);
			// Reads the payment details that the publisher put into the DynamicObject parameter.
			lOpenItemId = oEventParams.get_lProp("OpenItemID");
			lOpenItemSubId = oEventParams.get_lProp("OpenItemSubID");
			pdtPaymentDate = oEventParams.get_dtProp("PaymentDate");
			sCurrUnitExternal = oEventParams.get_sProp("CurrUnitExternal");
			cPaymentExternal = oEventParams.get_cProp("PaymentExternal");
			cCashDiscountExternal = oEventParams.get_cProp("CashDiscountExternal");
			bCompleted = oEventParams.get_bProp("Completed");
			lAccountID = oEventParams.get_lProp("AccountID");
			sDocumentNumber = oEventParams.get_sProp("DocumentNumber");
			oPayRs = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdOpenItemsDebtMain", "OpenItemID=" + System.Convert.ToString(lOpenItemId), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			// The item counts as open while SumInvoiced exceeds SumPayed plus SumCashDiscount. For
			// example, 100 invoiced against 95 paid and 3 discount returns here, while 97 paid
			// would go on.
			if (oPayRs.get_Item("SumInvoiced").cValue > oPayRs.get_Item("SumPayed").cValue + oPayRs.get_Item("SumCashDiscount").cValue)
			// we where here just because of this, so we check here our extended conditions
				return;
			// The order is found by matching the document number against either OrderNumber or
			// ReferenceText. 0 means no order was found.
			lOrderId = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOrders", "OrderNumber=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sDocumentNumber) + " or ReferenceText=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sDocumentNumber), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (lOrderId == 0)
				return;
			// Each position's ReferenceNumber is used below as an eBay ItemID, together with the
			// order's CustomerID.
			oOrderPosRs = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "tdSalesOrderPos.ReferenceNumber,tdSalesOrders.CustomerID", "tdSalesOrderPos inner join tdSalesOrders on tdSalesOrderPos.OrderID = tdSalesOrders.OrderID", "tdSalesOrders.OrderID=" + System.Convert.ToString(lOrderId), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!oOrderPosRs.EOF) {
				// Limiting the match to orders of the same customer keeps an item ID that appears
				// in other customers' orders from being marked paid.
				oOrderRs = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdebayItems inner join tdSalesOrders on tdSalesOrders.OrderID = tdebayItems.OrderID", "ItemID=" + dorrador.Sys.Data.DataTools.gsStr2Sql(oOrderPosRs.get_Item("ReferenceNumber").sValue) + " and tdSalesOrders.CustomerID=" + oOrderPosRs.get_Item("CustomerID").lValue.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				while (!oOrderRs.EOF) {
					// have to find one
					dorrador.BusinessTasks.Sales.Ebay.Items.gbMarkAsPaid(oClientInfo, oOrderRs.get_Item("ItemID").sValue, oOrderRs.get_Item("TransactionID").sValue);
					oOrderRs.MoveNext();
				}
				oOrderPosRs.MoveNext();
			}
		} catch (System.Exception) {
		}
	}
	
	/// <summary>
	/// No work is done before the event, and bCancel is never set.
	/// </summary>
	public void OnBefore(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
	{
	}
	
	/// <summary>
	/// Info notifications are ignored.
	/// </summary>
	public void OnInfo(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
	{
	}
}
#endregion
}
