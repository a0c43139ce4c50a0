/*
 * Builds two eBay sites in a local EbayTradingServer and raises the timer event through mTimer
 * with a chosen site ID. Site 3001 has currencies, a shipping location, two URLs, a payment method
 * and a two-level category tree, and site 3002 has one currency and one category. Site 3001 starts
 * with a refresh row dated yesterday, so the first run fetches and writes its data plus a row for
 * today, and a second run on the same day must make no server call. Switching to 3002 fetches only
 * that site and leaves 3001's data in place, and a run without ebaySiteId must call nothing and
 * write no row.
 */
using static TestSession;
using System;
using System.Linq;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 143 TimerUpdate from its tsSysEvents row (before TimerService/Timer, raised as the timer service
// program raises it): the site-wide data of the current site (general property ebaySiteId) comes from
// eBay (stubs/EbayTradingServer) at most once a day; a site refreshed yesterday is refreshed again,
// one refreshed today is not, and without a site nothing is asked.
public class EbayTimerUpdateTests
{
    /// <summary>
    /// Replaces the ebaySiteId property with sSiteID, or leaves it out when sSiteID is null. The
    /// session cache is cleared so the property is read again, and then the TimerService/Timer
    /// before-event is raised.
    /// </summary>
    static void mTimer(ClientInfo oClientInfo, string sSiteID)
    {
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdGeneralProperties WHERE PropertyName='ebaySiteId'");
        if (sSiteID != null)
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdGeneralProperties (PropertyName, DivisionNr, FiscalYear, PropertyValue) VALUES ('ebaySiteId', 0, 0, '" + sSiteID + "')");
        oClientInfo.oSessionCache.gbClearCache();
        string sMsg = "";
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", "", ref sMsg));
    }

    /// <summary>
    /// Joins every value of sField stored for one site, in sField order and each followed by ';',
    /// so a site with no rows gives an empty string.
    /// </summary>
    static string msValues(ClientInfo oClientInfo, string sField, string sTable, int lSiteID)
    {
        var frs = DataMethods.gfrsGetFastRecordset(oClientInfo, sField, sTable, "SiteID=" + lSiteID, "", sField);
        string s = "";
        while (!frs.EOF) { s += frs[0].sValue + ";"; frs.MoveNext(); }
        frs.Close();
        return s;
    }

    [Fact]
    public void TheTimerRefreshesTheSiteWideDataOfTheCurrentSiteOnceADay()
    {
        var oClientInfo = goSession();
        // SiteID -1 is cleared as well because the run without a site is checked under that value
        // at the end.
        foreach (string sTable in new[] { "tdebayTimerUpdate", "tdebayCurrencies", "tdebayPaymentOptions", "tdebayShippingLocations", "tdebayUrls", "tdebayCategories" })
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM " + sTable + " WHERE SiteID IN (3001, 3002, -1)");
        // The category version is stored in one setting per site, named with the site ID appended.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsSettings WHERE Setting IN ('ebayCategoryVersion3001', 'ebayCategoryVersion3002')");
        // A refresh row dated yesterday makes site 3001 due and later counts as one of its two
        // rows.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdebayTimerUpdate (UpdateDate, SiteID) VALUES (" + DataTools.gsDate2Sql(DateTime.Today.AddDays(-1)) + ", 3001)");

        using (var oEbay = new EbayTradingServer.EbayTradingServer())
        {
            var oGermany = new EbayTradingServer.EbayTradingServer.Site { CategoryVersion = "7" };
            oGermany.Currencies.Add("EUR");
            oGermany.ShippingLocations.Add(Tuple.Create("DE", "Deutschland"));
            oGermany.Urls.Add(Tuple.Create("ViewItemURL", "http://127.0.0.1/3001/item"));
            oGermany.Urls.Add(Tuple.Create("ViewUserURL", "http://127.0.0.1/3001/user"));
            oGermany.PaymentMethods.Add("PayPal");
            // In each tuple the third value is the parent: 30011 is its own parent and so the
            // root, and 30012 hangs under 30011 with no children, which makes it the only leaf.
            oGermany.Categories.Add(Tuple.Create("30011", "Buecher", "30011"));
            oGermany.Categories.Add(Tuple.Create("30012", "Romane", "30011"));
            oEbay.Sites["3001"] = oGermany;
            var oUK = new EbayTradingServer.EbayTradingServer.Site { CategoryVersion = "9" };
            oUK.Currencies.Add("GBP");
            oUK.Categories.Add(Tuple.Create("30021", "Books", "30021"));
            oEbay.Sites["3002"] = oUK;
            Environment.SetEnvironmentVariable("EBAY_TRADING_API_URL", oEbay.Url);
            try
            {
                mTimer(oClientInfo, "3001");
                Assert.Equal("EUR;", msValues(oClientInfo, "CurrencyName", "tdebayCurrencies", 3001));
                // CreditCard is stored even though only PayPal is added to the site, and it sorts
                // ahead of it.
                Assert.Equal("CreditCard;PayPal;", msValues(oClientInfo, "OptionDesc", "tdebayPaymentOptions", 3001));
                Assert.Equal("Deutschland;", msValues(oClientInfo, "LocationDesc", "tdebayShippingLocations", 3001));
                Assert.Equal("http://127.0.0.1/3001/item;http://127.0.0.1/3001/user;", msValues(oClientInfo, "Url", "tdebayUrls", 3001));
                Assert.Equal("30011;30012;", msValues(oClientInfo, "CategoryID", "tdebayCategories", 3001));
                Assert.Equal("30011", DataMethods.gsGetDBValue(oClientInfo, "CategoryParentID", "tdebayCategories", "SiteID=3001 AND CategoryID='30012'"));
                Assert.Equal("30012", DataMethods.gsGetDBValue(oClientInfo, "CategoryID", "tdebayCategories", "SiteID=3001 AND LeafCategory=-1"));
                // The site's CategoryVersion '7' is written to the setting
                // ebayCategoryVersion3001.
                Assert.Equal("7", DataMethods.gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='ebayCategoryVersion3001'"));
                // Exactly one row dated today, next to the seeded row from yesterday.
                Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdebayTimerUpdate", "SiteID=3001 AND UpdateDate=" + DataTools.gsDate2Sql(DateTime.Today)));

                // Refreshed today: no call to eBay, no second day row.
                int lCalls = oEbay.Calls.Count;
                mTimer(oClientInfo, "3001");
                Assert.Equal(lCalls, oEbay.Calls.Count);
                // Two rows in all: yesterday's seed and today's from the first run, so the second
                // run added none.
                Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdebayTimerUpdate", "SiteID=3001"));

                // Another site: its own data, the first site's stays.
                mTimer(oClientInfo, "3002");
                // The mark was taken before the second run, which made no calls, so it covers
                // exactly the calls of this run, and each must end with the site ID 3002.
                Assert.All(oEbay.Calls.Skip(lCalls), s => Assert.EndsWith(" 3002", s));
                Assert.Equal("GBP;", msValues(oClientInfo, "CurrencyName", "tdebayCurrencies", 3002));
                Assert.Equal("30021;", msValues(oClientInfo, "CategoryID", "tdebayCategories", 3002));
                // The refresh of 3002 leaves the currencies of 3001 untouched.
                Assert.Equal("EUR;", msValues(oClientInfo, "CurrencyName", "tdebayCurrencies", 3001));
                Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdebayTimerUpdate", "SiteID=3002"));

                // No site: nothing is asked or written.
                lCalls = oEbay.Calls.Count;
                mTimer(oClientInfo, null);
                Assert.Equal(lCalls, oEbay.Calls.Count);
                // SiteID -1 is the only value besides the two sites that the opening cleanup
                // clears, and no row may carry it.
                Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdebayTimerUpdate", "SiteID=-1"));
            }
            finally
            {
                // Both are cleared before the server is disposed, so later tests neither reach it
                // nor see this site.
                Environment.SetEnvironmentVariable("EBAY_TRADING_API_URL", null);
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdGeneralProperties WHERE PropertyName='ebaySiteId'");
            }
        }
    }
}
