using System;
using static TestSession;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

// 158 login behind the licence (as FrameworkTests starts it): the new session's workplace start
// (Workplace/WorkplaceStart) runs its handlers once: 088, in a database of the older layout
// (general property UpdateAttributes 0; the schema's stands at 2), moves an attribute of type 1 to its int
// column (ALTER COLUMN through the stand-in, the values that are no number dropped), 143 numbers
// the eBay listings still without an ID; a refused login starts nothing.
public class WorkplaceStartTests
{
    static ClientInfo moLicensedClientInfo()
    {
        string c = "Provider=SQLOLEDB;Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise";
        return new ClientInfo { sClientInfo = string.Join("\t", c, c, c, "", "", "", "", "", "2", "0", "70", "", ""), sAppName = "" };
    }

    static void mRemove(ClientInfo oClientInfo)
    {
        DataMethods2.glDBExecute(oClientInfo, "ALTER TABLE tdAttributeValues DROP COLUMN IF EXISTS Attr_A37Menge");
        foreach (string s in new[] { "tdAttributes WHERE AttributeName='A37Menge'", "tdAttributeValues WHERE EntityID=2000 AND RecordID BETWEEN 3700031 AND 3700032",
            "tdebayAuctions WHERE ItemID='37-ITEM'", "tdGeneralProperties WHERE PropertyName IN ('UpdateAttributes', 'UpdateEbayAuction')" })
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM " + s);
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsClientSysLocks WHERE LockName='WorkplaceStart'", PublicEnums.wfEnumDataSources.wfDataSourceGlobal);
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsUsers WHERE UserInitials='U37'", PublicEnums.wfEnumDataSources.wfDataSourceGlobal);
    }

    [Fact]
    public void LoginStartsTheWorkplaceAndItsOneTimeUpdatesRun()
    {
        ClientInfo oAdmin = goSession();
        string sUpdateAttributes = DataMethods.gsGetDBValue(oAdmin, "PropertyValue", "tdGeneralProperties", "PropertyName='UpdateAttributes' AND DivisionNr=0", "$none$");
        string sUpdateEbay = DataMethods.gsGetDBValue(oAdmin, "PropertyValue", "tdGeneralProperties", "PropertyName='UpdateEbayAuction' AND DivisionNr=0", "$none$");
        mRemove(oAdmin);
        try
        {
            DataMethods2.glDBExecute(oAdmin, "INSERT INTO tsUsers (UserInitials, UserName, UserDesc) VALUES ('U37', 'User 37', 'User 37')", PublicEnums.wfEnumDataSources.wfDataSourceGlobal);
            Assert.True(UserPwd.gbSetUserPwd(oAdmin, "U37", "geheim37", false));
            DataMethods2.glDBExecute(oAdmin, "INSERT INTO tdAttributes (AttributeName, AttributeType) VALUES ('A37Menge', 1)");
            DataMethods2.glDBExecute(oAdmin, "ALTER TABLE tdAttributeValues ADD COLUMN Attr_A37Menge varchar(50)");
            DataMethods2.glDBExecute(oAdmin, "INSERT INTO tdAttributeValues (EntityID, RecordID, Attr_A37Menge) VALUES (2000, 3700031, '12'), (2000, 3700032, 'viel')");
            DataMethods2.glDBExecute(oAdmin, "INSERT INTO tdebayAuctions (EbayAuctionID, ItemID, ProductID) VALUES (0, '37-ITEM', 9471)");

            // A refused login (wrong password) starts no workplace.
            string sErr = "";
            Assert.False(Tools.gbLogin(moLicensedClientInfo(), "U37", "falsch", 0, DateTime.MinValue, "", ref sErr));
            Assert.Equal(0, GeneralProperties.glGetGeneralProperty(oAdmin, "UpdateAttributes", null, 0, 0));
            Assert.Equal("viel", DataMethods.gsGetDBValue(oAdmin, "Attr_A37Menge", "tdAttributeValues", "EntityID=2000 AND RecordID=3700032"));

            Assert.True(Tools.gbLogin(moLicensedClientInfo(), "U37", "geheim37", 0, DateTime.MinValue, "", ref sErr), sErr);
            Assert.Equal(2, GeneralProperties.glGetGeneralProperty(oAdmin, "UpdateAttributes", null, 0, 0));
            Assert.Equal("integer", DataMethods.gsGetDBValue(oAdmin, "data_type", "information_schema.columns", "table_name='tdattributevalues' AND column_name='attr_a37menge'"));
            Assert.Equal(12, DataMethods.glGetDBValue(oAdmin, "Attr_A37Menge", "tdAttributeValues", "EntityID=2000 AND RecordID=3700031"));
            Assert.False(DataMethods.gbDBExists(oAdmin, "RecordID", "tdAttributeValues", "EntityID=2000 AND RecordID=3700032 AND Attr_A37Menge IS NOT NULL"));
            Assert.NotEqual(0, DataMethods.glGetDBValue(oAdmin, "EbayAuctionID", "tdebayAuctions", "ItemID='37-ITEM'"));
            Assert.Equal(1, GeneralProperties.glGetGeneralProperty(oAdmin, "UpdateEbayAuction", null, 0, 0));
        }
        finally
        {
            // The migration retypes every attribute by its definition: the seeded shop attribute
            // (type 1, 014's decimal) gets back the column it had.
            DataMethods2.glDBExecute(oAdmin, "ALTER TABLE tdAttributeValues ALTER COLUMN Attr_Webpreis30 decimal(19,4) NULL");
            mRemove(oAdmin);
            if (sUpdateAttributes != "$none$") GeneralProperties.gbSetGeneralProperty(oAdmin, "UpdateAttributes", sUpdateAttributes, 0, 0);
            if (sUpdateEbay != "$none$") GeneralProperties.gbSetGeneralProperty(oAdmin, "UpdateEbayAuction", sUpdateEbay, 0, 0);
        }
    }
}
