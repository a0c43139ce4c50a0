using static TestSession;
using System.Web;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Xunit;

// The 081 jQuery and 084 shop elements, each on its own portal page (3001-3037) from its
// tdWPElementTypes row; 083 ProductPrice on portal page 2 (under its cache container 20) for a product the shop's template
// customer 9470 has no price of his own for: 147 takes the price list of the session's division.
public class PortalElementPagesTests
{
    static string msDrawPage(ClientInfo oClientInfo, int lPageID, string sQuery)
    {
        var oPage = new WPPage();
        Assert.True(oPage.bInit(new PortalInfo(oClientInfo, 1, new HttpRequest("", "http://127.0.0.1/Portal.aspx", sQuery)), lPageID));
        var osHTML = new FastString();
        oPage.bDrawElements(osHTML, 0);
        return osHTML.sString;
    }

    [Fact]
    public void ProductPriceFallsBackOnThePriceListOfTheDivision()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tsTempWPCache", "ElementID=20");
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdDivisions SET PricelistID=1401");
        try
        {
            Assert.Matches("Price_Price[^>]*>4[,.]50<", msDrawPage(oClientInfo, 2, "ProductID=3000001"));
        }
        finally
        {
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdDivisions SET PricelistID=0");
            DataMethods2.glDBDelete(oClientInfo, "tsTempWPCache", "ElementID=20");
        }
    }

    [Fact]
    public void EachJQueryAndShopAddElementIsDrawnFromItsRow()
    {
        var oClientInfo = goSession();
        for (int lPageID = 3001; lPageID <= 3037; lPageID++)
            msDrawPage(oClientInfo, lPageID, "ProductID=3000001");
        // The picture list of the Fancybox element (page 3004) as a group of links.
        Assert.Matches("<a id=\"Fancybox_img0\" class=\"group30004\"[^>]*href=\"[^\"]*/bilder/tasse.jpg\"></a>\\s*<a id=\"Fancybox_img1\"[^>]*/bilder/teller.jpg\"", msDrawPage(oClientInfo, 3004, ""));
        Assert.Contains("<select id=\"DeliveryAddressCombo\"", msDrawPage(oClientInfo, 3014, ""));
    }
}
