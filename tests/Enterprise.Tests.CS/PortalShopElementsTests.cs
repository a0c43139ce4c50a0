/*
 * Builds test data for portal pages, elements, products, catalogs and shop tables, then checks the
 * HTML and database rows that the shop elements and data sources produce from it. mWithData runs
 * masCleanUp before and after each test and inserts that test's rows, which msElements helps build
 * for tdWPElements. A page is either drawn in process through goPage and msDraw, or requested from
 * the class fixture's web app when the code under test runs inside web/Portal.aspx. Commands run
 * through bExecuteCommand with posted form fields, and the data-source test raises SysEvents
 * directly through msList.
 */
using static TestSession;
using System.Collections.Specialized;
using System.Reflection;
using System.Web;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 084's shop elements on portal pages of their own (3070000x, elements 307000xx, from their tdWPElementTypes rows) with
// products 30700001-30700002: the filter tree and its reset link (run by web/Portal.aspx), the rating form with its value
// and average elements, shipment costs and free-shipment text, coupon sale with its layouts, the default variant's text
// and price, the image of a cart position; 006 WebPortal.Shop's data sources (tsSysEvents rows DataSourceClause and
// DataSourceGeneralClause) run as the lists' queries.
public class PortalShopElementsTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// The visitor's client ID. masCleanUp deletes this client's stored values by it, the filter
    /// test seeds values under it that the drawn page then reads, and the tab test passes it in the
    /// request query.
    /// </summary>
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";
    /// <summary>
    /// The web app from the class fixture. xUnit creates one instance for all tests of this class,
    /// and sRequest sends a path through it so that Portal.aspx handles the request.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    public PortalShopElementsTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    // A portal page (WPPage) built for a request with the query and, when given, the posted form fields.
    internal static WPPage goPage(ClientInfo oClientInfo, int lPageID, string sQuery, params string[] asForm)
    {
        var oRequest = new HttpRequest("", "http://127.0.0.1/Portal.aspx", sQuery);
        NameValueCollection oForm = oRequest.Form;
        // The form collection that HttpRequest builds is read-only, so writing to it throws
        // NotSupportedException. Clearing the non-public IsReadOnly flag lets the test inject
        // posted fields as if a browser had sent them.
        typeof(NameObjectCollectionBase).GetProperty("IsReadOnly", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(oForm, false);
        // asForm holds name/value pairs. For example ("Combo_Value", "2", "txtWebPortalCmd",
        // "30700021") sets two fields. An odd count throws at asForm[i + 1].
        for (int i = 0; i < asForm.Length; i += 2) oForm[asForm[i]] = asForm[i + 1];
        var oPage = new WPPage();
        // Portal 1 and the given page. The assert makes a page that fails to load stop the test
        // here, before any drawing or command.
        Assert.True(oPage.bInit(new PortalInfo(oClientInfo, 1, oRequest), lPageID));
        // The page is returned only initialised, so the caller chooses between bExecuteCommand for
        // a posted command and bDrawElements for HTML.
        return oPage;
    }

    static string msDraw(ClientInfo oClientInfo, int lPageID, string sQuery)
    {
        var osHTML = new FastString();
        // Drawing starts at parent element 0, the top level, which takes in every element of the
        // page with its children.
        goPage(oClientInfo, lPageID, sQuery).bDrawElements(osHTML, 0);
        return osHTML.sString;
    }

    /// <summary>
    /// The rows every test may create, found by the 307000xx ID ranges, the '%30g' names and the
    /// country X7. It also resets UseApprovals of portal 1, which the data-source test switches on,
    /// and deletes this client's filter, shipment and login values. Shopping carts are not listed
    /// here; the coupon test removes its carts itself.
    /// </summary>
    static readonly string[] masCleanUp = {
        "DELETE FROM tdWPPages WHERE PageID BETWEEN 30700001 AND 30700009", "DELETE FROM tdWPElements WHERE ElementID BETWEEN 30700010 AND 30700099",
        "DELETE FROM tdWPElementProperties WHERE ElementID BETWEEN 30700010 AND 30700099", "DELETE FROM tdWPElementTexts WHERE ElementID BETWEEN 30700010 AND 30700099",
        "DELETE FROM tdProducts WHERE ProductID BETWEEN 30700001 AND 30700009", "DELETE FROM tdWebShopProducts WHERE ProductID BETWEEN 30700001 AND 30700009",
        "DELETE FROM tdProductCatalogs WHERE CatalogID BETWEEN 30700001 AND 30700009", "DELETE FROM tdProductCatalogProducts WHERE CatalogID BETWEEN 30700001 AND 30700009",
        "DELETE FROM tdDimensionValues WHERE DimensionID=30700000", "DELETE FROM tdRatings WHERE RecordID BETWEEN 30700001 AND 30700009",
        "DELETE FROM tdAddresses WHERE AddressID BETWEEN 30700000 AND 30700009", "DELETE FROM tdContacts WHERE ContactID=30700000",
        "DELETE FROM tdDeliveryAddresses WHERE AddressID=30700000", "DELETE FROM tdProductProducts WHERE MainProductID=30700001",
        "DELETE FROM tdShipmentConditions WHERE ShipmentCondName LIKE '%30g'", "DELETE FROM tdShipmentCountries WHERE ShipmentCondName LIKE '%30g'",
        "DELETE FROM tdShipmentCountryGroups WHERE ShipmentCondName LIKE '%30g'", "DELETE FROM tdCountries WHERE CountryID='X7'",
        "DELETE FROM tdCountryGroups WHERE CountryGroupName='EU30g'", "DELETE FROM tdCoupons WHERE CouponID BETWEEN 30700001 AND 30700009",
        "DELETE FROM tdCouponPrintLayouts WHERE CouponID BETWEEN 30700001 AND 30700009", "DELETE FROM tdDocuments WHERE DocumentID BETWEEN 30700001 AND 30700009",
        "DELETE FROM tdWebShopProductDocuments WHERE ProductID BETWEEN 30700001 AND 30700009", "DELETE FROM tdWPDocumentAltTexts WHERE DocumentID BETWEEN 30700001 AND 30700009",
        "DELETE FROM tdProductDimensions WHERE ProductID BETWEEN 30700001 AND 30700009", "DELETE FROM tdProductVariants WHERE ProductID BETWEEN 30700001 AND 30700009",
        "DELETE FROM tdDimensionCombinations WHERE VariantID BETWEEN 30700011 AND 30700019", "DELETE FROM tdProductCustomers WHERE CustomerID=9470 AND ProductID=30700001",
        "DELETE FROM tdProductCustomerPrices WHERE PriceID BETWEEN 30700001 AND 30700009", "DELETE FROM tdPriceListProducts WHERE PriceListID=30700000",
        "DELETE FROM tdWPShops WHERE ShopID=30700000", "UPDATE tdWPPortals SET UseApprovals=0 WHERE PortalID=1", "DELETE FROM tdWPShoppingCartPos WHERE PosID BETWEEN 30700001 AND 30700002", "DELETE FROM tdWPShopCatalogs WHERE ShopID=30700000",
        "DELETE FROM tsClientValues WHERE ClientID='" + ClientID + "' AND (ValueName LIKE 'WebPortalParams_Filter%' OR ValueName LIKE 'ShipmentCosts30g%' OR " +
            "ValueName LIKE 'WebPortalParams_CurrentShipment%' OR ValueName='WebPortalLogin_ContactID')" };

    // Runs the statements, each with its cleaning-up before and after the test.
    static void mWithData(ClientInfo oClientInfo, System.Action oTest, params string[] asSQL)
    {
        // Cleaning up first as well removes rows left by an aborted run, which would otherwise
        // clash with the IDs inserted next.
        foreach (string sSQL in masCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
        try
        {
            // The statements run in the order given, so a caller that deletes carts through a
            // subquery on their positions must list the cart delete first.
            foreach (string sSQL in asSQL) DataMethods2.glDBExecute(oClientInfo, sSQL);
            oTest();
        }
        finally
        {
            // The errors that the session collected during the test are cleared before the
            // clean-up statements run on the same session.
            oClientInfo.oErrors.bClear();
            // This runs even when oTest or a setup statement throws, so the next test starts from
            // the same empty ranges.
            foreach (string sSQL in masCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
        }
    }

    /// <summary>
    /// Each entry is "ElementID;ParentElement;ElementName;ElementTypeID". All rows go into one
    /// multi-row INSERT for portal 1 on the given page.
    /// </summary>
    static string msElements(int lPageID, params string[] asElements)
    {
        string sSQL = "INSERT INTO tdWPElements (ElementID, PortalID, PageID, ParentElement, ElementIndex, ElementName, ElementTypeID) VALUES ";
        for (int i = 0; i < asElements.Length; i++)
        {
            // An entry with fewer than four parts throws IndexOutOfRangeException when a[3] is
            // read.
            string[] a = asElements[i].Split(';');
            // ElementIndex is the entry's position plus one, so children keep the order given. For
            // example, "30700011;0;Filter;8406" at i = 0 on page 30700001 gives "(30700011, 1,
            // 30700001, 0, 1, 'Filter', 8406)". The name is quoted and nothing is escaped.
            sSQL += (i == 0 ? "" : ", ") + "(" + a[0] + ", 1, " + lPageID + ", " + a[1] + ", " + (i + 1) + ", '" + a[2] + "', " + a[3] + ")";
        }
        return sSQL;
    }

    [Fact]
    public void FilterTreeShowsTheStoredFiltersAndItsResetLinkClearsThem()
    {
        // The shared test session. Its errors and client values are what the elements read and
        // write.
        var oClientInfo = goSession();
        // The start of the INSERT for the stored filter values. The last setup statement appends
        // the first row's value name to it, and then the further rows.
        string sValue = "INSERT INTO tsClientValues (ClientID, ValueName, ClientValue) VALUES ('" + ClientID + "', 'WebPortalParams_";
        mWithData(oClientInfo, () =>
        {
            // Catalog 30700001 has the tree '3070.', and catalogs 30700002 and 30700003 lie
            // directly below it. These two become the Kataloge checkboxes.
            string sPage = msDraw(oClientInfo, 30700001, "CurrentCatalogID=30700001");
            // The colour's options from its dimension (the expired one left out), the stored colour, symbol, text and sub-catalog.
            Assert.Matches("<select id=\"Farbe\"[^>]*><option value=\"\" >Alle Farben</option><option value=\"30700001\" >Rot</option>" +
                "<option value=\"30700002\"  selected=\"selected\" >Blau</option></select>", sPage);
            // The stored value -1 for the filter Neu picks SymbolActivePath (neu_an.png) over
            // SymbolPath.
            Assert.Matches("<img id=\"Neu\"[^>]* value=\"-1\"  src=\"[^\"]*/images/neu_an.png\"", sPage);
            // The search text comes from the stored FilterElementValue of element 30700015.
            Assert.Contains("value=\"Tas\"", sPage);
            // The stored tree value whose name ends in "|30700002" marks catalog 30700002 as
            // checked.
            Assert.Matches("id=\"Kataloge_30700002\"  CheckValue=\"30700002\"  checked=checked [^>]*/><label id=\"Kataloge_30700002_Label\" >Tassen</label>", sPage);
            // Catalog 30700003 has no stored value, so FilterGroupID follows CheckValue directly
            // with no checked attribute between them.
            Assert.Matches("id=\"Kataloge_30700003\"  CheckValue=\"30700003\"  FilterGroupID", sPage);
            // The reset button's link runs the reset element on the page: the visitor's filters are gone.
            string sLink = System.Text.RegularExpressions.Regex.Match(sPage, "window.location='/(Portal.aspx[^']*)'").Groups[1].Value;
            // The link carries the reset element's ID as the command, so following it runs that
            // element.
            Assert.Contains("txtWebPortalCmd=30700017", sLink);
            Assert.DoesNotContain("ProductID", sLink);
            // The request runs in the web app, so the reset command executes there, not in this
            // process. The count below then reads the database with the test session.
            moApp.sRequest(sLink);
            // 'WebPortalParams_Filter%' matches both the FilterElementValue and the
            // FilterTreeValue rows, so zero means all four seeded values are gone.
            Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tsClientValues", "ClientID='" + ClientID + "' AND ValueName LIKE 'WebPortalParams_Filter%'"));
        },
            "INSERT INTO tdWPPages (PageID, PortalID, PageDesc) VALUES (30700001, 1, 'Filter 30g')",
            msElements(30700001, "30700011;0;Filter;8406", "30700012;30700011;Gruppe;8407", "30700013;30700012;Farbe;8411", "30700014;30700012;Neu;8412",
                "30700015;30700012;Suche;8413", "30700016;30700012;Kataloge;8405", "30700017;0;Reset;8408"),
            "INSERT INTO tdWPElementProperties (ElementID, PropertyName, PropertyValue) VALUES (30700011, 'ElementToReloadID', '30700016'), " +
                "(30700011, 'FilterEntity', '2000'), (30700013, 'FilterRefValue', '2;30700000'), (30700013, 'OptionsByRefValue', '-1'), (30700014, 'FilterRefValue', '1;Neu'), " +
                "(30700014, 'FilterTypeInfo', 'CHECK;2000;;0'), (30700014, 'SymbolPath', 'neu.png'), (30700014, 'SymbolActivePath', 'neu_an.png'), " +
                "(30700015, 'FilterRefValue', '1;Name'), (30700017, 'FilterTreeContainer', '30700011')",
            "INSERT INTO tdWPElementTexts (ElementID, TextName, Language, TextValue) VALUES (30700013, 'NullOptionDesc', '', 'Alle Farben'), (30700014, 'Desc', '', 'Neu')",
            "INSERT INTO tdDimensionValues (ValueID, DimensionID, ValueDesc, IsExpired) VALUES (30700001, 30700000, 'Rot', 0), (30700002, 30700000, 'Blau', 0), (30700003, 30700000, 'Alt', -1)",
            "INSERT INTO tdProductCatalogs (CatalogID, CatalogName, CatalogDesc, CatalogTree) VALUES (30700001, 'G', 'Geschirr', '3070.'), (30700002, 'T', 'Tassen', '3070.0002.'), " +
                "(30700003, 'P', 'Teller', '3070.0003.')",
            sValue + "FilterElementValue_30700011_30700013', '30700002'), ('" + ClientID + "', 'WebPortalParams_FilterElementValue_30700011_30700015', 'Tas'), " +
                "('" + ClientID + "', 'WebPortalParams_FilterTreeValue_2000_30700011_30700012_30700014', '-1'), " +
                "('" + ClientID + "', 'WebPortalParams_FilterTreeValue_2000_30700011_30700012_30700016|30700002', '-1')");
    }

    [Fact]
    public void RatingFormSavesTheStarsAndShowsTheSavedRatingAndItsAverage()
    {
        var oClientInfo = goSession();
        mWithData(oClientInfo, () =>
        {
            // Logs the visitor in as contact 30700000, whose address is 30700000. The saved
            // ratings are checked against that AddressID.
            ClientValues.gbSetClientValue(oClientInfo, "WebPortalLogin_ContactID", "30700000");
            // Without a chosen value nothing is saved.
            Assert.False(goPage(oClientInfo, 30700002, "ProductID=30700001", "Stars_2000_30700001_Value", "", "Combo_Value", "0",
                "RatingRecordID_2000", "30700001", "txtWebPortalCmd", "30700021").bExecuteCommand(30700021));
            // Stars value 4 with a memo text is saved as rating 4 with MemoText 'Schön', as the
            // first count below checks.
            Assert.True(goPage(oClientInfo, 30700002, "ProductID=30700001", "Stars_2000_30700001_Value", "4", "Combo_Value", "0",
                "RatingRecordID_2000", "30700001", "Rate_MemoText", "Schön", "txtWebPortalCmd", "30700021").bExecuteCommand(30700021));
            // The stars value is empty but the combo posts 2, so the rating is taken from the
            // combo and saved as 2 for product 30700002.
            Assert.True(goPage(oClientInfo, 30700002, "ProductID=30700002", "Stars_2000_30700002_Value", "", "Combo_Value", "2",
                "RatingRecordID_2000", "30700002", "txtWebPortalCmd", "30700021").bExecuteCommand(30700021));
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdRatings", "EntityID=2000 AND RecordID=30700001 AND AddressID=30700000 AND Rating=4 AND MemoText='Schön'"));
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdRatings", "EntityID=2000 AND RecordID=30700002 AND AddressID=30700000 AND Rating=2"));
            // The form shows the visitor's rating in its value elements; the averages take every rating of the product.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdRatings (RatingID, EntityID, RecordID, AddressID, Rating) VALUES (30700009, 2000, 30700001, 30700009, 5)");
            // Product 30700001 now has ratings 4 (the visitor's) and 5 (another address), so its
            // average is (4 + 5) / 2 = 4.5.
            string sPage = msDraw(oClientInfo, 30700002, "ProductID=30700001");
            Assert.Contains("ID=\"Stars_2000_30700001_Value\" value=\"4\"", sPage);
            // The combo element also shows the visitor's saved rating.
            Assert.Contains("<option value=\"4\" selected   >", sPage);
            // With Decimals 1 the average prints as "4,5", with a comma as the decimal separator.
            Assert.Contains("<label  class=\"\">4,5 </label>", sPage);
            // The pattern counts average-star images with single-digit IDs whose source contains
            // star_yellow. Five such images are expected for the average 4.5.
            Assert.Equal(5, System.Text.RegularExpressions.Regex.Matches(sPage, "id=\"AvgStars_\\d\" src=\"[^\"]*star_yellow").Count);
        },
            "INSERT INTO tdAddresses (AddressID, AddressNumber, Name1, City) VALUES (30700000, '30g-0', 'Kunde 30g', 'Bonn')",
            "INSERT INTO tdContacts (ContactID, AddressID) VALUES (30700000, 30700000)",
            "INSERT INTO tdWPPages (PageID, PortalID, PageDesc) VALUES (30700002, 1, 'Bewertung 30g')",
            msElements(30700002, "30700021;0;Rate;844", "30700022;30700021;Stars;8421", "30700023;30700021;Combo;8419", "30700025;0;AvgNumber;8416", "30700026;0;AvgStars;8417"),
            "INSERT INTO tdWPElementProperties (ElementID, PropertyName, PropertyValue) VALUES (30700021, 'RatingOrigin', '2000'), (30700022, 'RatingOrigin', '2000'), " +
                "(30700025, 'RatingOrigin', '2000'), (30700025, 'Decimals', '1'), (30700026, 'RatingOrigin', '2000')");
    }

    [Fact]
    public void ShipmentCostsKeepTheChosenConditionForTheFreeShipmentText()
    {
        var oClientInfo = goSession();
        mWithData(oClientInfo, () =>
        {
            // A condition for another use and one hidden for the chosen country are not offered; the hidden one is let go.
            Assert.True(goPage(oClientInfo, 30700003, "", "ShipmentCosts30g_Country", "X7", "ShipmentCosts30g_ShipmentCondition", "Post30g",
                "txtWebPortalCmd", "30700031").bExecuteCommand(30700031));
            // The command stored the chosen country and condition for the client, so the next
            // drawing reads them without any posted fields.
            string sPage = msDraw(oClientInfo, 30700003, "");
            Assert.Contains("<option value=\"X7\" selected   >Xland</option>", sPage);
            // Post30g has HideInPortal -1 for X7, so it is not offered, and the posted choice of
            // it is not kept.
            Assert.DoesNotContain("Post30g", sPage);
            // The element has UseForType 1. Eil30g carries UseForType 2 and is left out, while
            // DHL30g and Post30g carry 0.
            Assert.DoesNotContain("Eil30g", sPage);
            Assert.Contains("<option value=\"DHL30g\" >DHL Paket</option>", sPage);
            // Once the hidden choice is dropped no condition is chosen, so the free-shipment
            // element draws no text.
            Assert.DoesNotContain("Freie Lieferung", sPage);
            // The free-shipment amount of the country, else of its country group.
            goPage(oClientInfo, 30700003, "", "ShipmentCosts30g_Country", "X7", "ShipmentCosts30g_ShipmentCondition", "DHL30g", "txtWebPortalCmd", "30700031").bExecuteCommand(30700031);
            // X7 has no tdShipmentCountries row for DHL30g, so the ExemptAmount 100 of its group
            // EU30g applies, and the text names the group's description.
            Assert.Contains(">Freie Lieferung ab einem Bestellwert von 100,00 EUR. (Europa 30g / DHL Paket)</label>", msDraw(oClientInfo, 30700003, ""));
            goPage(oClientInfo, 30700003, "", "ShipmentCosts30g_Country", "DE", "ShipmentCosts30g_ShipmentCondition", "DHL30g", "txtWebPortalCmd", "30700031").bExecuteCommand(30700031);
            // DE has its own row for DHL30g with ExemptAmount 50, which wins over a group amount.
            // The name Deutschland comes from DE's existing row in tdCountries.
            Assert.Contains("von 50,00 EUR. (Deutschland / DHL Paket)</label>", msDraw(oClientInfo, 30700003, ""));
        },
            "INSERT INTO tdWPPages (PageID, PortalID, PageDesc) VALUES (30700003, 1, 'Versand 30g')",
            msElements(30700003, "30700031;0;ShipmentCosts30g;8424", "30700032;0;Frei;8425"),
            "INSERT INTO tdWPElementProperties (ElementID, PropertyName, PropertyValue) VALUES (30700031, 'UseForType', '1')",
            "INSERT INTO tdCountryGroups (CountryGroupName, CountryGroupDesc) VALUES ('EU30g', 'Europa 30g')",
            "INSERT INTO tdCountries (CountryID, CountryDesc, CountryGroup) VALUES ('X7', 'Xland', 'EU30g')",
            "INSERT INTO tdShipmentConditions (ShipmentCondName, ShipmentCondDesc, Webshop, UseForType) VALUES ('DHL30g', 'DHL Paket', -1, 0), " +
                "('Post30g', 'Post Brief', -1, 0), ('Eil30g', 'Eilbote', -1, 2)",
            "INSERT INTO tdShipmentCountries (ShipmentCondName, CountryID, ExemptAmount, ExemptPriceType, HideInPortal) VALUES ('DHL30g', 'DE', 50, 0, 0), ('Post30g', 'X7', 0, 0, -1)",
            "INSERT INTO tdShipmentCountryGroups (ShipmentCondName, CountryGroupName, ExemptAmount) VALUES ('DHL30g', 'EU30g', 100)");
    }

    [Fact]
    public void SaleCouponsFormPutsTheCouponWithItsChosenLayoutIntoTheCart()
    {
        var oClientInfo = goSession();
        // Finds the carts that hold a test product. Carts must be deleted before their positions,
        // because once the positions are gone this subquery finds no carts.
        string sCart = "ShoppingCartID IN (SELECT ShoppingCartID FROM tdWPShoppingCartPos WHERE ProductID BETWEEN 30700001 AND 30700009)";
        mWithData(oClientInfo, () =>
        {
            // CouponID in the query picks the coupon whose layouts the form offers.
            string sPage = msDraw(oClientInfo, 30700004, "CouponID=30700001");
            // The layouts' previews, the default one large and chosen in the form.
            Assert.Matches("<img src=\"[^\"]*/documents/30700002/30700002.png\"  id=\"Layout_MainImg\"", sPage);
            // The layout that is not the default appears only as a small image with its layoutID.
            Assert.Contains("layoutID=\"30700001\"  id=\"Layout_SubImg_30700001\"", sPage);
            // Layout 30700002 has IsDefault -1, so it fills the form's CouponLayoutID.
            Assert.Contains("value=\"30700002\" name=\"CouponLayoutID\"", sPage);
            // The form posts to a link that runs the element (web/Portal.aspx), the visitor's layout and text kept.
            string sAction = System.Text.RegularExpressions.Regex.Match(sPage, "action=\"/(Portal.aspx[^\"]*)\"").Groups[1].Value;
            Assert.Contains("txtWebPortalCmd=30700041", sAction);
            // Posts the form urlencoded. Coupon 30700001 has CouponValueFromSalesPos 0, so its
            // fixed CouponValue 25 is used and the posted 99 is ignored. The position's name comes
            // from WebshopDesc.
            moApp.sRequest(sAction, "CouponLayoutID=30700001&CouponText=Alles+Gute&CouponValue=99", null, "application/x-www-form-urlencoded");
            // PriceManual -1 is expected together with the chosen layout 30700001 and the posted
            // text.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdWPShoppingCartPos", "ProductID=30700001 AND Name1='Geschenkgutschein 25' AND Price=25 AND PriceManual=-1 " +
                "AND SaleCouponID=30700001 AND SaleCouponLayoutID=30700001 AND SaleCouponValue=25 AND SaleCouponText='Alles Gute'"));
            // A coupon of the visitor's value takes the value posted, a negative one not at all.
            string sAction2 = sAction.Replace("CouponID=30700001", "CouponID=30700002");
            // Coupon 30700002 has CouponValueFromSalesPos -1, so the posted value is used, and -5
            // adds no position.
            moApp.sRequest(sAction2, "CouponLayoutID=0&CouponText=&CouponValue=-5", null, "application/x-www-form-urlencoded");
            Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdWPShoppingCartPos", "ProductID=30700002"));
            moApp.sRequest(sAction2, "CouponLayoutID=0&CouponText=&CouponValue=40", null, "application/x-www-form-urlencoded");
            // The posted 40 becomes both the position's price and its coupon value.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdWPShoppingCartPos", "ProductID=30700002 AND Price=40 AND SaleCouponValue=40"));
            // Carts first, then positions, for the subquery reason given at sCart.
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPShoppingCarts WHERE " + sCart);
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPShoppingCartPos WHERE " + sCart);
        },
            "DELETE FROM tdWPShoppingCarts WHERE " + sCart, "DELETE FROM tdWPShoppingCartPos WHERE " + sCart,
            "INSERT INTO tdWPPages (PageID, PortalID, PageDesc) VALUES (30700004, 1, 'Gutscheine 30g')",
            msElements(30700004, "30700041;0;SaleCoupons;8422", "30700042;30700041;Layout;8423"),
            "INSERT INTO tdWPElementProperties (ElementID, PropertyName, PropertyValue) VALUES (30700042, 'CouponSaleFormElement', '30700041')",
            "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode, Name1, SalesUnit) VALUES (30700001, 'GS-30g1', 'GUTSCHEIN 30G', 'Gutschein 30g', 'Stk'), " +
                "(30700002, 'GS-30g2', 'WUNSCHGUTSCHEIN 30G', 'Wunschgutschein 30g', 'Stk')",
            "INSERT INTO tdCoupons (CouponID, ProductID, CouponValue, CouponValueFromSalesPos, CouponDesc, WebshopDesc) VALUES " +
                "(30700001, 30700001, 25, 0, 'Gutschein 25', 'Geschenkgutschein 25'), (30700002, 30700002, 0, -1, 'Wunschgutschein', NULL)",
            "INSERT INTO tdDocuments (DocumentID, DocumentPath, DocumentType, DocumentDesc, PrivateDocID) VALUES (30700001, 'images\\gs_rot.png', 8001, 'Rot', 0), " +
                "(30700002, 'images\\gs_blau.png', 8001, 'Blau', 0)",
            "INSERT INTO tdCouponPrintLayouts (CouponID, LayoutID, IsDefault, PreviewDocumentID) VALUES (30700001, 30700001, 0, 30700001), (30700001, 30700002, -1, 30700002)");
    }

    [Fact]
    public void DefaultVariantValueShowsTheTextAndPriceOfTheDefaultValuesVariant()
    {
        var oClientInfo = goSession();
        mWithData(oClientInfo, () =>
        {
            // The default value 30700002 (Blau) matches variant 30700011, whose price for customer
            // 9470 is 7.5. PriceDecimals 2 and the AfterText give "7,50 EUR". Each label is
            // followed by a newline.
            Assert.Equal("<label id=\"Text\">Tasse blau</label>\n<label id=\"Price\">7,50 EUR</label>\n", msDraw(oClientInfo, 30700005, "ProductID=30700001"));
            // With Rot (30700001) as the default, the match is variant 30700012 at 6, shown as
            // "6,00 EUR".
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdProductDimensions SET DefaultValueID=30700001 WHERE ProductID=30700001");
            // Product 30700002 has DefaultValueID NULL. The text element then shows its EmptyText,
            // and the price element draws nothing because DontShowIfEmpty is -1.
            Assert.Equal("<label id=\"Text\">Tasse rot</label>\n<label id=\"Price\">6,00 EUR</label>\n", msDraw(oClientInfo, 30700005, "ProductID=30700001"));
            // A product whose dimension has no default value has no default variant.
            Assert.Equal("<label id=\"Text\">ohne Variante</label>\n", msDraw(oClientInfo, 30700005, "ProductID=30700002"));
        },
            "INSERT INTO tdWPPages (PageID, PortalID, PageDesc) VALUES (30700005, 1, 'Variante 30g')",
            msElements(30700005, "30700051;0;Text;8426", "30700052;0;Price;8426"),
            "INSERT INTO tdWPElementProperties (ElementID, PropertyName, PropertyValue) VALUES (30700051, 'ValueType', '2'), (30700052, 'ValueType', '1'), " +
                "(30700052, 'DontShowIfEmpty', '-1')",
            "INSERT INTO tdWPElementTexts (ElementID, TextName, Language, TextValue) VALUES (30700051, 'EmptyText', '', 'ohne Variante'), (30700052, 'AfterText', '', ' EUR')",
            "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode, Name1, SalesUnit, BaseUnit) VALUES (30700001, 'P-30g1', 'TASSE 30G', 'Tasse 30g', 'Stk', 'Stk'), " +
                "(30700002, 'P-30g2', 'TELLER 30G', 'Teller 30g', 'Stk', 'Stk')",
            "INSERT INTO tdProductDimensions (ProductID, DimensionID, DefaultValueID) VALUES (30700001, 30700000, 30700002), (30700002, 30700000, NULL)",
            "INSERT INTO tdProductVariants (VariantID, ProductID, VariantDesc, MainVariantID) VALUES (30700011, 30700001, 'Tasse blau', 30700011), " +
                "(30700012, 30700001, 'Tasse rot', 30700012), (30700013, 30700002, 'Teller rot', 30700013)",
            "INSERT INTO tdDimensionCombinations (VariantID, DimensionID, DimensionValueID) VALUES (30700011, 30700000, 30700002), (30700012, 30700000, 30700001), " +
                "(30700013, 30700000, 30700001)",
            "INSERT INTO tdProductCustomers (CustomerID, ProductID, PriceDecimals, CurrUnit) VALUES (9470, 30700001, 2, 'EUR')",
            "INSERT INTO tdProductCustomerPrices (PriceID, CustomerID, ProductID, VariantID, Quantity, Price) VALUES (30700001, 9470, 30700001, 30700011, 1, 7.5), " +
                "(30700002, 9470, 30700001, 30700012, 1, 6)");
    }

    [Fact]
    public void ImageShoppingCartPosShowsTheShopImageOfThePositionsProduct()
    {
        var oClientInfo = goSession();
        mWithData(oClientInfo, () =>
        {
            // Position 30700001 holds product 30700001, whose master document 30700001 supplies
            // the path, the alt text from tdWPDocumentAltTexts and the title from DocumentDesc.
            // Width 80 comes from the element's property. For product 30700002 the master document
            // 30700002 is used, not 30700003, even though 30700003 has the lower PosID.
            Assert.Equal("<img id=\"Bild\"  alt=\"Tasse von oben\"  title=\"Tasse\"  width=\"80\" src=\"http://127.0.0.1/webportal/shop/documents/30700001/30700001.png\"  /> ",
                msDraw(oClientInfo, 30700006, "ShoppingCartPosID=30700001"));
            // Without an alternative text the product's name, forced by the element.
            Assert.Contains("alt=\"Teller 30g\"  title=\"Teller\"", msDraw(oClientInfo, 30700006, "ShoppingCartPosID=30700002"));
            // No cart position has ID 30700009, so the element draws nothing at all.
            Assert.Equal("", msDraw(oClientInfo, 30700006, "ShoppingCartPosID=30700009"));
        },
            "DELETE FROM tdWPShoppingCartPos WHERE PosID BETWEEN 30700001 AND 30700002",
            "INSERT INTO tdWPPages (PageID, PortalID, PageDesc) VALUES (30700006, 1, 'Bild 30g')",
            msElements(30700006, "30700061;0;Bild;8414"),
            "INSERT INTO tdWPElementProperties (ElementID, PropertyName, PropertyValue) VALUES (30700061, 'ForceAltText', '-1'), (30700061, 'Width', '80')",
            "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode, Name1) VALUES (30700001, 'P-30g1', 'TASSE 30G', 'Tasse 30g'), (30700002, 'P-30g2', 'TELLER 30G', 'Teller 30g')",
            "INSERT INTO tdWPShoppingCartPos (PosID, ShoppingCartID, ProductID, Quantity) VALUES (30700001, 30700000, 30700001, 1), (30700002, 30700000, 30700002, 1)",
            "INSERT INTO tdDocuments (DocumentID, DocumentPath, DocumentType, DocumentDesc, PrivateDocID) VALUES (30700001, 'images\\tasse.png', 8001, 'Tasse', 0), " +
                "(30700002, 'images\\teller.png', 8001, 'Teller', 0), (30700003, 'images\\teller2.png', 8001, 'Teller 2', 0)",
            "INSERT INTO tdWebShopProductDocuments (ProductID, DocumentID, Master, PosID) VALUES (30700001, 30700001, -1, 1), (30700002, 30700003, 0, 1), (30700002, 30700002, -1, 2)",
            "INSERT INTO tdWPDocumentAltTexts (DocumentID, LanguageID, AltText) VALUES (30700001, 'DE', 'Tasse von oben')");
    }

    // The keys (";" after each) of the list a data source gives: its handler's clause (Clause, else ItemClause) on the list's table.
    static string msList(ClientInfo oClientInfo, string sQuery, string sEvent, string sDataSource, string sTable, string sKey)
    {
        // The handler of the data source reads the request, and with it the query, from the
        // PortalInfo property of this object.
        var oDO = new DynamicObject();
        oDO.set_Prop("PortalInfo", new PortalInfo(oClientInfo, 1, new HttpRequest("", "http://127.0.0.1/Portal.aspx", sQuery)));
        // Raises the WebPortal before-event for sEvent and the given data source. The handler is
        // expected to write its clause into oDO.
        Assert.True(SysEvents.gbRaiseBeforeEventObject(oClientInfo, "WebPortal", sEvent, sDataSource, oDO));
        // Clause is used when set, else ItemClause, else an empty clause.
        string sClause = oDO.get_sProp("Clause", oDO.get_sProp("ItemClause", ""));
        // The added key range keeps the list to this class's rows, so other data in the tables
        // does not change the result. For example, the AddressID range includes 30700000.
        var frs = DataMethods.gfrsGetFastRecordset(oClientInfo, sKey, sTable, sClause.gsClauseAnd(sKey + " BETWEEN 30700000 AND 30700009"), "", sKey);
        string sList = "";
        // Each key is followed by ";", so an empty list gives "" and two keys give
        // "30700000;30700001;".
        for (; !frs.EOF; frs.MoveNext()) sList += frs[0].sValue + ";";
        return sList;
    }

    [Fact]
    public void ShopDataSourcesListTheVisitorsAddressesRelatedProductsAndCatalogs()
    {
        var oClientInfo = goSession();
        // Product lists join tdWebshopProducts, so only products that have a shop row can appear.
        const string sAddresses = "tdAddresses", sProducts = "tdProducts INNER JOIN tdWebshopProducts ON tdWebshopProducts.ProductID=tdProducts.ProductID";
        mWithData(oClientInfo, () =>
        {
            // A visitor without a login has no delivery addresses; with one his own and the active ones linked to it.
            Assert.Equal("", msList(oClientInfo, "", "DataSourceClause", "DeliveryAddresses", sAddresses, "tdAddresses.AddressID"));
            ClientValues.gbSetClientValue(oClientInfo, "WebPortalLogin_ContactID", "30700000");
            // Address 30700002 is linked to 30700000 but InActive -1, so it is left out. Address
            // 30700003 is not linked at all.
            Assert.Equal("30700000;30700001;", msList(oClientInfo, "", "DataSourceClause", "DeliveryAddresses", sAddresses, "tdAddresses.AddressID"));
            Assert.Equal("30700000;", msList(oClientInfo, "", "DataSourceClause", "AddressesLoginAddress", sAddresses, "tdAddresses.AddressID"));
            // The accessories and alternatives of the product shown; with the shop's conditions only those of its start catalog.
            Assert.Equal("30700002;30700003;", msList(oClientInfo, "ProductID=30700001", "DataSourceClause", "AdditionalProducts", sProducts, "tdProducts.ProductID"));
            // RelationType 2 links only 30700004, while RelationType 1 links 30700002 and
            // 30700003.
            Assert.Equal("30700004;", msList(oClientInfo, "ProductID=30700001", "DataSourceClause", "AlternativeProducts", sProducts, "tdProducts.ProductID"));
            // Shop 30700000 starts at catalog 30700001 (tree '3070.'). Product 30700002 lies in
            // catalog 30700002 below it, while 30700003 lies only in catalog 30700009, which has
            // no catalog row.
            Assert.Equal("30700002;", msList(oClientInfo, "ProductID=30700001&ShopID=30700000", "DataSourceClause", "AdditionalProducts_ShopConditions", sProducts, "tdProducts.ProductID"));
            // Without a ProductID in the query there is no shown product, so there are no
            // accessories.
            Assert.Equal("", msList(oClientInfo, "", "DataSourceClause", "AdditionalProducts", sProducts, "tdProducts.ProductID"));
            // The products of the shop's old price list.
            Assert.Equal("30700003;", msList(oClientInfo, "ShopID=30700000", "DataSourceClause", "ProductsInOldPriceList", sProducts, "tdProducts.ProductID"));
            // The direct sub-catalogs of the current catalog; catalogs holding a visible product in their tree.
            Assert.Equal("30700002;30700003;", msList(oClientInfo, "CurrentCatalogID=30700001", "DataSourceClause", "SubCatalogs", "tdProductCatalogs", "tdProductCatalogs.CatalogID"));
            // Catalog 30700003 holds only product 30700005, which is hidden (HideProduct -1), and
            // 30700004 holds no product, so both are left out.
            Assert.Equal("30700001;30700002;", msList(oClientInfo, "CurrentCatalogID=30700001", "DataSourceClause", "NoEmptyCatalogs", "tdProductCatalogs", "tdProductCatalogs.CatalogID"));
            // With approvals on, a catalog that needs one is shown only when the shop's customer has it.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWPPortals SET UseApprovals=-1 WHERE PortalID=1");
            // Catalogs 30700001 and 30700004 need no permission. 30700002 needs one and has an
            // approval for customer 9470, while 30700003 needs one and has none.
            Assert.Equal("30700001;30700002;30700004;", msList(oClientInfo, "", "DataSourceGeneralClause", "ProductCatalogs", "tdProductCatalogs", "tdProductCatalogs.CatalogID"));
        },
            "UPDATE tdWPPortals SET UseApprovals=0 WHERE PortalID=1", "DELETE FROM tdWebShopCatalogApprovals WHERE CatalogID BETWEEN 30700001 AND 30700009",
            "INSERT INTO tdAddresses (AddressID, AddressNumber, Name1, City, InActive) VALUES (30700000, '30g-0', 'Kunde 30g', 'Bonn', 0), " +
                "(30700001, '30g-1', 'Lager 30g', 'Bonn', 0), (30700002, '30g-2', 'Alt 30g', 'Bonn', -1), (30700003, '30g-3', 'Fremd 30g', 'Bonn', 0)",
            "INSERT INTO tdContacts (ContactID, AddressID) VALUES (30700000, 30700000)",
            "INSERT INTO tdDeliveryAddresses (AddressID, DeliveryAddressID) VALUES (30700000, 30700001), (30700000, 30700002)",
            "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode) VALUES (30700001, 'P-30g1', 'TASSE'), (30700002, 'P-30g2', 'UNTERTASSE'), " +
                "(30700003, 'P-30g3', 'LOEFFEL'), (30700004, 'P-30g4', 'BECHER'), (30700005, 'P-30g5', 'KANNE')",
            "INSERT INTO tdWebShopProducts (ProductID, HideProduct) VALUES (30700001, 0), (30700002, 0), (30700003, 0), (30700004, 0), (30700005, -1)",
            "INSERT INTO tdProductProducts (MainProductID, SubProductID, RelationType) VALUES (30700001, 30700002, 1), (30700001, 30700003, 1), (30700001, 30700004, 2)",
            "INSERT INTO tdProductCatalogs (CatalogID, CatalogName, CatalogTree, RequiresPermission) VALUES (30700001, 'G', '3070.', 0), (30700002, 'T', '3070.0002.', -1), " +
                "(30700003, 'P', '3070.0003.', -1), (30700004, 'X', '3070.0002.0004.', 0)",
            "INSERT INTO tdProductCatalogProducts (CatalogID, ProductID) VALUES (30700002, 30700002), (30700003, 30700005), (30700009, 30700003)",
            "INSERT INTO tdWebShopCatalogApprovals (CatalogID, CustomerID) VALUES (30700002, 9470)",
            "INSERT INTO tdWPShops (ShopID, PortalID, ShopName, StartCatalog, OldPriceListID) VALUES (30700000, 30700000, 'Shop 30g', 30700001, 30700000)",
            "INSERT INTO tdPriceListProducts (PriceListID, ProductID, Price) VALUES (30700000, 30700003, 2)");
    }

    // 081's tab register on page 3039 (db/schema.sql): a tab link a tab page the visitor may see,
    // pointing at the page's panel; the tab kept for the group Partner is left out for a guest.
    [Fact]
    public void TabRegisterLinksTheTabPagesTheVisitorMaySee()
    {
        // The page is requested from the web app as a guest of this client, so the visibility
        // rules of the groups apply to the whole response.
        string sPage = moApp.sRequest("Portal.aspx?ClientID=" + ClientID + "&PortalID=1&PageID=3039");
        Assert.Contains("<a href=\"#TabVersand\" id=\"TabRegister_A1\" >Versand</a>", sPage);
        Assert.Contains("<a href=\"#TabZahlung\" id=\"TabRegister_A2\" >Zahlung</a>", sPage);
        Assert.Contains("<div id=\"TabVersand\">", sPage);
        Assert.DoesNotContain("Nur Partner", sPage);
        Assert.DoesNotContain("TabPartner", sPage);
        // The script that turns the register into tabs is written into the page as well.
        Assert.Contains("$(\"#TabRegister\").tabs();", sPage);
    }
}
