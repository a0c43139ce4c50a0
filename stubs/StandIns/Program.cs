// The stand-in servers of the web start (web/start.sh runs this beside the host and ends it with
// the host): the geocoder, the IP-location service, eBay's Trading API, PayPal, a Shopware and a
// Magento shop and DATEV online, each on a free port of 127.0.0.1. It points the program's settings
// at them in the session given (the schema's): the general properties GeocoderURL,
// WebportalReportCountryCodeURL and DATEVOnline_URL, the user preference BasePayPal_URL (all users)
// and the APIURL of the schema's shops (a Magento shop's http://127.0.0.1/rest/, a Shopware shop's
// http://127.0.0.1/api/), and the option OAuth2TokenURL at the identity platform's token endpoint
// (stubs/IdentityPlatform, a sign-in stand-in); then it writes eBay's address, which the proxy reads from
// the environment (EBAY_TRADING_API_URL), as its one line of output and runs until it is ended.
// eBay's site-wide data of the German site (77) are its own small table, as the geocoder's addresses.
// It also runs the SMTP server (stubs/SmtpMailServer) on SMTP's port 25 of 127.0.0.1, keeping the mails
// in /var/lib/dorrador/mails, and sets the option SMTPServer (registry, Options) to 127.0.0.1.
using System;
using System.Threading;
using dorrador.Sys.Data;
using dorrador.Sys.Main;

static class Program
{
    static void Main(string[] args)
    {
        var oGeocoder = new Geocoder.GeocoderServer();
        var oIpLocation = new IpLocation.IpLocationServer();
        var oEbay = new EbayTradingServer.EbayTradingServer();
        var oPayPal = new PayPalServer.PayPalServer();
        var oShopware = new ShopwareServer.ShopwareServer();
        var oMagento = new MagentoServer.MagentoServer();
        var oDatev = new DatevOnlineServer.DatevOnlineServer();
        // The SMTP server on SMTP's port 25, where the program sends unless a mail folder names a server.
        var oSmtp = new SmtpMailServer.SmtpMailServer("/var/lib/dorrador/mails", 25);
        var oTokens = new IdentityPlatform.TokenEndpoint();

        var oGermany = new EbayTradingServer.EbayTradingServer.Site { CategoryVersion = "1" };
        oGermany.Currencies.Add("EUR");
        oGermany.ShippingLocations.Add(Tuple.Create("DE", "Deutschland"));
        oGermany.ShippingLocations.Add(Tuple.Create("Europe", "Europa"));
        oGermany.Urls.Add(Tuple.Create("ViewItemURL", "https://www.ebay.de/itm/"));
        oGermany.Urls.Add(Tuple.Create("ViewUserURL", "https://www.ebay.de/usr/"));
        oGermany.PaymentMethods.Add("PayPal");
        oGermany.Categories.Add(Tuple.Create("267", "Bücher & Zeitschriften", "267"));
        oGermany.Categories.Add(Tuple.Create("261186", "Bücher", "267"));
        oEbay.Sites["77"] = oGermany;

        ClientInfo oClientInfo = ClientLogin.goGetClientInfo(args[0], "");
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "GeocoderURL", oGeocoder.sURL);
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "WebportalReportCountryCodeURL", oIpLocation.sURL);
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "DATEVOnline_URL", oDatev.BaseUrl);
        User.gbSetUserPreference(oClientInfo, "BasePayPal_URL", oPayPal.BaseUrl, false, true);
        DataMethods2.glDBUpdatePQ(oClientInfo, "tdSCShops", "APIURL=@URL", "APIURL='http://127.0.0.1/rest/'", new QueryParams("URL", oMagento.BaseUrl));
        DataMethods2.glDBUpdatePQ(oClientInfo, "tdSCShops", "APIURL=@URL", "APIURL='http://127.0.0.1/api/'", new QueryParams("URL", oShopware.BaseUrl));
        dorrador.Sys.Tools.RegistryFunctions.gbSetRegistryValueString("Options", "SMTPServer", "127.0.0.1", true);
        dorrador.Sys.Tools.RegistryFunctions.gbSetRegistryValueString("Options", "OAuth2TokenURL", oTokens.sURL, true);
        oClientInfo.Dispose();
        Console.WriteLine(oEbay.Url);
        Thread.Sleep(Timeout.Infinite);
    }
}
