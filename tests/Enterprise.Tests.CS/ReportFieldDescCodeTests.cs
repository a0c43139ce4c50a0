using System.Text.RegularExpressions;
using static TestSession;
using dorrador.FrontendSystem.AspReports;
using dorrador.Sys.Data;
using Xunit;

// 070 field types by their tdSmartReportFieldTypes rows, in the lead rows of report 9001: an
// EntityDesc field shows the description of the lead's address (entity Addresses fixed, the
// record's ID from the row's EntityLeads), a DataCode field its data code's text with the §...§ part
// read by 066's data functions (the lead's description by the row's address); a record field the
// row does not have leaves the description empty.
public class ReportFieldDescCodeTests
{
    static string[] masCells(string sHtml, int lFieldID)
    {
        var oMatches = Regex.Matches(sHtml, "id=\"" + lFieldID + "\"[^>]*>([^<]*)</div>");
        var asCells = new string[oMatches.Count];
        for (int i = 0; i < oMatches.Count; i++) asCells[i] = oMatches[i].Groups[1].Value.Trim();
        return asCells;
    }

    static void mRemove(ClientInfo oClientInfo)
    {
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSmartReportFieldProperties WHERE FieldID BETWEEN 3709001 AND 3709003");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSmartReportFields WHERE FieldID BETWEEN 3709001 AND 3709003");
    }

    [Fact]
    public void DescriptionAndDataCodeFieldsShowTheirRowsValues()
    {
        var oClientInfo = goSession();
        mRemove(oClientInfo);
        try
        {
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportFields (FieldID, SectionID, FieldType, FieldTop, FieldLeft, FieldWidth, FieldHeight, FieldDesc) VALUES " +
                "(3709001, 9103, 7, 0, 60, 40, 5, 'Adresse'), (3709002, 9103, 6, 0, 100, 40, 5, 'Code'), (3709003, 9103, 7, 0, 140, 40, 5, 'Falsch')");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportFieldProperties (FieldID, PropertyName, PropertyValue) VALUES " +
                "(3709001, 'FixEntityID', 'Addresses'), (3709001, 'DataFieldRecordID', 'EntityLeads'), (3709002, 'DataCode', 'Lead §LeadDesc;tdLeads;AddressID=$EntityLeads$§'), " +
                "(3709003, 'FixEntityID', 'Addresses'), (3709003, 'DataFieldRecordID', 'KeineSpalte')");
            var oReport = new SmartReport();
            Assert.True(oReport.bInitReport(oClientInfo, 9001, false));
            string sHtml = oReport.gsGetHTML(true);
            Assert.Equal(new[] { "Kunde A", "Kunde B" }, masCells(sHtml, 3709001));
            Assert.Equal(new[] { "Lead Anlage", "Lead Wartung" }, masCells(sHtml, 3709002));
            Assert.Equal(new[] { "", "" }, masCells(sHtml, 3709003));
        }
        finally { mRemove(oClientInfo); }
    }
}
