/*
 * Static helpers for XML-driven dialogs. They load a dialog template and merge in customizations
 * registered in the database, resolve $...$ placeholder defaults, and render collapsible section
 * switches. moGetDialogTemplate reads a template from inline XML or a file, splices in fragments
 * from tsXmlDialogs and an optional XmlDialog after-event, and then reparses the result.
 * msGetDefaultValue is the single resolver behind gsGetDialogDefaultValue, msGetClauseParams and
 * msGetComboParams. It first lets a GetDefaultValue before-event answer, then maps fixed and
 * prefixed tokens to client, period, property, query or XML values. gsDrawSwitch asks
 * gbShowSwitchContent for the stored per-user state to choose its initial markup.
 */
using System;
using System.Web;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.Sys.Main.PublicEnums;

namespace dorrador.FrontendSystem.AspDialog
{
    public class DialogTools
    {
        /// <summary>
        /// Returns the template as a document, or null after logging whenever a parse fails. Input
        /// starting with "&lt;" is parsed as XML text and returned without customization; anything
        /// else is a path whose tsXmlDialogs rows, ordered by DialogIndex, add or replace content.
        /// sCustomContent starts as the marker "$$", meaning the base template has not been copied
        /// in yet, so a ReplaceDialog row that sets it to "" keeps the base out.
        /// </summary>
        internal static dorrador.Sys.Xml.XmlDocument moGetDialogTemplate(ClientInfo oClientInfo, string sFileName)
        {
            dorrador.Sys.Xml.XmlDocument oXmlDocument = new XmlDocument();
            dorrador.Sys.Xml.XmlDocument oCustomXmlDoc = default(dorrador.Sys.Xml.XmlDocument);
            Recordset rsXmlDialogs = null;
            string sNewContent = "";
            string sAwpPath = "";
            string sCustomContent = "$$";
            string sSearchString = null;
            string sCustomContentPage = null;
            string sCustomContentAll = "";


            if (StringFunctions.Left(sFileName, 1) == "<")
            {
                if (!oXmlDocument.loadXML(sFileName))
                {
                    oClientInfo.LogSysEvent(StringFunctions.vbCrLf() + oXmlDocument.parseError.reason);
                    return null;
                }
                else
                {
                    return oXmlDocument;
                }
            }
            else
            {
                // Paths beginning with /ie50 (any case) are web-style; they are made absolute
                // under the application path with backslash separators before loading.
                if (StringFunctions.LCase(StringFunctions.Left(sFileName, 5)) == "/ie50")
                {
                    sFileName = oClientInfo.sAppPath + StringFunctions.Replace(sFileName, "/", "\\", true);
                }

                if (!oXmlDocument.load(sFileName))
                {
                    oClientInfo.LogSysEvent(StringFunctions.vbCrLf() + oXmlDocument.parseError.reason);
                    return null;
                }
                else
                {
                    // The lookup key is the path relative to sAppPath with forward slashes, e.g.
                    // sAppPath followed by \ie50\a.xml becomes /ie50/a.xml.
                    sAwpPath = StringFunctions.Replace(sFileName, oClientInfo.sAppPath, "", false);
                    sAwpPath = StringFunctions.Replace(sAwpPath, @"\", "/", true);

                    // find CustomDialog
                    sSearchString = "DialogPath=" + DataTools.gsStr2Sql(sAwpPath);
                    rsXmlDialogs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsXmlDialogs", sSearchString, "", "DialogIndex", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                    Boolean bModulePermission = default(Boolean);
                    Boolean bCustomDialog = false;

                    // A row contributes only when both the module permission for its
                    // PartnerID/ModuleID and the user's edition check pass; skipped rows change
                    // nothing.
                    while (!rsXmlDialogs.EOF)
                    {
                        bModulePermission = AddInModules.gbModulePermission(oClientInfo, rsXmlDialogs["PartnerID"].sValue, rsXmlDialogs["ModuleID"].sValue);

                        if (bModulePermission)
                        {
                            bModulePermission = Editions.gbCheckUserEditions(oClientInfo, rsXmlDialogs["Edition"].sValue);
                        }

                        if (bModulePermission)
                        {
                            sNewContent = "";

                            // ReplaceDialog empties the accumulated content, discarding the base
                            // template and the fragments of earlier rows, so only this row and
                            // later ones remain.
                            if (rsXmlDialogs["ReplaceDialog"].bValue)
                            {
                                sCustomContent = "";
                            }

                            // ActionType values other than wfFile and wfCode leave the fragment
                            // empty, but the row still counts as a customization.
                            switch (rsXmlDialogs["ActionType"].lValue)
                            {
                                case (int)PublicEnums.wfEnumActionType.wfFile:

                                    // wfFile: ActionSource is a path relative to sAppPath; a load
                                    // failure is logged and contributes an empty fragment.
                                    oCustomXmlDoc = new XmlDocument();
                                    if (!oCustomXmlDoc.load(oClientInfo.sAppPath  + rsXmlDialogs["ActionSource"].sValue))
                                    {
                                        oClientInfo.LogSysEvent("Error loading Customdialog " + rsXmlDialogs["ActionSource"].sValue + StringFunctions.vbCrLf() + oCustomXmlDoc.parseError.reason);
                                    }
                                    else
                                    {
                                        sNewContent = oCustomXmlDoc.innerXml;
                                    }
                                    oCustomXmlDoc = null;

                                    break;
                                case (int)PublicEnums.wfEnumActionType.wfCode:

                                    // wfCode: ActionSource holds the XML itself; its wfDialogPage
                                    // tags are stripped so the fragment can be spliced into the
                                    // shared content, which gets one wrapper at the end.
                                    sNewContent = rsXmlDialogs["ActionSource"].sValue;
                                    sNewContent = StringFunctions.Replace(sNewContent, "<wfDialogPage>", "", false);
                                    sNewContent = StringFunctions.Replace(sNewContent, "</wfDialogPage>", "", false);

                                    break;
                            }

                            // The first contributing row copies in the base template, unless
                            // ReplaceDialog has already cleared the marker.
                            if (sCustomContent == "$$") sCustomContent = oXmlDocument.innerXml;

                            // TopPosition puts the fragment before everything gathered so far,
                            // otherwise after it. Example: base B, then a bottom row X, then a top
                            // row Y gives Y B X.
                            if (rsXmlDialogs["TopPosition"].bValue)
                            {
                                sCustomContent = sNewContent + sCustomContent;
                            }
                            else
                            {
                                sCustomContent = sCustomContent + sNewContent;
                            }

                            // Add CustomDialogs
                            sSearchString = "DialogPath=" + DataTools.gsStr2Sql(rsXmlDialogs["ActionSource"].sValue);
                            Recordset rsCustomXmlDialogs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsXmlDialogs", sSearchString, "", "DialogIndex", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                            while (!rsCustomXmlDialogs.EOF)
                            {
                                if (AddInModules.gbModulePermission(oClientInfo, rsCustomXmlDialogs["PartnerID"].sValue, rsCustomXmlDialogs["ModuleID"].sValue))
                                {
                                    sNewContent = "";

                                    switch (rsCustomXmlDialogs["ActionType"].lValue)
                                    {
                                        case (int)PublicEnums.wfEnumActionType.wfFile:

                                            oCustomXmlDoc = new XmlDocument();
                                            if (!oCustomXmlDoc.load(oClientInfo.sAppPath + rsCustomXmlDialogs["ActionSource"].sValue))
                                            {
                                                oClientInfo.LogSysEvent("Error loading Customdialog " + rsXmlDialogs["ActionSource"].sValue + StringFunctions.vbCrLf() + oCustomXmlDoc.parseError.reason);
                                            }
                                            else
                                            {
                                                sNewContent = oCustomXmlDoc.innerXml;
                                            }

                                            oCustomXmlDoc = null;

                                            break;
                                        case (int)PublicEnums.wfEnumActionType.wfCode:

                                            // At this level ReplaceDialog applies only to wfCode
                                            // rows, and it clears all content gathered so far,
                                            // including the parent row's fragment.
                                            if (rsCustomXmlDialogs["ReplaceDialog"].bValue)
                                            {
                                                sCustomContent = "";
                                                sNewContent = "";
                                            }

                                            sNewContent = rsCustomXmlDialogs["ActionSource"].sValue;
                                            sNewContent = StringFunctions.Replace(sNewContent, "<wfDialogPage>", "", false);
                                            sNewContent = StringFunctions.Replace(sNewContent, "</wfDialogPage>", "", false);

                                            break;
                                    }
                                    sCustomContent = sCustomContent + sNewContent;
                                }
                                rsCustomXmlDialogs.MoveNext();
                            }

                            rsCustomXmlDialogs.Close();

                            // Any permitted row, even one whose fragment failed to load, forces
                            // the reparse below.
                            bCustomDialog = true;
                        }
                        rsXmlDialogs.MoveNext();
                    }

                    rsXmlDialogs.Close();

                    // An XmlDialog after-event for this path receives the full current content,
                    // with the base copied in if no row did that. A non-empty result replaces the
                    // content wholesale and forces the reparse.
                    if (SysEvents.gbExistsEvent(oClientInfo, "XmlDialog", sAwpPath, (short)SysEvents.wfEventType.wfAfterEvent))
                    {
                        if (sCustomContent == "$$") sCustomContent = oXmlDocument.innerXml;
                        SysEvents.gbRaiseAfterEvent(oClientInfo, "XmlDialog", sAwpPath, sCustomContent, ref sCustomContentAll);
                        if (sCustomContentAll.bIsNotNullOrEmpty())
                        {
                            sCustomContent = sCustomContentAll;
                            bCustomDialog = true;
                        }
                    }

                    if (bCustomDialog)
                    {
                        // The content is a concatenation of fragments rather than one element; the
                        // wfDialogPage wrapper gives loadXML a single root. If this parse fails,
                        // the result is null, not the file-loaded document.
                        sCustomContent = "<wfDialogPage>" + sCustomContent + "</wfDialogPage>";

                        if (!oXmlDocument.loadXML(sCustomContent))
                        {
                            oClientInfo.LogSysEvent("Error loading Customdialog " + sFileName + StringFunctions.vbCrLf() + oXmlDocument.parseError.reason);
                            return null;
                        }
                    }


                    // Without customization, the document loaded from the file is returned
                    // unchanged.
                    return oXmlDocument;
                }

            }
        }


        /// <summary>
        /// Ersetzt in einem Template die Platzhalter "$Pn" wobei n Platzhalter nach der angegebenen Reihenfolge ersetzt
        /// </summary>
        /// <param name="sClause"></param>
        /// <param name="sClauseParams"></param>
        /// <param name="oValues"></param>
        /// <returns></returns>
        internal static string msGetClauseParams(ClientInfo oClientInfo, string sClause, string sClauseParams, XmlNode oValues)
        {
            int i = 0;
            string[] saClauseParams = default(string[]);


            // Parameter i (zero-based) replaces $P(i+1) after being resolved through
            // msGetDefaultValue. Example: clause "Per=$P1 AND U=$P2" with params "$Period$;X" and
            // period 2010005 gives "Per=2010005 AND U=X". Placeholders without a matching
            // parameter stay in the clause.
            saClauseParams = StringFunctions.Split(sClauseParams, ";");

            for (i = 0; i <= BasicFunctions.UBound(saClauseParams); i++)
            {
                sClause = StringFunctions.Replace(sClause, "$P" + (i + 1), msGetDefaultValue(oClientInfo, saClauseParams[i], oValues), true);
            }

            return sClause;
        }


        /// <summary>
        /// Diese Funktion liest einen Default-Wert (aus diversen Quellen) und ersetzt Platzhalter
        /// </summary>
        /// <param name="sDefault"></param>
        /// <param name="sXmlValues"></param>
        /// <returns></returns>
        public static string gsGetDialogDefaultValue(ClientInfo oClientInfo, string sDefault, string sXmlValues)
        {
            string sXmlValuesRecord = "";

            // An empty value record becomes the empty element <A></A>, so there is always a root
            // element to hand on.
            if (sXmlValues.bIsNullOrEmpty())
            {
                sXmlValuesRecord = "<A></A>";
            }
            else
            {
                sXmlValuesRecord = sXmlValues;
            }

            XmlDocument oDoc = new XmlDocument();
            // Unparseable values are logged together with the substituted text and yield an empty
            // default rather than the unresolved placeholder.
            if (!oDoc.loadXML(sXmlValuesRecord))
            {
                oClientInfo.LogSysEvent("Error loading XmlDialogValues " + StringFunctions.vbCrLf() + sXmlValues + StringFunctions.vbCrLf() + oDoc.parseError.reason + StringFunctions.vbCrLf() + sXmlValuesRecord);
                return "";
            }

            return gsGetDialogDefaultValue(oClientInfo, sDefault, oDoc.documentElement);
        }

        public static string gsGetDialogDefaultValue(ClientInfo oClientInfo, string sDefault, XmlNode oValues)
        {
            return msGetDefaultValue(oClientInfo, sDefault, oValues);
        }

        /// <summary>
        /// Emits the clickable header of a collapsible section followed by the opening tag of its
        /// content div. That div is left open, so the caller must write the section content and the
        /// closing &lt;/div&gt;. sSwitchID goes into three element ids and the onclick argument, so
        /// it needs to be unique on the page.
        /// </summary>
        public static string gsDrawSwitch(ClientInfo oClientInfo, string sSwitchID, bool bSwitchOptional, string sSwitchDesc)
        {
            bool bShowContent = false;
            string sSwitchAction = "";
            string sSwitchContent = "";
            string sSwitchImage = "";
            string sHideImage = "";
            string sShowImage = "";
            string sSwitchData = "";
            FastString fsRet = new dorrador.Sys.Tools.FastString();

            bShowContent = gbShowSwitchContent(oClientInfo, sSwitchID, bSwitchOptional);

            sHideImage = oClientInfo.sWebPageRoot + "/images/workplace50/minus11.png";
            sShowImage = oClientInfo.sWebPageRoot + "/images/workplace50/plus11.png";
            // Both image URLs travel as wfHideImage/wfShowImage attributes on the icon, next to
            // the src for the current state.
            sSwitchData = " wfHideImage = \"" + sHideImage + "\" wfShowImage=\"" + sShowImage + "\" ";

            // Expanded sections show the minus icon; collapsed ones show the plus icon and get
            // display:none on the content div.
            if (bShowContent)
            {
                sSwitchImage = "<img  id=\"divDlgSwitchImg" + sSwitchID + "\" src=\"" + sHideImage + "\" " + sSwitchData + " >";
            }
            else
            {
                sSwitchImage = "<img  id=\"divDlgSwitchImg" + sSwitchID + "\" src=\"" + sShowImage + "\" " + sSwitchData + " >"; ;
                sSwitchContent = " style=\"display:none\" ";
            }


            sSwitchAction = " onClick=\"gXmlDialogRowSwitch('" + sSwitchID + "')\" ";

            // The description is translated and appended as small text after the icon only when
            // one is given.
            if (sSwitchDesc.bIsNotNullOrEmpty())
            {
                sSwitchDesc = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, sSwitchDesc);
                sSwitchDesc = "<span class=\"clsInfoTextSmall\" style=\"padding-left:3px;\" >" + sSwitchDesc + "</span>";
            }

            fsRet.bAppend("<div id=\"divDlgSwitchCmd" + sSwitchID + "\" " + sSwitchAction + " >" + sSwitchImage + sSwitchDesc + "</div>");
            fsRet.bAppend("<div id=\"divDlgSwitch" + sSwitchID + "\" " + sSwitchContent + " >");


            return fsRet.sString;
        }

        public static bool gbShowSwitchContent(ClientInfo oClientInfo, string sSwitchID, bool bSwitchOptional)
        {

            string sSwitchParam = "";
            bool bRet = false;

            // The expanded state is stored per user under the preference key XmlDialogSwitch_
            // followed by the switch id.
            sSwitchParam = dorrador.Sys.Main.User.gsGetUserPreference(oClientInfo, "XmlDialogSwitch_" + sSwitchID);

            // With no stored preference, optional sections start collapsed and non-optional ones
            // expanded; a stored value overrides this either way.
            if (sSwitchParam.bIsNullOrEmpty())
            {
                bRet = !bSwitchOptional;
            }
            else
            {
                bRet = DataTypeFunctions.gbCBool(sSwitchParam);
            }

            return bRet;
        }


        /// <summary>
        /// Diese Funktion liest einen Default-Wert (aus diversen Quellen) und ersetzt Platzhalter
        /// </summary>
        /// <param name="sDefault"></param>
        /// <param name="oValues"></param>
        /// <returns></returns>
        internal static string msGetDefaultValue(ClientInfo oClientInfo, string sDefault, XmlNode oValues)
        {
            return msGetDefaultValue(oClientInfo, sDefault, oValues, "");
        }

        /// <summary>
        /// Diese Funktion liest einen Default-Wert (aus diversen Quellen) und ersetzt Platzhalter
        /// </summary>
        /// <param name="sDefault"></param>
        /// <param name="oValues"></param>
        /// <returns></returns>
        internal static string msGetDefaultValue(ClientInfo oClientInfo, string sDefault, XmlNode oValues, string sInputType)
        {
            string sDefaultValue = "";
            int lYear = 0;
            DateTime dtDate = new DateTime();
            string sGeneralProperty = null;

            // Handlers of the AspDialog GetDefaultValue before-event see Values and Default and
            // may set Value; any non-empty Value is returned at once and skips every built-in
            // token below.
            DynamicObject oEventData = new DynamicObject();
            oEventData.set_Prop("Values", oValues);
            oEventData.set_Prop("Default", sDefault);

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "AspDialog", "GetDefaultValue", "", oEventData);

            if (oEventData.get_sProp("Value").bIsNotNullOrEmpty())
            {
                return oEventData.get_sProp("Value");
            }

            switch (sDefault)
            {


                case "$Year$":

                    // lCurrentPeriod is treated as year times 1000 plus a period number, so
                    // integer division yields the year: 2010005 / 1000 = 2010.
                    sDefaultValue = DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.lCurrentPeriod / 1000);
                    break;
                case "$Period$":
                    sDefaultValue = DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.lCurrentPeriod);
                    break;
                case "$Division$":
                    sDefaultValue = DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.lDivisionNr);

                    break;
                case "$Date$":
                    sDefaultValue = DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.dtBookingDate);

                    break;


                case "$SysDate$":
                    sDefaultValue = DataTypeFunctions.gsCStr(DateTime.Today);

                    break;
                case "$YearFirstPeriod$":
                    // The year-first and year-last periods append 001 and 012 to the year: 2010005
                    // gives 2010001 and 2010012.
                    lYear = oClientInfo.oClientProperties.lCurrentPeriod / 1000;
                    sDefaultValue = lYear.ToString() + "001";
                    break;
                case "$YearLastPeriod$":

                    lYear = oClientInfo.oClientProperties.lCurrentPeriod / 1000;
                    sDefaultValue = lYear.ToString() + "012";
                    break;
                case "$LastYearFirstPeriod$":
                    // Subtracting 1000 before dividing steps back one year: 2010005 - 1000 =
                    // 2009005, and / 1000 = 2009, giving 2009001 or 2009012.
                    lYear = (oClientInfo.oClientProperties.lCurrentPeriod - 1000) / 1000;
                    sDefaultValue = lYear.ToString() + "001";
                    break;
                case "$LastYearLastPeriod$":
                    lYear = (oClientInfo.oClientProperties.lCurrentPeriod - 1000) / 1000;
                    sDefaultValue = lYear.ToString() + "012";

                    break;
                case "$YearFirstDate$":
                    // Builds the year's first period number (e.g. 2010001) and converts it through
                    // Period.gdtPeriod2Date; $YearLastDate$ does the same with period 012 and the
                    // flag false.
                    sDefaultValue = DataTypeFunctions.gsCStr(Period.gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt(DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.lCurrentPeriod / 1000) + "001"), true));

                    break;
                case "$YearLastDate$":
                    sDefaultValue = DataTypeFunctions.gsCStr(Period.gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt(DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.lCurrentPeriod / 1000) + "012"), false));

                    break;
                case "$MonthFirstDate$":
                    dtDate = oClientInfo.oClientProperties.dtBookingDate;
                    // Calendar-month cases work from the booking date rather than the period: the
                    // first day of its month is built first and shifted from there.
                    dtDate = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtDate), DataTypeFunctions.Month(dtDate), 1);
                    sDefaultValue = dtDate.ToShortDateString();
                    break;
                case "$MonthLastDate$":
                    dtDate = oClientInfo.oClientProperties.dtBookingDate;
                    // The last day is the first of the next month minus one day, which covers
                    // months of 28 to 31 days; a February booking date in a leap year gives the
                    // 29th.
                    DateTime dtDate2 = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtDate), DataTypeFunctions.Month(dtDate), 1);
                    dtDate2 = dtDate2.AddMonths(1);
                    dtDate = dtDate2.AddDays(-1);
                    sDefaultValue = dtDate.ToShortDateString();

                    break;
                case "$NextMonthFirstDate$":
                    dtDate = oClientInfo.oClientProperties.dtBookingDate;
                    DateTime dtDate3 = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtDate), DataTypeFunctions.Month(dtDate), 1);
                    dtDate = dtDate3.AddMonths(1);
                    sDefaultValue = dtDate.ToShortDateString();

                    break;
                case "$NextMonthLastDate$":
                    dtDate = oClientInfo.oClientProperties.dtBookingDate;
                    // Adding two months and subtracting one day gives the last day of the
                    // following month.
                    dtDate3 = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtDate), DataTypeFunctions.Month(dtDate), 1);
                    dtDate3 = dtDate3.AddMonths(2);
                    dtDate = dtDate3.AddDays(-1);
                    sDefaultValue = dtDate.ToShortDateString();

                    break;
                case "$WeekFirstDate$":
                    // DayOfWeek counts Sunday as 0, so (d + 6) % 7 is the number of days since
                    // Monday: Monday 1 gives 0, Wednesday 3 gives 2, Sunday 0 gives 6. Subtracting
                    // it lands on the Monday of the booking week.
                    int dayOfWeek = (int)(oClientInfo.oClientProperties.dtBookingDate.DayOfWeek);
                    DateTime dtDate4 = oClientInfo.oClientProperties.dtBookingDate.AddDays(-1 * ((dayOfWeek + 6) % 7));
                    dtDate = dtDate4.Date;
                    // In tablet mode, inputs of type DATE (any case) get yyyy-MM-dd from
                    // msGetDateInMobileFormat instead of the culture's short date; only the two
                    // week cases do this.
                    if (oClientInfo.bTabletMode && sInputType.ToUpper() == "DATE")
                    {
                        sDefaultValue = msGetDateInMobileFormat(dtDate);
                    }
                    else
                    {
                        sDefaultValue = dtDate.ToShortDateString();
                    }

                    break;
                case "$WeekLastDate$":
                    dayOfWeek = (int)(oClientInfo.oClientProperties.dtBookingDate.DayOfWeek);
                    DateTime dtDate5 = oClientInfo.oClientProperties.dtBookingDate.AddDays(-1 * ((dayOfWeek + 6) % 7));
                    // Monday plus six days is the Sunday that ends the week.
                    dtDate5 = dtDate5.AddDays(6);
                    dtDate = dtDate5.Date;

                    if (oClientInfo.bTabletMode && sInputType.ToUpper() == "DATE")
                    {
                        sDefaultValue = msGetDateInMobileFormat(dtDate);
                    }
                    else
                    {
                        sDefaultValue = dtDate.ToShortDateString();
                    }

                    break;
                case "$InternalCurrUnit$":
                    sDefaultValue = DataTypeFunctions.gsCStr(Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod));

                    break;
                case "$Database$":
                    sDefaultValue = oClientInfo.oClientProperties.get_sCurrentDatabase(false);
                    break;
                case "$DatabaseEncrypt$":
                    sDefaultValue = StringFunctions.gsEncryptString(oClientInfo.oClientProperties.get_sCurrentDatabase(false));
                    break;
                case "$User$":
                    sDefaultValue = DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.sCurrentUser);
                    break;
                case "$AllValues$":

                    // With no values node the token resolves to empty; otherwise it returns the
                    // whole node's XML.
                    if (oValues != null)
                    {
                        sDefaultValue = DataTypeFunctions.gsCStr(oValues.xml);
                    }

                    break;
                case "$Month$":
                    dtDate = oClientInfo.oClientProperties.dtBookingDate;
                    // lYear is reused here to hold the month number, 1 to 12.
                    lYear = DataTypeFunctions.Month(dtDate);
                    sDefaultValue = lYear.ToString();

                    break;
                case "$CalYearFirstDate$":
                    dtDate = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(oClientInfo.oClientProperties.dtBookingDate), 1, 1);
                    sDefaultValue = dtDate.ToShortDateString();

                    break;
                case "$CalYearLastDate$":
                    dtDate = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(oClientInfo.oClientProperties.dtBookingDate), 12, 31);
                    sDefaultValue = dtDate.ToShortDateString();

                    break;
                case "$CalYear$":
                    lYear = DataTypeFunctions.Year(oClientInfo.oClientProperties.dtBookingDate);
                    sDefaultValue = lYear.ToString();

                    break;
                case "$CurrentLanguage$":

                    sDefaultValue = oClientInfo.oClientProperties.sCurrentLanguage;

                    break;
                case "$PrevPeriod$":
                    // Previous period: takes the day before the current period's first date and
                    // maps it back to a period number, stepping through dates instead of
                    // subtracting 1 from the period number.
                    lYear = Period.glDate2Period(oClientInfo, Period.gdtPeriod2Date(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, true).AddDays(-1));
                    sDefaultValue = lYear.ToString();

                    break;
                case "$SysTime$":
                    dtDate = DateTime.Now;
                    sDefaultValue = dtDate.ToShortTimeString();
                    break;
                default:
                    // Prefixed tokens carry an argument after the marker. Mid is 1-based, so
                    // Mid(sDefault, 18) returns everything after the 17-character
                    // $GeneralProperty$; for example, $GeneralProperty$Foo gives Foo. The longer
                    // Div markers do not match this test because their 17th character differs.
                    if (StringFunctions.Left(sDefault, 17) == "$GeneralProperty$")
                    {
                        sGeneralProperty = StringFunctions.Mid(sDefault, 18);
                        sDefaultValue = GeneralProperties.gsGetGeneralProperty(oClientInfo, sGeneralProperty);
                    }
                    else if (StringFunctions.Left(sDefault, 20) == "$GeneralPropertyDiv$")
                    {
                        sGeneralProperty = StringFunctions.Mid(sDefault, 21);
                        // $GeneralPropertyDiv$ reads the property for the current division only.
                        sDefaultValue = GeneralProperties.gsGetGeneralProperty(oClientInfo, sGeneralProperty, "", oClientInfo.oClientProperties.lDivisionNr);

                    }
                    else if (StringFunctions.Left(sDefault, 21) == "$GeneralPropertyDiv2$")
                    {
                        sGeneralProperty = StringFunctions.Mid(sDefault, 22);
                        sDefaultValue = GeneralProperties.gsGetGeneralProperty(oClientInfo, sGeneralProperty, "", oClientInfo.oClientProperties.lDivisionNr);
                        // $GeneralPropertyDiv2$ falls back to the property without a division when
                        // the division value is empty.
                        if (sDefaultValue.bIsNullOrEmpty())
                        {
                            sDefaultValue = GeneralProperties.gsGetGeneralProperty(oClientInfo, sGeneralProperty);
                        }
                    }
                    else if (StringFunctions.Left(sDefault, 7) == "$Query$")
                    {
                        sGeneralProperty = StringFunctions.Mid(sDefault, 8);
                        // $Query$ runs the rest of the string as a query and takes the first
                        // column of the first row; no rows leave the value empty.
                        Recordset oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sGeneralProperty);
                        if (!oRs.EOF)
                        {
                            sDefaultValue = oRs.get_Fields(0).sValue;
                        }
                        oRs.Close();
                    }
                    else if (StringFunctions.Left(sDefault, 7) == "$Value$")
                    {
                        sGeneralProperty = StringFunctions.Mid(sDefault, 8);
                        // $Value$Name selects the first node named Name anywhere under oValues;
                        // any exception from the lookup, such as a null oValues, leaves the value
                        // empty.
                        try { sDefaultValue = oValues.selectSingleNode("//" + sGeneralProperty).text; }
                        catch (Exception ex)
                        {

                        }
                    }
                    else if (StringFunctions.Left(sDefault, 6) == "$Date$")
                    {
                        // A bare $Date$ was matched above; with a suffix it becomes a day offset
                        // from the booking date, so $Date$7 is one week later.
                        sGeneralProperty = StringFunctions.Mid(sDefault, 7);
                        dtDate = DataTypeFunctions.DateAdd("d", DataTypeFunctions.glCInt(sGeneralProperty), oClientInfo.oClientProperties.dtBookingDate);
                        sDefaultValue = dtDate.ToShortDateString();
                    }
                    else
                    {
                        // Anything that is not a token is returned as the literal default.
                        sDefaultValue = sDefault;
                    }
                    break;
            }

            return sDefaultValue;
        }


        /// <summary>
        /// Konvertiert $Values$ die in einem ComboSource angegeben werden
        /// </summary>
        /// <param name="sParams"></param>
        /// <param name="oValues"></param>
        /// <returns></returns>
        internal static string msGetComboParams(ClientInfo oClientInfo, string sParams, XmlNode oValues)
        {
            int i = 0;
            string[] saParams = default(string[]);
            string sRetVal = "";


            saParams = StringFunctions.Split(sParams, ";");

            for (i = 0; i <= BasicFunctions.UBound(saParams); i++)
            {
                // Each parameter is resolved and prefixed with ";", and Mid(..., 2) then drops the
                // leading separator. Example: "A;$Month$" with a March booking date builds ";A;3"
                // and returns "A;3".
                sRetVal = sRetVal + ";" + msGetDefaultValue(oClientInfo, saParams[i], oValues);
            }

            return StringFunctions.Mid(sRetVal, 2);
        }


        /// <summary>
        /// Sucht zu einer Liste von Values eine zugehörigen Description.
        /// </summary>
        /// <param name="sDesc"></param>
        /// <param name="sValues"></param>
        /// <param name="sValue"></param>
        /// <returns></returns>
        internal static string msGetComboEntryDesc(ClientInfo oClientInfo, string sDesc, string sValues, string sValue)
        {
            string[] saDesc = default(string[]);
            string[] saValues = default(string[]);
            int i = 0;

            saDesc = StringFunctions.Split(sDesc, ";");
            saValues = StringFunctions.Split(sValues, ";");

            // sDesc and sValues are parallel ";" lists, and the description at the index of the
            // first exact value match is returned. Example: desc "Yes;No", values "1;0", value "0"
            // gives "No". Running past the end of the values list, or finding no match, yields an
            // empty string.
            for (i = 0; i <= BasicFunctions.UBound(saDesc); i++)
            {
                if (i > BasicFunctions.UBound(saValues))
                {
                    return "";
                }

                if (sValue == saValues[i])
                {
                    return saDesc[i];
                }
            }

            return "";
        }

        private static string msGetDateInMobileFormat(DateTime dtDate)
        {
            // Zero-padded ISO-style date, e.g. month 7 and day 3 give yyyy-07-03, the form HTML
            // date inputs expect.
            return dtDate.Year.ToString() + "-" + dtDate.Month.ToString("00") + "-" + dtDate.Day.ToString("00"); ;
        }
    }
}
