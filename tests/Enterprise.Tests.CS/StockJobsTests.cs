/*
 * Runs stock and base-data jobs against rows the tests insert themselves, mostly in ID ranges from
 * 2700001, and checks the rows the jobs write. Most tests delete their ranges before inserting so
 * a rerun starts clean, and some also clean up in finally blocks. mClearStock resets a warehouse
 * and two products, and mJournal books movements onto them. mRunProcess starts a server process,
 * feeds it item by item until it reports its end, and closes it. The other tests call the job's
 * entry point or raise its system event directly.
 */
using static TestSession;
using System;
using dorrador.BusinessTasks.Base.Attributes;
using dorrador.BusinessTasks.Base.DataReorg;
using dorrador.BusinessTasks.Stock.StockInventory;
using dorrador.BusinessTasks.Stock.StockMovement;
using dorrador.FrontendApp.ASPStockInfo;
using dorrador.FrontendApp.ASPStockVariants;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// Stock and base-data jobs on data of their own (IDs from 2700001): 152's shelf-life
// list (server process), 149's taking over of the counts, 074's warehouse structure and 151's
// delete of its locations (EntityDelete row), 016's purchase statistics reorganisation, 088's
// attribute events (their tsSysEvents rows) and 013's variant stock dialog.
public class StockJobsTests
{
    /// <summary>
    /// Any ServerProcess lock row for this process name is removed first, then the process is
    /// started. gbProcessItems is called until it sets bEnd, with lItem carried by reference from
    /// call to call. The count filled by the start is not used.
    /// </summary>
    static void mRunProcess(ClientInfo oClientInfo, string sProcess, string sParams)
    {
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID=" + DataTools.gsStr2Sql(sProcess));
        int lCount = 0;
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, sProcess, sParams, ref lCount), oClientInfo.oErrors.sErrText());
        bool bEnd = false;
        int lItem = 0;
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, sProcess, ref bEnd, ref lItem), oClientInfo.oErrors.sErrText());
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, sProcess, false));
    }

    // One journal movement (session position, main and warehouse journal) of a product.
    static void mJournal(ClientInfo oClientInfo, int lID, int lProductID, int lType, decimal cAdded, decimal cRemoved, string sDate)
    {
        // Callers set only one of cAdded or cRemoved, so the session quantity is the non-zero one.
        // For example, 0 added and 4 removed books 4. Every movement goes to session 2700001 and
        // warehouse 2700001.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStockSessionPos (PosID, SessionID, PosState, MovementType, ProductID, Quantity, Unit, MovementDate) VALUES ("
            + lID + ", 2700001, 1, " + lType + ", " + lProductID + ", " + (cAdded + cRemoved) + ", 'Stk', '" + sDate + "')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStockJournalMain (JournalMainID, PosID, ProductID, QuantityAdded, QuantityRemoved, Unit, MovementDate, DivisionNr) VALUES ("
            + lID + ", " + lID + ", " + lProductID + ", " + cAdded + ", " + cRemoved + ", 'Stk', '" + sDate + "', 1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStockJournalWarehouse (JournalWarehouseID, JournalMainID, QuantityAdded, QuantityRemoved, Unit, WarehouseID) VALUES ("
            + lID + ", " + lID + ", " + cAdded + ", " + cRemoved + ", 'Stk', 2700001)");
    }

    // The journals are taken away again after the run: the stock check of 152 reads all.
    static void mDeleteJournals(ClientInfo oClientInfo)
    {
        // Warehouse journal rows point to main journal rows by JournalMainID, and main rows point
        // to session positions by PosID, so they are deleted in that order.
        DataMethods2.glDBDelete(oClientInfo, "tdStockJournalWarehouse", "JournalMainID BETWEEN 2700001 AND 2700099");
        DataMethods2.glDBDelete(oClientInfo, "tdStockJournalMain", "JournalMainID BETWEEN 2700001 AND 2700099");
        DataMethods2.glDBDelete(oClientInfo, "tdStockSessionPos", "PosID BETWEEN 2700001 AND 2700099");
    }

    /// <summary>
    /// Clears journals, stock rows and products of the test range, then recreates warehouse 2700001
    /// as its own main parent and two products with base unit Stk and no decimals.
    /// </summary>
    static void mClearStock(ClientInfo oClientInfo)
    {
        mDeleteJournals(oClientInfo);
        DataMethods2.glDBDelete(oClientInfo, "tdStockWarehouses", "StockWarehouseID BETWEEN 2700001 AND 2700099");
        DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductID BETWEEN 2700001 AND 2700009");
        DataMethods2.glDBDelete(oClientInfo, "tdWarehouses", "WarehouseID=2700001");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWarehouses (WarehouseID, WarehouseDesc, MainParentID, WarehouseType) VALUES (2700001, 'L27', 2700001, 1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode, BaseUnit, BaseDecimals) VALUES "
            + "(2700001, 'P27-S1', 'Schraube', 'Stk', 0), (2700002, 'P27-S2', 'Mutter', 'Stk', 0)");
    }

    // The list's row of a product: Desc1 initial;average stock, Desc2 removal;turnover, Desc3
    // turnover a year;days of stock.
    static string[] gsShelfLife(ClientInfo oClientInfo, int lProductID, string sField) =>
        DataMethods.gsGetDBValue(oClientInfo, sField, "tsTempGeneral", "TempType='StockShelfLifeList' AND UserInitials='ADM' AND ID1=" + lProductID).Split(new[] { "$;$" }, StringSplitOptions.None);

    [Fact]
    public void ShelfLifeListWritesStockRemovalAndTurnoverOfEachProduct()
    {
        var oClientInfo = goSession();
        mClearStock(oClientInfo);
        // Product 1 gets 10 in and later 4 out; product 2 gets 6 in and later all 6 out, the
        // in-bookings with movement type 1 and the out-bookings with type 3.
        mJournal(oClientInfo, 2700001, 2700001, 1, 10, 0, "2025-01-05");
        mJournal(oClientInfo, 2700002, 2700001, 3, 0, 4, "2025-02-10");
        mJournal(oClientInfo, 2700003, 2700002, 1, 6, 0, "2025-02-03");
        mJournal(oClientInfo, 2700004, 2700002, 3, 0, 6, "2025-03-01");

        // The product range by number covers exactly the two seeded products, and all divisions
        // are included.
        mRunProcess(oClientInfo, "StockShelfLifeList", "<Params><cboPeriodFrom>2025001</cboPeriodFrom><cboPeriodTo>2025003</cboPeriodTo>" +
            "<txtProductFromExt>P27-S1</txtProductFromExt><txtProductToExt>P27-S2</txtProductToExt><chkAllDivisions>-1</chkAllDivisions></Params>");

        // One list row per product in the range, so two.
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tsTempGeneral", "TempType='StockShelfLifeList' AND UserInitials='ADM'"));
        // Date1 holds the date of product 1's first booking.
        Assert.Equal(new DateTime(2025, 1, 5), DataMethods.gdtGetDBValue(oClientInfo, "Date1", "tsTempGeneral", "TempType='StockShelfLifeList' AND ID1=2700001"));
        // Product 1: 10 booked before the period's first month end, 4 removed in February.
        Assert.Equal("10", gsShelfLife(oClientInfo, 2700001, "Desc1")[0]);
        // Desc2's first field is the removal within the period: the 4 taken out of product 1.
        Assert.Equal("4", gsShelfLife(oClientInfo, 2700001, "Desc2")[0]);
        // Product 2: nothing before, all 6 removed again in March.
        Assert.Equal("0", gsShelfLife(oClientInfo, 2700002, "Desc1")[0]);
        Assert.Equal("6", gsShelfLife(oClientInfo, 2700002, "Desc2")[0]);
        mDeleteJournals(oClientInfo);
    }

    [Fact]
    public void UncountedPositionsAreCountedAsZero()
    {
        // Inventory 2700001 gets two uncounted positions, one with a negative system balance, and
        // one counted at 3. Inventory 2700002 gets one uncounted position. Position 2700001 also
        // carries two serial-number rows.
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdInventoryPosSerialNumbers", "PosID BETWEEN 2700001 AND 2700009");
        DataMethods2.glDBDelete(oClientInfo, "tdInventoryPos", "InventoryID IN (2700001, 2700002)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdInventoryPos (PosID, InventoryID, InventoryPosID, ProductID, WarehouseID, BalanceSystem, BalanceCount) VALUES "
            + "(2700001, 2700001, 1, 2700001, 2700001, 5, NULL), (2700002, 2700001, 2, 2700002, 2700001, -2, NULL), (2700003, 2700001, 3, 2700003, 2700001, 7, 3), "
            + "(2700004, 2700002, 1, 2700001, 2700001, 5, NULL)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdInventoryPosSerialNumbers (PosID, PosVariantID, IdentGroup, BalanceSystem) VALUES (2700001, 0, 1, 2), (2700001, 0, 2, 3)");

        // Mode 2 counts what is still uncounted as zero, serial numbers first; a counted
        // position keeps its count, another inventory is not touched.
        var oEdit = new InventoryEdit();
        Assert.True(oEdit.bSetBalanceCount(oClientInfo, 2, 2700001, 2700001));
        // The fallback -1 differs from the expected 0, so the assertion cannot pass by the
        // fallback alone.
        Assert.Equal(0m, DataMethods.gcGetDBValue(oClientInfo, "BalanceCount", "tdInventoryPos", "PosID=2700001", -1m));
        // The negative system balance of -2 is also counted as 0, not as the system value.
        Assert.Equal(0m, DataMethods.gcGetDBValue(oClientInfo, "BalanceCount", "tdInventoryPos", "PosID=2700002", -1m));
        // Both serial-number rows of position 2700001 now hold a count of 0.
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdInventoryPosSerialNumbers", "PosID=2700001 AND BalanceCount=0"));
        Assert.Equal(3m, DataMethods.gcGetDBValue(oClientInfo, "BalanceCount", "tdInventoryPos", "PosID=2700003", 0m));
        // An empty string here means the other inventory's position kept its NULL count.
        Assert.Equal("", DataMethods.gsGetDBValue(oClientInfo, "BalanceCount", "tdInventoryPos", "PosID=2700004"));
    }

    [Fact]
    public void WarehouseStructureCreatesItsLocationsWhichAreDeletedOnlyWithoutStock()
    {
        // Root warehouse 2700010 and its dimensions and locations are removed first; the locations
        // are found through MainParentID.
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdStockWarehouses", "StockWarehouseID BETWEEN 2700001 AND 2700099");
        DataMethods2.glDBDelete(oClientInfo, "tdWarehouseDimensions", "WarehouseID=2700010");
        DataMethods2.glDBDelete(oClientInfo, "tdWarehouses", "MainParentID=2700010 OR WarehouseID=2700010");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWarehouses (WarehouseID, WarehouseDesc, MainParentID, WarehouseType) VALUES (2700010, 'Halle 27', 2700010, 1)");
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdWarehouses");
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "WarehouseLocationsShortDesc", 0);

        string sErr = "";
        // The root row (DimensionID -1) gives the short name H27. Dimension 1 makes 2 racks and
        // dimension 2 makes 2 bins per rack, both numbered from 1.
        Assert.True(WarehouseStructure.gbCreateWarehouseStructure(oClientInfo, 0, 2700010, 0, "<Params>" +
            "<ListData><DimensionID>-1</DimensionID><DimensionDesc>Halle 27</DimensionDesc><DimensionShortDesc>H27</DimensionShortDesc></ListData>" +
            "<ListData><DimensionID>1</DimensionID><DimensionDesc>Regal</DimensionDesc><DimensionShortDesc>R</DimensionShortDesc><Count>2</Count><Start>1</Start><Type>1</Type></ListData>" +
            "<ListData><DimensionID>2</DimensionID><DimensionDesc>Fach</DimensionDesc><DimensionShortDesc>F</DimensionShortDesc><Count>2</Count><Start>1</Start><Type>1</Type></ListData>" +
            "</Params>", ref sErr), sErr);
        // 2 racks plus 2 × 2 bins gives 6 locations under the root.
        Assert.Equal(6, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdWarehouses", "MainParentID=2700010 AND WarehouseID<>2700010"));
        // Names join the short names with dots, H27 then R2 giving H27.R2, and a bin's ParentID is
        // its rack.
        int lRack2 = DataMethods.glGetDBValue(oClientInfo, "WarehouseID", "tdWarehouses", "WarehouseDesc='H27.R2'");
        Assert.True(DataMethods.gbDBExists(oClientInfo, "WarehouseID", "tdWarehouses", "WarehouseDesc='H27.R2.F2' AND ParentID=" + lRack2));
        Assert.Equal("Fach", DataMethods.gsGetDBValue(oClientInfo, "DimensionDesc", "tdWarehouseDimensions", "WarehouseID=2700010 AND DimensionID=2"));

        // One bin of the second rack holds stock: the delete is refused and nothing goes; once
        // the stock is gone, all locations go.
        int lBin = DataMethods.glGetDBValue(oClientInfo, "WarehouseID", "tdWarehouses", "WarehouseDesc='H27.R2.F1'");
        // 3 units in bin H27.R2.F1 are enough to block the delete.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStockWarehouses (StockWarehouseID, StockMainID, WarehouseID, WarehouseQuantity) VALUES (2700001, 2700001, " + lBin + ", 3)");
        Assert.False(WarehouseStructure.gbDeleteWarehouseLocations(oClientInfo, 2700010, ref sErr));
        Assert.Contains("Lagerplätze", sErr);
        // The refused delete removed nothing: all 6 locations remain.
        Assert.Equal(6, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdWarehouses", "MainParentID=2700010 AND WarehouseID<>2700010"));
        DataMethods2.glDBDelete(oClientInfo, "tdStockWarehouses", "StockWarehouseID=2700001");
        Assert.True(WarehouseStructure.gbDeleteWarehouseLocations(oClientInfo, 2700010, ref sErr), sErr);
        // With the stock row gone every location goes, while the root warehouse itself stays.
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdWarehouses", "MainParentID=2700010 AND WarehouseID<>2700010"));
        Assert.True(DataMethods.gbDBExists(oClientInfo, "WarehouseID", "tdWarehouses", "WarehouseID=2700010"));
    }

    [Fact]
    public void WarehouseStructureWithoutShortNameNamesItsLocationsAfterTheDescription()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdWarehouseDimensions", "WarehouseID=2700020");
        DataMethods2.glDBDelete(oClientInfo, "tdWarehouses", "MainParentID=2700020 OR WarehouseID=2700020");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWarehouses (WarehouseID, WarehouseDesc, MainParentID, WarehouseType) VALUES (2700020, 'Lager Nord', 2700020, 1)");
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdWarehouses");
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "WarehouseLocationsShortDesc", 0);
        // The finally block removes the rows even when an assertion fails.
        try
        {
            // The root row has no short name: the warehouse keeps none, and the locations take
            // the first five characters of its description.
            string sErr = "";
            Assert.True(WarehouseStructure.gbCreateWarehouseStructure(oClientInfo, 0, 2700020, 0, "<Params>" +
                "<ListData><DimensionID>-1</DimensionID><DimensionDesc>Lager Nord</DimensionDesc></ListData>" +
                "<ListData><DimensionID>1</DimensionID><DimensionDesc>Regal</DimensionDesc><DimensionShortDesc>R</DimensionShortDesc><Count>1</Count><Start>1</Start><Type>1</Type></ListData>" +
                "</Params>", ref sErr), sErr);
            Assert.Equal("", DataMethods.gsGetDBValue(oClientInfo, "ShortDesc", "tdWarehouses", "WarehouseID=2700020"));
            // "Lager Nord" cut to five characters is "Lager"; with one rack numbered from 1 the
            // location is "Lager.R1".
            Assert.True(DataMethods.gbDBExists(oClientInfo, "WarehouseID", "tdWarehouses", "WarehouseDesc='Lager.R1' AND ParentID=2700020"));
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tdWarehouseDimensions", "WarehouseID=2700020");
            DataMethods2.glDBDelete(oClientInfo, "tdWarehouses", "MainParentID=2700020 OR WarehouseID=2700020");
        }
    }

    [Fact]
    public void PurchaseStatReorgRefreshesSupplierGroupsFromStartPeriodAndRebuildsTotals()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdStatPurchaseDetail", "StatID BETWEEN 2700001 AND 2700009");
        DataMethods2.glDBDelete(oClientInfo, "tdSuppliers", "SupplierID IN (2700001, 2700002)");
        // Both suppliers now belong to Teile27 while every statistics row still says Alt27: one
        // row lies before the reorg start period and two fall in period 2024002.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSuppliers (SupplierID, SupplierNumber, SupplierGroup) VALUES (2700001, 'L27-A', 'Teile27'), (2700002, 'L27-B', 'Teile27')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStatPurchaseDetail (StatID, PurchasePeriod, SupplierID, SupplierGroup, Turnover, Quantity) VALUES "
            + "(2700001, 2023012, 2700001, 'Alt27', 100, 1), (2700002, 2024002, 2700001, 'Alt27', 200, 2), (2700003, 2024002, 2700002, 'Alt27', 50, 5)");

        try
        {
            Assert.True(ReorgStat.gbReorgPurchaseStat(oClientInfo, 2024001, true, false, false), oClientInfo.oErrors.sErrText());
            // The row before start period 2024001 keeps its old group.
            Assert.Equal("Alt27", DataMethods.gsGetDBValue(oClientInfo, "SupplierGroup", "tdStatPurchaseDetail", "StatID=2700001"));
            Assert.Equal("Teile27", DataMethods.gsGetDBValue(oClientInfo, "SupplierGroup", "tdStatPurchaseDetail", "StatID=2700003"));
            // The group totals are rebuilt from the detail rows: turnover 200 + 50 = 250, and
            // below quantity 2 + 5 = 7.
            Assert.Equal(250m, DataMethods.gcGetDBValue(oClientInfo, "Turnover", "tdStatPurchaseSupplierGroups", "SupplierGroup='Teile27' AND PurchasePeriod=2024002", 0m));
            Assert.Equal(7m, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdStatPurchaseSupplierGroups", "SupplierGroup='Teile27' AND PurchasePeriod=2024002", 0m));
        }
        finally
        {
            // The dateless rows would join the day report of every other purchase-statistics test.
            DataMethods2.glDBDelete(oClientInfo, "tdStatPurchaseDetail", "StatID BETWEEN 2700001 AND 2700009");
            // Rerunning the reorg after the delete rebuilds the totals without the test rows; its
            // result is not checked.
            ReorgStat.gbReorgPurchaseStat(oClientInfo, 2024001, true, false, false);
        }
    }

    [Fact]
    public void MemoAttributeRetypedToAnotherMemoTypeKeepsItsLongText()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdAttributes", "AttributeName='A27Notiz'");
        // The attribute is registered as type 7 with field length 0 before its field is created.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAttributes (AttributeName, AttributeType, FieldLength) VALUES ('A27Notiz', 7, 0)");
        string sText = "Anlieferung nur werktags über das Tor an der Rückseite der Halle, bitte vorher anrufen.";
        try
        {
            Assert.True(AttributeFields.gbCreateAttributeField(oClientInfo, "A27Notiz", 7, 0), oClientInfo.oErrors.sErrText());
            Assert.True(AttributeFields.gbSetAttributeValue(oClientInfo, 2000, 2700031, "A27Notiz", sText));
            // Retyping to type 8 must carry over the long text stored on entity 2000, record
            // 2700031.
            Assert.True(AttributeFields.gbChangeAttributeFieldType(oClientInfo, "A27Notiz", 8, 0, true, true), oClientInfo.oErrors.sErrText());
            Assert.Equal(sText, AttributeFields.gsGetAttributeValue(oClientInfo, 2000, 2700031, "A27Notiz"));
        }
        finally
        {
            // Cleanup runs values first, then the field, then the attribute row.
            DataMethods2.glDBDelete(oClientInfo, "tdAttributeValues", "EntityID=2000 AND RecordID=2700031");
            AttributeFields.gbDeleteAttributeField(oClientInfo, "A27Notiz", true, true);
            DataMethods2.glDBDelete(oClientInfo, "tdAttributes", "AttributeName='A27Notiz'");
        }
    }

    [Fact]
    public void WorkplaceStartMovesOldAttributeValuesAndAnAttributeDeleteDropsItsColumnUnlessLocked()
    {
        var oClientInfo = goSession();
        foreach (string sName in new[] { "A27Farbe", "A27Sperre" })
        {
            DataMethods2.glDBDelete(oClientInfo, "tdAttributes", "AttributeName='" + sName + "'");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAttributes (AttributeName, AttributeType, FieldLength, DeleteLock) VALUES ('" + sName + "', 0, 50, " + (sName == "A27Sperre" ? -1 : 0) + ")");
            DataMethods2.glDBExecute(oClientInfo, "ALTER TABLE tdAttributeValues ADD COLUMN IF NOT EXISTS Attr_" + sName + " varchar(50)");
        }
        DataMethods2.glDBDelete(oClientInfo, "tdAttributeValuesOld", "RecordID IN (2700001, 2700002)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAttributeValuesOld (EntityID, RecordID, AttributeName, AttributeValue) VALUES (2000, 2700001, 'A27Farbe', 'rot'), (2000, 2700002, 'A27Farbe', 'blau')");
        // UpdateAttributes is set to 1 and the WorkplaceStart lock removed so the event does its
        // move. Afterwards the property reads 2.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "UpdateAttributes", 1);
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='WorkplaceStart'");

        // Raising WorkplaceStart moves the old name/value rows into the Attr_A27Farbe column of
        // tdAttributeValues.
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "Workplace", "WorkplaceStart"));
        Assert.Equal("rot", DataMethods.gsGetDBValue(oClientInfo, "Attr_A27Farbe", "tdAttributeValues", "EntityID=2000 AND RecordID=2700001"));
        Assert.Equal("blau", DataMethods.gsGetDBValue(oClientInfo, "Attr_A27Farbe", "tdAttributeValues", "EntityID=2000 AND RecordID=2700002"));
        Assert.Equal(2, GeneralProperties.glGetGeneralProperty(oClientInfo, "UpdateAttributes", null, 0, 0));

        string sMsg = "";
        Assert.False(SysEvents.gbRaiseBeforeEvent(oClientInfo, "EntityDelete", "Attributes", "A27Sperre", ref sMsg));
        Assert.Contains("Lösch-Sperre", sMsg);
        // sMsg is reused from the refused delete. The unlocked attribute's row goes, and so does
        // its column, which is why reading it throws below.
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "EntityDelete", "Attributes", "A27Farbe", ref sMsg));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "AttributeName", "tdAttributes", "AttributeName='A27Farbe'"));
        Assert.Throws<Exception>(() => DataMethods.gsGetDBValue(oClientInfo, "Attr_A27Farbe", "tdAttributeValues", "RecordID=2700001"));
    }

    [Fact]
    public void VariantStockDialogNamesEachDimensionByItsDescription()
    {
        var oClientInfo = goSession();
        // Dimensions 1 and 2 are renamed in place and not restored, so the dialog's HTML can be
        // matched against these unique descriptions.
        DataMethods2.glDBUpdate(oClientInfo, "tdDimensions", "DimensionDesc='Farbe (27)'", "DimensionID=1");
        DataMethods2.glDBUpdate(oClientInfo, "tdDimensions", "DimensionDesc='Groesse (27)'", "DimensionID=2");
        string sHtml = VariantDialog.gsWriteVariantStockDialog(oClientInfo, 9561, 9521, "<Params><Configs></Configs></Params>", true);
        Assert.Contains("Farbe (27)", sHtml);
        Assert.Contains("Groesse (27)", sHtml);
    }
}
