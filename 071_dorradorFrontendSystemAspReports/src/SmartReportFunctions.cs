/*
 * Builds dialog parameter XML for smart report sections and stores it, or prints a report on the
 * server. Parameter names and values arrive as two strings split on "$;$" and paired by index.
 * Each pair becomes an element under a DlgParams root, with the value XML-encoded. The result is
 * stored for each position-container section in one of three places: client values keyed by
 * section ID, the section object's fixed parameters, or the DataSourceParams column. Server
 * printing writes the client values first and then calls gsServerPrint.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Permissions;

using dorrador.FrontendSystem.AspReports;

namespace dorrador.FrontendSystem.AspReports
{
    public class SmartReportFunctions
    {
        /// <summary>
        /// Calls a shared function of FrontendApp.Print's ToolFunctions by name: that part builds on
        /// this one, so this one reaches it at run time, as the program reaches its parts.
        /// </summary>
        internal static object goCallPrintTools(string sFunction, params object[] aArgs)
        {
            // GetType is passed true, so an unloadable type throws instead of returning null. With
            // a null target, InvokeMember calls a public static method, chosen by name and by the
            // arguments given.
            return Type.GetType("dorrador.FrontendApp.Print.ToolFunctions, dorrador.FrontendApp.Print", true).InvokeMember(sFunction,
                System.Reflection.BindingFlags.InvokeMethod | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Static, null, null, aArgs);
        }

        public static string gsCreateSmartReportServerPrint(ClientInfo oClientInfo, int lReportID, string sXmlParams)
        {
            // Order type and order ID default to 0.
            return gsCreateSmartReportServerPrint(oClientInfo, lReportID, sXmlParams, 0, 0);
        }

        public static string gsCreateSmartReportServerPrint(ClientInfo oClientInfo, int lReportID, string sXmlParams, int lOrderType, int lOrderID)
        {
            SmartReport oReport = new SmartReport();

            // On a failed load, the caller gets a translated message string instead of the print
            // result.
            if (!oReport.bInitReport(oClientInfo, lReportID, false))
                return Dictionary.gsTranslate(oClientInfo, "Der Report konnte nicht gelesen werden");

            // "<DlgParams>" is 11 characters, and the test ignores case. For example, "<A>1</A>"
            // gets wrapped, while input that already starts with "<dlgparams>" stays as it is.
            if (StringFunctions.LCase(StringFunctions.Left(sXmlParams, 11)) != "<dlgparams>")
                sXmlParams = "<DlgParams>" + sXmlParams + "</DlgParams>";

            // Only position-container sections receive the parameters.
            var oSections = from oSec in oReport.ReportSections where oSec.SectionType == wfReportSectionTypes.PostionContainer select oSec;

            foreach (var oSec in oSections)
            {
                // Each section gets its own key. Section 7, for example, is stored under
                // "SmartReportDataParams_7", which replaces any earlier value for this client.
                ClientValues.gbSetClientValue(oClientInfo, "SmartReportDataParams_" + oSec.lSectionID, sXmlParams);
            }

            //Report Drucken:
            return oReport.gsServerPrint(lOrderType, lOrderID);
        }

        /// <summary>
        /// Names "A$;$B" with values "1$;$2" give
        /// "&lt;DlgParams&gt;&lt;A&gt;1&lt;/A&gt;&lt;B&gt;2&lt;/B&gt;&lt;/DlgParams&gt;". Names go
        /// in as element names exactly as given, and only values are encoded.
        /// </summary>
        private static string msBuildParamsXML(string sParamNames, string sParamValues)
        {
            string sXmlParams = "";

            string[] sNames = StringFunctions.Split(sParamNames, "$;$");
            string[] sValues = StringFunctions.Split(sParamValues, "$;$");

            for (int i = 0; i < sNames.Length; i++)
            {
                string sName = sNames[i];
                string sValue = sValues[i];

                sXmlParams +=

                    "<" + sName + ">" +
                    XmlFunctions.gsXMLEncode(sValue) +
                    "</" + sName + ">";
            }

            sXmlParams = "<DlgParams>" + sXmlParams + "</DlgParams>";

            return sXmlParams;
        }

        public static bool gbSetFixParamForAllSections(ClientInfo oClientInfo, SmartReport oReport, string sParamNames, string sParamValues)
        {

            // A report ID of 0 returns false and leaves every section unchanged.
            if (oReport.lReportID == 0)
                return false;

            string sXmlParams = msBuildParamsXML(sParamNames, sParamValues);

            var oSections = from oSec in oReport.ReportSections where oSec.SectionType == wfReportSectionTypes.PostionContainer select oSec;

            foreach (var oSec in oSections)
            {
                // Only the section objects in memory are changed; no client value or table row is
                // written.
                oSec.sFixDataSourceParamsXML = sXmlParams;
            }
            return true;
        }

        public static bool gbSetParamForAllSections(ClientInfo oClientInfo, int lReportID, string sParamNames, string sParamValues)
        {
            // Loads the report by ID itself. The parameters are stored the same way as for server
            // printing, but built from name and value lists.
            SmartReport oReport = new SmartReport();

            if (!oReport.bInitReport(oClientInfo, lReportID, false))
                return false;

            string sXmlParams = msBuildParamsXML(sParamNames, sParamValues);

            var oSections = from oSec in oReport.ReportSections where oSec.SectionType == wfReportSectionTypes.PostionContainer select oSec;

            foreach (var oSec in oSections)
            {
                ClientValues.gbSetClientValue(oClientInfo, "SmartReportDataParams_" + oSec.lSectionID, sXmlParams);
            }
            return true;
        }

        public static bool gbSetDesignParamForAllReferencedSections(ClientInfo oClientInfo, int lReportID, string sParamNames, string sParamValues)
        {
            // Each section of the report is joined through its ReferenceGUID to the section
            // carrying that GUID, which yields the referenced section's report ID. One row comes
            // back per referencing section, so a report ID can appear more than once.
            FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo,
                                    "S2.ReportID",
                                    "tdSmartReports R INNER JOIN tdSmartReportSections S ON S.ReportID= R.ReportID INNER JOIN tdSmartReportSections S2 ON S2.GUID= S.ReferenceGUID",
                                    "R.ReportID = " + lReportID, "");

            while (!frs.EOF)
            {

                // Column 0 is S2.ReportID. The call's result is ignored, and the method returns
                // true whatever the rows hold.
                gbSetDesignParamForAllSections(oClientInfo, frs[0].lValue, sParamNames, sParamValues);
                frs.MoveNext();
            }

            return true;
        }

        public static bool gbSetDesignParamForAllSections(ClientInfo oClientInfo, int lReportID, string sParamNames, string sParamValues)
        {
            string sXmlParams = "";

            string[] sNames = StringFunctions.Split(sParamNames, "$;$");
            string[] sValues = StringFunctions.Split(sParamValues, "$;$");

            for (int i = 0; i < sNames.Length; i++)
            {
                string sName = sNames[i];
                string sValue = sValues[i];

                sXmlParams +=

                    "<" + sName + ">" +
                    XmlFunctions.gsXMLEncode(sValue) +
                    "</" + sName + ">";
            }

            sXmlParams = "<DlgParams>" + sXmlParams + "</DlgParams>";

            // Only rows of this report whose DataSourceParams already starts with "<DlgParams>"
            // are overwritten. Rows in any other form are left as they are.
            DataMethods2.gbUpdateMemo(oClientInfo, "tdSmartReportSections", "DataSourceParams", sXmlParams, "ReportID=" + lReportID + " AND DataSourceParams like '<DlgParams>%'");

            return true;
        }

    }
}
