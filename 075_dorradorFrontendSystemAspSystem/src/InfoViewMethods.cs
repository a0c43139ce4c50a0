/*
 * Builds the HTML for one info view panel. It looks up the view's record by name in tsInfoViews
 * and falls back to tsUserInfoViews, checks the user's editions and the task permission, and
 * creates the view object named by the record's Component and BusinessTask columns. When the
 * record is missing, a check fails or creation throws, a plain InfoView that carries a translated
 * message takes its place, so the rendering steps always have an object to work with. Record
 * fields, request arguments and a per-user caption setting from InfoViewTools are copied onto the
 * view, bInit runs, and then the header and body are wrapped in a full-size table.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;

namespace dorrador.FrontendSystem.AspSystem
{
    public class InfoViewMethods
    {
        /// <summary>
        /// Returns the finished table markup. Its id is "tblInfoView" followed by the view name, so
        /// the name "Sales" gives the id tblInfoViewSales.
        /// </summary>
        public static string gsWriteInfoView(Sys.Data.ClientInfo oClientInfo, string sInfoViewName, string sAddParams, bool bSmallMode, bool bLowLevelHTML)
        {
            InfoView oInfoView;
            Sys.Data.Recordset orsInfoView;

            FastString oCode = new FastString();
            string sMessage;
            // Any non-empty Layout50 setting value counts as on, whatever its content. It adds the
            // clsInfoViewTable and clsInfoViewBody classes below.
            bool bLayout50 = Sys.Data.Extensions.bIsNotNullOrEmpty(Sys.Main.Settings.gsGetSetting(oClientInfo, "Layout50", ""));

            orsInfoView = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsInfoViews", "InfoViewName=" + Sys.Data.DataTools.gsStr2Sql(sInfoViewName), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The user table is read only when no shared row matched. A shared view therefore
            // hides a user view that has the same name.
            if (orsInfoView.EOF)
                orsInfoView = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsUserInfoViews", "InfoViewName=" + Sys.Data.DataTools.gsStr2Sql(sInfoViewName), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The checks run in a fixed order: missing record, then edition, then the task
            // permission "InfoView_" plus the name (for example InfoView_Sales). Only the first
            // check that fails decides the message.
            if (orsInfoView.EOF)
            {
                oInfoView = new InfoView();
                sMessage = Sys.Main.Dictionary.gsTranslate(oClientInfo, "InfoView $1 nicht gefunden");
                oInfoView.sMessage = Sys.Tools.StringFunctions.Replace(sMessage, "$1", sInfoViewName);
            }
            else if (!Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, orsInfoView["Edition"].sValue))
            {
                oInfoView = new InfoView();
                sMessage = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigungen für diese Ansicht");
                oInfoView.sMessage = sMessage;
            }
            else if (!Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "InfoView_" + sInfoViewName))
            {
                oInfoView = new InfoView();
                sMessage = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigungen für diese Ansicht");
                oInfoView.sMessage = sMessage;
            }
            else
            {
                try
                {
                    // The created object is cast to InfoView. If creation or the cast throws, the
                    // catch turns the exception text into the placeholder's message.
                    oInfoView = (InfoView)(Sys.Tools.BasicFunctions.CreateObject(orsInfoView["Component"].sValue, orsInfoView["BusinessTask"].sValue));
                }
                catch (Exception ex)
                {
                    oInfoView = new InfoView();
                    oInfoView.sMessage = ex.Message;
                }
            }

            // This block also runs after a failed edition or permission check, because the record
            // exists, so the placeholder still shows the record's caption. A caption of exactly
            // "&nbsp;" is kept untranslated; Desc and Params are copied as stored.
            if (!orsInfoView.EOF)
            {
                if (orsInfoView["InfoViewCaption"].sValue == "&nbsp;")
                    oInfoView.sCaption = "&nbsp;";
                else
                    oInfoView.sCaption = Sys.Main.Dictionary.gsTranslate(oClientInfo, orsInfoView["InfoViewCaption"].sValue);

                oInfoView.sDesc = orsInfoView["InfoViewDesc"].sValue;
                oInfoView.sParams = orsInfoView["Params"].sValue;
                oInfoView.sConfigDesc = Sys.Main.Dictionary.gsTranslate(oClientInfo, orsInfoView["ConfigDesc"].sValue);
            }

            // These assignments run on every path, placeholders included, and all of them happen
            // before bInit.
            oInfoView.oClientInfo = oClientInfo;
            oInfoView.sName = sInfoViewName;
            oInfoView.sAddParams = sAddParams;
            oInfoView.bLowLevelHTML = bLowLevelHTML;
            oInfoView.bSmallMode = bSmallMode;

            // Captions von Portalseiten duerfen auch in HTML-Form sein
            string sCaption = InfoViewTools.gsGetInfoViewSetting(oClientInfo, oInfoView.sName, "InfoViewCaption");
            // A non-empty per-user InfoViewCaption setting replaces the record caption and is used
            // without translation.
            if (Sys.Data.Extensions.bIsNotNullOrEmpty(sCaption))
                oInfoView.sCaption = sCaption;

            // bInit comes after every property is set and before sWriteHeader and sWriteBody.
            oInfoView.bInit();

            oCode.bAppend("<table id=\"tblInfoView" + sInfoViewName + "\" height=\"100%\" width=\"100%\" cellspacing=\"0\" cellpadding=\"0\" ");
            if (bLayout50)
                oCode.bAppend(" class=\"clsInfoViewTable\" ");
            oCode.bAppend(" >");
            oCode.bAppend(oInfoView.sWriteHeader());

            // Body in eigenes Div damit in Firefox die InfoView-Header und InfoView-Body Spalte die selbe Breite bekommen
            bool bEdgeFirefoxNoScroll = false;

            int lUIVersion = Sys.Main.Tools.glGetUIVersion(oClientInfo);
            // Layout depends on the UI version and the browser. Versions below 60 with gbIsFireFox
            // or gbIsIENew get a positioned cell, below 60 with gbIsEdge get an extra div, and
            // version 60 or above always takes the last branch.
            if (lUIVersion < 60 && (Sys.Main.Tools.gbIsFireFox(oClientInfo) || Sys.Main.Tools.gbIsIENew(oClientInfo)))
            {
                oCode.bAppend("<tr valign=\"top\" style=\"display:table-cell;position:relative;\">");
                if (bLayout50)
                    oCode.bAppend("<td class=\"clsInfoViewBody\"  style=\"position:absolute;top:0px;bottom:0px;right:0px;left:0px;\" >");
                else
                    oCode.bAppend("<td>");
            }
            else if (lUIVersion < 60 && Sys.Main.Tools.gbIsEdge(oClientInfo))
            {
                oCode.bAppend("<tr valign=\"top\" > ");
                oCode.bAppend("<td class=\"clsInfoViewBody\"  >");
                oCode.bAppend("<div class=\"divEdgeInfoView\" >");
                // Only this branch opens a div. The flag ensures that div is closed before the
                // cell ends.
                bEdgeFirefoxNoScroll = true;
            }
            else
            {
                oCode.bAppend("<tr valign=top>");
                if (bLayout50)
                    oCode.bAppend("<td class=\"clsInfoViewBody\" >");
                else
                    oCode.bAppend("<td>");
            }


            oCode.bAppend(oInfoView.sWriteBody());

            // Closes the div from the gbIsEdge branch, so the closing tags match whichever row
            // layout was chosen.
            if (bEdgeFirefoxNoScroll)
                oCode.bAppend("</div>");
            oCode.bAppend("</td></tr>");

            oCode.bAppend("</table>");

            return oCode.sString;
        }
    }
}
