using static TestSession;
using dorrador.FrontendSystem.AspReports;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// The print tables of 066 and 069 (their sections in db/schema.sql): sales orders 2605001
// and 2605002 (order type 2605) printed through SmartReport 2605001 and print form 2605001, and
// server-printed in the "web" mode of ServerPrintPath.
public class OrderPrintTablesTests
{
    // 069 answers the report's cf_* fields: the delivery condition's description, the duty rate
    // number for the target country (a country row, else the product's own); none where source and
    // target share a country group. 071 adds the report's footer text, 069 fills its carry-over template.
    [Fact]
    public void SmartReportPrintsDeliveryConditionDutyRatesFooterAndCarryOver()
    {
        var oClientInfo = goSession();
        var oReport = new SmartReport();
        Assert.True(oReport.bInitReport(oClientInfo, 2605001, false));
        SmartReportFunctions.gbSetFixParamForAllSections(oClientInfo, oReport, "txtOrderID", "2605001");
        string sHtml = oReport.gsGetHTML();
        Assert.Contains("frei Haus 2605", sHtml);
        Assert.Contains("Zahlbar ohne Abzug 2605", sHtml);
        Assert.Contains("8471 30 00", sHtml);
        Assert.Contains("9405 10 00", sHtml);
        Assert.DoesNotContain("8471 00 00", sHtml);
        Assert.Equal("50.00 EUR Übertrag", oReport.oUserParams.get_sProp("OrderCarrierText", "").Replace(",", "."));

        oReport = new SmartReport();
        Assert.True(oReport.bInitReport(oClientInfo, 2605001, false));
        SmartReportFunctions.gbSetFixParamForAllSections(oClientInfo, oReport, "txtOrderID", "2605002");
        sHtml = oReport.gsGetHTML();
        Assert.Contains("P-2605001", sHtml);
        Assert.DoesNotContain("8471", sHtml);
        Assert.DoesNotContain("frei Haus", sHtml);
    }

    // 066's print form codes: DELIVERYCONDITIONTRANSLATED in the header, DUTYRATENUMBERTARGETCOUNTRY
    // per position (the product's number for the target country, else its own; none in the same group).
    [Fact]
    public void PrintFormPrintsDeliveryConditionAndDutyRates()
    {
        var oClientInfo = goSession();
        string sHtml = dorrador.FrontendApp.Print.DataFunctions.gfsGetOrderHTML(oClientInfo, 2605001, 2605001, "Sales", false, 100, 0, 0, 0, 0).sString;
        Assert.Contains("frei Haus 2605", sHtml);
        Assert.Contains("Rechner Zoll 8471 30 00", sHtml);
        Assert.Contains("Leuchte Zoll 9405 10 00", sHtml);

        sHtml = dorrador.FrontendApp.Print.DataFunctions.gfsGetOrderHTML(oClientInfo, 2605002, 2605001, "Sales", false, 100, 0, 0, 0, 0).sString;
        Assert.Contains("Rechner Zoll", sHtml);
        Assert.DoesNotContain("8471", sHtml);
    }

    // The server print of an order (as 146's POS starts it) with ServerPrintPath "web": each form
    // and SmartReport that order type 2605 server-prints with waits in tsServerPrintWeb, with its
    // info file, for the printer of the form (tdPrintFormPrinters) or report (tdSmartReportPrinterPaths);
    // MakeOrderDocuments keeps the form's print in the order archive. An order type that has no
    // server print forms prints nothing.
    [Fact]
    public void ServerPrintQueuesFormAndReportForTheirPrintersAndArchivesTheForm()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tsServerPrintWeb", "PrinterPath LIKE '%2605'");
        DataMethods2.glDBDelete(oClientInfo, "tdOrderArchiveDocuments", "OrderID=2605001");
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "ServerPrintPath", "web");
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "ServerPrintPDF", 0);
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "MakeOrderDocuments", -1);
        try
        {
            Assert.False(dorrador.FrontendApp.Print.ToolFunctions.gbCreateServerPrint(oClientInfo, 2600061, dorrador.FrontendApp.Print.ToolFunctions.wfEnumOrderType.Sales));
            Assert.True(dorrador.FrontendApp.Print.ToolFunctions.gbCreateServerPrint(oClientInfo, 2605001, dorrador.FrontendApp.Print.ToolFunctions.wfEnumOrderType.Sales));

            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tsServerPrintWeb", "PrinterPath='\\\\srv\\formular2605' AND FileName LIKE 'ServerPrint%.htm' AND UserName='ADM'"));
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tsServerPrintWeb", "PrinterPath='\\\\srv\\formular2605' AND FileName LIKE '%.xml'"));
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tsServerPrintWeb", "PrinterPath='\\\\srv\\bericht2605' AND FileName LIKE 'SmartReportPrint_2605001_%.htm'"));
            int lDocumentID = DataMethods.glGetDBValue(oClientInfo, "DocumentID", "tdOrderArchiveDocuments", "OrderID=2605001 AND OrderType=1 AND FormID=2605001");
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdDocuments", "DocumentID=" + lDocumentID));
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdOrderArchiveDocuments", "OrderID=2605001 AND SmartReportID=2605001"));
        }
        finally
        {
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "ServerPrintPath", "");
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "MakeOrderDocuments", 0);
        }
    }

    // A print form's font (tdPrintFormFonts) sets the line height by which 066 breaks a long
    // position text over pages: 30 lines in font Schmal2605 (five times the default) take several
    // pages, in a font without a row they fit on one.
    [Fact]
    public void FormFontsLineHeightBreaksALongPositionTextOverPages()
    {
        var oClientInfo = goSession();
        string sHtml = dorrador.FrontendApp.Print.DataFunctions.gfsGetOrderHTML(oClientInfo, 2605002, 2605002, "Sales", false, 100, 0, 0, 0, 0).sString;
        Assert.Equal(30, System.Text.RegularExpressions.Regex.Matches(sHtml, "Textzeile \\d+").Count);
        Assert.Contains("Textzeile 30", sHtml);
        Assert.True(System.Text.RegularExpressions.Regex.Matches(sHtml, "page-break-after", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Count >= 1);

        sHtml = dorrador.FrontendApp.Print.DataFunctions.gfsGetOrderHTML(oClientInfo, 2605002, 2605003, "Sales", false, 100, 0, 0, 0, 0).sString;
        Assert.Contains("Textzeile 30", sHtml);
        Assert.DoesNotContain("page-break-after", sHtml.ToLower());
    }

    // The PDF of an order printed through SmartReport 2605001 (066 goGetOrderPDF) appends the PDF
    // document that the report's row for the order's language and division names; with no row
    // for the language it is the report's page alone.
    [Fact]
    public void SmartReportOrderPdfAppendsTheDocumentOfItsLanguageRow()
    {
        var oClientInfo = goSession();
        int lDocID = dorrador.FrontendApp.Print.ToolFunctions.glString2Document(oClientInfo, "<p>Anhang 2605</p>", true, "Anhang 2605", "Anhang2605.pdf", bAsPDF: true);
        DataMethods2.glDBUpdate(oClientInfo, "tdSmartReportDocuments", "PDFAppendDoc=" + lDocID, "SmartReportID=2605001");
        try
        {
            var oPDF = dorrador.FrontendApp.Print.ToolFunctions.goGetOrderPDF(oClientInfo, true, 2605001, 0, 2605001);
            Assert.True(oPDF != null, oClientInfo.oErrors.sErrText());
            Assert.Equal(2, mlPageCount(oPDF.oPDFStream()));

            DataMethods2.glDBUpdate(oClientInfo, "tdSmartReportDocuments", "LanguageID='E'", "SmartReportID=2605001");
            oPDF = dorrador.FrontendApp.Print.ToolFunctions.goGetOrderPDF(oClientInfo, true, 2605001, 0, 2605001);
            Assert.Equal(1, mlPageCount(oPDF.oPDFStream()));
        }
        finally { DataMethods2.glDBUpdate(oClientInfo, "tdSmartReportDocuments", "PDFAppendDoc=0, LanguageID='D'", "SmartReportID=2605001"); }
    }

    static int mlPageCount(byte[] abPDF) =>
        System.Text.RegularExpressions.Regex.Matches(System.Text.Encoding.ASCII.GetString(abPDF), "/Type\\s*/Page(?![a-zA-Z])").Count;
}
