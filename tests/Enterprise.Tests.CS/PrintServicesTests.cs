/*
 * Tests of the print services against the test database. The first test exports print form 6601 to
 * XML, imports it under a new description and compares the new form's margins and section texts.
 * The last test registers a batch type naming the nested BatchPrinted class and creates a print
 * batch for sales order 6601. It then runs the batch commit task and checks what BatchPrinted
 * recorded.
 */
using static TestSession;
using dorrador.BusinessTasks.PrintServices;
using dorrador.BusinessTasks.wfIBatchPrintState;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using Xunit;

// 118 BusinessTasks.PrintServices: the designed print form 6601 (section 066 of db/schema.sql)
// exported as XML and imported again as a new form with the same sections in the same order; a
// print batch of sales order 6601 whose batch type names the class run once it is printed.
public class PrintServicesTests
{
    [Fact]
    public void ExportedFormImportsAsANewFormWithItsSections()
    {
        var oClientInfo = goSession();
        // Sections are deleted before their forms; they are found through the forms that a failed
        // earlier run imported under 'Import 118'.
        DataMethods2.glDBDelete(oClientInfo, "tdPrintFormsSettings", "FormID IN (SELECT FormID FROM tdPrintForms WHERE FormDesc='Import 118')");
        DataMethods2.glDBDelete(oClientInfo, "tdPrintForms", "FormDesc='Import 118'");

        string sXML = Form.gsFormExport(oClientInfo, 6601);
        var oXML = new XmlDocument();
        // sXML is passed as the failure message, so a broken export shows its own XML.
        Assert.True(oXML.loadXML(sXML), sXML);
        // The new form is imported under the description 'Import 118', which is how the following
        // queries find it.
        Assert.True(Form.gbFormImport(oClientInfo, oXML, 0, false, "Import 118"));

        int lFormID = DataMethods.glGetDBValue(oClientInfo, "FormID", "tdPrintForms", "FormDesc='Import 118'");
        Assert.NotEqual(6601, lFormID);
        // The sections are new ones, not those of form 6601.
        Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdPrintFormsSettings", "MemberID IN (660101, 660102) AND FormID=" + lFormID));
        // The margins string must come through export and import unchanged.
        Assert.Equal("2;1,5;1;1;cm", DataMethods.gsGetDBValue(oClientInfo, "Margins", "tdPrintForms", "FormID=" + lFormID));
        // Sections are matched by Sequence and content by Row, so the check also proves that the
        // order of the sections was kept.
        Assert.Equal("Auftrag $ORDERNUMBER$", DataMethods.gsGetDBValue(oClientInfo, "c.ActionText",
            "tdPrintFormsSettings s INNER JOIN tdPrintFormsMemberContent c ON c.MemberID=s.MemberID", "s.Sequence=1 AND c.Row=1 AND s.FormID=" + lFormID));
        Assert.Equal("$NAME1$", DataMethods.gsGetDBValue(oClientInfo, "c.ActionText",
            "tdPrintFormsSettings s INNER JOIN tdPrintFormsMemberContent c ON c.MemberID=s.MemberID", "s.Sequence=2 AND c.Row=2 AND s.FormID=" + lFormID));
    }

    [Fact]
    public void SummedSpanWithDecimalsKeepsItsUnit()
    {
        // 1.5 + 2.5 = 4, written without decimals and with the unit "cm" taken from the parts.
        Assert.Equal("4cm", Section.gsGetSpanSumString("1.5cm+2.5cm"));
    }

    // The class a batch type names (tsPrintBatchTypes); it keeps the batch it was told of.
    public class BatchPrinted : IBatchPrintState
    {
        /// <summary>
        /// The class is created from its type name by the batch commit, so the test has no instance
        /// to ask. The result is therefore kept in a static field.
        /// </summary>
        public static string sPrinted = "";
        public bool gbBatchPrinted(ClientInfo oClientInfo, string sBatchID, string nBatchTypeID, string sInfoString)
        {
            sPrinted = sBatchID + ";" + nBatchTypeID + ";" + sInfoString;
            return true;
        }
        public bool gbBatchDataPrinted(ClientInfo oClientInfo, string sBatchDataID, string nBatchTypeID, string sInfoString) => false;
    }

    [Fact]
    public void PrintedBatchRunsTheClassItsTypeNames()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tsPrintBatchTypes", "BatchTypeID=11801");
        // 'PrintServicesTests+BatchPrinted' is the runtime name of the nested class, and
        // 'Enterprise.Tests.CS' names the assembly it is loaded from.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsPrintBatchTypes (BatchTypeID, BatchTypeDesc, BatchCommitPage, BusinessTaskFullName) " +
            "VALUES (11801, 'Stapel 118', 'Enterprise.Tests.CS', 'PrintServicesTests+BatchPrinted')");

        int lBatchID = ToolFunctions.glGetNewPrintBatchID(oClientInfo, "Stapel 118", 11801);
        Assert.True(ToolFunctions.gbCreatBatchPrint(oClientInfo, 6601, lBatchID, "AB-6601", "Sales", "6601"));
        // The batch row for record 6601 stores its parameters as XML that includes the form ID.
        Assert.Contains("<FormID>6601</FormID>", DataMethods.gsGetDBValue(oClientInfo, "Parameter", "tsPrintBatch", "RecordID=6601 AND BatchID=" + lBatchID));

        Assert.True(ToolFunctions.gbCallBatchCommitTask(oClientInfo, lBatchID.ToString(), "11801", "BatchPrinted"));
        // Batch ID, type ID and info string arrive in the order the commit task was given them.
        Assert.Equal(lBatchID + ";11801;BatchPrinted", BatchPrinted.sPrinted);
    }
}
