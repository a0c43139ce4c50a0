Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.BusinessTasks.CMS.CMSAddIn.CMSAddInLogin

' 032 shipment costs of the CMS cart (UseShipmentCondition 1): customers of three countries log in (site 26),
' put 2 x 4.50 and 1 x 7.00 into the cart (site 29) and order it (site 291). The shipment position of the
' default condition VERS30h2 costs what the country's scale price (H2B: 3.50 from 15), else its country group's
' scale price (H2A: 5.50 from 10) says; a country with neither (H2C) ships for 0.
Public Class CMSCartShipmentCostsTests

    <Fact>
    Public Sub ShipmentPositionIsPricedByTheCountryElseItsGroupAndTheOrderTakesIt()
        Dim oClientInfo = CMSTests.goCMSInfo().oClientInfo
        ' Each row the test inserts is deleted first, so a run after an earlier one starts from
        ' the same data; the Finally leaves these rows in place. H2A belongs to GRP30h2 and has no
        ' country row, H2B has its own country row and no group, and H2C has neither. The three
        ' customers differ only in their address country and share EUR, price list 1401 and
        ' payment conditions 1401.
        For Each sSQL In {"DELETE FROM tdShipmentConditions WHERE ShipmentCondName='VERS30h2'", "DELETE FROM tdShipmentCountries WHERE ShipmentCondName='VERS30h2'",
            "DELETE FROM tdShipmentCountryPrices WHERE ShipmentCondName='VERS30h2'", "DELETE FROM tdShipmentCountryScalePrices WHERE ShipmentCondName='VERS30h2'",
            "DELETE FROM tdShipmentCountryGroups WHERE ShipmentCondName='VERS30h2'", "DELETE FROM tdShipmentCountryGroupPrices WHERE ShipmentCondName='VERS30h2'",
            "DELETE FROM tdCountries WHERE CountryID IN ('H2A','H2B','H2C')", "DELETE FROM tdCountryGroups WHERE CountryGroupName='GRP30h2'",
            "DELETE FROM tdProducts WHERE ProductID=3027100", "DELETE FROM tdAddresses WHERE AddressID BETWEEN 3027011 AND 3027013",
            "DELETE FROM tdCustomers WHERE CustomerID BETWEEN 3027011 AND 3027013", "DELETE FROM tdCMSUsers WHERE CMSAccount BETWEEN 3027011 AND 3027013",
            "DELETE FROM tdCMSGeneralProperties WHERE PropertyName='UseShipmentCondition'",
            "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, ProductGroup, BaseUnit, SalesUnit, ProductType, Taxation) VALUES (3027100, 'P-3027100', 'Versand h2', 'Waren', 'Stk', 'Stk', 1, 1)",
            "INSERT INTO tdShipmentConditions (ShipmentCondName, ShipmentCondProductID, CalculationBase, WebshopDefault) VALUES ('VERS30h2', 3027100, 0, -1)",
            "INSERT INTO tdCountryGroups (CountryGroupName) VALUES ('GRP30h2')",
            "INSERT INTO tdCountries (CountryID, CountryGroup) VALUES ('H2A', 'GRP30h2'), ('H2B', NULL), ('H2C', NULL)",
            "INSERT INTO tdShipmentCountryGroups (ShipmentCondName, CountryGroupName, PriceType, SalesAmount, PurchaseAmount) VALUES ('VERS30h2', 'GRP30h2', 0, 8, 4)",
            "INSERT INTO tdShipmentCountryGroupPrices (ShipmentCondName, CountryGroupName, ScaleAmount, SalesAmount, PurchaseAmount) VALUES ('VERS30h2', 'GRP30h2', 100, 0, 0), ('VERS30h2', 'GRP30h2', 10, 5.5, 3)",
            "INSERT INTO tdShipmentCountries (ShipmentCondName, CountryID, PriceType) VALUES ('VERS30h2', 'H2B', 0)",
            "INSERT INTO tdShipmentCountryPrices (ShipmentCondName, CountryID, Quantity, Price, PurchaseAmount) VALUES ('VERS30h2', 'H2B', 0, 9, 5)",
            "INSERT INTO tdShipmentCountryScalePrices (ShipmentCondName, CountryID, ScaleAmount, SalesAmount, PurchaseAmount) VALUES ('VERS30h2', 'H2B', 15, 3.5, 2), ('VERS30h2', 'H2B', 50, 1, 1)",
            "INSERT INTO tdAddresses (AddressID, AddressNumber, Name1, Country, EMail, CMSEntry) VALUES (3027011, 'A-3027011', 'Kunde H2A', 'H2A', 'h2a@example.com', -1), " &
            "(3027012, 'A-3027012', 'Kunde H2B', 'H2B', 'h2b@example.com', -1), (3027013, 'A-3027013', 'Kunde H2C', 'H2C', 'h2c@example.com', -1)",
            "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, CurrencyUnit, PriceType, Taxation, PricelistID, PaymentConditions) VALUES " &
            "(3027011, 3027011, 'K-3027011', 'EUR', 0, 1, 1401, 1401), (3027012, 3027012, 'K-3027012', 'EUR', 0, 1, 1401, 1401), (3027013, 3027013, 'K-3027013', 'EUR', 0, 1, 1401, 1401)",
            "INSERT INTO tdCMSUsers (CMSAccount, CMSAccountType) VALUES (3027011, 1000), (3027012, 1000), (3027013, 1000)",
            "INSERT INTO tdCMSGeneralProperties (CMSID, PropertyName, PropertyValue) VALUES (1, 'UseShipmentCondition', '1')"}
            ' Runs the statements in list order, so the deletes come before the inserts.
            DataMethods2.glDBExecute(oClientInfo, sSQL)
        Next
        ' The Finally turns the condition off again even when a case fails.
        Try
            ' Each case holds the customer and CMS account ID, the e-mail prefix, the expected
            ' shipment price and the expected gross order sum. The cart is worth 2 × 4.50 + 7.00 =
            ' 16.00. For H2A the group's scales 10 and 100 give 5.50, since 16 reaches 10 but not
            ' 100. For H2B the country's scales 15 and 50 give 3.50, not its flat price 9. H2C
            ' gives 0. The gross sums are the net sums times 1.19, rounded to cents: 21.50 gives
            ' 25.59, 19.50 gives 23.21 and 16.00 gives 19.04.
            For Each oCase In {({"3027011", "h2a", "5.5", "25.59"}), ({"3027012", "h2b", "3.5", "23.21"}), ({"3027013", "h2c", "0", "19.04"})}
                ' A fresh oInfo is used for each case, so one customer's login and cart do not
                ' carry into the next.
                Dim oInfo = CMSTests.goCMSInfo()
                ClientValues.gbClearClientValue(oInfo.oClientInfo, "Portal_ShoppingCart")
                ' Sets the password of the account (type 1000) that the logon below checks.
                Assert.True(New Login().gbSetPWD(oInfo.oClientInfo, 1000, CInt(oCase(0)), "Geheim30"))
                ' Logs on at site 26 with the customer number, the address's e-mail and that
                ' password.
                CMSShoppingCartTests.mPost(oInfo, 26, "FormSiteTypeClass3", "26", "cmdLogon", "OK", "txtUser", "K-" & oCase(0), "txtEMail", oCase(1) & "@example.com", "txtPwd", "Geheim30")
                ' The customer ID that the CMS now holds proves the logon.
                Assert.Equal(CInt(oCase(0)), oInfo.oCMSInfos.lProp("Global_CustomerID", 0))
                ' This is the order counter before ordering; the new order must lie above it.
                Dim lBefore = DataMethods.glGetDBValue(oClientInfo, "MaxRecordID", "tsRecordIDs", "TableName='tdSalesOrders'")
                CMSShoppingCartTests.mPost(oInfo, 29, "FormSiteTypeClass17", "29", "cmdShoppingCartAdd", "OK", "txtCartQuantityAdd3000001_0", "2", "txtCartQuantityAdd3000002_0", "1")
                ' The cart page (292) updates the cart to the shipment condition chosen, which prices the position on the cart's value.
                CMSShoppingCartTests.mPost(oInfo, 292, "FormSiteTypeClass18", "292", "cmdUpdateCart", "OK", "cboShipmentCondition", "VERS30h2")
                ' The order is created from the cart as site 292 left it, with the shipment
                ' position included.
                CMSShoppingCartTests.mPost(oInfo, 291, "FormSiteTypeClass20", "291", "cmdShoppingCartCreateOrder", "OK")
                Dim lOrderID = DataMethods.glGetDBValue(oClientInfo, "MaxRecordID", "tsRecordIDs", "TableName='tdSalesOrders'")
                ' The customer ID serves as the message, so a failure names its case.
                Assert.True(lOrderID > lBefore, oCase(0))
                Assert.Equal(CInt(oCase(0)), DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdSalesOrders", "OrderID=" & lOrderID))
                ' The default -1 applies when no shipment position exists, so a missing position
                ' fails even for H2C's expected 0.
                Assert.Equal(Decimal.Parse(oCase(2), Globalization.CultureInfo.InvariantCulture), DataMethods.gcGetDBValue(oClientInfo, "Price", "tdSalesOrderPos", "OrderID=" & lOrderID & " AND ProductID=3027100", -1D))
                ' The gross sum includes the shipment position, as in the worked numbers of the
                ' cases.
                Assert.Equal(Decimal.Parse(oCase(3), Globalization.CultureInfo.InvariantCulture), DataMethods.gcGetDBValue(oClientInfo, "OrderSumGross", "tdSalesOrders", "OrderID=" & lOrderID))
            Next
        Finally
            ' Only the switch and the webshop default are undone, so other cart tests do not get
            ' VERS30h2. The remaining rows stay until the next run's deletes.
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdCMSGeneralProperties WHERE PropertyName='UseShipmentCondition'")
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdShipmentConditions SET WebshopDefault=0 WHERE ShipmentCondName='VERS30h2'")
        End Try
    End Sub
End Class
