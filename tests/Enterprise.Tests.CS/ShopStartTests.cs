using static TestSession;
using dorrador.Sys.Data;
using Xunit;

// The start (web/Global.asax, run by web/host as AspSystemTests does) has 014's shop
// configuration save build the page caches of a shop whose caches are empty, as on a fresh database:
// shop 14's page then shows the customer login and the product groups, not the caches' placeholders.
public class ShopStartTests
{
    [Fact]
    public void StartBuildsTheCachesOfAShopThatHasNone()
    {
        DataMethods2.glDBExecute(goSession(), "UPDATE tdWebshopLanguages SET HTMLHeaderCache=NULL, HTMLLinkListCache=NULL WHERE WebShopID=14");
        // The shop visitor's session is refreshed too, so that a slow run does not meet the licence check's timeout.
        goSession("wf00000000-0000-0000-0000-000000003014");
        using (var oApp = new AspSystemTests.WebApp())
        {
            string sPage = oApp.sRequest("Shop/Shop.aspx?ClientID=wf00000000-0000-0000-0000-000000003014&Shop=14&Type=0&Language=D");
            Assert.Contains("<INPUT type=\"Password\" name=\"txtB2BLoginPWD\" >", sPage);
            Assert.Contains("<NOBR>Leuchten</NOBR>", sPage);
            Assert.DoesNotContain("@B2BLogin@", sPage);
            Assert.DoesNotContain("@ProductGroup@", sPage);
        }
    }
}
