using static TestSession;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 034's device handlers and 105's sales-order handler raised through their tsSysEvents
// rows: a saved serial number of a device dimension becomes a device (once), a second creation of
// that number is refused before it is saved, a saved sales order gives the order's device its
// customer and logs a CRM contact when the setting asks for it.
[Collection("Sales")]
public class DeviceAndCRMHandlersTests
{
    [Fact]
    public void SerialNumberBecomesADeviceThatTheSalesOrderGivesItsCustomer()
    {
        ClientInfo oClientInfo = goSession();
        foreach (string sSql in new[] {
            "DELETE FROM tdDevices WHERE ProductID=2900061", "DELETE FROM tdSerialNumbers WHERE ProductID=2900061",
            "DELETE FROM tdDimensions WHERE DimensionID=2900061", "DELETE FROM tdSalesContacts WHERE ReferenceID=2900061",
            "INSERT INTO tdDimensions (DimensionID, DimensionName, DimensionType, IsDevice) VALUES (2900061, 'Geräte-Nr. 29', 3, -1)",
            "INSERT INTO tdSerialNumbers (ProductID, VariantID, IdentGroup, DimensionID, SerialNumber) VALUES (2900061, 0, 1, 2900061, 'G-29-001')" })
            DataMethods2.glDBExecute(oClientInfo, sSql);

        var oArgs = new DynamicObject();
        oArgs.set_Prop("IdentGroup", 1);
        oArgs.set_Prop("ProductID", 2900061);
        oArgs.set_Prop("VariantID", 0);
        oArgs.set_Prop("DimensionID", 2900061);
        oArgs.set_Prop("SerialNumber", "G-29-001");
        string sMsg = "";
        Assert.True(SysEvents.gbRaiseAfterEventObject(oClientInfo, "SerialNumber", "Create", "", oArgs, ref sMsg), sMsg);
        Assert.True(SysEvents.gbRaiseAfterEventObject(oClientInfo, "SerialNumber", "Create", "", oArgs, ref sMsg), sMsg);
        int lDeviceID = DataMethods.glGetDBValue(oClientInfo, "DeviceID", "tdDevices", "ProductID=2900061 AND DeviceNumber='G-29-001'");
        Assert.NotEqual(0, lDeviceID);
        Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdDevices", "ProductID=2900061"));
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "IsUsed", "tdSerialNumbers", "ProductID=2900061"));

        var oNumbers = new dorrador.BusinessTasks.Stock.StockSerialNumbers.SerialNumbers();
        var oNumber = new dorrador.BusinessTasks.Stock.StockSerialNumbers.SerialNumber { lProductID = 2900061 };
        oNumber.colNumberInfo.Add("2900061;G-29-001", "ID2900061", -1, -1);
        oNumbers.colNumbers.Add(oNumber, "N1", -1, -1);
        sMsg = "";
        Assert.False(SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SerialNumbers", "Create", "", oNumbers, ref sMsg));
        Assert.Contains("bereits vorhanden", sMsg);

        GeneralProperties.gbSetGeneralProperty(oClientInfo, "CRMOrderContactCreate", -1);
        var oOrder = new SalesOrder();
        oOrder.oMember.set_Prop("OrderID", 2900061);
        oOrder.oMember.set_Prop("CustomerID", 2900061);
        oOrder.oMember.set_Prop("AddressID", 2900061);
        oOrder.oMember.set_Prop("DeviceID", lDeviceID);
        oOrder.oMember.set_Prop("OrderNumber", "A-29061");
        sMsg = "";
        Assert.True(SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "Save", "-1", oOrder, ref sMsg), sMsg);
        Assert.Equal(2900061, DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdDevices", "DeviceID=" + lDeviceID));
        Assert.Contains("A-29061", DataMethods.gsGetDBValue(oClientInfo, "ContactDesc", "tdSalesContacts", "ReferenceType='SalesOrders' AND ReferenceID=2900061"));
    }
}

// 010's business-link inventory methods raised through their rows (BusinessLink, the
// names their code checks): the open inventories with their warehouses, one warehouse's positions,
// the counted quantities saved; a closed inventory is not offered.
public class BusinessLinkInventoryTests
{
    [Fact]
    public void PartnerReadsAndCountsAnInventory()
    {
        ClientInfo oClientInfo = goSession();
        foreach (string sSql in new[] {
            "DELETE FROM tdInventoryPos WHERE InventoryID IN (2900071,2900072)", "DELETE FROM tdInventory WHERE InventoryID IN (2900071,2900072)",
            "DELETE FROM tdWarehouses WHERE WarehouseID=2900071", "DELETE FROM tdProducts WHERE ProductID=2900071",
            "INSERT INTO tdWarehouses (WarehouseID, WarehouseDesc) VALUES (2900071, 'Lager 29')",
            "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode) VALUES (2900071, 'P-29071', 'Schraube 29')",
            "INSERT INTO tdInventory (InventoryID, InventoryDesc, IsClosed) VALUES (2900071, 'Inventur 29', 0), (2900072, 'Inventur 29 alt', -1)",
            "INSERT INTO tdInventoryPos (PosID, InventoryID, ProductID, WarehouseID, Unit) VALUES (2900071, 2900071, 2900071, 2900071, 'Stk')" })
            DataMethods2.glDBExecute(oClientInfo, sSql);

        string sMsg = "";
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "BusinessLink", "GetInventories", "", ref sMsg));
        Assert.Contains("<ID>2900071</ID><Desc>Inventur 29</Desc><Warehouses><Warehouse><ID>2900071</ID>", sMsg.Replace("\r", "").Replace("\n", ""));
        Assert.DoesNotContain("<ID>2900072</ID>", sMsg);

        sMsg = "";
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "BusinessLink", "ReadInventory", "2900071;2900071", ref sMsg));
        Assert.Contains("<ProductNumber>P-29071</ProductNumber>", sMsg);

        sMsg = "";
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "BusinessLink", "SaveInventory",
            "<Inventory><InventoryPos><PosID>2900071</PosID><Quantity>12</Quantity></InventoryPos></Inventory>", ref sMsg));
        Assert.Equal(12m, DataMethods.gcGetDBValue(oClientInfo, "BalanceCount", "tdInventoryPos", "PosID=2900071"));
    }
}

// 104's mail contact handler (MailTools AddContact, its row): a mail's CRM contact is
// created once and its ID handed back, a second call for the same mail updates it.
[Collection("Mail")]
public class MailContactHandlerTests
{
    [Fact]
    public void MailContactIsCreatedOnceThroughTheRow()
    {
        ClientInfo oClientInfo = goSession();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSalesContacts WHERE AddressID=2900081");
        int lContactID = dorrador.BusinessTasks.Base.MailTools.MailTools.lAddContact(oClientInfo, 2900081, 1, 1, "Anfrage 29", 1, 2900081, 0, 0);
        Assert.NotEqual(0, lContactID);
        Assert.Equal("Anfrage 29", DataMethods.gsGetDBValue(oClientInfo, "ContactDesc", "tdSalesContacts", "ContactID=" + lContactID));
        Assert.Equal("EMail", DataMethods.gsGetDBValue(oClientInfo, "ReferenceType", "tdSalesContacts", "ContactID=" + lContactID));
        Assert.Equal(lContactID, dorrador.BusinessTasks.Base.MailTools.MailTools.lAddContact(oClientInfo, 2900081, 1, 1, "Anfrage 29", 1, 2900081, 0, 0));
        Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdSalesContacts", "AddressID=2900081"));
    }
}

// 104's mail-sequence check on the timer service (its TimerService row): a due sequence
// with nothing to send is checked again the next day at its start time and left idle.
[Collection("Mail")]
public class MailSequenceTimerTests
{
    [Fact]
    public void DueSequenceWithNothingToSendIsCheckedTomorrow()
    {
        ClientInfo oClientInfo = goSession();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdMailSequences WHERE MailSequenceID=2900091");
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdMailSequences SET NextCheckDate='2099-01-01'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailSequences (MailSequenceID, MailSequenceDesc, StartCheckTime, NextCheckDate) VALUES (2900091, 'Begrüßung 29', '06:00', '2026-01-01')");
        string sMsg = "";
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", "<Params><DBName>enterprise</DBName></Params>", ref sMsg));
        Assert.Equal(System.DateTime.Today.AddDays(1).AddHours(6), DataMethods.gdtGetDBValue(oClientInfo, "NextCheckDate", "tdMailSequences", "MailSequenceID=2900091"));
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "InProcess", "tdMailSequences", "MailSequenceID=2900091"));
    }
}
