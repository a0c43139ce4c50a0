/*
 * Provides static helpers for the workplace frontend. One builds the JavaScript for periodic
 * workplace tasks from the tsWorkplaceTasks table. Another renders a list-view data page in print
 * mode inside the current request and returns its HTML, and a third joins two style sheets from
 * the application path.
 */
using System.Collections.Generic;

namespace dorrador.FrontendSystem.AspSystem
{
    public class FrontendMethods
    {

        /// <summary>
        /// Each task row must pass four checks in order: edition, add-in module permission, a
        /// non-empty script and a positive DefaultIntervall; once a check fails, the later ones are
        /// skipped. Both ref strings are reset first and filled only from passing rows, and the
        /// result is always true.
        /// </summary>
        public static bool gbGetWorkplaceTasks(Sys.Data.ClientInfo oClientInfo, ref string sHeaders, ref string sMethods)
        {
            int lInterval = 0;
            string sScript = "";

            sHeaders = "";
            sMethods = "";

            Sys.Data.Recordset oRS = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsWorkplaceTasks", "", "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (oRS.EOF == false)
            {
                bool bPermission = Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, oRS["Edition"].sValue);

                if (bPermission) bPermission = Sys.Permissions.AddInModules.gbModulePermission(oClientInfo, oRS["PartnerID"].sValue, oRS["ModuleID"].sValue);

                if (bPermission)
                {
                    sScript = oRS["TaskScript"].sValue;
                    bPermission = Sys.Data.Extensions.bIsNotNullOrEmpty(sScript);
                }

                if (bPermission)
                {
                    lInterval = oRS["DefaultIntervall"].lValue;

                    bPermission = lInterval > 0;
                }

                if (bPermission)
                {
                    // The interval is stored in seconds, so 30 becomes
                    // window.setInterval('mWorkPlaceTask_<TaskName>();',30000), which calls the
                    // function of the same name in sMethods.
                    sHeaders = sHeaders + Sys.Tools.StringFunctions.vbCrLf() + " window.setInterval('mWorkPlaceTask_" + oRS["TaskName"].sValue + "();'," + (lInterval * 1000).ToString() + ") ";

                    // Placeholders are translated only in the script body, not in the header line.
                    sScript = Sys.Main.Dictionary.gsTranslatePlaceholders(oClientInfo, sScript);

                    sMethods = sMethods + "function mWorkPlaceTask_" + oRS["TaskName"].sValue + "()" + Sys.Tools.StringFunctions.vbCrLf() + "{" + Sys.Tools.StringFunctions.vbCrLf() + sScript + Sys.Tools.StringFunctions.vbCrLf() + "}" + Sys.Tools.StringFunctions.vbCrLf();
                }

                oRS.MoveNext();
            }

            oRS.Close();

            return true;
        }

        public static string gsGetListViewPrintHTML(Sys.Data.ClientInfo oClientInfo, string sListViewDatapage, string sUserData)
        {
            System.Web.HttpContext oCtx = System.Web.HttpContext.Current;
            System.IO.StringWriter oOutputStream = new System.IO.StringWriter();
            // The page path must not carry its own query string, since "?" is appended; UserData
            // is URL-encoded, and the other values are fixed print-mode flags.
            sListViewDatapage = sListViewDatapage + "?ClientID=" + oClientInfo.sClientID + "&ListView=lstTemp&Page=-1&PrintMode=-1&InternalListViewNoXmlData=-1&InternalSysProcessCall=-1&UserData=" + Sys.Tools.StringFunctions.gsEncodeStringURL(sUserData);

            // Server.Execute runs the page inside the current request and writes its output to the
            // writer instead of the response.
            oCtx.Server.Execute(sListViewDatapage, oOutputStream);

            return oOutputStream.ToString();
        }


        /// <summary>
        /// Default styles come first and table styles second, so table rules win over earlier rules
        /// of equal specificity.
        /// </summary>
        public static string gsGetListViewStyles(Sys.Data.ClientInfo oClientInfo)
        {
            Sys.Tools.FastString sbCss = new Sys.Tools.FastString();
            string sCssFile = oClientInfo.sAppPath + "\\css\\wfStyleDefault.css";
            Sys.FileObjects.FileReader oCssReader = Sys.FileObjects.FileSystem.OpenTextFile(sCssFile);

            sbCss.bAppend(oCssReader.ReadAll());

            sCssFile = oClientInfo.sAppPath + "\\css\\wfStyleBrowserTable.css";
            oCssReader = Sys.FileObjects.FileSystem.OpenTextFile(sCssFile);

            sbCss.bAppend(oCssReader.ReadAll());

            return sbCss.sString;

        }
        public FrontendMethods()
        {

        }
    }
}
