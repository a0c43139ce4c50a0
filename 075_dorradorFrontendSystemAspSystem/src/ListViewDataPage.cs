/*
 * Answers a list view data request. It reads the list view name, page, sort, mode flags and user
 * data from the query string, restores filters from posted XML or, in CSV export mode, from the
 * stored client value ListViewCSVData, and then lets a subclass fill the rows through
 * bFillListView between before and after events. The reply depends on the mode: "OK;" plus context
 * menu HTML or a setting ID, a CSV file written straight to the response, a CSV saved as a private
 * document with a task for the user, or the list's inner HTML. A synchronous CSV export stores its
 * start time as a client value, and another synchronous export within five minutes gets a wait
 * page instead.
 */
using dorrador.FrontendSystem.AspTools;
using dorrador.Sys.Data;
using dorrador.Sys.Document;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;
using System.IO;

namespace dorrador.FrontendSystem.AspSystem
{
    /// <summary>
    /// Subclasses supply the data by overriding bFillListView. The base version fills nothing and
    /// returns true.
    /// </summary>
    public class ListViewDataPage : ProcessPage
    {
        /// <summary>
        /// sObjectName is the full name of the base type of the page's runtime type. It keys the
        /// object-specific events raised below.
        /// </summary>
        public override string sResponseText(Sys.Data.ClientInfo oClientInfo, string sClientID, ref wfEnumContentTypes lContentType)
        {
            //--- 01) Convert Data
            string sObjectName = this.Page.GetType().BaseType.FullName;
            AspListView oListView;

            // The ListView name and Guid from the query string are HTML-encoded, and UserData is
            // passed through gsXSSFilter before use.
            oListView = new AspListView(oClientInfo, StringFunctions.gsEncodeStringHTML(Request.QueryString["ListView"]));
            oListView.lPage = Sys.Tools.DataTypeFunctions.glCInt(Request.QueryString["Page"]);
            oListView.sUserData = StringFunctions.gsXSSFilter(Request.QueryString["UserData"], true);
            oListView.sGuid = StringFunctions.gsEncodeStringHTML(Request.QueryString["Guid"]);

            oListView.bInSettingMode = Sys.Tools.DataTypeFunctions.gbCBool(Request.QueryString["GetSettingMode"]);
            bool bInContextMode = Sys.Tools.DataTypeFunctions.gbCBool(Request.QueryString["GetContextMenu"]);
            oListView.bInCSVExportMode = Sys.Tools.DataTypeFunctions.gbCBool(Request.QueryString["GetCSV"]);
            oListView.bInAsyncMode = Sys.Tools.DataTypeFunctions.gbCBool(Request.QueryString["Async"]);


            // Only synchronous CSV exports check and set the start stamp. If the stored value
            // parses as a date less than five minutes old, a wait page is returned; for example, a
            // start at 10:00 blocks until 10:05. Otherwise the current time is stored, and it is
            // cleared again after the file is written.
            if (oListView.bInCSVExportMode && !oListView.bInAsyncMode)
            {
                string sExportStart = Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "ListViewCSVExportStart");
                if (sExportStart != null && Sys.Tools.DataTypeFunctions.gbDate(sExportStart))
                {
                    if (System.DateTime.Now < Sys.Tools.DataTypeFunctions.gdtCDate(sExportStart).AddMinutes(5))
                    {
                        FastString oError = new FastString();
                        oError.bAppend("<html>");
                        oError.bAppend("<body>");
                        oError.bAppend("<div>");
                        oError.bAppend(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Derzeit läuft bereits ein CSV-Export, bitte warten Sie, bis dieser abgeschlossen ist."));
                        oError.bAppend("</div>");
                        oError.bAppend("</body>");
                        oError.bAppend("</html>");
                        return oError.sString;
                    }
                }
                Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "ListViewCSVExportStart", System.DateTime.Now.ToString());
            }


            // In print mode lPage stays as parsed. Otherwise any page below 1, including a missing
            // value parsed as 0, becomes 1.
            if (Sys.Tools.DataTypeFunctions.gbCBool(Request.QueryString["PrintMode"]))
                oListView.bPrintMode = true;
            else if (oListView.lPage < 1)
                oListView.lPage = 1;

            oListView.sPagePath = oListView["LVPagePath"];
            oListView.sOrderCol = StringFunctions.gsXSSFilter(Request.QueryString["OrderCol"]);
            // A sort column that fails gbCheckSQL is dropped. OrderType is read only while a
            // column remains, so lOrderType otherwise keeps its existing value.
            if (!Sys.Data.DataMethods.gbCheckSQL(oClientInfo, oListView.sOrderCol, true))
                oListView.sOrderCol = "";

            if (Sys.Data.Extensions.bIsNotNullOrEmpty(oListView.sOrderCol))
                oListView.lOrderType = (wfEnumAspListViewOrderTypes)Sys.Tools.DataTypeFunctions.glCInt(Request.QueryString["OrderType"]);

            XmlDocument oXmlData = null;
            // Filter XML comes from one of three sources. CSV export uses the stored
            // ListViewCSVData value and always takes UserData from it. Normal requests parse the
            // posted XML and take UserData from it only when the query sent "$LONGXML$". With
            // InternalListViewNoXmlData, oXmlData stays null and styles are left out. A load
            // failure logs the list ID and returns an empty string.
            if (oListView.bInCSVExportMode)
            {
                oXmlData = new XmlDocument();
                string sXmlListViewData = Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "ListViewCSVData");
                if (!oXmlData.loadXML(sXmlListViewData))
                {
                    oClientInfo.LogSysEvent("Error Loading ListViewData: " + oListView.sID);
                    return "";
                }

                this.mbHandleFilters(oClientInfo, oListView, oXmlData);
                oListView.sUserData = this.msGetUserData(oXmlData);
            }
            else if (!Sys.Tools.DataTypeFunctions.gbCBool(Request.QueryString["InternalListViewNoXmlData"]))
            {
                oXmlData = new XmlDocument();

                if (!ToolFunctions.gbLoadXMLFromRequest(oClientInfo, Request, oXmlData))
                {
                    oClientInfo.LogSysEvent("Error Loading ListViewData: " + oListView.sID);
                    return "";
                }

                this.mbHandleFilters(oClientInfo, oListView, oXmlData);

                if (oListView.sUserData == "$LONGXML$")
                    oListView.sUserData = this.msGetUserData(oXmlData);
            }
            else
                oListView.bPrintModeNoStyles = true;


            // On SettingChange, SettingID replaces CurrentSettingID. Its filters are then applied
            // with mbFirstCall set to true only for the duration of that call.
            oListView.lCurrentSettingID = Sys.Tools.DataTypeFunctions.glCInt(Request.QueryString["CurrentSettingID"]);
            if (Sys.Tools.DataTypeFunctions.gbCBool(Request.QueryString["SettingChange"]))
            {
                oListView.lCurrentSettingID = Sys.Tools.DataTypeFunctions.glCInt(Request.QueryString["SettingID"]);
                oListView.mbFirstCall = true;
                oListView.gHandleSettingFilters(oListView.lCurrentSettingID);
                oListView.mbFirstCall = false;
            }

            // The background process starts here, before filling, and is ended after the task is
            // saved in the async branch.
            if (oListView.bInAsyncMode)
            {
                oListView.gBackgroundProcessStart(Sys.Main.Dictionary.gsTranslate(oClientInfo, "ListView CSV Export erstellen"));
            }
            string sOut = "";
            // The general event runs first, then the event keyed by the page type. sOut is shared
            // by reference, so either handler can set "NOFILL" to skip bFillListView.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ListViewDataPage", "General", sObjectName, oListView, ref sOut);
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ListViewDataPage", sObjectName, "", oListView, ref sOut);

            if (sOut != "NOFILL")
                this.bFillListView(oClientInfo, oListView);

            // The selection is restored after filling, because it marks rows of the filled list.
            // With null XML it does nothing.
            if (oListView.bPreserveSelection)
                this.mbPreserveSelection(oClientInfo, oListView, oXmlData);


            // The after events run in the order General, object-specific, then Final, all after
            // filling and selection.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ListViewDataPage", "General", sObjectName, oListView);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ListViewDataPage", sObjectName, "", oListView);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ListViewDataPage", "Final", sObjectName, oListView);


            // Modes are tested in this order, so context mode wins over setting mode, and both win
            // over CSV export and the plain HTML reply.
            if (bInContextMode)
                return "OK;" + oListView.gsGetContextHTML();
            else if (oListView.bInSettingMode)
                return "OK;" + oListView.glCreateSettings().ToString();
            else if (oListView.bInCSVExportMode)
            {
                // The general ANSI format property is read here; it is used only when choosing the
                // synchronous response encoding.
                string sCSVFormat = GeneralProperties.gsGetGeneralProperty(oClientInfo, "ListViewCSVExportFormat");
                System.DateTime dExportDateTime = DateTime.Now;

                // Central Configuration of CSV-Filenames
                string sCSVFileName = GeneralProperties.gsGetGeneralProperty(oClientInfo, "ListViewCSVExportFileName");

                // Filename template placeholders: $1 header, $2 division number, $3 division
                // description, $4 yyyyMMdd, $5 HHmmss, $6–$9 year, month, day and hour, $A1
                // minutes, $A2 seconds, $A3 user. For example, the default template with header
                // "Orders" at 14:07:09 gives "Orders_<yyyyMMdd>_140709.csv".
                if (Sys.Data.Extensions.bIsNullOrEmpty(sCSVFileName))
                    sCSVFileName = "$1_$4_$5";

                // The header falls back from the translated print header, to the translated
                // sPrintHeader, to the translated text "ListViewDaten". It is then cut to
                // ListViewCSVExportFileNameMaxDescLen characters, or 120 when that property is
                // below 1.
                string _ListViewPrintHeader = oListView.sTranslatedPrintHeader;
                if (Sys.Data.Extensions.bIsNullOrEmpty(_ListViewPrintHeader))
                    _ListViewPrintHeader = Sys.Main.Dictionary.gsTranslate(oClientInfo, oListView.sPrintHeader);
                if (Sys.Data.Extensions.bIsNullOrEmpty(_ListViewPrintHeader))
                    _ListViewPrintHeader = Sys.Main.Dictionary.gsTranslate(oClientInfo, "ListViewDaten");

                int lMaxLen = GeneralProperties.glGetGeneralProperty(oClientInfo, "ListViewCSVExportFileNameMaxDescLen");
                if (lMaxLen < 1)
                    lMaxLen = 120;
                _ListViewPrintHeader = StringFunctions.Left(_ListViewPrintHeader, lMaxLen);

                sCSVFileName = StringFunctions.Replace(sCSVFileName, "$1", _ListViewPrintHeader);
                sCSVFileName = StringFunctions.Replace(sCSVFileName, "$2", oClientInfo.oClientProperties.lDivisionNr);
                // The header variable is reused here to hold the division description used for $3.
                _ListViewPrintHeader = DataMethods.gsGetDBValue(oClientInfo, "DivisionDesc", "tdDivisions", "DivisionID=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
                sCSVFileName = StringFunctions.Replace(sCSVFileName, "$3", _ListViewPrintHeader);

                sCSVFileName = StringFunctions.Replace(sCSVFileName, "$4", dExportDateTime.ToString("yyyyMMdd"));
                sCSVFileName = StringFunctions.Replace(sCSVFileName, "$5", dExportDateTime.ToString("HHmmss"));

                sCSVFileName = StringFunctions.Replace(sCSVFileName, "$6", dExportDateTime.ToString("yyyy"));
                sCSVFileName = StringFunctions.Replace(sCSVFileName, "$7", dExportDateTime.ToString("MM"));
                sCSVFileName = StringFunctions.Replace(sCSVFileName, "$8", dExportDateTime.ToString("dd"));
                sCSVFileName = StringFunctions.Replace(sCSVFileName, "$9", dExportDateTime.ToString("HH"));
                sCSVFileName = StringFunctions.Replace(sCSVFileName, "$A1", dExportDateTime.ToString("mm"));
                sCSVFileName = StringFunctions.Replace(sCSVFileName, "$A2", dExportDateTime.ToString("ss"));
                sCSVFileName = StringFunctions.Replace(sCSVFileName, "$A3", oClientInfo.oClientProperties.sCurrentUser);

                sCSVFileName += ".csv";


                // The GetCSV handlers receive the list view and the finished filename and may
                // change FileName. The value read back becomes the filename used from here on.
                DynamicObject oDynEventParams = new DynamicObject();
                oDynEventParams.set_Prop("ListView", oListView);
                oDynEventParams.set_Prop("FileName", sCSVFileName);
                // Erst nachdem der Filename für alles fixiert ist, den Handler aufrugen, 
                // der Filename kann auch für ein Speichern in einem Document sein.
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ListViewDataPage", "GetCSV", "", oDynEventParams);
                sCSVFileName = oDynEventParams.get_sProp("FileName", "");

                // In async mode the CSV is stored as a private document, and a task for the
                // current user, dated and due today, reports the result. A document ID above 0
                // gives an automatic task with the command "Documents;<id>"; otherwise the task
                // text carries the client's current error text. The method then returns an empty
                // string.
                if (oListView.bInAsyncMode)
                {
                    // Background-Task with Document als File
                    int lCSVFileDocument = DocumentTools.glStr2PrivateDocument(oClientInfo, sCSVFileName, oListView.fsGetCSV(), sCSVFileName, 0, 0);

                    BusinessTasks.Base.General.Task oNewTask = new BusinessTasks.Base.General.Task();
                    oNewTask.gbNew(oClientInfo);

                    oNewTask.oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
                    oNewTask.oMember.set_Prop("CreatorName", oClientInfo.oClientProperties.sCurrentUser);
                    oNewTask.oMember.set_Prop("TaskDate", System.DateTime.Today);
                    oNewTask.oMember.set_Prop("TaskDueDate", System.DateTime.Today);

                    if (lCSVFileDocument > 0)
                    {
                        oNewTask.oMember.set_Prop("TaskType", BusinessTasks.Base.General.enumTaskType.Automatic);
                        oNewTask.oMember.set_Prop("TaskCommand", "Documents;" + lCSVFileDocument.ToString());
                        oNewTask.oMember.set_Prop("TaskDesc", StringFunctions.Replace(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Ihre angeforderte Datei '$1' wurde erstellt."), "$1", sCSVFileName));
                    }
                    else
                    {
                        oNewTask.oMember.set_Prop("TaskDesc", StringFunctions.Replace(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Es gab ein Problem bei der Erstellung der Datei '$1': "), "$1", sCSVFileName) + oClientInfo.oErrors.sErrText());
                    }

                    oNewTask.glSave(oClientInfo, false);
                    oListView.gBackgroundProcessEnd();
                }
                else
                {
                    // The response is cleared and sent as a private text/csv attachment under the
                    // chosen filename. The file is written and flushed here, the export stamp is
                    // cleared, and an empty string is returned.
                    System.Web.HttpResponse oResponse = Response;
                    oResponse.Clear();
                    oResponse.AddHeader("content-disposition", "attachment;filename=\"" + sCSVFileName + "\"");
                    oResponse.ContentType = "text/csv";
                    oResponse.Expires = 2;
                    oResponse.CacheControl = "private";
                    // "ANSI", compared case-insensitively through UCase, in either the general
                    // property or the list's sCSVEncoding selects code page 1252, whose preamble
                    // is empty. Anything else selects UTF-16 through Encoding.Unicode, with its
                    // byte order mark written first.
                    if (StringFunctions.UCase(sCSVFormat) == "ANSI" || StringFunctions.UCase(oListView.sCSVEncoding) == "ANSI")
                    {
                        oResponse.ContentEncoding = System.Text.Encoding.GetEncoding(1252);
                        oResponse.BinaryWrite(System.Text.Encoding.GetEncoding(1252).GetPreamble());
                    }
                    else
                    {
                        oResponse.ContentEncoding = System.Text.Encoding.Unicode;
                        oResponse.BinaryWrite(System.Text.Encoding.Unicode.GetPreamble());
                    }
                    oResponse.Write(oListView.sGetCSV());
                    oResponse.Flush();
                    ClientValues.gbClearClientValue(oClientInfo, "ListViewCSVExportStart");
                }
                return "";
            }
            else
                return oListView.sGetInnerHTML();
        }

        public virtual bool bFillListView(Sys.Data.ClientInfo oClientInfo, AspListView oListView)
        {
            return true;
        }

        /// <summary>
        /// Every child of //ListView/Filter is first re-added as a filter named after the element.
        /// Then one change from FilterCol and FilterCmd is applied: the column's filter is removed,
        /// "RESET" stops there, and any other command is parsed and added. If either query value is
        /// empty, only the XML filters apply. The method always returns true.
        /// </summary>
        private bool mbHandleFilters(Sys.Data.ClientInfo oClientInfo, AspListView oListView, XmlDocument oXmlData)
        {
            string sFilterCmd = Request.QueryString["FilterCmd"];
            string sFilterCol = Request.QueryString["FilterCol"];
            string sFilterValue;
            wfEnumCompareTypes lFilterType;
            wfEnumFilterMethods lFilterMethod;

            XmlNode oFilters = oXmlData.selectSingleNode("//ListView/Filter");
            if (oFilters != null)
            {
                XmlNodeList oFilterValues = oFilters.childNodes();
                foreach (Sys.Xml.XmlNode oFilter in oFilterValues)
                {
                    // For example, "2:abc;--1" gives compare type 2, text "abc" and a select
                    // filter, ";--2" a multi select, and the text without a suffix a compare.
                    sFilterValue = Sys.Tools.StringFunctions.Mid(oFilter.text, 3);
                    // Character 1 is the compare type, character 2 is skipped, and the value
                    // starts at character 3.
                    lFilterType = (wfEnumCompareTypes)Sys.Tools.DataTypeFunctions.glCInt(Sys.Tools.StringFunctions.Mid(oFilter.text, 1, 1));
                    lFilterMethod = wfEnumFilterMethods.wfFilterMethodCompare;
                    if (Sys.Tools.StringFunctions.Right(sFilterValue, 4) == ";--1")
                    {
                        sFilterValue = Sys.Tools.StringFunctions.Left(sFilterValue, Sys.Tools.StringFunctions.Len(sFilterValue) - 4);
                        lFilterMethod = wfEnumFilterMethods.wfFilterMethodSelect;
                    }
                    else if (Sys.Tools.StringFunctions.Right(sFilterValue, 4) == ";--2")
                    {
                        sFilterValue = Sys.Tools.StringFunctions.Left(sFilterValue, Sys.Tools.StringFunctions.Len(sFilterValue) - 4);
                        lFilterMethod = wfEnumFilterMethods.wfFilterMethodMultiSelect;
                    }

                    oListView.oFilters.oAddFilter(oFilter.nodeName, sFilterValue, lFilterType, lFilterMethod);
                }
            }


            if (Sys.Data.Extensions.bIsNullOrEmpty(sFilterCol) || Sys.Data.Extensions.bIsNullOrEmpty(sFilterCmd))
                return true;

            // Any change request, "RESET" included, marks the filters as changed and removes the
            // column's previous filter before the new one is added.
            oListView.bFilterChanged = true;
            oListView.oFilters.RemoveFilter(sFilterCol);

            if (sFilterCmd == "RESET")
                return true;

            // The command uses the same format as the stored filter values, so "2:abc;--2" adds a
            // multi-select filter on "abc" with compare type 2.
            sFilterValue = Sys.Tools.StringFunctions.Mid(sFilterCmd, 3);
            lFilterType = (wfEnumCompareTypes)Sys.Tools.DataTypeFunctions.glCInt(Sys.Tools.StringFunctions.Mid(sFilterCmd, 1, 1));
            lFilterMethod = wfEnumFilterMethods.wfFilterMethodCompare;
            if (Sys.Tools.StringFunctions.Right(sFilterValue, 4) == ";--1")
            {
                sFilterValue = Sys.Tools.StringFunctions.Left(sFilterValue, Sys.Tools.StringFunctions.Len(sFilterValue) - 4);
                lFilterMethod = wfEnumFilterMethods.wfFilterMethodSelect;
            }
            else if (Sys.Tools.StringFunctions.Right(sFilterValue, 4) == ";--2")
            {
                sFilterValue = Sys.Tools.StringFunctions.Left(sFilterValue, Sys.Tools.StringFunctions.Len(sFilterValue) - 4);
                lFilterMethod = wfEnumFilterMethods.wfFilterMethodMultiSelect;
            }


            oListView.oFilters.oAddFilter(sFilterCol, sFilterValue, lFilterType, lFilterMethod);

            return true;
        }

        /// <summary>
        /// //ListView/Selection holds row keys separated by semicolons, and each matching row is
        /// marked selected. A key whose lookup or assignment throws is skipped. A null document or
        /// an empty selection leaves all rows unchanged.
        /// </summary>
        private bool mbPreserveSelection(Sys.Data.ClientInfo oClientInfo, AspListView oListView, XmlDocument oXmlData)
        {
            string sSelection = "";

            if (oXmlData == null)
                return true;

            XmlNode oSelectionNode = oXmlData.selectSingleNode("//ListView/Selection");
            if (oSelectionNode != null)
                sSelection = oSelectionNode.text;

            if (Sys.Data.Extensions.bIsNullOrEmpty(sSelection))
                return true;

            string[] vSelection = StringFunctions.Split(sSelection, ";");
            for (int i = 0; i <= BasicFunctions.UBound(vSelection); i++)
            {
                try
                {
                    oListView.oRows[vSelection[i]].bSelected = true;
                }
                catch
                { }
            }

            return true;
        }

        /// <summary>
        /// Returns the text of //ListView/UserData, or an empty string when that node is absent.
        /// </summary>
        private string msGetUserData(XmlDocument oXmlData)
        {
            XmlNode oData = oXmlData.selectSingleNode("//ListView/UserData");
            if (oData != null)
                return oData.text;
            else
                return "";
        }
    }
}
